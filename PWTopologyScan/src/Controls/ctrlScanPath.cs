using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;

namespace PWTopologyScan.Controls
{
    /// <summary>
    /// Shows where the scan starts: the project path of the engine's first node.
    /// </summary>
    public class ctrlScanPath : ctrlScanBase
    {
        private GroupBox frameScanPath;
        private Label lblPath;

        public ctrlScanPath()
        {
            frameScanPath = new GroupBox();
            lblPath = new Label();
            frameScanPath.Name = "frameScanPath";
            frameScanPath.Text = "Scan path";
            frameScanPath.Dock = DockStyle.Fill;
            lblPath.Name = "lblPath";
            lblPath.Dock = DockStyle.Fill;
            lblPath.AutoEllipsis = true;
            frameScanPath.Controls.Add(lblPath);
            Controls.Add(frameScanPath);
            Name = "ctrlScanPath";
        }

        protected override void OnSetScanEngine()
        {
            string path = "";
            // The parents are walked from the first node upwards, so the root comes first.
            if (ScanEngine.NodeListCount > 0)
            {
                for (clsTopologyNode node = ScanEngine.GetNode(0); node != null; node = node.Parent)
                {
                    path = (path == "") ? node.ExtendedDeviceName : node.ExtendedDeviceName + " / " + path;
                }
            }
            lblPath.Text = path;
        }
    }
}

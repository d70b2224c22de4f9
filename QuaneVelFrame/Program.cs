using System;
using System.IO;
using System.Windows.Forms;

namespace QuaneVelFrame
{
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            string path = AppDomain.CurrentDomain.BaseDirectory;
            clsRegistryData.Apply(Path.Combine(path, "QuaneVelFrame.reg"), path);
            Application.EnableVisualStyles();
            Application.Run(new frmMain(args));
        }
    }
}

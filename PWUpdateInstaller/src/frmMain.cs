/*
 * Installer window that unpacks the package named in the update description into a fresh temp
 * folder, runs the stub named there and waits for it, then deletes the temp folder and closes. The
 * package is read from a Files folder next to the description file. Work starts from a timer tick
 * after load, so the window is already visible. Progress runs up to 50 percent during unpacking,
 * then jumps to 75, 90 and 100. Cancel only has an effect while unpacking.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;
using PWBO.UpdateManager.Classes.General;
using PWUpdateManager.Classes.Data.DataFile;
using PWUpdateManager.Classes.Data.DataItem;

namespace PWUpdateInstaller
{
    public partial class frmMain : Form
    {
        private clsDataFileUpdateLocalDescription m_UpdateDesc;
        /// <summary>
        /// Set by the Cancel button. Zip_ExtractProgress reads it to stop extraction, and
        /// afterwards it marks the unpack as failed.
        /// </summary>
        private Boolean m_Cancel;
        private String m_CachePath = "";

        public frmMain()
        {
            InitializeComponent();

            m_UpdateDesc = Program.MainClass.UpdateDesc;

            lblHeadline.Text = "Install <" + m_UpdateDesc.Caption + ">";

            m_CachePath = Path.Combine(Path.GetDirectoryName(m_UpdateDesc.Filename), "Files");

            timStartup.Tick += new EventHandler(timStartup_Tick);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // Enabled only after load, so the work begins once the message loop runs and the
            // window can paint.
            timStartup.Enabled = true;
        }

        private void SetProgress(int percent)
        {
            prgBarState.Value = percent;
            prgBarState.Update();
            lblFilePercent.Text = percent.ToString() + "%";
            lblFilePercent.Update();
        }

        void timStartup_Tick(object sender, EventArgs e)
        {
            // Turned off first so the installation runs on one tick only.
            timStartup.Enabled = false;

            //get some options from the updatedescription file
            Boolean error = false;

            clsDataItemInstall install = m_UpdateDesc.GetItem<clsDataItemInstall>("INSTALL");
            clsDataItemLocalInstall localinstall = m_UpdateDesc.GetItem<clsDataItemLocalInstall>("LOCALINSTALL");

            //all files from the installation package have to be in the specified cache directory
            String installpackagepath = Path.Combine(m_CachePath, localinstall.LocalFile);
            String unpackedstubpath = "";

            if (!File.Exists(installpackagepath))
            {
                clsMsg.ShowMessage("File <" + installpackagepath + "> not found.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
                error = true;
            }
            if (!error)
            {
                lblAction.Text = "Unpack Installfile";
                lblAction.Update();
                try
                {
                    //create temporary directory for installation files
                    unpackedstubpath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                    Directory.CreateDirectory(unpackedstubpath);

                    //unpack all files from the installation package to the freshly prepared directory
                    using (ZipFile zip = ZipFile.Read(installpackagepath))
                    {
                        // UTF-8 for entry names that need it, errors go through the error event,
                        // and no parallel deflate. Flattening puts every entry straight into the
                        // target folder, so entries with the same name in different folders
                        // overwrite each other.
                        zip.AlternateEncoding = Encoding.GetEncoding("UTF-8");
                        zip.AlternateEncodingUsage = ZipOption.AsNecessary;
                        zip.ZipErrorAction = Ionic.Zip.ZipErrorAction.InvokeErrorEvent;
                        zip.ParallelDeflateThreshold = -1;
                        zip.FlattenFoldersOnExtract = true;

                        zip.ExtractProgress += new EventHandler<ExtractProgressEventArgs>(Zip_ExtractProgress);
                        zip.ExtractAll(unpackedstubpath, ExtractExistingFileAction.OverwriteSilently);                        
                    }
                    // m_Cancel is checked after extraction so that a cancelled unpack counts as
                    // failed.
                    error = m_Cancel;                    
                }
                catch (Exception ex)
                {
                    clsMsg.ShowError("Unpack Installfile", ex);
                    error = true;
                }
                //a cancelled or failed unpack leaves no temporary files behind
                if (error && Directory.Exists(unpackedstubpath)) Directory.Delete(unpackedstubpath, true);
            }

            if (!error)
            {
                // From here on the installation can no longer be cancelled.
                btCancel.Enabled = false;
                //does the specified file exist?
                String stubpath = "";
                // The stub is looked for at the top of the temp folder, matching the flattened
                // extraction.
                stubpath = Path.Combine(unpackedstubpath, install.Stub);

                if (!File.Exists(stubpath))
                {
                    clsMsg.ShowMessage("Stubfile <" + stubpath + "> not found.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
                    error = true;
                }
                else
                {
                    SetProgress(75);
                    lblAction.Text = "Installation active. Please wait!";
                    lblAction.Update();

                    // Runs the stub with the temp folder as working directory, elevated when
                    // RequiresAdminRights is Yes, and blocks until it exits.
                    clsProcessTools.Execute(stubpath, null, null, false, install.RequiresAdminRights == enumYesNo.Yes, true);

                    SetProgress(90);

                    lblAction.Text = "Remove temporary files";
                    lblAction.Update();

                    //delete the files of the (now completed) installation
                    try
                    {
                        // A failed delete is ignored; the installation itself has already ended.
                        Directory.Delete(unpackedstubpath, true);
                    }
                    catch { };

                    SetProgress(100);
                    lblAction.Text = "Installation completed";
                    lblAction.Update();

                    clsMsg.ShowMessage("Installation <" + m_UpdateDesc.Caption + "> completed!", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
                }
            }
            // Reached on success and on every error, so the form always closes after one attempt.
            Close();
        }

        /// <summary>
        /// Raised during ExtractAll on the UI thread. DoEvents lets a Cancel click be handled in
        /// between. Extraction maps to 0–50 percent, e.g. 30 of 60 entries gives (30/60)*50 = 25.
        /// It is skipped while the total is zero.
        /// </summary>
        void Zip_ExtractProgress(object sender, ExtractProgressEventArgs e)
        {
            Application.DoEvents();
            e.Cancel = m_Cancel;

            if (e.EntriesTotal != 0)
            {
                int percent = (int)(((float)e.EntriesExtracted / (float)e.EntriesTotal) * 50.0f);
                SetProgress(percent);
            }
        }


        private void btCancel_Click(object sender, EventArgs e)
        {
            m_Cancel = true;
        }
    }
}

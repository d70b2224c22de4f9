/*
 * Startup controller for the updater. The constructor reads the UPDATEDESCRIPTION switch from the
 * process command line, checks that the named file exists and loads it as the update description.
 * Initialized becomes true only when all of that succeeds. On a missing switch or file the user
 * sees a message and the object stays uninitialized, so callers should check Initialized before
 * ShowApplicationWindow.
 */
using System;
using System.Windows.Forms;
using PWUpdateManager.Classes.Data.DataFile;
using System.IO;
using PWUpdateInstaller.Classes;

namespace PWUpdateInstaller
{
    class clsMain
    {
        private Boolean m_Initialized;
        private clsDataFileUpdateLocalDescription m_UpdateDesc;
        private frmMain m_FormMain;
        private String m_UpdateDescriptionFile = "";

        public clsMain()
        {
            clsCmdLine cmdline = new clsCmdLine();
            clsCmdLineEntry cmditem = cmdline.GetCmdLineEntry("UPDATEDESCRIPTION");
            if (cmditem == null)
            {
                clsMsg.ShowMessage("Commandline entry UPDATEDESCRIPTION missing.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
                return;
            }
            if (!File.Exists(cmditem.Value))
            {
                clsMsg.ShowMessage("File <" + cmditem.Value + "> not found.", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);
                return;
            }

            m_UpdateDescriptionFile = cmditem.Value;

            m_UpdateDesc = new clsDataFileUpdateLocalDescription();
            m_UpdateDesc.LoadData(m_UpdateDescriptionFile);
            // Reached only after the file check and the load; an exception from LoadData
            // propagates and leaves this false.
            m_Initialized = true;
        }

        public Boolean Initialized
        {
            get { return m_Initialized; }
        }

        public clsDataFileUpdateLocalDescription UpdateDesc
        {
            get { return m_UpdateDesc; }
        }

        public void ShowApplicationWindow()
        {
            m_FormMain = new frmMain();

            // Blocks until the form closes.
            Application.Run(m_FormMain);
        }

        public void Shutdown()
        {
            m_FormMain = null;
        }
    }
}

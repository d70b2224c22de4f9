/*
 * Entry point of the installer. It allows one running instance only, then creates clsMain, shows
 * its window if it reports Initialized, and shuts it down. A second instance is detected by a
 * named mutex and also by a one-byte lock on a file in the temp folder; either one shows a message
 * and ends the run. Exceptions from each step are shown by ShowError rather than leaving Main.
 */
using System;
using System.Windows.Forms;
using PWUpdateInstaller;
using PWUpdateManager.Classes.Data.DataFile;
using PWUpdateManager.Classes.Data.DataItem;
using System.Threading;
using System.IO;
using PWBO.UpdateManager.Classes.General;

namespace PWUpdateInstaller
{
    static class Program
    {
        public static clsMain MainClass
        {
            get;
            set;
        }

        /// <summary>
        /// Builds the text from the exception message, the inner exception's message if there is
        /// one, and the stack trace, shows it under a line naming func, and returns the button the
        /// user clicked.
        /// </summary>
        private static DialogResult ShowError(String func, Exception exception, MessageBoxButtons buttons = MessageBoxButtons.OK,
            MessageBoxIcon icon = MessageBoxIcon.Asterisk, MessageBoxDefaultButton defbutton = MessageBoxDefaultButton.Button1, String caption = "")
        {
            DialogResult result = DialogResult.Abort;
            String text;
            text = "Fehler: " + exception.Message;
            if (exception.InnerException != null)
            {
                text += "\nDetails: " + exception.InnerException.Message;
            }
            text += "\nCallstack: " + exception.StackTrace;
            result = MessageBox.Show("Error executing function \"" + func + "\"!\n\n" + text, caption, buttons, icon, defbutton);
            return result;
        }

        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static Int32 Main()
        {
            Int32 exitcode = 0;
            Boolean createnew;
            Mutex mutex = null;
            FileStream lockfile = null;
            
            try
            {
                createnew = true;

                if (createnew)
                {
                    // createnew comes back false when a mutex with this name already exists.
                    mutex = new Mutex(true, clsConsts.CSINGLEINSTANCEMUTEXID, out createnew);
                    //Mono sees a named mutex only inside its own process: a locked file in the temp folder refuses a second instance there too
                    lockfile = new FileStream(Path.Combine(Path.GetTempPath(), clsConsts.CSINGLEINSTANCEMUTEXID), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
                    // Lock throws IOException while another process holds the byte, which also
                    // counts as a running instance. The lock lasts as long as lockfile stays open.
                    try { lockfile.Lock(0, 1); } catch (IOException) { createnew = false; }
                    if (!createnew)
                    {
                        //another instance already runs
                        MessageBox.Show("Application already running.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }

                if (createnew)
                {
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);

                    #region initialise client
                    try
                    {
                        MainClass = new clsMain();
                    }
                    catch (Exception ex)
                    {
                        ShowError("Program initialise step 1", ex);
                    }
                    #endregion

                    #region do work
                    // The window is shown only for a created and initialized clsMain; Shutdown
                    // below runs whenever the object exists, even after step 2 failed.
                    if ((MainClass != null) && (MainClass.Initialized))
                    {
                        try
                        {
                            MainClass.ShowApplicationWindow();
                        }
                        catch (Exception ex)
                        {
                            ShowError("Program initialise step 2", ex);
                        }
                    }
                    #endregion

                    if (MainClass != null)
                    {
                        MainClass.Shutdown();
                    }
                }
            }
            catch (Exception ex)
            {
                ShowError("Program initialise step 3", ex);
            }

            // Keeps the mutex and the locked file reachable up to here, so the garbage collector
            // can't release them while the application is still running.
            GC.KeepAlive(mutex);
            GC.KeepAlive(lockfile);

            return exitcode;
        }
    }
}

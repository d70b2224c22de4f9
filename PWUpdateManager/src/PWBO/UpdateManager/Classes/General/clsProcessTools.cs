using System.Diagnostics;
using System.IO;


namespace PWBO.UpdateManager.Classes.General
{
    public static class clsProcessTools
    {
        /// <summary>
        /// Starts a program in its own folder (or workingdirectory), elevated ("runas") when runasadmin is set,
        /// and waits for its end when wait is set.
        /// </summary>
        public static void Execute(string filename, string arguments, string workingdirectory, bool hidden, bool runasadmin, bool wait)
        {
            ProcessStartInfo psi = new ProcessStartInfo(filename, arguments ?? "");
            psi.WorkingDirectory = workingdirectory ?? Path.GetDirectoryName(filename);
            psi.UseShellExecute = runasadmin;
            if (runasadmin)
                psi.Verb = "runas";
            if (hidden)
                psi.WindowStyle = ProcessWindowStyle.Hidden;

            using (Process p = Process.Start(psi))
            {
                if (wait && p != null)
                    p.WaitForExit();
            }
        }
    }
}

using System;
using System.IO;
using System.Windows.Forms;

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("QuaneVelFrame.Tests")]

namespace QuaneVelFrame
{
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            string path = AppDomain.CurrentDomain.BaseDirectory;
            clsRegistryData.Apply(Path.Combine(path, "QuaneVelFrame.reg"), path);
            // The installer also creates the common application data folder (and gives everyone full
            // control there, which only Windows can set); the kernel then does not set that rule itself.
            Directory.CreateDirectory(new clsSystemInformation().CommonAppSettingsPath);
            Application.EnableVisualStyles();
            Application.Run(new frmMain(args));
        }
    }
}

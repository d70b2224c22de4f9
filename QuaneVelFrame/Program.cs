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
            frmMain main = new frmMain(args);
            // The project tree (add-in PWPROJECT3) opens with the frame.
            main.InitialiseFinishedEvent += (s, e) =>
            {
                PWID.Interfaces.IQuaneVelAddinKernel addin = main.GetAddin("{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}");
                if (addin != null) main.BeginShowWindow(PWUtil5.clsGuid.GetGuid(false), addin, PWID.Enumerations.QuaneVelEnumUserinterfaceType.PROJECTVIEW, "", null, null);
            };
            Application.Run(main);
        }
    }
}

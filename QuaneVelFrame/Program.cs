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
            // The project tree opens with the frame: each add-in that gives a PROJECTVIEW window shows it.
            main.InitialiseFinishedEvent += (s, e) =>
            {
                foreach (PWID.Interfaces.IQuaneVelAddinKernel a in main.AddinCollection)
                    if (a is PWID.Interfaces.IQuaneVelControlInformation)
                        main.BeginShowWindow(PWUtil5.clsGuid.GetGuid(false), (PWID.Interfaces.IQuaneVelDescriptor)a, PWID.Enumerations.QuaneVelEnumUserinterfaceType.PROJECTVIEW, "", null, null);
            };
            Application.Run(main);
        }
    }
}

using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Ionic.Zip;
using Microsoft.CSharp;
using PWUpdateInstaller.Classes;
using Xunit;

namespace PWUpdateInstaller.Tests
{
    public class UpdateInstallerTests
    {
        [Theory]
        [InlineData("PWUpdateInstaller.exe /UPDATEDESCRIPTION=\"/tmp/a b/x.pwupd\"")]
        [InlineData("\"C:\\Q V\\PWUpdateInstaller.exe\" -UPDATEDESCRIPTION \"/tmp/a b/x.pwupd\" /X")]
        public void CommandLineGivesDescriptionFile(string cmdline)
        {
            Assert.Equal("/tmp/a b/x.pwupd", new clsCmdLine(cmdline).GetCmdLineEntry("UPDATEDESCRIPTION").Value);
        }

        [Fact]
        public void ValidDescriptionUnpacksPackageAndRunsStub()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string tmp = Path.Combine(root, "tmp");
            string marker = Path.Combine(root, "stub.txt");
            Directory.CreateDirectory(Path.Combine(root, "Files"));
            Directory.CreateDirectory(tmp);

            // The package: a zip holding a stub program that writes its working folder to the marker file.
            string stub = Path.Combine(root, "setup.exe");
            CompilerResults cr = new CSharpCodeProvider().CompileAssemblyFromSource(new CompilerParameters { GenerateExecutable = true, OutputAssembly = stub },
                "class P { static void Main() { System.IO.File.WriteAllText(@\"" + marker + "\", System.Environment.CurrentDirectory); } }");
            Assert.Empty(cr.Errors);
            using (ZipFile zip = new ZipFile())
            {
                zip.AddFile(stub, "");
                zip.Save(Path.Combine(root, "Files", "pkg.zip"));
            }
            string desc = Path.Combine(root, "demo.pwupd");
            File.WriteAllText(desc, "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"demo\" Type=\"Download\" Caption=\"Demo\" />" +
                "<LOCALINSTALL LocalFile=\"pkg.zip\" /><INSTALL Stub=\"setup.exe\" RequiresAdminRights=\"No\" /></PWUPDATEMANAGER_DESCRIPTION>");

            // The installer's temporary folder goes under tmp; it ends on its "completed" message, which is not waited for.
            ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PWUpdateInstaller.exe") + "\" /UPDATEDESCRIPTION=\"" + desc + "\"") { UseShellExecute = false };
            psi.EnvironmentVariables["TMPDIR"] = tmp;
            using (Process p = Process.Start(psi))
            {
                for (int i = 0; i < 600 && !(File.Exists(marker) && Directory.GetFileSystemEntries(tmp).Length == 0); i++)
                    Thread.Sleep(100);
                if (!p.HasExited)
                    p.Kill();
            }

            Assert.True(File.Exists(marker));
            Assert.StartsWith(tmp, File.ReadAllText(marker));
            Assert.Empty(Directory.GetFileSystemEntries(tmp));
        }
    }
}

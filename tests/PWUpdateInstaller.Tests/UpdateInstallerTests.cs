using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Linq;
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

        // Starts the installer on a description as the update manager does, its temporary folder going under tmp.
        static Process Start(string desc, string tmp)
        {
            ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PWUpdateInstaller.exe") + "\" /UPDATEDESCRIPTION=\"" + desc + "\"") { UseShellExecute = false };
            psi.EnvironmentVariables["TMPDIR"] = tmp;
            return Process.Start(psi);
        }

        // Writes the package <root>\Files\pkg.zip and its description and starts the installer on it, its temporary folder under <root>\tmp.
        static Process StartInstaller(string root, Action<ZipFile> fill)
        {
            Directory.CreateDirectory(Path.Combine(root, "Files"));
            Directory.CreateDirectory(Path.Combine(root, "tmp"));
            using (ZipFile zip = new ZipFile())
            {
                fill(zip);
                zip.Save(Path.Combine(root, "Files", "pkg.zip"));
            }
            string desc = Path.Combine(root, "demo.pwupd");
            File.WriteAllText(desc, "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"demo\" Type=\"Download\" Caption=\"Demo\" />" +
                "<LOCALINSTALL LocalFile=\"pkg.zip\" /><INSTALL Stub=\"setup.exe\" RequiresAdminRights=\"No\" /></PWUPDATEMANAGER_DESCRIPTION>");
            return Start(desc, Path.Combine(root, "tmp"));
        }

        // What a person sees and does on the X display: xdotool, its output (window ids).
        static string XDoTool(string args)
        {
            using (Process x = Process.Start(new ProcessStartInfo("xdotool", args) { UseShellExecute = false, RedirectStandardOutput = true }))
            {
                if (!x.WaitForExit(30000))
                    x.Kill();
                return x.StandardOutput.ReadToEnd();
            }
        }

        [Fact]
        public void ValidDescriptionUnpacksPackageAndRunsStub()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string tmp = Path.Combine(root, "tmp");
            string marker = Path.Combine(root, "stub.txt");
            Directory.CreateDirectory(root);

            // The package: a zip holding a stub program that writes its working folder to the marker file.
            string stub = Path.Combine(root, "setup.exe");
            CompilerResults cr = new CSharpCodeProvider().CompileAssemblyFromSource(new CompilerParameters { GenerateExecutable = true, OutputAssembly = stub },
                "class P { static void Main() { System.IO.File.WriteAllText(@\"" + marker + "\", System.Environment.CurrentDirectory); } }");
            Assert.Empty(cr.Errors);

            // The installer ends on its "completed" message, which is not waited for.
            using (Process p = StartInstaller(root, zip => zip.AddFile(stub, "")))
            {
                for (int i = 0; i < 600 && !(File.Exists(marker) && Directory.GetDirectories(tmp).Length == 0); i++)
                    Thread.Sleep(100);
                if (!p.HasExited)
                    p.Kill();
            }

            Assert.True(File.Exists(marker));
            Assert.StartsWith(tmp, File.ReadAllText(marker));
            Assert.Empty(Directory.GetDirectories(tmp));
        }

        [Fact]
        public void CancelWhileUnpackingLeavesNoTemporaryFolder()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string tmp = Path.Combine(root, "tmp");

            // 1 GB of zeros packs small but takes seconds to unpack.
            using (Process p = StartInstaller(root, zip => zip.AddEntry("big.bin", (name, s) => { byte[] b = new byte[1 << 20]; for (int i = 0; i < 1024; i++) s.Write(b, 0, b.Length); })))
            {
                // Once the unpack has written into its temporary folder, the user presses Cancel ("Abbruch").
                bool unpacking = false;
                for (int i = 0; i < 600 && !unpacking; i++, Thread.Sleep(100))
                    unpacking = Directory.GetDirectories(tmp).Any(d => Directory.GetFiles(d).Any(f => new FileInfo(f).Length > 0));
                XDoTool("search --name \"^&Abbruch$\" mousemove --window %1 10 10 click 1");
                bool ended = p.WaitForExit(60000);
                if (!ended)
                    p.Kill();
                Assert.True(unpacking && ended);
            }

            Assert.Empty(Directory.GetDirectories(tmp));
        }

        [Fact]
        public void MissingDescriptionFileEndsWithMessage()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(root);
            using (Process p = Start(Path.Combine(root, "none.pwupd"), root))
            {
                // The message (captioned with the program's name, not an error) comes instead of the installer window; its OK ends the program.
                bool message = XDoTool("search --sync --name \"^PWUpdateInstaller$\"") != "";
                bool window = XDoTool("search --name \"^QuaneVel Updater$\"") != "";
                XDoTool("search --name \"^OK$\" mousemove --window %1 10 10 click 1");
                bool ended = p.WaitForExit(30000);
                if (!ended)
                    p.Kill();
                Assert.True(message && !window && ended);
            }
        }
    }
}

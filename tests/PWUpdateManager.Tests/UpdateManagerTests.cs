/*
 * Checks the update manager against a throwaway settings folder. NewManager compiles a setup.exe
 * that writes the StubRan file and zips it as the package. It writes one valid description and one
 * broken one, then gives clsPWUpdateManager a proxy kernel whose string getters all return that
 * folder. The manager fills its collection in the background, so NewManager polls before handing
 * it out. The install test drives the external installer window with xdotool. It checks that a
 * second BeginInstall, started while the first still runs, fails in its EndInstall, and that the
 * stub has run.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Threading;
using Ionic.Zip;
using Microsoft.CSharp;
using PWBO.UpdateManager;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.Interfaces;
using Xunit;

namespace PWUpdateManager.Tests
{
    public class UpdateManagerTests
    {
        /// <summary>
        /// Stands in for any kernel interface: string getters give the settings path, interface getters another stand-in.
        /// </summary>
        class FakeKernel : RealProxy
        {
            /// <summary>
            /// Returned by every string-typed member, so whichever settings path the manager asks
            /// for resolves to the test root.
            /// </summary>
            private readonly string m_Path;
            public FakeKernel(Type t, string path) : base(t) { m_Path = path; }

            public override IMessage Invoke(IMessage msg)
            {
                IMethodCallMessage call = (IMethodCallMessage)msg;
                Type rt = ((MethodInfo)call.MethodBase).ReturnType;
                // The result is chosen by return type: strings get the path, and interfaces get a
                // fresh proxy of the same kind so chained getters keep working. Any other return
                // type gets null.
                object r = rt == typeof(string) ? m_Path : rt.IsInterface ? new FakeKernel(rt, m_Path).GetTransparentProxy() : null;
                return new ReturnMessage(r, null, 0, call.LogicalCallContext, call);
            }
        }

        /// <summary>
        /// The Id written into demo.pwupd and used for the lookup; the broken description uses "x",
        /// which the lookup must not find.
        /// </summary>
        const string CID = "{0A1B2C3D-0000-4000-8000-000000000001}";

        // The package's setup.exe writes this file.
        static readonly string StubRan = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

        static IQuaneVelUpdateManager NewManager()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string data = Path.Combine(root, "UpdateManager");
            Directory.CreateDirectory(Path.Combine(data, "Files"));
            string stub = Path.Combine(root, "setup.exe");
            CompilerResults cr = new CSharpCodeProvider().CompileAssemblyFromSource(new CompilerParameters { GenerateExecutable = true, OutputAssembly = stub },
                "class P { static void Main() { System.IO.File.WriteAllText(@\"" + StubRan + "\", \"\"); } }");
            Assert.Empty(cr.Errors);
            using (ZipFile zip = new ZipFile()) { zip.AddFile(stub, ""); zip.Save(Path.Combine(data, "Files", "pkg.zip")); }
            File.WriteAllText(Path.Combine(data, "demo.pwupd"),
                "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"" + CID + "\" Type=\"Download\" Caption=\"Demo\" />" +
                "<LOCALINSTALL LocalFile=\"pkg.zip\" /><INSTALL Stub=\"setup.exe\" RequiresAdminRights=\"No\" /></PWUPDATEMANAGER_DESCRIPTION>");
            // This description has no Type, LOCALINSTALL or INSTALL, and the listing test expects
            // exactly one entry, so the manager must leave it out.
            File.WriteAllText(Path.Combine(data, "broken.pwupd"), "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"x\" /></PWUPDATEMANAGER_DESCRIPTION>");

            // The descriptions lie in root\UpdateManager while root is the path handed out; the
            // tests expect the manager to find them there.
            IQuaneVelKernel kernel = (IQuaneVelKernel)new FakeKernel(typeof(IQuaneVelKernel), root).GetTransparentProxy();
            IQuaneVelUpdateManager um = new clsPWUpdateManager(kernel);
            // Polls 100 times at 100 ms, about 10 s; on timeout the manager comes back empty and
            // the caller's assertions fail.
            for (int i = 0; i < 100 && um.Collection.Count == 0; i++)
                Thread.Sleep(100);
            return um;
        }

        [Fact]
        public void ListsValidDescriptionsAndFindsOneById()
        {
            IQuaneVelUpdateManager um = NewManager();

            Assert.Single(um.Collection);
            Assert.NotNull(um.GetUpdateInfo(QuaneVelEnumUpdateInfoType.Download, CID));
            Assert.Null(um.GetUpdateInfo(QuaneVelEnumUpdateInfoType.Download, "x"));
        }

        /// <summary>
        /// Waits at most 60 s; used with --sync to block until a window appears, and to click one.
        /// </summary>
        static void XDoTool(string args)
        {
            using (Process x = Process.Start(new ProcessStartInfo("xdotool", args) { UseShellExecute = false }))
                x.WaitForExit(60000);
        }

        [Fact]
        public void InstallerRunsThePackageStubAndASecondInstallIsRefusedMeanwhile()
        {
            IQuaneVelUpdateManager um = NewManager();
            IQuaneVelUpdateInfo package = um.Collection[0];

            // The installer (PWUpdateInstaller.exe) ends on its "completed" message, after the stub has run.
            IAsyncResult first = um.BeginInstall(package, null, null);
            // Blocks until the installer's "completed" message is on screen, so the first install
            // is still running when the second is started.
            XDoTool("search --sync --name \"^PWUpdateInstaller$\"");
            IAsyncResult second = um.BeginInstall(package, null, null);
            // The refusal comes out of EndInstall, not BeginInstall.
            Assert.Throws<QuaneVelExceptionFunctionAlreadyRunning>(() => um.EndInstall(second));
            Assert.True(File.Exists(StubRan));

            // OK closes the message and lets the installer exit, so EndInstall(first) can return.
            XDoTool("search --name \"^OK$\" mousemove --window %1 10 10 click 1");
            um.EndInstall(first);
        }
    }
}

using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Threading;
using Microsoft.CSharp;
using PWBO.UpdateManager;
using PWBO.UpdateManager.Classes;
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
            private readonly string m_Path;
            public FakeKernel(Type t, string path) : base(t) { m_Path = path; }

            public override IMessage Invoke(IMessage msg)
            {
                IMethodCallMessage call = (IMethodCallMessage)msg;
                Type rt = ((MethodInfo)call.MethodBase).ReturnType;
                object r = rt == typeof(string) ? m_Path : rt.IsInterface ? new FakeKernel(rt, m_Path).GetTransparentProxy() : null;
                return new ReturnMessage(r, null, 0, call.LogicalCallContext, call);
            }
        }

        const string CID = "{0A1B2C3D-0000-4000-8000-000000000001}";

        static IQuaneVelUpdateManager NewManager()
        {
            string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string data = Path.Combine(root, "UpdateManager");
            Directory.CreateDirectory(Path.Combine(data, "Files"));
            File.WriteAllText(Path.Combine(data, "Files", "pkg.zip"), "");
            File.WriteAllText(Path.Combine(data, "demo.pwupd"),
                "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"" + CID + "\" Type=\"Download\" Caption=\"Demo\" />" +
                "<LOCALINSTALL LocalFile=\"pkg.zip\" /><INSTALL Stub=\"setup.exe\" RequiresAdminRights=\"No\" /></PWUPDATEMANAGER_DESCRIPTION>");
            File.WriteAllText(Path.Combine(data, "broken.pwupd"), "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"x\" /></PWUPDATEMANAGER_DESCRIPTION>");

            IQuaneVelKernel kernel = (IQuaneVelKernel)new FakeKernel(typeof(IQuaneVelKernel), root).GetTransparentProxy();
            IQuaneVelUpdateManager um = new clsPWUpdateManager(kernel);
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

        [Fact]
        public void RefusesSecondInstallWhileOneRuns()
        {
            // An installer program that takes three seconds, where clsInstaller looks for it.
            string exe = Path.Combine(Path.GetDirectoryName(typeof(clsInstaller).Assembly.Location), "PWUpdateInstaller.exe");
            CompilerResults cr = new CSharpCodeProvider().CompileAssemblyFromSource(new CompilerParameters { GenerateExecutable = true, OutputAssembly = exe },
                "class P { static void Main() { System.Threading.Thread.Sleep(3000); } }");
            Assert.Empty(cr.Errors);

            IQuaneVelUpdateManager um = NewManager();
            IQuaneVelUpdateInfo package = um.Collection[0];

            IAsyncResult first = um.BeginInstall(package, null, null);
            Thread.Sleep(500);
            IAsyncResult second = um.BeginInstall(package, null, null);

            Assert.Throws<QuaneVelExceptionFunctionAlreadyRunning>(() => um.EndInstall(second));
            um.EndInstall(first);
        }
    }
}

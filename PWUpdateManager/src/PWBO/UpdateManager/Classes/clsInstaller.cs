/*
 * Checks that the package file named in the package's LOCALINSTALL item exists in the local cache
 * folder, then runs PWUpdateInstaller.exe from this assembly's folder and blocks until it exits. A
 * missing package file throws QuaneVelException before anything starts.
 */
using System.IO;
using PWUtil5;
using PWID.Exceptions;
using PWUpdateManager.Classes.Data;
using PWUpdateManager.Classes.Data.DataItem;
using PWBO.UpdateManager.Classes.General;


namespace PWBO.UpdateManager.Classes
{
    /// <summary>
    /// Installs one package: starts PWUpdateInstaller.exe (beside this assembly) with the package's
    /// description and waits until it ends.
    /// </summary>
    public class clsInstaller : clsBase
    {
        private const string CINSTALLER = "PWUpdateInstaller.exe";

        private clsUpdateInfoItem m_Package;
        private string m_LocalCachePath;


        public clsInstaller(clsUpdateInfoItem package, string localcachepath)
        {
            m_Package = package;
            m_LocalCachePath = localcachepath;
        }


        public void Start()
        {
            clsDataItemLocalInstall localinstall = m_Package.Description.GetItem<clsDataItemLocalInstall>(clsDataFileConsts.CELEMENT_LOCALINSTALL);
            string packagefile = Path.Combine(m_LocalCachePath, localinstall.LocalFile);

            if (!File.Exists(packagefile))
                throw new QuaneVelException("File <" + packagefile + "> not found.");

            // Located through the assembly's path, not the current directory.
            string installer = Path.Combine(Path.GetDirectoryName(typeof(clsInstaller).Assembly.Location), CINSTALLER);

            // The description path is put in quotes so that spaces keep it one argument. The
            // process is visible, not elevated, and waited for.
            clsProcessTools.Execute(installer, "/UPDATEDESCRIPTION=\"" + m_Package.Description.Filename + "\"", null, false, false, true);
        }
    }
}

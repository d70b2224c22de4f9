/*
 * Exposes a local update description through IQuaneVelUpdateInfo. The name is the description's
 * caption, and the type id and update info type come from its Component. Each property reads the
 * description again on every call, so nothing is cached.
 */
using PWUpdateManager.Classes.Data.DataFile;
using PWID.Enumerations;
using PWID.Interfaces;


namespace PWBO.UpdateManager.Classes
{
    /// <summary>
    /// One package of the update manager's list, read from a valid local description.
    /// </summary>
    public class clsUpdateInfoItem : IQuaneVelUpdateInfo
    {
        private clsDataFileUpdateLocalDescription m_Description;


        public clsUpdateInfoItem(clsDataFileUpdateLocalDescription description)
        {
            m_Description = description;
        }


        public clsDataFileUpdateLocalDescription Description
        {
            get { return m_Description; }
        }

        public string Name
        {
            get { return m_Description.Caption; }
        }

        public string TypeId
        {
            get { return m_Description.Component.Id; }
        }

        public QuaneVelEnumUpdateInfoType UpdateInfoType
        {
            get { return m_Description.Component.UpdateInfoType; }
        }
    }
}

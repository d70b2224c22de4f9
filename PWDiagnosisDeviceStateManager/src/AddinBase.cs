using System;
using System.Collections.Generic;
using PWBaseAddin.BaseClasses;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;

namespace PWDiagnosisDeviceStateManager
{
    /// <summary>
    /// Add-in class of the device state manager: offers the window (GUI.MainForm) in the View menu for
    /// the whole project and in the device menu for a node, and keeps its own persistent data item in
    /// the project for the selection of the whole-project view.
    /// </summary>
    public class AddinBase : clsPWBaseAddin
    {
        private const string CID = "{90466FF6-06FC-4594-A9F2-7031560E49A3}";
        private const string CDEFNAME = "Device State Manager";
        private const string CUILOADVIAVIEWMENU = "###PWDIAGNOSTICSCANPLUGINLOADVIAVIEMENU###";
        private const string CUILOADFORNODE = "###PWDIAGNOSTICSCANPLUGINLOAD###";

        private clsLanguage m_MainLanguage;
        private IQuaneVelPersistentDataItem m_PersistentDataItem;
        private string m_DeviceStateManagerWndId = String.Empty;
        private string m_Name = CDEFNAME;

        public AddinBase()
            : base(CID, QuaneVelEnumAddinTyp.CLIENT)
        {
            SetQuaneVelInformation(CDEFNAME, "QuaneVel " + CDEFNAME, null, "", null);
        }

        public IQuaneVelKernel PWBO
        {
            get { return UIKernel == null ? null : UIKernel.QuaneVelKernel; }
        }

        public clsLanguage MainLanguage
        {
            get { return m_MainLanguage; }
        }

        /// <summary>The node the window was opened for from the device menu; null for the whole project.</summary>
        public IQuaneVelProjectNode RootNode { get; set; }

        public IQuaneVelPersistentDataItem PersistentDataItem
        {
            get { return m_PersistentDataItem; }
        }

        /// <summary>Id of the open window, empty when none is open; the menu entries are disabled while one is open.</summary>
        public string DeviceStateManagerWndId
        {
            get { return m_DeviceStateManagerWndId; }
            set
            {
                m_DeviceStateManagerWndId = value ?? String.Empty;
                OnMenuChangedEvent(QuaneVelEnumMenuTyp.View, null);
            }
        }

        public string Version
        {
            get { return ((IQuaneVelDescriptor)this).Version; }
        }

        public string Name
        {
            get { return m_Name; }
        }

        protected override bool InitializeObject()
        {
            m_MainLanguage = new clsLanguage(UIKernel.SystemInformation, "PWDEVICESTATEMANAGERLNG", "PWHLPENG.CHM", "ENG", "English", 1033);
            PWBO.Database.BeginAddPersistentObject(this, delegate (IAsyncResult ar)
            {
                try { m_PersistentDataItem = PWBO.Database.EndAddPersistentObject(ar); }
                catch (Exception ex) { PWDebug.ShowException(ex); }
            }, null);
            return true;
        }

        protected override bool UnloadObject()
        {
            if (PWBO != null)
                PWBO.Database.BeginRemovePersistentObject(this, null, null);
            m_PersistentDataItem = null;
            m_MainLanguage = null;
            return true;
        }

        protected override void OnLanguage()
        {
            m_MainLanguage.SetLanguageLcid(Language, true);
            m_Name = m_MainLanguage.GetString("AddinBase", "Name", CDEFNAME);
        }

        protected override void SetMenu(List<QuaneVelMenuItem> menu, QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode node)
        {
            bool enabled = m_DeviceStateManagerWndId.Length == 0;
            if (typ == QuaneVelEnumMenuTyp.View)
            {
                menu.Add(new QuaneVelMenuItem(true, m_Name, !enabled, enabled, null, null, QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_Diagnosis, CUILOADVIAVIEWMENU));
            }
            else if (typ == QuaneVelEnumMenuTyp.Device && node != null && enabled)
            {
                // The node is kept for the window opened from this entry.
                RootNode = node;
                menu.Add(new QuaneVelMenuItem(true, m_Name, false, true, null, null, QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_Diagnosis, CUILOADFORNODE));
            }
        }

        protected override QuaneVelUserInterfaceInformation GetUserInterfaceControlName(QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            if (typ == QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_Diagnosis)
                return new QuaneVelUserInterfaceInformation(typeof(GUI.MainForm).FullName);
            if (typ == QuaneVelEnumUserinterfaceType.About)
                return new QuaneVelUserInterfaceInformation(typeof(GUI.ctrlAbout).FullName);
            return base.GetUserInterfaceControlName(typ, typinfo);
        }
    }

    /// <summary>User roles the window compares the kernel's user role with.</summary>
    public static class RoleType
    {
        public const QuaneVelEnumUserRole OperatorType = QuaneVelEnumUserRole.Operator;
        public const QuaneVelEnumUserRole MaintenanceType = QuaneVelEnumUserRole.Maintenance;
        public const QuaneVelEnumUserRole ParametrizationType = QuaneVelEnumUserRole.Engineer;
        public const QuaneVelEnumUserRole FactoryType = QuaneVelEnumUserRole.Administrator;
        public const QuaneVelEnumUserRole DesignerType = QuaneVelEnumUserRole.Service;
    }
}

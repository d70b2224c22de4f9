/*
 * Plugs the plant view into the host as an add-in. InitializeObject builds the language object
 * from the host kernel, and OnLanguage reads the display strings from it. SetMenu then offers one
 * View menu item whose type info carries a load or unload marker. GetUserInterfaceControlName maps
 * the load marker to the plant view control, and OnStartApplication turns the unload marker into
 * closing the open window. The shared m_PlantviewWndId, set through PlantViewWndId, decides which
 * marker the menu carries and which window UnloadObject closes.
 */
using System;
using System.Collections.Generic;

using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;


namespace PWPLANT
{
    public class clsAddin : PWBaseAddin.BaseClasses.clsPWBaseAddin
    {
        /// <summary>
        /// Type-info markers carried by the View menu item; they are compared by exact string in
        /// GetUserInterfaceControlName and OnStartApplication.
        /// </summary>
        private const string CUIPLANTVIEWLOAD = "####PLANTVIEWLOAD####";
        private const string CUIPLANTVIEWUNLOAD = "####PLANTVIEWUNLOAD####";

        private string m_NameStr = "";
        private string m_MenuPlantviewStr = "";

        /// <summary>
        /// Id of the open plant view window, or empty when none is open; only the PlantViewWndId
        /// setter and the unload paths change it.
        /// </summary>
        private string m_PlantviewWndId = "";
        /// <summary>
        /// Requested and expected window ids that ReactivatePlantView compares; both are cleared
        /// once they match, so a repeated call with the same id does nothing.
        /// </summary>
        private string m_ShowPlantNodeWndId = "";
        private string m_OnShowPlantNodeWndId = "";

        private IQuaneVelSystemInformation m_QuaneVel;
        private clsLanguage m_MainLanguage;
        private IQuaneVelKernel m_PWBO;


        #region Properties

        internal IQuaneVelKernel PWBO
        {
            get { return m_PWBO; }
        }


        internal clsLanguage MainLanguage
        {
            get { return m_MainLanguage; }
        }


        /// <summary>
        /// Setter only; after storing the id it raises a View menu change so that SetMenu's item is
        /// rebuilt from the new value, and assigning "" switches the item back to the load marker.
        /// </summary>
        internal string PlantViewWndId
        {
            set
            {
                try
                {
                    PWDebug.TraceIn();

                    m_PlantviewWndId = value;

                    this.OnMenuChangedEvent(QuaneVelEnumMenuTyp.View, null);

                    PWDebug.TraceOut(null);
                }
                catch (Exception e)
                {
                    PWUtil5.PWDebug.ShowException(e);
                }
            }
        }

        #endregion Properties


        #region Constructors

        /// <summary>
        /// Registers the add-in under its class id from Consts with the Pro add-in type.
        /// </summary>
        public clsAddin() : base(Consts.CCLASSID_ADDIN, QuaneVelEnumAddinTyp.Pro)
        {
        }

        #endregion Constructors


        #region Methods

        /// <summary>
        /// Reopens a window only when the id is non-empty and equals m_OnShowPlantNodeWndId; any
        /// other id is just stored in m_ShowPlantNodeWndId.
        /// </summary>
        internal void ReactivatePlantView(string showWindowId)
        {
            try
            {
                PWDebug.TraceIn();

                m_ShowPlantNodeWndId = showWindowId;

                if (m_ShowPlantNodeWndId.Length > 0 && m_ShowPlantNodeWndId == m_OnShowPlantNodeWndId)
                {
                    IQuaneVelWindow w = this.UIKernel.GetWindow(m_ShowPlantNodeWndId);
                    m_ShowPlantNodeWndId = "";
                    m_OnShowPlantNodeWndId = "";
                    if (w != null)
                    {
                        // Shows the window again from its own source, UI type and type info, so
                        // the same control comes back.
                        this.UIKernel.BeginShowWindow(clsGuid.GetGuid(false), w.Source, w.UiTyp, w.UiTypInfo, null, null);
                    }
                }

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }
        }


        protected override void SetMenu(List<PWID.Classes.QuaneVelMenuItem> menu, QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode node)
        {
            try
            {
                PWDebug.TraceIn();

                switch (typ)
                {
                    case QuaneVelEnumMenuTyp.View:
                        // The first flag is true only while no plant view is open and the third
                        // only while one is; the type info is the unload marker when a window id
                        // is stored and the load marker otherwise, so the same entry routes either
                        // to opening or to closing the view.
                        menu.Add(new PWID.Classes.QuaneVelMenuItem(m_PlantviewWndId == "", m_MenuPlantviewStr, m_PlantviewWndId != "", true, null,
                            null, QuaneVelEnumUserinterfaceType.UserControl, (m_PlantviewWndId != "" ? CUIPLANTVIEWUNLOAD : CUIPLANTVIEWLOAD)));
                        break;
                }

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }
        }


        /// <summary>
        /// Returns null for every other combination, including the unload marker and a thrown
        /// exception; only the load marker and the About type produce a control name.
        /// </summary>
        protected override PWID.Classes.QuaneVelUserInterfaceInformation GetUserInterfaceControlName(QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            PWID.Classes.QuaneVelUserInterfaceInformation ui = null;

            try
            {
                PWDebug.TraceIn();

                switch (typ)
                {
                    case QuaneVelEnumUserinterfaceType.UserControl:
                        switch (typinfo)
                        {
                            case CUIPLANTVIEWLOAD:
                                ui = new PWID.Classes.QuaneVelUserInterfaceInformation("ctrlPlantview");
                                break;
                        }
                        break;

                    case QuaneVelEnumUserinterfaceType.About:
                        ui = new PWID.Classes.QuaneVelUserInterfaceInformation("ctrlAbout");
                        break;

                    default:
                        break;
                }

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }

            return ui;
        }


        /// <summary>
        /// The kernel and system information must be read from UIKernel before clsLanguage is built
        /// from them, and m_MainLanguage is set before base.InitializeObject because OnLanguage
        /// dereferences it; the method returns false if any step throws.
        /// </summary>
        protected override bool InitializeObject()
        {
            bool b = false;

            try
            {
                PWDebug.TraceIn();

                m_PWBO = this.UIKernel.QuaneVelKernel;
                m_QuaneVel = this.UIKernel.SystemInformation;

                m_MainLanguage = new clsLanguage(m_QuaneVel, "PWPLANTLNG", "PWPLANTENG.CHM", "", "", 0);

                b = base.InitializeObject();

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }

            return b;
        }


        /// <summary>
        /// Base handling runs first, then the language object is switched to the current LCID
        /// before any string is read; missing entries fall back to the defaults given, for example
        /// "&amp;Plant view" for the menu text.
        /// </summary>
        protected override void OnLanguage()
        {
            base.OnLanguage();
     
            try
            {
                PWDebug.TraceIn();

                string s = "";

                s = "clsAddin";
                m_MainLanguage.SetLanguageLcid(this.Language, false);
                m_NameStr = m_MainLanguage.GetString(s, s, "Plant view");
                m_MenuPlantviewStr = m_MainLanguage.GetString(s, "MenuViewPlantView", "&Plant view");

                // Publishes the localised name to the host; clsAddin's Name is what ctrlAbout
                // shows as its title.
                this.SetQuaneVelInformation(m_NameStr, "", null, "", null);

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }
        }


        protected override bool UnloadObject()
        {
            // The base unload runs first; its result is replaced by true only when the cleanup
            // below completes, and is kept if an exception is thrown.
            bool b = base.UnloadObject();

            try
            {
                PWDebug.TraceIn();

                if (m_PWBO != null)
                {
                    if (m_PlantviewWndId != "")
                    {
                        IQuaneVelUIKernel uki = m_PWBO.UserInterface;
                        if (uki != null)
                        {
                            IQuaneVelWindow w = uki.GetWindow(m_PlantviewWndId);
                            // Clears the id before unloading, so the stored state says no window
                            // is open even if the unload fails.
                            m_PlantviewWndId = "";
                            if (w != null)
                            {
                                IAsyncResult ar = w.BeginUnload(clsGuid.GetGuid(false), null, null);
                                if (ar != null)
                                {
                                    try
                                    {
                                        // Waits for the unload to finish; any exception from
                                        // EndUnload is swallowed so that the references below are
                                        // still released.
                                        w.EndUnload(ar);
                                    }
                                    catch
                                    {
                                    }
                                }
                            }
                        }
                    }
                }

                m_QuaneVel = null;
                m_MainLanguage = null;
                m_PWBO = null;

                b = true;
                
                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }

            return b;
        }


        /// <summary>
        /// Always returns an empty string; only the unload marker has an effect, and it starts the
        /// window unload without waiting for it or clearing m_PlantviewWndId.
        /// </summary>
        protected override string OnStartApplication(QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            string s = "";

            try
            {
                PWDebug.TraceIn();

                switch (typ)
                {
                    case QuaneVelEnumUserinterfaceType.UserControl:
                        switch (typinfo)
                        {
                            case CUIPLANTVIEWUNLOAD:
                                if (m_PlantviewWndId != "")
                                {
                                    IQuaneVelWindow w = this.UIKernel.GetWindow(m_PlantviewWndId);
                                    if (w != null)
                                    {
                                        w.BeginUnload(clsGuid.GetGuid(false), null, null);
                                    }
                                }
                                break;
                        }
                        break;
                }

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }

            return s;
        }

        #endregion Methods

    } // end class clsAddin

} // end namespace PWPLANT

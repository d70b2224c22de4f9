/*
 * Host add-in that shows the ctrlPWDCWpf control and also supplies settings and texts to the
 * topology scan. The constructor registers the add-in ID and title with the base. InitializeObject
 * then creates the language object and subscribes to the host's initialise-finished event. That
 * handler reads the command line once and sets ExclusiveAddin and SandboxMode. In sandbox mode it
 * sends a program-parameter XML document to the host, then asks for the Custom window, which
 * GetUserInterfaceControlName maps to ctrlPWDCWpf. OnLanguage keeps the language object on the
 * host's LCID, and both GetText and the topology GetString look texts up in section Strings with a
 * built-in fallback.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Security;
using System.Security.Cryptography;

using PWBaseAddin;
using PWBaseAddin.BaseClasses;

using PWDC.Classes.CommandLine;
using PWDC.Classes.Extensions;

using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Classes;

using PWUtil5;
using PWUtil.Language;
using PWUtil.Language.Classes;

using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Interfaces;

namespace PWDC
{
    /// <summary>
    /// Add-in for the host frame application that also supplies texts to the topology scan through
    /// IAddinTopologyExtension.
    /// </summary>
    public class clsPWAddin : clsPWBaseAddin, IAddinTopologyExtension
    {
        #region private variables
        /// <summary>
        /// True only when EXCLUSIVEADDIN, an ADDIN value equal to this add-in's ID and SANDBOX are
        /// all on the command line; read through SandboxMode.
        /// </summary>
        private bool m_SandboxMode = false;
        /// <summary>
        /// Set by EXCLUSIVEADDIN alone, whatever ADDIN says, and no code here sets it back to
        /// false.
        /// </summary>
        private bool m_ExclusiveAddin = false;

        /// <summary>
        /// No other code here assigns this field, so the title given to the base and the value
        /// returned by Title stay the same.
        /// </summary>
        private string m_Title = "QuaneVel DC";
        
        /// <summary>
        /// Created in InitializeObject, so it is null before that runs; GetText checks for this,
        /// but GetString and OnLanguage do not.
        /// </summary>
        private Language m_Language;
        #endregion


        #region constructor
        /// <summary>
        /// The base class receives the same GUID string as Consts.CADDIN_ID, which the command-line
        /// check compares against the ADDIN value, so the two must change together.
        /// </summary>
        public clsPWAddin() 
            : base("{5F25B385-9066-4CEA-869C-7ED38A22EF80}")
        {
            // m_Title is initialized before the constructor body runs, so the base receives the
            // same text that Title returns.
            base.SetQuaneVelInformation(m_Title, 
                                        "QuaneVel DC Addin",
                                        null,
                                        "MelviTia e.V.",
                                        null);
        }

        //------------------------------------------------------------------
        private System.Reflection.Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            System.Reflection.Assembly retval = null;

            if (args.Name.StartsWith("AirspaceFixer"))
            {
                string path = System.Reflection.Assembly.GetAssembly(typeof(clsPWAddin)).Location;

                retval = System.Reflection.Assembly.LoadFrom(args.Name);
            }
            return retval;
        }
        #endregion

        #region IQuaneVelAddinProperties
        protected override bool InitializeObject()
        {
            // The base result is returned as it is; the event subscription and the language object
            // are set up whether or not the base succeeded.
            bool retval = base.InitializeObject();

            // The handler removes itself on its first call, so the command-line check and any
            // sandbox window happen once per subscription.
            this.UIKernel.InitialiseFinishedEvent += new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(UIKernel_InitialiseFinishedEvent);

            // The language object is built from the host's system path with the name PWDCLNG and
            // German settings, 1031 being the Windows LCID for German; OnLanguage later switches
            // it to the host's LCID.
            m_Language = new Language(base.UIKernel.SystemInformation.Path, "PWDCLNG", "GER", "Deutsch", 1031);
            
            return retval;
        }

        //------------------------------------------------------------------
        void UIKernel_InitialiseFinishedEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
        {
            // Removing through a new delegate instance works because delegate equality compares
            // target and method.
            this.UIKernel.InitialiseFinishedEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(UIKernel_InitialiseFinishedEvent);


            PWDC.Classes.CommandLine.clsCmdLine clcCmdLine = new clsCmdLine();

            // Entries are tested only for presence through a null result; the value of
            // EXCLUSIVEADDIN is never read.
            if (clcCmdLine.GetCmdLineEntry("EXCLUSIVEADDIN") != null)
            {
                PWDC.Classes.CommandLine.clsCmdLineEntry clsAddin = clcCmdLine.GetCmdLineEntry("ADDIN");

                m_ExclusiveAddin = true;
                // Sandbox mode needs both EXCLUSIVEADDIN and an ADDIN entry equal to this add-in's
                // ID. With EXCLUSIVEADDIN alone, ExclusiveAddin is set but nothing else changes.
                if ((clsAddin != null) && (clsAddin.Value == Consts.CADDIN_ID))
                {
                    // SANDBOX only has to be present; its value is never read.
                    m_SandboxMode = ((clcCmdLine.GetCmdLineEntry("SANDBOX") != null));
                    // check sandbox mode
                    if (m_SandboxMode)
                    {
                        // The parameter text is built up by string concatenation and handed to the
                        // host as one complete XML document.
                        string strParameter = "";

                        // Within this method, the configuration object is used only to read its
                        // Language property for the parameter document.
                        Classes.clsConfiguration clsConfiguration = new Classes.clsConfiguration(this);

                        // Host parameter document that hides the status bar, menu bar and three
                        // toolbars, opens parameter windows maximized and sets the language read
                        // by clsConfiguration.
                        strParameter += @"<?xml version=""1.0""?>" + Environment.NewLine;
                        // The toolbar names below are the enum member names produced by ToString,
                        // so renaming those members changes the XML the host receives.
                        strParameter += @"<QuaneVel xmlns=""x-schema:QuaneVelProgramParameterSchema.xml"">" + Environment.NewLine;
                        strParameter += @"<Parameters>" + Environment.NewLine;
                        strParameter += @"<ShowStatusBar showStatusBar=""0""/>" + Environment.NewLine;
                        strParameter += @"<ShowMenuBar showMenuBar=""0""/>" + Environment.NewLine;
                        strParameter += @"<OpenParameterWindowsMaximized openParameterWindowsMaximized=""1""/>" + Environment.NewLine;
                        strParameter += @"<ShowToolbar name=""" + PWID.Enumerations.QuaneVelEnumMenuTyp.Sub_DataExchange.ToString() + @""" showToolbar=""0""/>" + Environment.NewLine;
                        strParameter += @"<ShowToolbar name=""" + PWID.Enumerations.QuaneVelEnumMenuTyp.Sub_DTM_Config_Business_Logic.ToString() + @""" showToolbar=""0""/>" + Environment.NewLine;
                        strParameter += @"<ShowToolbar name=""" + PWID.Enumerations.QuaneVelEnumMenuTyp.Sub_DTM_Config_Communication.ToString() + @""" showToolbar=""0""/>" + Environment.NewLine;
                        // clsConfiguration.Language is inserted without escaping, so a quote or
                        // angle bracket in it would break this XML.
                        strParameter += @"<Language language=""" + clsConfiguration.Language + @"""/>" + Environment.NewLine;
                        strParameter += @"</Parameters>" + Environment.NewLine;
                        strParameter += @"</QuaneVel>" + Environment.NewLine;

                        // Parameters are applied before the window is shown so the window opens in
                        // the stripped-down frame. EndSetParameter is called only when the host
                        // returns a result.
                        IAsyncResult asyncResult = this.UIKernel.ProgramParameter.BeginSetParameter(Guid.Empty.ToString(), strParameter, null, null);
                        if (asyncResult != null)
                            this.UIKernel.ProgramParameter.EndSetParameter(asyncResult);

                        // Asks for the Custom interface type with an empty typinfo, so
                        // GetUserInterfaceControlName gives a Normal rather than always-on-top
                        // window.
                        asyncResult = this.UIKernel.BeginShowWindow(Guid.Empty.ToString(), this, PWID.Enumerations.QuaneVelEnumUserinterfaceType.Custom, "", null, null);
                        if (asyncResult != null)
                            this.UIKernel.EndShowWindow(asyncResult);
                    }
                }
            }
        }

        //------------------------------------------------------------------
        protected override QuaneVelUserInterfaceInformation GetUserInterfaceControlName(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            QuaneVelUserInterfaceInformation retval = null;
            // Only the Custom type is handled here; every other type, and its typinfo, is passed
            // on to the base implementation.
            switch (typ)
            {
                case QuaneVelEnumUserinterfaceType.Custom:
                    {
                        // Any non-empty typinfo makes the window always on top; only an empty
                        // string gives Normal.
                        retval = new QuaneVelUserInterfaceInformation("PWDC.ctrlPWDCWpf", (typinfo != "") ? QuaneVelEnumWindowDisplayTyp.AlwaysShowOnTop : QuaneVelEnumWindowDisplayTyp.Normal);
                        break;
                    }
                default:
                    retval = base.GetUserInterfaceControlName(typ, typinfo);
                    break;
            }
            return retval;
        }

        //------------------------------------------------------------------
        protected override void OnLanguage()
        {
            // The host's LCID in base.Language is passed on to the language object, so after this
            // call GetText and the topology strings follow the host language.
            base.OnLanguage();

            m_Language.SetLanguageLCID(base.Language);
        }
        #endregion

        #region IAddinTopologyExtension Members
        /// <summary>
        /// The English literals are only fallbacks; the language file section "Strings", keyed by
        /// the enum name, takes precedence. An unlisted id falls back to its own enum name.
        /// </summary>
        string IAddinTopologyExtension.GetString(enumLanguageId langid)
        {
            // Every branch of the switch assigns a value, so this empty string is never the
            // fallback that gets used.
            string retval = "";

            switch (langid)
            {
                case enumLanguageId.IssuePrefix:
                    retval = "Issue:";
                    break;
                case enumLanguageId.MenuScanChannel:
                    retval = "Start scan for this channel";
                    break;
                case enumLanguageId.MenuScanDevice:
                    retval = "Start scan for this device";
                    break;
                case enumLanguageId.MenuMarkAsNotScanned:
                    retval = "Mark as not scanned";
                    break;
                case enumLanguageId.MenuDTMFunctions:
                    retval = "DTM functions";
                    break;
                case enumLanguageId.MenuUploadDevice:
                    retval = "Load from device";
                    break;
                case enumLanguageId.MenuExchangeDevice:
                    retval = "Exchange device";
                    break;
                case enumLanguageId.MenuDownloadDevice:
                    retval = "Store to device";
                    break;
                case enumLanguageId.UnkownDevice:
                    retval = "Unknown Device";
                    break;
                case enumLanguageId.IssueTypeScanNotSupported:
                    retval = "Channel does not support Scan";
                    break;
                case enumLanguageId.IssueTypeDTMConfiguration:
                    retval = "Configure DTM";
                    break;
                case enumLanguageId.IssueTypeList:
                    retval = "Issue List";
                    break;
                case enumLanguageId.IssueTypeDeviceMatch:
                    retval = "Matching issue";
                    break;
                case enumLanguageId.IssueTypeSetAddress:
                    retval = "Set dtm address";
                    break;
                case enumLanguageId.IssueTypeMessageBox:
                    retval = "User dialog";
                    break;
                case enumLanguageId.IssueTypeReasonSetAddress:
                    retval = "Automatic setting of dtm address was not possible";
                    break;
                case enumLanguageId.IssueTypeReasonMessageBox:
                    retval = "Message provided by DTM during scan process.";
                    break;
                case enumLanguageId.ScanConnect:
                    retval = "Connect device";
                    break;
                case enumLanguageId.ScanScan:
                    retval = "Scan requested";
                    break;
                case enumLanguageId.ScanHardwareIdent:
                    retval = "Hardware identification started";
                    break;
                case enumLanguageId.ScanAddDevices:
                    retval = "Adding of found devices started";
                    break;
                case enumLanguageId.ScanDone:
                    retval = "Done.";
                    break;
                case enumLanguageId.ScanConnectError:
                    retval = "Online error";
                    break;
                case enumLanguageId.ScanStartNotSupportedDeviceType:
                    retval = "Not supported communication dtm. Scan request not startet.";
                    break;
                case enumLanguageId.ScanStartFailed:
                    retval = "Scan request not accepted.";
                    break;
                case enumLanguageId.ScanNoTransformationAvailable:
                    retval = "No xml transformation available.";
                    break;
                case enumLanguageId.ScanTransformationError:
                    retval = "Scan transformation error.";
                    break;
                case enumLanguageId.ScanResponseInvalid:
                    retval = "Invalid or empty scan response.";
                    break;
                case enumLanguageId.ScanDeviceTransformationError:
                    retval = "Device transformation error.";
                    break;
                case enumLanguageId.ScanAddDeviceError:
                    retval = "Error adding valid device to project.";
                    break;
                case enumLanguageId.ScanHardwareIdentError:
                    retval = "Error occured during hardware ident.";
                    break;
                case enumLanguageId.ScanHardwareIdentDeviceAddressError:
                    // "%s" is returned unchanged; this method does no substitution of fill values.
                    retval = "Error setting device address %s.";
                    break;
                default:
                    // For example, an id named Foo with no case here uses "Foo" both as the lookup
                    // key and as the fallback text.
                    retval = langid.ToString();
                    break;
            }
            // For example, ScanDone is looked up in section Strings under the key ScanDone, with
            // "Done." returned when the file has no entry.
            return m_Language.GetString("Strings", langid.ToString(), retval);
        }
        //------------------------------------------------------------------
        clsDeviceAssignmentList IAddinTopologyExtension.DeviceAssignmentList
        {
            // This member and those that follow give the topology scan fixed answers: no device
            // assignment list, a plugged master, the generic DTM shown and used, and hardware
            // identification on. Showing all devices, adding 100 percent matches, disconnecting
            // after a scan and making a safe copy are all off.
            get { return null; }
        }
        //------------------------------------------------------------------
        enumMasterConfiguration IAddinTopologyExtension.MasterConfiguration
        {
            get { return enumMasterConfiguration.Plugged; }
        }
        //------------------------------------------------------------------
        enumUseGenericDtm IAddinTopologyExtension.UseGenericDTM
        {
            get { return enumUseGenericDtm.ShowAndUse; }
        }
        //------------------------------------------------------------------
        bool IAddinTopologyExtension.ShowAllDevices
        {
            get { return false; }
        }
        //------------------------------------------------------------------
        bool IAddinTopologyExtension.Add100PercentMatch
        {
            get { return false; }
        }
        //------------------------------------------------------------------
        bool IAddinTopologyExtension.DoHardwareIdent
        {
            get { return true; }
        }
        //------------------------------------------------------------------
        bool IAddinTopologyExtension.AutoDisconnectAfterScan
        {
            get { return false; }
        }
        //------------------------------------------------------------------
        bool IAddinTopologyExtension.DoSafeCopy
        {
            get { return false; }
        }

        #endregion

        #region public methods
        //------------------------------------------------------------------
        public string GetText(string name, string defaultvalue, params string[] filllist)
        {
            // Before InitializeObject runs, the default text is used unchanged, apart from filling
            // in filllist.
            string FillString = (m_Language == null) ? defaultvalue : m_Language.GetString("Strings", name, defaultvalue);

            // Fill values are applied after the lookup, so a translated text receives the same
            // fill list as its default.
            return PWUtil.Language.Classes.Language.FillString(FillString, filllist);
        }
        //------------------------------------------------------------------
        public string GetText(enumTextItem item, params string[] filllist)
        {
            // The key is "TextItem_" plus the enum name, and the default is the item's
            // description. For example, an item named Foo is looked up as "TextItem_Foo".
            return GetText("TextItem_" + item.ToString(), item.GetDescription(), filllist);
        }
        #endregion

        #region properties
        /// <summary>
        /// Returns the same text that the constructor registered with the base.
        /// </summary>
        public string Title
        {
            get { return m_Title; }
        }

        /// <summary>
        /// False until the initialise-finished handler has run and seen EXCLUSIVEADDIN on the
        /// command line.
        /// </summary>
        public bool ExclusiveAddin
        {
            get { return m_ExclusiveAddin; }
        }

        /// <summary>
        /// Gives code in this assembly the shared language object; it is null until
        /// InitializeObject has run.
        /// </summary>
        internal Language MainLanguage
        {
            get { return (m_Language); }
        }

        /// <summary>
        /// Sandbox mode is set only inside the EXCLUSIVEADDIN branch, so whenever this is true,
        /// ExclusiveAddin is true as well.
        /// </summary>
        public bool SandboxMode
        {
            get { return (m_SandboxMode); }
        }
        #endregion
    }
}

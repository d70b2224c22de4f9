/*
 * Add-in object that the host loads to offer an advanced topology scan. It adds a project-tree
 * menu entry, maps user-interface types to control names, and builds clsScanEngine instances from
 * the typinfo string that the menu entry carries. Most members rely on InitializeObject having
 * run, since it creates the language object, reads the per-user and per-machine settings from the
 * registry, sets the role flags, builds the device assignment list and subscribes to catalogue
 * scans; UnloadObject undoes the subscription and releases the language object. Both GetString
 * methods share one cache of resolved strings, which OnLanguage clears on each language change.
 * The interface properties pass the settings to the scan code, and the two writable ones store
 * changes back in the registry.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using System.Windows.Forms;

using Microsoft.Win32;


using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Interfaces;

using PWID;
using PWID.Classes;
using PWID.EventArgs;
using PWID.Interfaces;
using PWID.Enumerations;

using PWTopologyScan.Classes;

using PWUtil5;


namespace PWTopologyScan
{
  public class clsPWAddin : clsPWBaseAddin, PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension
  {

    //  constants:
      const string CSYSTEMTAG = "SYSTEMTAG";
      /// <summary>
      /// Special typinfo value. When CreateScanEngine receives it, it builds an invisible engine
      /// with no start node and skips tag parsing.
      /// </summary>
      const string CAUTMATIC = "19FC389E-F286-4756-BF62-D7D4AD3DF9EA";

      //  member variables:
      private PWID.Interfaces.IQuaneVelSystemInformation m_QuaneVel = null;
      private PWUtil5.clsLanguage m_MainLanguage = null;

      /// <summary>
      /// Caption of the project-tree menu entry; the English text stays in use until OnLanguage
      /// finds a translation.
      /// </summary>
      private string m_AdvancedScanStr = "Advanced Scan";

      /// <summary>
      /// Cache of resolved strings keyed by enumLanguageId. Both GetString methods fill it lazily,
      /// and OnLanguage replaces it with an empty table so that a language switch is picked up.
      /// </summary>
      private Hashtable m_LanguageStrings = null;

      /// <summary>
      /// Defaults that hold until InitializeObject reads the stored per-user choice; the property
      /// setters further down write changes back.
      /// </summary>
      private PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm m_UseGenericDTM = 
                                                PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm.Show;

      private PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration m_MasterConfiguration =
                                                PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration.Plugged;

    /// <summary>
    /// Per-machine YES/NO switch, read in InitializeObject and exposed only through the interface.
    /// </summary>
    private bool m_DoSafeCopy = true;
      /// <summary>
      /// Built in InitializeObject and replaced by a new instance after each catalogue scan event;
      /// disposed in Dispose.
      /// </summary>
      private PWBaseAddin.TopologyScan.Classes.clsDeviceAssignmentList m_DeviceAssignmentList = null;

    /// <summary>
    /// Role thresholds set in InitializeObject: index 0 means Observer or higher, 1 Operator, 2
    /// Maintenance, 3 Engineer and 4 Administrator. In this class only index 2 is read, to enable
    /// the menu entry.
    /// </summary>
    private bool[] m_UserFlags = new bool[5];

    /// <summary>
    /// Per-machine options whose defaults are overwritten in InitializeObject; they are protected,
    /// so derived classes can read them.
    /// </summary>
    protected bool m_ShowAllDevices = false;
    protected bool m_Add100PercentMatch = true;
    protected bool m_DoHardwareIdent = true;

      //  constructor(s):
      public clsPWAddin() : base("{626AE439-775D-46E1-AC37-260AED5E0561}")
      {
          this.SetQuaneVelDescriptor("5.0.4.12");
          this.SetQuaneVelInformation("Topology Scan Addin",
                                      "QuaneVel topology scan addin",
                                      null,
                                      "Example Automation Ltd.",
                                      null);

          // Created here so that GetString has a cache before OnLanguage first runs.
          m_LanguageStrings = new Hashtable();
      }

      //  methods:
      protected override bool Dispose(bool disposing)
      {
        // The assignment list is disposed only on an explicit dispose, but the references are
        // dropped on both paths.
        if (disposing)
        {
          if (m_DeviceAssignmentList != null)
          {
            m_DeviceAssignmentList.Dispose();
          }
        }
        m_DeviceAssignmentList = null;
        m_LanguageStrings = null;

        return base.Dispose(disposing);
      }

      /// <summary>
      /// Adds the Advanced Scan entry only to project-tree menus. With no node, the entry is added
      /// with an empty typinfo and is enabled only when the user is Maintenance or higher and the
      /// project collection is not empty. With a node, the entry is added only when the node's
      /// first child is a device, and typinfo becomes SYSTEMTAG=&lt;node id&gt; (for example
      /// SYSTEMTAG=Sys1), which CreateScanEngine parses back into the start node.
      /// </summary>
      protected override void SetMenu(List<QuaneVelMenuItem> menu, QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode node)
    {
      switch (typ)
      {
        case QuaneVelEnumMenuTyp.ProjectTree:
          bool add = true;
          string typinfo = "";
          // Starts from the role flag; the project count can only turn it off.
          bool enable = m_UserFlags[2];
          IQuaneVelProjectNode child = null;

          if (node == null)
          {
             if (enable)
             {
                enable = (this.UIKernel.QuaneVelKernel.Project.Collection.Count > 0);
             }
          }
          else
          {
            // Only the first child decides. A node whose first child is not a device, or a node
            // with no children, gets no entry.
            if (node.Children.Count > 0)
            {
              child = node.Children[0];
              add = (child.NodeTyp == QuaneVelEnumProjectNodeTyp.Device);
              if (add)
              {
                 typinfo = CSYSTEMTAG + "=" + node.Id;
              }
            }
            else
            {
              add = false;
            }
          }
          if (add)
          {
            menu.Add(new QuaneVelMenuItem(true, m_AdvancedScanStr, false, enable, null, null, QuaneVelEnumUserinterfaceType.AdvancedTopologyScan, typinfo));
          }
          break;
      }
    }

      /// <summary>
      /// Maps the scan and options interface types to control class names and display kinds; every
      /// other type goes to the base class.
      /// </summary>
      protected override QuaneVelUserInterfaceInformation GetUserInterfaceControlName(QuaneVelEnumUserinterfaceType typ, string typinfo)
      {
        QuaneVelUserInterfaceInformation rtn = null;

        switch (typ)
        {
          case QuaneVelEnumUserinterfaceType.AdvancedTopologyScan:
            rtn = new QuaneVelUserInterfaceInformation("PWTopologyScan.ctrlTopologyScan", QuaneVelEnumWindowDisplayTyp.UserWindow);
           break;
          case QuaneVelEnumUserinterfaceType.Options:
           rtn = new QuaneVelUserInterfaceInformation("PWTopologyScan.ctrlOptions", QuaneVelEnumWindowDisplayTyp.Document);
           break;
          default:
           rtn = base.GetUserInterfaceControlName(typ, typinfo);
           break;
        }
        return rtn;
      }

      /// <summary>
      /// Creates the language object, loads the settings, builds the assignment list and hooks the
      /// catalogue scan event, then reports true once every step has completed.
      /// </summary>
      protected override Boolean InitializeObject()
      {
        Boolean rtn = false;
        IQuaneVelKernel kernel = this.UIKernel.QuaneVelKernel;
        // The cast yields null when the kernel lacks IQuaneVelAction, which is checked before
        // subscribing.
        IQuaneVelAction action = kernel as IQuaneVelAction;
        string s = "";


        // Must be set first, because the language object and every registry path below depend on
        // it.
        m_QuaneVel = kernel.UserInterface.SystemInformation;
        m_MainLanguage = new clsLanguage(m_QuaneVel, "PWTOPOLOGYSCANLNG", "PWTOPOLOGYSCANENG.CHM", "", "", 0);
        //Get options
         s = ((string)clsRegistry.GetRegValue(Registry.CurrentUser, m_QuaneVel.CurrentUserRegistryPath + "\\" + Consts.CREG_SETTINGS, Consts.CCLASSID_ADDIN, Consts.CREG_USEGENERICDTM, "1")).Trim();
         // "0" maps to DoNotShow, "1" to Show and "2" to ShowAndUse; any other text, including an
         // empty one, maps to Show.
         switch (s)
         {
           case "0":
             m_UseGenericDTM = PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm.DoNotShow;
             break;
           case "1":
             m_UseGenericDTM = PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm.Show;
             break;
           case "2":
             m_UseGenericDTM = PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm.ShowAndUse;
             break;
           default:
             m_UseGenericDTM = PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm.Show;
             break;
         }

       s = ((string)clsRegistry.GetRegValue(Registry.CurrentUser, m_QuaneVel.CurrentUserRegistryPath + "\\" + Consts.CREG_SETTINGS, Consts.CCLASSID_ADDIN, Consts.CREG_MASTERCONFIGURATION, "")).Trim();
        // Only "1" and "2" select Configured and Issue; every other string, including an empty
        // one, gives Plugged.
        switch (s)
        {
          case "1":
            m_MasterConfiguration = PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration.Configured;
            break;
          case "2":
            m_MasterConfiguration = PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration.Issue;
            break;
          default:
            m_MasterConfiguration = PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration.Plugged;
            break;
        }
        
       // Per-machine flags compare the stored text, upper-cased, with YES. "yes" or "Yes" give
       // true, while "1" or "TRUE" give false.
       m_DoSafeCopy  = clsRegistry.GetRegValue(Registry.LocalMachine, m_QuaneVel.LocalMachineRegistryPath + "PWADDIN", Consts.CCLASSID_ADDIN, "DoSafeCopy", "YES").ToString().ToUpper() == "YES";

        // Built from the common settings path and the current catalogue collection;
        // Action_ScanDeviceCatalogueEvent repeats this after each catalogue scan.
        m_DeviceAssignmentList = new  clsDeviceAssignmentList(m_QuaneVel.CommonAppSettingsPath, this.UIKernel.QuaneVelKernel.Catalogue.Collection);

        // Each flag is true when the user's role compares at or above the named role; the flags
        // are computed once and not refreshed.
        m_UserFlags[0] = (kernel.UserRole >= QuaneVelEnumUserRole.Observer);
       m_UserFlags[1] =  (kernel.UserRole >= QuaneVelEnumUserRole.Operator);
       m_UserFlags[2] = (kernel.UserRole >= QuaneVelEnumUserRole.Maintenance);
       m_UserFlags[3] = (kernel.UserRole >= QuaneVelEnumUserRole.Engineer);
       m_UserFlags[4] = (kernel.UserRole >= QuaneVelEnumUserRole.Administrator);

       // The text passed last is NO for ShowAllDevices and YES for the other two, matching the
       // field defaults above.
       m_ShowAllDevices  = clsRegistry.GetRegValue(Registry.LocalMachine, m_QuaneVel.LocalMachineRegistryPath + "PWADDIN", Consts.CCLASSID_ADDIN, "ShowAllDevices", "NO").ToString().ToUpper() == "YES";
       m_Add100PercentMatch = clsRegistry.GetRegValue(Registry.LocalMachine, m_QuaneVel.LocalMachineRegistryPath + "PWADDIN", Consts.CCLASSID_ADDIN, "Add100PercentMatch", "YES").ToString().ToUpper() == "YES";
       m_DoHardwareIdent = clsRegistry.GetRegValue(Registry.LocalMachine, m_QuaneVel.LocalMachineRegistryPath + "PWADDIN", Consts.CCLASSID_ADDIN, "DoHardwareIdent", "YES").ToString().ToUpper() == "YES";


        // The kernel may not expose IQuaneVelAction. In that case the assignment list is never
        // rebuilt after a catalogue scan.
        if (action != null)
        {
          action.ScanDeviceCatalogueEvent +=  new EventHandler<QuaneVelEventActionBaseArgs>(Action_ScanDeviceCatalogueEvent);
        }

        rtn = true;  
        
      return rtn;

      }

      /// <summary>
      /// Runs on each language change. It empties the string cache so that both GetString methods
      /// look strings up again in the new language, then refreshes the menu caption. Before
      /// InitializeObject has created m_MainLanguage, only the cache is reset.
      /// </summary>
      protected override void OnLanguage()
      {
        base.OnLanguage();

        m_LanguageStrings = new Hashtable();

        if (m_MainLanguage != null)
        {
          string section = "clsAddin";

          m_MainLanguage.SetLanguageLcid(this.Language, false);
          // Keeps the English caption when the clsAddin section has no AdvancedScan entry.
          m_AdvancedScanStr = m_MainLanguage.GetString(section, "AdvancedScan", "Advanced Scan");
        }
      }

      /// <summary>
      /// Undoes InitializeObject only when the base unload succeeds; if that returns false, the
      /// subscription and the language object stay in place.
      /// </summary>
      protected override Boolean UnloadObject()
      {
        bool rtn =  base.UnloadObject();

        if (rtn)
        {
          IQuaneVelKernel kernel = this.UIKernel.QuaneVelKernel;
          IQuaneVelAction action = kernel as IQuaneVelAction;

          if (action != null)
          {
            // Removing a freshly created delegate works because delegates compare equal by target
            // and method, so the handler added in InitializeObject is the one removed.
            action.ScanDeviceCatalogueEvent -=  new EventHandler<QuaneVelEventActionBaseArgs>(Action_ScanDeviceCatalogueEvent);
          }

          m_QuaneVel = null;
          if (m_MainLanguage != null)
          {
            m_MainLanguage.Dispose();
						m_MainLanguage = null;
          }
        }
        return rtn;
      }

      //  properties:
      internal PWID.Interfaces.IQuaneVelSystemInformation QuaneVel
      {
        get
        {
          return m_QuaneVel;
        }
      }

      /// <summary>
      /// Resolves a UI string. The first call for an id takes the built-in English text, lets the
      /// Strings section of the language file override it by the enum member name, and caches the
      /// result; later calls read the cache until OnLanguage clears it. Ids without a case here
      /// start from an empty default.
      /// </summary>
      internal string GetString(enumLanguageId id)
      {
          string rtn = "";

          // Dispose sets the cache to null, so this check has to come before any cache access; a
          // disposed object returns an empty string.
          if (this.IsDisposed)
             return rtn;

          if (!m_LanguageStrings.ContainsKey(id))
          {
              switch (id)
              {
                  case enumLanguageId.IssuePrefix:
                      rtn = "Issue:";
                      break;
                  case enumLanguageId.MenuScanChannel:
                      rtn = "Start scan for this channel";
                      break;
                  case enumLanguageId.MenuScanDevice:
                      rtn = "Start scan for this device";
                      break;
                  case enumLanguageId.MenuMarkAsNotScanned:
                      rtn = "Mark as not scanned";
                      break;
                  case enumLanguageId.MenuDTMFunctions:
                      rtn = "DTM functions";
                      break;
                  case enumLanguageId.MenuUploadDevice:
                      rtn = "Load from device";
                      break;
                  case enumLanguageId.MenuExchangeDevice:
                      rtn = "Exchange device";
                      break;
                  case enumLanguageId.MenuDownloadDevice:
                      rtn = "Store to device";
                      break;
                  case enumLanguageId.UnkownDevice:
                      rtn = "Unknown Device";
                      break;
                  case enumLanguageId.IssueTypeScanNotSupported:
                      rtn = "Channel does not support Scan";
                      break;
                  case enumLanguageId.IssueTypeDTMConfiguration:
                      rtn = "Configure DTM";
                      break;
                  case enumLanguageId.IssueTypeList:
                      rtn = "Issue List";
                      break;
                  case enumLanguageId.IssueTypeDeviceMatch:
                      rtn = "Matching issue";
                      break;
                  case enumLanguageId.IssueTypeSetAddress:
                      rtn = "Set dtm address";
                      break;
                  case enumLanguageId.IssueTypeMessageBox:
                      rtn = "User dialog";
                      break;
                  case enumLanguageId.IssueTypeReasonSetAddress:
                      rtn = "Automatic setting of dtm address was not possible";
                      break;
                  case enumLanguageId.IssueTypeReasonMessageBox:
                      rtn = "Message provided by DTM during scan process.";
                      break;
                  case enumLanguageId.ScanConnect:
                      rtn = "Connect device";
                      break;
                  case enumLanguageId.ScanScan:
                      rtn = "Scan requested";
                      break;
                  case enumLanguageId.ScanHardwareIdent:
                      rtn = "Hardware identification started";
                      break;
                  case enumLanguageId.ScanAddDevices:
                      rtn = "Adding of found devices started";
                      break;
                  case enumLanguageId.ScanDone:
                      rtn = "Done.";
                      break;
                  case enumLanguageId.ScanConnectError:
                      rtn = "Online error";
                      break;
                  case enumLanguageId.ScanStartNotSupportedDeviceType:
                      rtn = "Not supported communication dtm. Scan request not startet.";
                      break;
                  case enumLanguageId.ScanStartFailed:
                      rtn = "Scan request not accepted.";
                      break;
                  case enumLanguageId.ScanNoTransformationAvailable:
                      rtn = "No xml transformation available.";
                      break;
                  case enumLanguageId.ScanTransformationError:
                      rtn = "Scan transformation error.";
                      break;
                  case enumLanguageId.ScanResponseInvalid:
                      rtn = "Invalid or empty scan response.";
                      break;
                  case enumLanguageId.ScanDeviceTransformationError:
                      rtn = "Device transformation error.";
                      break;
                  case enumLanguageId.ScanAddDeviceError:
                      rtn = "Error adding valid device to project.";
                      break;
                  case enumLanguageId.ScanHardwareIdentError:
                      rtn = "Error occured during hardware ident.";
                      break;
                  case enumLanguageId.ScanHardwareIdentDeviceAddressError:
                      // The %s placeholder is not filled here; it is returned as it stands.
                      rtn = "Error setting device address %s.";
                      break;
              }
              // Looked up by the enum member name, for example ScanDone, with the English text
              // passed as the default.
              rtn = m_MainLanguage.GetString("Strings", id.ToString(), rtn);
              // Add cannot hit an existing key, because this branch runs only when ContainsKey
              // returned false.
              m_LanguageStrings.Add(id, rtn);
          }
          else
          {
              rtn = (string)m_LanguageStrings[id];
          }

          return rtn;

      }

      /// <summary>
      /// Builds the engine for the scan window from the typinfo that SetMenu produced. The special
      /// automatic value gives an invisible engine with no node. Any other typinfo is taken apart
      /// segment by segment, split at | and then at =, and only the SYSTEMTAG key is kept, so
      /// "SYSTEMTAG=Sys1" looks up node Sys1 in the project. An empty typinfo, as from the root
      /// menu entry, or one without SYSTEMTAG leaves the node null.
      /// </summary>
      internal clsScanEngine CreateScanEngine(string typinfo, ctrlTopologyScan ctrl)
      {
        clsScanEngine rtn = null;
        string systemtag = "";
         string info = "";
         string key = "";
        IQuaneVelProjectNode node = null;
        bool visable = true;

        if (typinfo == CAUTMATIC)
        {
          visable = false;
        }
        else
        {
          // typinfo is passed by ref and shortened on each call, which is what ends the loop once
          // it is empty.
          while(typinfo != "")
          {
            info = clsStringUtil.NextString(ref typinfo, "|", ref key, true);
            if (info != "")
            {
              string val = clsStringUtil.NextString(ref info, "=", ref key, true);

              // Keys other than SYSTEMTAG are read and ignored.
              switch (val)
              {
                 case CSYSTEMTAG:
                    systemtag = info;
                    break;
              }
              
            }
          }
 
          if (systemtag != "")
          {
             node = this.UIKernel.QuaneVelKernel.Project.GetProjectNode(systemtag);
          }
        }

        // visable is false only for the automatic value; the node can be null in either branch.
        rtn = new clsScanEngine(this, node, visable);
        return rtn;
     
      }

      internal clsLanguage MainLanguage
      {
        get
        {
          return m_MainLanguage;
        }
      }

      /// <summary>
      /// Rebuilds the assignment list after a catalogue scan so that it reflects the new catalogue.
      /// Exceptions are shown through PWDebug rather than passed back to the code that raised the
      /// event. Anyone holding the previous list keeps the old instance.
      /// </summary>
      private void Action_ScanDeviceCatalogueEvent(object sender, QuaneVelEventActionBaseArgs e)
      {
          try
          {
              PWDebug.TraceIn();

              m_DeviceAssignmentList = new clsDeviceAssignmentList(m_QuaneVel.CommonAppSettingsPath, this.UIKernel.QuaneVelKernel.Catalogue.Collection);

              PWDebug.TraceOut(null);
          }
          catch (Exception Ex)
          {
              PWDebug.ShowException(Ex);
          }
      }

      #region IAddinTopologyExtension Members

      /// <summary>
      /// Interface version of GetString, with the same lookup and the same shared cache, which also
      /// knows MsgMarkNodeAsNotScanned. Because the cache is shared, whichever method resolves an
      /// id first fixes its text until OnLanguage clears the cache.
      /// </summary>
      string PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension.GetString(enumLanguageId langid)
      {

          string rtn = "";

          if (this.IsDisposed)
              return rtn;

          if (!m_LanguageStrings.ContainsKey(langid))
          {
              switch (langid)
              {
                  case enumLanguageId.MsgMarkNodeAsNotScanned:
                      rtn = "Mark node as not scanned? Already added sub devices will be removed.";
                      break;
                  case enumLanguageId.IssuePrefix:
                      rtn = "Issue:";
                      break;
                  case enumLanguageId.MenuScanChannel:
                      rtn = "Start scan for this channel";
                      break;
                  case enumLanguageId.MenuScanDevice:
                      rtn = "Start scan for this device";
                      break;
                  case enumLanguageId.MenuMarkAsNotScanned:
                      rtn = "Mark as not scanned";
                      break;
                  case enumLanguageId.MenuDTMFunctions:
                      rtn = "DTM functions";
                      break;
                  case enumLanguageId.MenuUploadDevice:
                      rtn = "Load from device";
                      break;
                  case enumLanguageId.MenuExchangeDevice:
                      rtn = "Exchange device";
                      break;
                  case enumLanguageId.MenuDownloadDevice:
                      rtn = "Store to device";
                      break;
                  case enumLanguageId.UnkownDevice:
                      rtn = "Unknown Device";
                      break;
                  case enumLanguageId.IssueTypeScanNotSupported:
                      rtn = "Channel does not support Scan";
                      break;
                  case enumLanguageId.IssueTypeDTMConfiguration:
                      rtn = "Configure DTM";
                      break;
                  case enumLanguageId.IssueTypeList:
                      rtn = "Issue List";
                      break;
                  case enumLanguageId.IssueTypeDeviceMatch:
                      rtn = "Matching issue";
                      break;
                  case enumLanguageId.IssueTypeSetAddress:
                      rtn = "Set dtm address";
                      break;
                  case enumLanguageId.IssueTypeMessageBox:
                      rtn = "User dialog";
                      break;
                  case enumLanguageId.IssueTypeReasonSetAddress:
                      rtn = "Automatic setting of dtm address was not possible";
                      break;
                  case enumLanguageId.IssueTypeReasonMessageBox:
                      rtn = "Message provided by DTM during scan process.";
                      break;
                  case enumLanguageId.ScanConnect:
                      rtn = "Connect device";
                      break;
                  case enumLanguageId.ScanScan:
                      rtn = "Scan requested";
                      break;
                  case enumLanguageId.ScanHardwareIdent:
                      rtn = "Hardware identification started";
                      break;
                  case enumLanguageId.ScanAddDevices:
                      rtn = "Adding of found devices started";
                      break;
                  case enumLanguageId.ScanDone:
                      rtn = "Done.";
                      break;
                  case enumLanguageId.ScanConnectError:
                      rtn = "Online error";
                      break;
                  case enumLanguageId.ScanStartNotSupportedDeviceType:
                      rtn = "Not supported communication dtm. Scan request not startet.";
                      break;
                  case enumLanguageId.ScanStartFailed:
                      rtn = "Scan request not accepted.";
                      break;
                  case enumLanguageId.ScanNoTransformationAvailable:
                      rtn = "No xml transformation available.";
                      break;
                  case enumLanguageId.ScanTransformationError:
                      rtn = "Scan transformation error.";
                      break;
                  case enumLanguageId.ScanResponseInvalid:
                      rtn = "Invalid or empty scan response.";
                      break;
                  case enumLanguageId.ScanDeviceTransformationError:
                      rtn = "Device transformation error.";
                      break;
                  case enumLanguageId.ScanAddDeviceError:
                      rtn = "Error adding valid device to project.";
                      break;
                  case enumLanguageId.ScanHardwareIdentError:
                      rtn = "Error occured during hardware ident.";
                      break;
                  case enumLanguageId.ScanHardwareIdentDeviceAddressError:
                      rtn = "Error setting device address %s.";
                      break;
              }
              rtn = m_MainLanguage.GetString("Strings", langid.ToString(), rtn);
              m_LanguageStrings.Add(langid, rtn);
          }
          else
          {
              rtn = (string)m_LanguageStrings[langid];
          }

          return rtn;
      }


      /// <summary>
      /// Returns the current list, which is replaced rather than updated after a catalogue scan; it
      /// is null before InitializeObject and after Dispose.
      /// </summary>
      public clsDeviceAssignmentList DeviceAssignmentList
      {
        get { return m_DeviceAssignmentList; }
      }

      #endregion


      #region IAddinTopologyExtension Members

      /// <summary>
      /// The setter stores the value and writes its integer form under the per-user Settings key
      /// that InitializeObject reads.
      /// </summary>
      public PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration MasterConfiguration
      {
        get
        {
          return m_MasterConfiguration;
        }
        set
        {
          m_MasterConfiguration = value;
          clsRegistry.SetRegValue(Registry.CurrentUser, m_QuaneVel.CurrentUserRegistryPath + "\\" + Consts.CREG_SETTINGS, Consts.CCLASSID_ADDIN, Consts.CREG_MASTERCONFIGURATION, ((int)m_MasterConfiguration).ToString());
        }
      }

      
      #endregion

      #region IAddinTopologyExtension Members


      /// <summary>
      /// Stored the same way as MasterConfiguration, under the UseGenericDTM value name.
      /// </summary>
      public PWBaseAddin.TopologyScan.Interfaces.enumUseGenericDtm UseGenericDTM
      {
        get
        {
          return m_UseGenericDTM;
        }
        set
        {
          m_UseGenericDTM = value;
          clsRegistry.SetRegValue(Registry.CurrentUser, m_QuaneVel.CurrentUserRegistryPath + "\\" + Consts.CREG_SETTINGS, Consts.CCLASSID_ADDIN, Consts.CREG_USEGENERICDTM, ((int)m_UseGenericDTM).ToString());
        }
      }


      #endregion

      #region IAddinTopologyExtension Members

      /// <summary>
      /// Read-only views of the per-machine flags; nothing in this class changes them after
      /// InitializeObject.
      /// </summary>
      bool PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension.ShowAllDevices
      {
        get { return m_ShowAllDevices; }
      }

      bool PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension.Add100PercentMatch
      {
        get { return m_Add100PercentMatch; }
      }

      bool PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension.DoHardwareIdent
      {
        get { return m_DoHardwareIdent; }
      }

      /// <summary>
      /// Fixed to true; unlike the other flags, it has no registry setting.
      /// </summary>
      bool PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension.AutoDisconnectAfterScan
      {
        get { return true; }
      }

      bool PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension.DoSafeCopy
      {
        get { return m_DoSafeCopy; }
      }
      #endregion
    }
}

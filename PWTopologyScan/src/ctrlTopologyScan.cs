/*
 * Hosts the advanced scan screen: a path bar and scan tree on the left, and on the right an action
 * area that shows one issue control at a time above a sliding error log. OnControlInitialise gets
 * a scan engine from the add-in, subscribes to its events and to the UI kernel's window and
 * message-box events, then sets up the child controls on the GUI thread. Engine and tree events
 * can arrive on other threads; they are re-queued with BeginInvoke before any control is touched.
 * They switch the start/pause buttons and swap the displayed issue through ShowIssue, which owns
 * the single m_ActiveIssueCtrl slot. m_ShowBlocked keeps the closed-issue handler from re-showing
 * a node's issue while this class itself closes a control. On unload the device-error dialog
 * parameter is restored and the splitter position is written to the registry, from where
 * OnVisibleChanged reads it back once.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using PWID.Interfaces;
using PWID.EventArgs;
using PWID.Enumerations;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWTopologyScan.Controls.Issues;
using Microsoft.Win32;

namespace PWTopologyScan
{
    public partial class ctrlTopologyScan : PWBaseAddin.BaseControls.ctrlPWBaseAddinControl
    {
        /// <summary>
        /// Created in the constructor and hosted in the sliding error panel; ShowNodeIssue refills
        /// it only for nodes that have log entries.
        /// </summary>
        private Controls.ctrlErrorLog m_ErrorLogCtrl = null;
        /// <summary>
        /// Set in OnControlInitialise and released in Dispose; the handlers and button clicks below
        /// dereference it directly, so they expect initialisation to have run.
        /// </summary>
        private clsScanEngine m_ScanEngine = null;
        /// <summary>
        /// Taken from the UI kernel; its per-user registry path is where the splitter position is
        /// kept, and while it is null the position is neither saved nor restored.
        /// </summary>
        private IQuaneVelSystemInformation m_QuaneVel = null;
        /// <summary>
        /// Set before the registry read, so the restore is tried once only, even when the stored
        /// value is empty or invalid.
        /// </summary>
        private bool m_SizeRestored = false;
        /// <summary>
        /// Written only by EnableScanButtons; while true, ctrlScanTree_OnNodeSelected leaves the
        /// displayed issue alone.
        /// </summary>
        private bool m_ScanActive = false;
        /// <summary>
        /// The issue control currently docked in panelActionArea, or null; ShowIssue and
        /// OnControlUnload close it before it is dropped.
        /// </summary>
        private ctrlIssueBase m_ActiveIssueCtrl = null;
        /// <summary>
        /// True only while this class closes the active issue control itself;
        /// ActiveIssueCtrl_OnIssueUIClosed then disposes it without showing the node's issue again.
        /// </summary>
        private bool m_ShowBlocked = false;
        /// <summary>
        /// Remembers that the showDialogOnDeviceError parameter was switched from "1" to "0" at
        /// initialisation, so OnControlUnload switches it back.
        /// </summary>
        private bool m_ShowDialogOnDeviceErrorActive = false;

        /// <summary>
        /// Created in InitializeUI; until then OnLanguage does nothing.
        /// </summary>
        private PWUtil5.clsControlLanguageHelper m_Language = null;

        #region "Construction / destruction"

        public ctrlTopologyScan()
        {
            InitializeComponent();

            SetQuaneVelDescriptor("{C7FD9D27-485C-45B6-9F3D-FB479A0EE6FE}", "");

            Caption = "Advanced Scan";

            // A minimum and maximum width of zero keep the separator label from taking any room in
            // the button bar.
            buttonBar.UseMaxLeftOffset = true;
            buttonBar.SetMinWidth(lblSep, 0);
            buttonBar.SetMaxWidth(lblSep, 0);

            // Tree selections drive which node's issue is shown, except while a scan runs.
            ctrlScanTree.OnNodeSelected += new Controls.DelegateOnNodeSelected(ctrlScanTree_OnNodeSelected);

            //
            // Error list control
            //
            m_ErrorLogCtrl = new Controls.ctrlErrorLog();
            m_ErrorLogCtrl.Dock = DockStyle.Fill;
            // The log fills the sliding bar's panel, which the designer starts hidden.
            this.slidError.Panel.Controls.Add(m_ErrorLogCtrl);
        }

        protected override void Dispose(bool disposing)
        {
            // Managed children are released only on an explicit dispose; the fields are nulled on
            // both paths.
            if (disposing)
            {
                if (m_ErrorLogCtrl != null)
                {
                    m_ErrorLogCtrl.Dispose();
                }

                if (components != null)
                {
                    components.Dispose();
                }

                // The four engine handlers are detached before the engine is disposed, so it keeps
                // no references back to this control; removing a newly created delegate works
                // because delegates compare by target and method.
                if (m_ScanEngine != null)
                {
                    m_ScanEngine.OnStartIssue -= new DelegateOnDoIssue(ScanEngine_OnStartIssue);
                    m_ScanEngine.OnScanFinished -= new DelegateOnScanFinished(ScanEngine_OnScanFinished);
                    m_ScanEngine.OnScanStarted -= new DelegateOnScanStarted(ScanEngine_OnScanStarted);
                    m_ScanEngine.OnNodeStateChangedToNotScanned -= new DelegateOnNodeAction(ScanEngine_OnNodeStateChangedToNotScanned);
                    m_ScanEngine.Dispose();
                }

                if (m_Language != null)
                {
                    m_Language.Dispose();
                }
            }

            m_Language = null;
            m_QuaneVel = null;
            m_ScanEngine = null;
            m_ErrorLogCtrl = null;
            base.Dispose(disposing);
        }

        #endregion

        #region "Public events"

        public event DelegateOnUIRequest OnUIRequest;

        #endregion

        #region "Control overrides"

        /// <summary>
        /// Returns false and does nothing when SourceObject is not a clsPWAddin; otherwise it wires
        /// everything up and returns true.
        /// </summary>
        protected override bool OnControlInitialise()
        {
            bool retVal = false;

            clsPWAddin Addin = this.SourceObject as clsPWAddin;

            if (Addin != null)
            {
                // Null when the UI kernel does not also implement the program-parameter interface,
                // in which case the device-error option is left untouched.
                IQuaneVelProgramParameter Param = Addin.UIKernel as IQuaneVelProgramParameter;
                IQuaneVelUIKernel UIKernel = Addin.UIKernel;

                m_ErrorLogCtrl.InitilizeLanguageSupport(Addin.MainLanguage);

                if (UIKernel != null)
                {
                    UIKernel.ShowWindowValidEvent += new EventHandler<PWID.EventArgs.QuaneVelEventShowWindowValidArgs>(UI_ShowWindowValidEvent);
                    // Modal and modeless window requests share one handler, so DTM device windows
                    // are intercepted either way.
                    UIKernel.ShowModalWindowValidEvent += new EventHandler<PWID.EventArgs.QuaneVelEventShowWindowValidArgs>(UI_ShowWindowValidEvent);
                    UIKernel.ShowMessageBoxValidEvent += new EventHandler<PWID.EventArgs.QuaneVelEventShowMessageBoxValidArgs>(UI_ShowMessageBoxValidEvent);

                    m_QuaneVel = UIKernel.SystemInformation;
                }

                // If the parameter XML has showDialogOnDeviceError set to "1", it is set to "0"
                // and the whole document is written back asynchronously; a value such as " 1 "
                // also matches because it is trimmed, while a missing element or attribute leaves
                // everything as is.
                if (Param != null)
                {
                    string Parameters = Param.Parameter;
                    PWUtil5.clsXml XmlDoc = new PWUtil5.clsXml();
                    XmlElement XmlOptionsDialogOnError = null;

                    XmlDoc.XmlStream = Parameters;
                    XmlOptionsDialogOnError = XmlDoc.GetFirstElement("x:QuaneVel/x:Parameters/x:ShowDialogOnDeviceError", null);
                    if ((XmlOptionsDialogOnError != null) &&
                        (XmlOptionsDialogOnError.HasAttribute("showDialogOnDeviceError") == true))
                    {
                        if (XmlOptionsDialogOnError.Attributes["showDialogOnDeviceError"].Value.Trim() == "1")
                        {
                            m_ShowDialogOnDeviceErrorActive = true;

                            XmlOptionsDialogOnError.Attributes["showDialogOnDeviceError"].Value = "0";
                            Param.BeginSetParameter(PWUtil5.clsGuid.GetGuid(), XmlDoc.DocumentElement.OuterXml, null, null);
                        }
                    }
                }

                // The engine is created and all of its handlers are attached before InitializeUI,
                // which hands it to the child controls.
                m_ScanEngine = Addin.CreateScanEngine(this.UiTypInfo, this);
                m_ScanEngine.OnStartIssue += new DelegateOnDoIssue(ScanEngine_OnStartIssue);
                m_ScanEngine.OnScanFinished += new DelegateOnScanFinished(ScanEngine_OnScanFinished);
                m_ScanEngine.OnScanStarted += new DelegateOnScanStarted(ScanEngine_OnScanStarted);
                m_ScanEngine.OnNodeStateChangedToNotScanned += new DelegateOnNodeAction(ScanEngine_OnNodeStateChangedToNotScanned);

                // InitializeUI touches child controls, so from another thread it is queued onto
                // the GUI thread and runs after this method has already returned true.
                if (UIKernel.GUIThreadInvoker.InvokeRequired == true)
                {
                    UIKernel.GUIThreadInvoker.BeginInvoke(new DelegateStartAction(InitializeUI));
                }
                else
                {
                    InitializeUI();
                }

                retVal = true;
            }

            return retVal;
        }

        /// <summary>
        /// Gives the path bar and tree the engine, creates the language helper and applies texts,
        /// then hides the whole bottom bar when the engine has no issue handling, as the scan then
        /// runs and closes on its own.
        /// </summary>
        private void InitializeUI()
        {
            clsPWAddin Addin = this.SourceObject as clsPWAddin;

            ctrlScanPath.SetScanEngine(m_ScanEngine, m_QuaneVel, Addin.MainLanguage);
            ctrlScanTree.SetScanEngine(m_ScanEngine, m_QuaneVel, Addin.MainLanguage);

            m_Language = new PWUtil5.clsControlLanguageHelper(Addin.MainLanguage, this, ToolTip);
            OnLanguage();

            if (m_ScanEngine.IssueHandling == false)
            {
                this.panelBottom.Visible = false;
            }
        }

        /// <summary>
        /// Refuses to unload (returns false) while btClose is disabled, which EnableScanButtons
        /// does for the length of a scan.
        /// </summary>
        protected override bool OnControlUnload()
        {
            bool RetVal = false;

            if (this.btClose.Enabled == true)
            {
                clsPWAddin Addin = this.SourceObject as clsPWAddin;

                if (m_ActiveIssueCtrl != null)
                {
                    // As in ShowIssue: the closed handler must not show the node's issue again
                    // (after File > Exit the project's nodes are gone).
                    m_ShowBlocked = true;
                    panelActionArea.Controls.Remove(m_ActiveIssueCtrl);

                    m_ActiveIssueCtrl.CloseIssue();
                    m_ActiveIssueCtrl = null;
                    m_ShowBlocked = false;
                }

                if (Addin != null)
                {
                    IQuaneVelUIKernel UIKernel = Addin.UIKernel;
                    IQuaneVelAction Action = Addin.UIKernel.QuaneVelKernel as IQuaneVelAction;

                    if (Action != null)
                    {
                        // Requested asynchronously with no callback; the device assignment list is
                        // saved right after without waiting for it.
                        Action.BeginKillSaveCopy(PWUtil5.clsGuid.GetGuid(), "", null, null);
                    }
                    Addin.DeviceAssignmentList.SaveList();

                    if (UIKernel != null)
                    {
                        UIKernel.ShowWindowValidEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventShowWindowValidArgs>(UI_ShowWindowValidEvent);
                        UIKernel.ShowModalWindowValidEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventShowWindowValidArgs>(UI_ShowWindowValidEvent);
                        UIKernel.ShowMessageBoxValidEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventShowMessageBoxValidArgs>(UI_ShowMessageBoxValidEvent);
                    }
                    
                    // Restores "1" only if this control switched it off and the current value is
                    // still "0"; any other value found now is left as it is.
                    if (m_ShowDialogOnDeviceErrorActive == true)
                    {
                        IQuaneVelProgramParameter Param = Addin.UIKernel as IQuaneVelProgramParameter;

                        if (Param != null)
                        {
                            string Parameters = Param.Parameter;
                            PWUtil5.clsXml XmlDoc = new PWUtil5.clsXml();
                            XmlElement XmlOptionsDialogOnError = null;

                            XmlDoc.XmlStream = Parameters;
                            XmlOptionsDialogOnError = XmlDoc.GetFirstElement("x:QuaneVel/x:Parameters/x:ShowDialogOnDeviceError", null);
                            if ((XmlOptionsDialogOnError != null) &&
                                (XmlOptionsDialogOnError.HasAttribute("showDialogOnDeviceError") == true))
                            {
                                if (XmlOptionsDialogOnError.Attributes["showDialogOnDeviceError"].Value.Trim() == "0")
                                {
                                    XmlOptionsDialogOnError.Attributes["showDialogOnDeviceError"].Value = "1";
                                    Param.BeginSetParameter(PWUtil5.clsGuid.GetGuid(), XmlDoc.DocumentElement.OuterXml, null, null);
                                }
                            }
                        }
                    }
                }

                if (m_QuaneVel != null)
                {
                    // Saved as a decimal string, for example "287" for the designer default, and
                    // parsed back in OnVisibleChanged.
                    PWUtil5.clsRegistry.SetRegValue(Registry.CurrentUser, m_QuaneVel.CurrentUserRegistryPath + "\\Settings", "{626AE439-775D-46E1-AC37-260AED5E0561}", "SplitPosition", this.splitContainer.SplitterDistance.ToString());
                }

                // Child controls are unloaded last, after the engine-related state above has been
                // saved.
                ctrlScanPath.OnControlUnload();
                ctrlScanTree.OnControlUnload();

                RetVal = true;
            }

            return RetVal;
        }

        /// <summary>
        /// When issue handling is off the scan starts by itself; it is queued with BeginInvoke so
        /// it runs after handle creation has finished, not inside it.
        /// </summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);

            if (m_ScanEngine.IssueHandling == false)
            {
                //
                // Start automated scan if issue handling is deactivated
                //
                BeginInvoke(new DelegateStartAction(StartAutomatedScan));
            }
        }

        /// <summary>
        /// Does nothing before InitializeUI has created m_Language, so base-class calls that come
        /// earlier keep the designer texts.
        /// </summary>
        protected override void OnLanguage()
        {
            if (m_Language != null)
            {
                m_Language.Update();

                ctrlScanPath.UpdateLanguage();
                ctrlScanTree.UpdateLanguage();

                m_ErrorLogCtrl.UpdateLanguage();

                Caption = m_Language.GetString(Name, "Advanced Scan");
                slidError.Text = m_Language.GetString(slidError.Name, "Error Log");
            }
        }

        /// <summary>
        /// Restores the saved splitter position the first time the control changes visibility after
        /// m_QuaneVel is set.
        /// </summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);

            if ((m_SizeRestored == false) && 
                (m_QuaneVel != null))
            {
                string txtSplitPosition = "";

                m_SizeRestored = true;

                txtSplitPosition = (string)PWUtil5.clsRegistry.GetRegValue(Registry.CurrentUser, m_QuaneVel.CurrentUserRegistryPath + "\\Settings", "{626AE439-775D-46E1-AC37-260AED5E0561}", "SplitPosition", "");

                if (txtSplitPosition != "")
                {
                    int SplitPosition = 0;

                    try
                    {
                        SplitPosition = Convert.ToInt32(txtSplitPosition, 10);
                    }
                    catch
                    {
                        SplitPosition = 0;
                    }

                    // An unparsable value such as "abc" becomes 0, and 0 or a negative value is
                    // ignored; a positive value such as 300 is applied.
                    if (SplitPosition > 0)
                    {
                        // Assigning SplitterDistance can throw when the value does not fit the
                        // current size; the exception is swallowed and the layout stays as it is.
                        // The button bar is then widened by one pixel.
                        try
                        {
                            this.splitContainer.SplitterDistance = SplitPosition;
                            this.buttonBar.Width = this.buttonBar.Width + 1;
                        }
                        catch
                        {
                        }
                    }
                }
            }
        }

        #endregion

        private delegate void DelegateStartAction();



        /// <summary>
        /// Used only when issue handling is off: shows the running-scan issue and starts from the
        /// selected node; a result of zero or less closes the host at once, the same way btClose
        /// does.
        /// </summary>
        private void StartAutomatedScan()
        {
            ShowIssue(new clsIssueScanActive(m_ScanEngine));

            if (m_ScanEngine.StartScan(ctrlScanTree.SelectedNode, false) <= 0)
            {
                if (this.ControlParent != null)
                {
                    this.ControlParent.BeginUnload(PWUtil5.clsGuid.GetGuid(), null, null);
                }
            }
        }

        /// <summary>
        /// Selects the next node in engine order whose scan state is NotScanned, searching forward
        /// from the node after the given one and then wrapping to the start. Example with five
        /// nodes, the given node at position 2 and only node 0 NotScanned: the first loop checks 3
        /// and 4, the second checks 0 and stops. It only selects the node in the tree and does not
        /// call ShowNodeIssue itself. A null or unlisted node starts at 0, and then the wrap loop
        /// rechecks only position 0.
        /// </summary>
        private bool ShowNextIssue(clsTopologyNode node)
        {
            bool RetVal = false;
            int SelectedPosition = 0;
            int Position = 0;
            bool FoundNextIssue = false;

            if (node == null)
            {
                SelectedPosition = 0;
                Position = 0;
            }
            else
            {
                SelectedPosition = m_ScanEngine.GetNodePosition(node);

                if (SelectedPosition < 0)
                {
                    SelectedPosition = 0;
                    Position = 0;
                }
                else
                {
                    Position = SelectedPosition + 1;
                }
            }

            //
            // Suche nächstes Node mit scanstate NotScanned
            //
            while (Position < m_ScanEngine.NodeListCount)
            {
                node = m_ScanEngine.GetNode(Position);

                if (node.ScanState == enumTopologyNodeScanState.NotScanned)
                {
                    FoundNextIssue = true;
                    break;
                }

                Position++;
            }

            //
            // Wenn kein folgendes Node gefunden wurde, suche vom Anfang
            //
            if (FoundNextIssue == false)
            {
                Position = 0;

                // The bound includes the start position, so the given node itself is chosen when
                // it is the only NotScanned one.
                while (Position <= SelectedPosition)
                {
                    node = m_ScanEngine.GetNode(Position);

                    if (node.ScanState == enumTopologyNodeScanState.NotScanned)
                    {
                        FoundNextIssue = true;
                        break;
                    }

                    Position++;
                }
            }

            //
            // Issue anzeigen
            //
            if (FoundNextIssue == true)
            {
                ctrlScanTree.SetSelectedNode(node);
                RetVal = true;
            }
            else
            {
                // Nothing left to visit, so the button stays off until EnableScanButtons evaluates
                // it again.
                btNextIssue.Enabled = false;
            }

            return RetVal;
        }

        /// <summary>
        /// Chooses the issue view by count: no issues gives a NoIssue placeholder, exactly one is
        /// shown directly, and two or more are wrapped in a list issue for the node.
        /// </summary>
        private void ShowNodeIssue(clsTopologyNode node)
        {
            //
            // Issue anzeigen
            //
            if (node.IssueList.Count == 0)
            {
                ShowIssue(new clsIssueNoIssue(node));
            }
            else if (node.IssueList.Count == 1)
            {
                ShowIssue(node.IssueList[0]);
            }
            else
            {
                ShowIssue(new clsIssueList(node));
            }

            // The log panel is hidden for nodes without entries; the list is refilled only when
            // there are entries, so older contents remain but are not visible.
            this.slidError.Visible = node.ErrorLogList.Count > 0;
            if (node.ErrorLogList.Count > 0)
            {
                m_ErrorLogCtrl.FillLogList(node.ErrorLogList);
            }
        }

        /// <summary>
        /// Maps the issue type to its control; a type missing from the switch leaves ctrlIssue
        /// null, so the old control is still closed and the action area is left empty.
        /// </summary>
        private void ShowIssue(clsIssueBase issue)
        {
            ctrlIssueBase ctrlIssue = null;

            switch (issue.IssueType)
            {
                case enumIssueType.MasterConfiguration:
                    ctrlIssue = new ctrlIssueMasterConfiguration(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.SetAddress:
                    ctrlIssue = new Controls.Issues.ctrlIssueSetAddress(this, issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.List:
                    ctrlIssue = new ctrlIssueList(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.NoIssue:
                    ctrlIssue = new ctrlIssueNoIssue(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.ScanActive:
                    ctrlIssue = new ctrlIssueScanActive(issue, this.SourceObject as clsPWAddin);
                    // A running scan has no per-node log, so the error panel is hidden.
                    this.slidError.Visible = false;
                    break;

                case enumIssueType.DTMConfiguration:
                    ctrlIssue = new ctrlIssueDTMConfiguration(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.DeviceMatch:
                    ctrlIssue = new ctrlIssueDeviceMatch(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.ShowDtmUi:
                    ctrlIssue = new ctrlIssueShowDTMUi(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.ScanNotSupported:
                    ctrlIssue = new ctrlIssueScanNotSupported(issue, this.SourceObject as clsPWAddin);
                    break;

                case enumIssueType.MessageBox:
                    ctrlIssue = new ctrlIssueMessageBox(issue, this.SourceObject as clsPWAddin);
                    break;

            }

            //
            // Voriges Problem zu schliessen
            //
            if (m_ActiveIssueCtrl != null)
            {
                // ActiveIssueCtrl_OnIssueUIClosed checks this flag; without it, closing the old
                // control could call ShowNodeIssue and thus ShowIssue again while this call is
                // still replacing the control.
                m_ShowBlocked = true;

                panelActionArea.Controls.Remove(m_ActiveIssueCtrl);

                m_ActiveIssueCtrl.CloseIssue();
                m_ActiveIssueCtrl = null;

                m_ShowBlocked = false;
            }

            //
            // Neues Problem anzeigen
            //
            if (ctrlIssue != null)
            {
                m_ActiveIssueCtrl = ctrlIssue;
                // The handlers are attached before ctrlIssue.ShowIssue is called, so events raised
                // from within it are handled.
                m_ActiveIssueCtrl.SetScanEngine(m_ScanEngine, m_QuaneVel, (SourceObject as clsPWAddin).MainLanguage);
                m_ActiveIssueCtrl.UpdateLanguage();
                m_ActiveIssueCtrl.OnIssueUIClosed += new Controls.Issues.DelegateOnIssueUIClosed(ActiveIssueCtrl_OnIssueUIClosed);
                m_ActiveIssueCtrl.OnShowIssue += new DelegateOnDoIssue(ActiveIssueCtrl_OnShowIssue);

                ctrlIssue.Dock = DockStyle.Fill;
                ctrlIssue.Visible = true;
                panelActionArea.Controls.Add(ctrlIssue);

                // A control that declines to show is unhooked, removed and disposed, leaving no
                // active issue.
                if (ctrlIssue.ShowIssue() == false)
                {
                    m_ActiveIssueCtrl.OnIssueUIClosed -= new Controls.Issues.DelegateOnIssueUIClosed(ActiveIssueCtrl_OnIssueUIClosed);
                    m_ActiveIssueCtrl.OnShowIssue -= new DelegateOnDoIssue(ActiveIssueCtrl_OnShowIssue);
                    m_ActiveIssueCtrl = null;

                    panelActionArea.Controls.Remove(ctrlIssue);
                    ctrlIssue.Dispose();
                }
            }
        }

        /// <summary>
        /// Start and Pause sit at the same spot and swap visibility. After a scan, Next Issue is
        /// enabled if any node has at least one issue, and Close and Settings are disabled for the
        /// length of the scan.
        /// </summary>
        private void EnableScanButtons(bool scanactive)
        {
            m_ScanActive = scanactive;

            this.btStart.Visible = !scanactive;
            this.btPause.Visible = scanactive;

            if (scanactive == true)
            {
                this.btNextIssue.Enabled = false;
            }
            else
            {
                bool EnableNextIssue = false;

                foreach (clsTopologyNode node in m_ScanEngine.NodeList)
                {
                    if (node.IssueList.Count > 0)
                    {
                        EnableNextIssue = true;
                        break;
                    }
                }
                this.btNextIssue.Enabled = EnableNextIssue;
            }

            EnableCloseButtons(!scanactive);
        }

        /// <summary>
        /// May be called from any thread; off the GUI thread it re-queues itself through
        /// BeginInvoke and returns at once.
        /// </summary>
        public void EnableCloseButtons(bool enabled)
        {
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new DelegateOnStateChange(EnableCloseButtons), enabled);
            }
            else
            {
                this.btSettings.Enabled = enabled;
                this.btClose.Enabled = enabled;
            }
        }

        private delegate void DelegateOnStateChange(bool newstate);

        /// <summary>
        /// The buttons switch before the scan starts; if StartScan returns zero or less they revert
        /// and the next NotScanned node is selected, whereas StartAutomatedScan closes the host in
        /// that case.
        /// </summary>
        private void btStart_Click(object sender, EventArgs e)
        {
            EnableScanButtons(true);

            ShowIssue(new clsIssueScanActive(m_ScanEngine));

            if (m_ScanEngine.StartScan(ctrlScanTree.SelectedNode, false) <= 0)
            {
                EnableScanButtons(false);
                ShowNextIssue(null);
            }
        }

        /// <summary>
        /// No button state changes here; the buttons revert only when ScanEngine_OnScanFinished
        /// runs.
        /// </summary>
        private void btPause_Click(object sender, EventArgs e)
        {
            m_ScanEngine.StopScan();
        }

        private void btClose_Click(object sender, EventArgs e)
        {
            if (this.ControlParent != null)
            {
                this.ControlParent.BeginUnload(PWUtil5.clsGuid.GetGuid(), null, null);
            }
        }

        /// <summary>
        /// Searches from the node after the current selection, wrapping to the start.
        /// </summary>
        private void btNextIssue_Click(object sender, EventArgs e)
        {
            ShowNextIssue(ctrlScanTree.SelectedNode);
        }

        /// <summary>
        /// Keeps the master configuration from before the options window and, if the window changed
        /// it, copies the new value into every node of the engine. Without an add-in the default is
        /// never compared.
        /// </summary>
        private void btSettings_Click(object sender, EventArgs e)
        {
            PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration OldMasterConfiguration = PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration.Issue;
            clsPWAddin Addin = this.SourceObject as clsPWAddin;

            if (Addin != null)
            {
                OldMasterConfiguration = Addin.MasterConfiguration;
            }

            //
            // Optionsdialog zeigen (Blockiert bis das Fenster wieder geschlossen wird
            //
            PWUtil5.AsyncActionHelper.ShowModalWindow(this.SourceObject.UIKernel, this.SourceObject, QuaneVelEnumUserinterfaceType.Options, "");

            //
            // Inbetriebnahmemodus aktualisieren
            //
            if ((Addin != null) && 
                (OldMasterConfiguration != Addin.MasterConfiguration))
            {
                OldMasterConfiguration = Addin.MasterConfiguration;

                foreach (clsTopologyNode node in m_ScanEngine.NodeList)
                {
                    node.MasterConfiguration = OldMasterConfiguration;
                }
            }
        }

        /// <summary>
        /// Windows for DTM devices are cancelled at the kernel and passed to OnUIRequest
        /// subscribers with the source, UI type and type info; with no subscriber the window is
        /// simply suppressed. Other object types pass unchanged.
        /// </summary>
        private void UI_ShowWindowValidEvent(object sender, PWID.EventArgs.QuaneVelEventShowWindowValidArgs e)
        {
            if (e.Source.ObjectTyp == QuaneVelEnumObjectTyp.DTMDevice)
            {
                e.Cancel = true;

                if (OnUIRequest != null)
                {
                    OnUIRequest(this, e.Source, e.UiTyp, e.TypInfo);
                }
            }
        }

        /// <summary>
        /// The message box request is handed to the engine; the event arguments are not cancelled
        /// here.
        /// </summary>
        private void UI_ShowMessageBoxValidEvent(object sender, PWID.EventArgs.QuaneVelEventShowMessageBoxValidArgs e)
        {
            if (m_ScanEngine != null)
            {
                m_ScanEngine.AddMessageBox(e);
            }
        }

        /// <summary>
        /// Unhooks and disposes the closed control, removing it from the action area only if
        /// ShowIssue or OnControlUnload has not already done so. Unless m_ShowBlocked is set, the
        /// issue summary of the node the closed issue belonged to is shown in its place.
        /// </summary>
        private void ActiveIssueCtrl_OnIssueUIClosed(object source)
        {
            Controls.Issues.ctrlIssueBase ctrlIssue = source as Controls.Issues.ctrlIssueBase;

            if (ctrlIssue != null)
            {
                clsTopologyNode SourceNode = ctrlIssue.Issue.Node;

                ctrlIssue.OnIssueUIClosed -= new Controls.Issues.DelegateOnIssueUIClosed(ActiveIssueCtrl_OnIssueUIClosed);
                ctrlIssue.OnShowIssue -= new DelegateOnDoIssue(ActiveIssueCtrl_OnShowIssue);

                if (panelActionArea.Controls.Contains(ctrlIssue) == true)
                {
                    panelActionArea.Controls.Remove(ctrlIssue);
                }
                ctrlIssue.Dispose();

                //
                // Problem zu Node anzeigen
                //
                if ((m_ShowBlocked == false) && (SourceNode != null))
                {
                    ShowNodeIssue(SourceNode);
                }
            }
        }

        /// <summary>
        /// An issue control can ask for another issue, which replaces that control through
        /// ShowIssue.
        /// </summary>
        private void ActiveIssueCtrl_OnShowIssue(object source, clsIssueBase issue)
        {
            ShowIssue(issue);
        }

        /// <summary>
        /// Refreshes the issue view only when the changed node is the one selected in the tree, by
        /// reference comparison.
        /// </summary>
        private void ScanEngine_OnNodeStateChangedToNotScanned(object source, clsTopologyNode node)
        {
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new DelegateOnNodeAction(ScanEngine_OnNodeStateChangedToNotScanned), source, node);
            }
            else
            {
                if (ctrlScanTree.SelectedNode == node)
                {
                    ShowNodeIssue(node);
                }
            }
        }
        
        /// <summary>
        /// A null issue means the selected node's issues are shown instead of a specific one.
        /// </summary>
        private void ScanEngine_OnStartIssue(object source, clsIssueBase issue)
        {
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new DelegateOnDoIssue(ScanEngine_OnStartIssue), source, issue);
            }
            else
            {
                if (issue != null)
                {
                    ShowIssue(issue);
                }
                else
                {
                    ShowNodeIssue(ctrlScanTree.SelectedNode);
                }
            }
        }

        /// <summary>
        /// Skips all work once the control is disposed or disposing. The running-scan issue is
        /// shown only if it is not already displayed, so the one set up by btStart_Click or
        /// StartAutomatedScan is kept.
        /// </summary>
        private void ScanEngine_OnScanStarted(object source)
        {
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new DelegateOnScanStarted(ScanEngine_OnScanStarted), source);
            }
            else
            {
                if ((this.IsDisposed == false) && (this.Disposing == false))
                {
                    bool ScanActiveShown = false;

                    EnableScanButtons(true);

                    ScanActiveShown = (m_ActiveIssueCtrl != null);

                    if (ScanActiveShown == true)
                    {
                        ScanActiveShown = m_ActiveIssueCtrl.Issue.IssueType == enumIssueType.ScanActive;
                    }
                    
                    if (ScanActiveShown == false)
                    {
                        ShowIssue(new clsIssueScanActive(m_ScanEngine));
                    }
                }
            }
        }

        /// <summary>
        /// Without issue handling the host is closed once the scan ends; otherwise the first
        /// NotScanned node from the start of the list is selected.
        /// </summary>
        private void ScanEngine_OnScanFinished(object source)
        {
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new DelegateOnScanFinished(ScanEngine_OnScanFinished), source);
            }
            else
            {
                if ((this.IsDisposed == false) && (this.Disposing == false))
                {
                    EnableScanButtons(false);

                    if (m_ScanEngine.IssueHandling == false)
                    {
                        if (this.ControlParent != null)
                        {
                            this.ControlParent.BeginUnload(PWUtil5.clsGuid.GetGuid(), null, null);
                        }
                    }
                    else
                    {
                        if (ShowNextIssue(null) == false)
                        {
                            //
                            // Wenn kein Issue gezeigt wird, erstes Node selektieren
                            //
                            ctrlScanTree.SetSelectedNode(m_ScanEngine.GetNode(0));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Ignored while a scan runs, so the running-scan issue is not replaced by the selected
        /// node's issues.
        /// </summary>
        private void ctrlScanTree_OnNodeSelected(object source, clsTopologyNode node)
        {
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new Controls.DelegateOnNodeSelected(ctrlScanTree_OnNodeSelected), source, node);
            }
            else
            {
                //
                // Issue anzeigen
                //
                if (m_ScanActive == false)
                {
                    ShowNodeIssue(node);
                }
            }
        }
    }
}

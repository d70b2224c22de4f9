/*
 * A grid control shows the project's nodes either as a tree under a host-PC root row or as a flat
 * table, and keeps that grid in step with events raised by the business object behind m_Source.
 * OnInitialized restores column layout and sort from the registry, hooks project, action,
 * diagnosis and transaction events, and builds the grid once through TransactionRefresh. While a
 * transaction or project load is open, m_TransactionCount is above zero and most node events are
 * ignored; when the count returns to zero, one full refresh replaces the per-node updates.
 * Per-node handlers find a row by comparing node ids in the NODEID column and update only that
 * row's cells, and calls from other threads are posted to the UI thread with BeginInvoke. Mouse
 * and keyboard handlers push selection back to the business object and drive renaming, drag and
 * drop, clipboard actions and the header menu. Dispose writes the layout back and unhooks every
 * handler.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Resources;
using System.Drawing.Text;
using PWID.Interfaces;
using PWUtil5;
using PWCommon;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Components;
using C1.Win.C1FlexGrid;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Timers;
 
namespace PWPROJECT3
{
    public partial class ctrlProjectView : ctrlPWBase
    {
        /// <summary>
        /// Builds the grid, sets its fonts and highlight style, and prepares the one-shot timer
        /// that delays the in-place rename editor.
        /// </summary>
        public ctrlProjectView()
        {
            InitializeComponent();
            try
            {
                // The three row styles share the NORMAL font size, and the two online styles are
                // bold copies of it. CSTYLE_OFFLINE and CSTYLE_NORMAL both name the NORMAL style,
                // so offline rows look like normal ones. If any style lookup throws, the grid
                // keeps the fonts from its style resource.
                gridData.Styles["NORMAL"].Font = new Font("Tahoma", gridData.Styles["NORMAL"].Font.Size);
                gridData.Styles[CSTYLE_ONLINE].Font = new Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
                gridData.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
            }
            catch
            {
                // intentionally left blank
            }
            // The control starts unfocused, so the grey inactive highlight is applied until
            // gridData_Enter switches to the original colours.
            ChangeHighlightStyle(false);
            m_EditTimer = new System.Timers.Timer();
            // Twice the system double-click time, for example 2 × 500 ms = 1000 ms. A double-click
            // that arrives within this window clears m_StartRowEditor in
            // gridData_BeforeDoubleClick, so StartEdit finds the flag false and does not open the
            // editor over the dialog.
            m_EditTimer.Interval = 2 * SystemInformation.DoubleClickTime;
            // One-shot: each gridData_BeforeMouseDown that arms renaming calls Start again, and
            // the timer fires once per call.
            m_EditTimer.AutoReset = false;
            m_EditTimer.Elapsed += new System.Timers.ElapsedEventHandler(m_EditTimer_Elapsed);
        }

        /// <summary>
        /// m_Source is swapped to null under the lock, so a second Dispose call sees null and skips
        /// the whole teardown, including base.Dispose. Unhooking and saving the layout run only
        /// when disposing is true.
        /// </summary>
        override protected void Dispose(bool disposing)
        {
            clsAddin source = null;

            lock (this)
            {
                source = m_Source;
                m_Source = null;
            }

            if (source != null)
            {
                if (disposing)
                {
                    // Detaches this control from the addin, so the addin no longer calls back for
                    // profile information or refreshes, and clears the window id set in
                    // OnInitialized.
                    source.SetProfileInfoInterface(null);
                    source.ProjectViewWndId = "";
                    if (source.PWBO != null)
                    {
                        // The delegates created here are equal to the ones added in OnInitialized,
                        // because they wrap the same instance methods, so the -= calls find and
                        // remove them.
                        source.PWBO.TransactionEndEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PWBO_TransactionEndEvent);
                        source.PWBO.TransactionStartEvent -= new EventHandler<QuaneVelEventBeforeActionBaseArgs>(PWBO_TransactionStartEvent);
                        source.PWBO.SetSelectedProjectNodeEvent -= new EventHandler<QuaneVelEventActionProjectNodeArgs>(PWBO_SetSelectedProjectNodeEvent);

                        source.PWBO.Action.BeforeOpenProjectEvent -= new EventHandler<QuaneVelEventBeforeActionProjectArgs>(Action_BeforeOpenProjectEvent);
                        source.PWBO.Action.OpenProjectEvent -= new EventHandler<QuaneVelEventActionProjectArgs>(Action_OpenProjectEvent);
                        source.PWBO.Action.NewProjectEvent -= new EventHandler<QuaneVelEventActionProjectArgs>(QuaneVelAction_NewProjectEvent);

                        source.PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent -= new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);

                        // Project is null while the business object holds no project.
                        if (source.PWBO.Project != null)
                        {
                            source.PWBO.Project.RemoveProjectNodeEvent -= new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_RemoveProjectNodeEvent);
                            source.PWBO.Project.AddProjectNodeEvent -= new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_AddProjectNodeEvent);
                            source.PWBO.Project.MoveProjectNodeEvent -= new EventHandler<QuaneVelEventActionMoveProjectNodeArgs>(Project_MoveProjectNodeEvent);

                            // Only nodes still in the project collection are unhooked. Nodes
                            // removed earlier had their handlers dropped in
                            // Project_RemoveProjectNodeEvent, if they were removed outside a
                            // transaction.
                            foreach (IQuaneVelProjectNode node in source.PWBO.Project.Collection)
                            {
                                node.IconEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
                                node.VisibleEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_VisibleEvent);
                                node.CaptionEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent);
                                node.OnlineStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
                                node.ChangeStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent);
                                node.DeviceChangeStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent);
                                node.AddressEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
                                node.TagnameEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
                            }
                        }

                    }

                    // One "name|width|visible|" group per column in current display order, for
                    // example "TAG|120|1|CHANNEL|80|0|". OnInitialized reads this back through
                    // SetGridLayout, and that parser stops at the first group it cannot apply.
                    string data = "";
                    for (int col = 0; col < gridData.Cols.Count; col++)
                    {
                        data += gridData.Cols[col].Name + "|" +
                        gridData.Cols[col].Width.ToString() + "|" +
                        (gridData.Cols[col].Visible ? "1" : "0") + "|";
                    }
                    clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings", @"{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColWidth", data);

                    // Stored as "column;order", where order is the integer value of SortFlags.
                    // OnInitialized and the ColSort profile entry split it on ";".
                    data = m_SortColumnName + ";" + ((int)m_SortOrder).ToString();
                    clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings", @"{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColSort", data);
                }

                // The container owns the tooltip and image list created in InitializeComponent, so
                // disposing it releases both.
                if (components != null)
                {
                    components.Dispose();
                }
                if (m_EditTimer != null)
                {
                    m_EditTimer.Dispose();
                }
                // Dropping the language helper and timer references makes the other methods see
                // null after teardown.
                m_Language = null;
                m_EditTimer = null;
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Creates the grid, image list, tooltip and hidden text editor and wires the grid events.
        /// The image list positions 0 to 12 are the CIMG_ constants used throughout. Columns and
        /// styles come from resource strings, so the column names used as CCOL_ constants must
        /// exist in gridData.ColumnInfo. Rows.Count = 1 leaves only the header row. TreeStyle,
        /// Tree.Column 0 and the node images apply only while rows are marked IsNode in tree view.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlProjectView));
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.imglstData = new System.Windows.Forms.ImageList(this.components);
            this.gridData = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.txtEditor = new System.Windows.Forms.TextBox();
            ((System.ComponentModel.ISupportInitialize)(this.gridData)).BeginInit();
            this.SuspendLayout();
            // 
            // imglstData
            // 
            this.imglstData.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imglstData.ImageStream")));
            this.imglstData.TransparentColor = System.Drawing.Color.Transparent;
            this.imglstData.Images.SetKeyName(0, "");
            this.imglstData.Images.SetKeyName(1, "");
            this.imglstData.Images.SetKeyName(2, "");
            this.imglstData.Images.SetKeyName(3, "");
            this.imglstData.Images.SetKeyName(4, "");
            this.imglstData.Images.SetKeyName(5, "");
            this.imglstData.Images.SetKeyName(6, "");
            this.imglstData.Images.SetKeyName(7, "");
            this.imglstData.Images.SetKeyName(8, "");
            this.imglstData.Images.SetKeyName(9, "");
            this.imglstData.Images.SetKeyName(10, "");
            this.imglstData.Images.SetKeyName(11, "");
            this.imglstData.Images.SetKeyName(12, "");
            // 
            // gridData
            // 
            this.gridData.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Both;
            this.gridData.ColumnInfo = resources.GetString("gridData.ColumnInfo");
            this.gridData.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gridData.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.gridData.ExtendLastCol = true;
            this.gridData.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridData.Location = new System.Drawing.Point(0, 0);
            this.gridData.Name = "gridData";
            this.gridData.Rows.Count = 1;
            this.gridData.Rows.DefaultSize = 17;
            this.gridData.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridData.Size = new System.Drawing.Size(446, 232);
            this.gridData.StyleInfo = resources.GetString("gridData.StyleInfo");
            this.gridData.TabIndex = 0;
            this.gridData.Tree.Column = 0;
            this.gridData.Tree.LineColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(128)))), ((int)(((byte)(128)))));
            this.gridData.Tree.NodeImageCollapsed = ((System.Drawing.Image)(resources.GetObject("gridData.Tree.NodeImageCollapsed")));
            this.gridData.Tree.NodeImageExpanded = ((System.Drawing.Image)(resources.GetObject("gridData.Tree.NodeImageExpanded")));
            this.gridData.Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.SimpleLeaf;
            this.gridData.Enter += new System.EventHandler(this.gridData_Enter);
            this.gridData.BeforeMouseDown += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.gridData_BeforeMouseDown);
            this.gridData.KeyDown += new System.Windows.Forms.KeyEventHandler(this.gridData_KeyDown);
            this.gridData.MouseDown += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseDown);
            this.gridData.BeforeDoubleClick += new C1.Win.C1FlexGrid.BeforeMouseDownEventHandler(this.gridData_BeforeDoubleClick);
            this.gridData.BeforeCollapse += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridData_BeforeCollapse);
            this.gridData.ValidateEdit += new C1.Win.C1FlexGrid.ValidateEditEventHandler(this.gridData_ValidateEdit);
            this.gridData.Leave += new System.EventHandler(this.gridData_Leave);
            this.gridData.MouseUp += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseUp);
            this.gridData.DragOver += new System.Windows.Forms.DragEventHandler(this.gridData_DragOver);
            this.gridData.DragDrop += new System.Windows.Forms.DragEventHandler(this.gridData_DragDrop);
            this.gridData.MouseMove += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseMove);
            this.gridData.BeforeSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.gridData_BeforeSort);
            this.gridData.RowColChange += new System.EventHandler(this.gridData_RowColChange);
            // 
            // txtEditor
            // 
            this.txtEditor.Location = new System.Drawing.Point(173, 106);
            this.txtEditor.Name = "txtEditor";
            this.txtEditor.Size = new System.Drawing.Size(100, 20);
            this.txtEditor.TabIndex = 4;
            this.txtEditor.Visible = false;
            // 
            // ctrlProjectView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.txtEditor);
            this.Controls.Add(gridData);
            this.Name = "ctrlProjectView";
            this.Size = new System.Drawing.Size(446, 232);
            ((System.ComponentModel.ISupportInitialize)(this.gridData)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Runs the full refresh only when no transaction is open and the window handle exists,
        /// because BeginInvoke needs a handle. Reading and clearing m_RefreshCallbacks inside the
        /// same lock hands a pending "subscribe node callbacks" request to exactly one refresh. For
        /// example, a new project created during a transaction sets the flag, and the refresh at
        /// the transaction's end consumes it.
        /// </summary>
        internal void TriggerTransactionRefresh()
        {
            bool bRefresh = false;
            bool bCallback = false;

            lock (m_LockObject)
            {
                if ((m_TransactionCount <= 0) && this.IsHandleCreated)
                {
                    bCallback = m_RefreshCallbacks;
                    m_RefreshCallbacks = false;
                    bRefresh = true;
                }
            }

            if (bRefresh)
            {
                // Transaction end events can arrive on a worker thread. The refresh touches the
                // grid, so it is posted to the UI thread in that case.
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new Action<bool>(TransactionRefresh), bCallback);
                }
                else
                {
                    TransactionRefresh(bCallback);
                }
            }
        }

        /// <summary>
        /// Builds the profile text that TransactionRefresh and SetProfileInformation read back, one
        /// "KEY=value" line per setting, for example
        /// "VIEWMODE=TREEVIEW\nColSort=TAG;1\nColWidth=TAG|120|1|...\nCOLLAPSED=id1;id2;\n".
        /// </summary>
        internal string GetProfileInformation()
        {
            StringBuilder sb = new StringBuilder();
            PWDebug.TraceIn();

            sb.Append("VIEWMODE=");
            sb.Append(m_TableView ? "TABLEVIEW" : "TREEVIEW");
            sb.Append("\n");

            sb.Append("ColSort");
            sb.Append("=");
            sb.Append(m_SortColumnName);
            sb.Append(";");
            sb.Append(((int)m_SortOrder).ToString());
            sb.Append("\n");

            sb.Append("ColWidth");
            sb.Append("=");
            for (int col = 0; col < gridData.Cols.Count; col++)
            {
                sb.Append(gridData.Cols[col].Name);
                sb.Append("|");
                sb.Append(gridData.Cols[col].Width.ToString());
                sb.Append("|");
                sb.Append(gridData.Cols[col].Visible ? "1" : "0");
                sb.Append("|");
            }
            sb.Append("\n");

            // Collapsed ids are recorded only in tree view, because table rows are not nodes.
            // TransactionRefresh applies this line after refilling the grid, since the ids must
            // exist as rows before they can be collapsed.
            sb.Append("COLLAPSED=");
            if (!m_TableView)
            {
                for (int row = 1; row < gridData.Rows.Count; row++)
                {
                    if (!gridData.Rows[row].Node.Expanded)
                    {
                        // Rows with an empty id are skipped, so a collapsed host-PC root row is
                        // not written.
                        string rowID = gridData[row, CCOL_NODEID] as String;
                        if (!string.IsNullOrEmpty(rowID))
                        {
                            sb.Append(rowID);
                            sb.Append(";");
                        }
                    }
                }
            }
            sb.Append("\n");

            PWDebug.TraceOut();
            return sb.ToString();
        }

        /// <summary>
        /// Fixed descriptor id that identifies this view type to its host.
        /// </summary>
        override protected string IQuaneVelDescriptor_Id
        {
            get { return "{938C697A-8182-452e-9B52-FCC9D404F7F1}"; }
        }
        /// <summary>
        /// A new Icon is loaded from the embedded resource on every get.
        /// </summary>
        public override Icon IQuaneVelInfomation_Icon
        {
            get { return new Icon(GetType(), "PWPLANT.ICO"); }
        }

        /// <summary>
        /// The steps depend on order. m_Source and the language helper are set first. Default
        /// column names and widths are copied before the registry layout changes them, because
        /// GetDefColWidth and GetHeaderTooltip look them up later. Then the layout and sort are
        /// restored, user flags computed, header text set and the grid filled. Transaction and
        /// selection events are hooked last, so they do not fire into a grid that is half built.
        /// </summary>
        override protected bool OnInitialized()
        {
            bool success = false;
            PWDebug.TraceIn();

            if (base.OnInitialized())
            {
                string rettext = "";
                string stemp = "";
                CellStyle def = null;
                // Editing the Normal style changes the base style that every cell inherits, so all
                // text is left-aligned on one line.
                def = gridData.Styles.Normal;
                def.TextAlign = TextAlignEnum.LeftCenter;
                def.WordWrap = false;
                
                m_Source = (clsAddin)this.Source;
                m_Language = new clsControlLanguageHelper(m_Source.MainLanguage, this, null);
                m_Source.ProjectViewWndId = this.Wnd.Id;

                m_Source.PWBO.Project.RemoveProjectNodeEvent += new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_RemoveProjectNodeEvent);
                m_Source.PWBO.Project.AddProjectNodeEvent += new EventHandler<QuaneVelEventActionProjectNodeArgs>(Project_AddProjectNodeEvent);
                m_Source.PWBO.Project.MoveProjectNodeEvent += new EventHandler<QuaneVelEventActionMoveProjectNodeArgs>(Project_MoveProjectNodeEvent);
                
                m_Source.PWBO.Action.BeforeOpenProjectEvent += new EventHandler<QuaneVelEventBeforeActionProjectArgs>(Action_BeforeOpenProjectEvent);
                m_Source.PWBO.Action.OpenProjectEvent += new EventHandler<QuaneVelEventActionProjectArgs>(Action_OpenProjectEvent);
                m_Source.PWBO.Action.NewProjectEvent += new EventHandler<QuaneVelEventActionProjectArgs>(QuaneVelAction_NewProjectEvent);

                m_Source.PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent += new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);

                // These three columns show only an icon in the header; SetLanguage gives them
                // empty header text and keeps their descriptions in the tooltips.
                gridData.SetCellImage(0, gridData.Cols[CCOL_CONNECTED].Index, imglstData.Images[CIMG_CONNECT]);
                gridData.SetCellImage(0, gridData.Cols[CCOL_DATACHANGED].Index, imglstData.Images[CIMG_DATACHANGED]);
                gridData.SetCellImage(0, gridData.Cols[CCOL_DEVICECHANGED].Index, imglstData.Images[CIMG_DEVICECHANGED]);

                // Snapshot of the designer defaults, indexed by original column position. The
                // header menu uses it to restore a sensible width when a hidden column is shown
                // again.
                m_ColName = new string[gridData.Cols.Count];
                m_ColDefSize = new int[gridData.Cols.Count];
                for (int col = 0; col < gridData.Cols.Count; col++)
                {
                    m_ColDefSize[col] = gridData.Cols[col].Width;
                    m_ColName[col] = gridData.Cols[col].Name;
                }

                // The per-user saved layout is accepted only if its first group names the TAG
                // column. Any other start, such as a layout saved with columns reordered before
                // TAG, is discarded in favour of the machine default below.
                rettext = (string)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings", @"{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColWidth", "");
                if (rettext != "")
                {
                    // NextString consumes its ref argument, so a copy is parsed and rettext stays
                    // whole for SetGridLayout.
                    string scopy = rettext;
                    string stcColumnName = clsStringUtil.NextString(ref scopy, "|", ref stemp, true);
                    if (stcColumnName != CCOL_TAG)
                    {
                        rettext = "";
                    }
                }
                if (rettext == "")
                {
                    rettext = (string)clsRegistry.GetRegValue(Registry.LocalMachine, @"Software\QuaneVel\QuaneVel 4.0\PWADDIN", @"{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColWidth", "");
                }

                // With an empty string, SetGridLayout does nothing and the designer layout stays.
                SetGridLayout(rettext);

                rettext = (string)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings", @"{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColSort", "");
                if (rettext == "")
                {
                    rettext = (string)clsRegistry.GetRegValue(Registry.LocalMachine, @"Software\QuaneVel\QuaneVel 4.0\PWADDIN", @"{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}", "ColSort", "");
                }
                if (rettext != "")
                {
                    try
                    {
                        // Each field is parsed in its own try block. A malformed order value keeps
                        // the previous m_SortOrder and does not undo the column name.
                        m_SortColumnName = clsStringUtil.NextString(ref rettext, ";", ref stemp, true);
                    }
                    catch
                    {
                    }
                    try
                    {
                        m_SortOrder = (SortFlags)Convert.ToInt32(clsStringUtil.NextString(ref rettext, ";", ref stemp, true), 10);
                    }
                    catch
                    {
                    }
                }
                // TAG is the fallback sort column, so gridData.Cols[m_SortColumnName] in
                // FillProjectview always has a name to look up.
                if (m_SortColumnName == "")
                {
                    m_SortColumnName = CCOL_TAG;
                }
                
                // Each flag is true for its role or any higher one, from index 0 (Observer) to 4
                // (Administrator). Index 3 gates delete, copy, cut, paste and dragging. Index 2
                // gates the delayed rename editor.
                m_UserFlags[0] = m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Observer;
                m_UserFlags[1] = m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Operator;
                m_UserFlags[2] = m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Maintenance;
                m_UserFlags[3] = m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Engineer;
                m_UserFlags[4] = m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Administrator;
                // Registers this control for profile callbacks before the first refresh, which
                // reads m_Source.ProfileInfoDataStream.
                m_Source.SetProfileInfoInterface(this);
                SetLanguage();
                // Called directly rather than through TriggerTransactionRefresh, with true so each
                // node's change events are subscribed once during this first fill.
                TransactionRefresh(true);

                success = true;
                m_Source.PWBO.TransactionEndEvent += new EventHandler<QuaneVelEventActionBaseArgs>(PWBO_TransactionEndEvent);
                m_Source.PWBO.TransactionStartEvent += new EventHandler<QuaneVelEventBeforeActionBaseArgs>(PWBO_TransactionStartEvent);
                m_Source.PWBO.SetSelectedProjectNodeEvent += new EventHandler<QuaneVelEventActionProjectNodeArgs>(PWBO_SetSelectedProjectNodeEvent);
            }

            PWDebug.TraceOut();
            return success;
        }

        /// <summary>
        /// Ends any open cell edit before disposing, so the editor does not outlive the grid. The
        /// IsDisposed and Disposing checks stop a second dispose during unload.
        /// </summary>
        override protected bool OnUnload()
        {
            bool success = false;
            PWDebug.TraceIn();

            if (base.OnUnload())
            {
                if ((!this.IsDisposed) && !this.Disposing)
                {
                    gridData.FinishEditing(false);
                    this.Dispose();
                }
                success = true;
            }

            PWDebug.TraceOut();
            return success;
        }

        /// <summary>
        /// Pushes the control's language to the shared language object before SetLanguage reads the
        /// localized header, tooltip and menu strings.
        /// </summary>
        protected override void OnLanguage()
        {
            PWDebug.TraceIn();
            base.OnLanguage();

            if ((m_Source != null) && (m_Source.MainLanguage != null))
            {
                m_Source.MainLanguage.SetLanguageLcid(base.Language, false);
            }

            SetLanguage();
            m_Language.Update();
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Outside a transaction, the node's handlers are removed here and its row is dropped if it
        /// was shown. Inside a transaction the whole handler body is skipped, and the
        /// end-of-transaction refresh rebuilds the rows.
        /// </summary>
        private void Project_RemoveProjectNodeEvent(object sender, QuaneVelEventActionProjectNodeArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed && (m_TransactionCount <= 0))
            {
                IQuaneVelProjectNode node = e.ProjectNode;

                if (node != null)
                {
                    node.IconEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
                    node.VisibleEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_VisibleEvent);
                    node.CaptionEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent);
                    node.OnlineStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
                    node.ChangeStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent);
                    node.DeviceChangeStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent);
                    node.AddressEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
                    node.TagnameEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
                    if (node.Visible)
                    {
                        if (this.InvokeRequired)
                        {
                            this.BeginInvoke(new RemoveProjectNodeDelegate(RemoveProjectNode), node);
                        }
                        else
                        {
                            RemoveProjectNode(node);
                        }
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Handlers are attached even inside a transaction, because the refresh at its end runs
        /// with callbacks only when a new project was flagged. Only the row insertion waits for the
        /// transaction to end.
        /// </summary>
        private void Project_AddProjectNodeEvent(object sender, QuaneVelEventActionProjectNodeArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                IQuaneVelProjectNode node = e.ProjectNode;

                if (node != null)
                {
                    node.IconEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
                    node.VisibleEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_VisibleEvent);
                    node.CaptionEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent);
                    node.OnlineStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
                    node.ChangeStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent);
                    node.DeviceChangeStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent);
                    node.AddressEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
                    node.TagnameEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
                    // Hidden nodes get no row now. ProjectNode_VisibleEvent adds the row when the
                    // node becomes visible.
                    if (m_TransactionCount <= 0 && node.Visible)
                    {
                        if (this.InvokeRequired)
                        {
                            this.BeginInvoke(new AddProjectNodeDelegate(AddProjectNode), node);
                        }
                        else
                        {
                            AddProjectNode(node);
                        }
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// A move becomes a remove followed by an add, so AddRowData places the row under the
        /// node's current first visible parent. Posted calls run in the order they were queued on
        /// the UI thread, so removal always comes before re-insertion. RemoveProjectNode first
        /// selects the row above, then AddProjectNode selects the moved node when no transaction is
        /// open.
        /// </summary>
        private void Project_MoveProjectNodeEvent(object sender, QuaneVelEventActionMoveProjectNodeArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                IQuaneVelProjectNode node = e.ProjectNode;
                    
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new RemoveProjectNodeDelegate(RemoveProjectNode), node);
                }
                else
                {
                    RemoveProjectNode(node);
                }
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new AddProjectNodeDelegate(AddProjectNode), node);
                }
                else
                {
                    AddProjectNode(node);
                }
            }
            PWDebug.TraceOut();
        }
        
        /// <summary>
        /// Only the first row whose NODEID matches is updated. Row 0 is the header and is skipped.
        /// </summary>
        private void ProjectNode_IconEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed && m_TransactionCount <= 0)
            {
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;

                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        if (this.InvokeRequired)
                        {
                            // Only the icon update is marshalled; the caption, state, address and
                            // tag handlers below re-post themselves whole.
                            this.BeginInvoke(new UpdateRowDataDelegate(UpdateRowIcon), row, (IQuaneVelProjectNode)sender);
                        }
                        else
                        {
                            UpdateRowIcon(row, (IQuaneVelProjectNode)sender);
                        }
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Adding or removing the row also re-parents or promotes child rows in tree view, so the
        /// work is done in UpdateProjectNodeVisible rather than as a single-cell update.
        /// </summary>
        private void ProjectNode_VisibleEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed && m_TransactionCount <= 0)
            {
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new UpdateProjectNodeDelegate(UpdateProjectNodeVisible), (IQuaneVelProjectNode)sender);
                }
                else
                {
                    UpdateProjectNodeVisible((IQuaneVelProjectNode)sender);
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Caption changes also refresh the tag and device-type cells, since
        /// UpdateProjectNodeCaption writes all three.
        /// </summary>
        private void ProjectNode_CaptionEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                // The grid and its image list belong to the UI thread: the handler is re-posted there.
                if (this.InvokeRequired) { this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent), sender, e); return; }
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;

                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeCaption(row, ((IQuaneVelProjectNode)sender));
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Drives the "data changed in project" icon and the hidden 0/1 sort value used when
        /// sorting that column.
        /// </summary>
        private void ProjectNode_ChangeStateEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (this.InvokeRequired) { this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent), sender, e); return; }
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;

                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeChangeState(row, ((IQuaneVelProjectNode)sender));
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Updates the whole row style as well as the icon cell. For example, Online makes the row
        /// bold and highlights the connected cell, and its sort value is 3.
        /// </summary>
        private void ProjectNode_OnlineStateEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (this.InvokeRequired) { this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent), sender, e); return; }
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;

                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeConnectState(row, ((IQuaneVelProjectNode)sender));
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Device change state maps to sort values 0 (unchanged), 1 (changed) and 2 (unknown), so
        /// sorting groups icons by state.
        /// </summary>
        private void ProjectNode_DeviceChangeStateEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (this.InvokeRequired) { this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent), sender, e); return; }
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;

                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeDeviceChangeState(row, (IQuaneVelProjectNode)sender);
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// The display text and the numeric address sort key are updated together. Non-numeric
        /// addresses get -1.
        /// </summary>
        private void ProjectNode_AddressEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (this.InvokeRequired) { this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent), sender, e); return; }
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;

                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeAddress(row, ((IQuaneVelProjectNode)sender).Address);
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        private void ProjectNode_TagnameEvent(object sender, QuaneVelEventBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (this.InvokeRequired) { this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent), sender, e); return; }
                int row;
                string id = ((IQuaneVelProjectNode)sender).Id;
                
                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        UpdateProjectNodeTagname(row, ((IQuaneVelProjectNode)sender).Tagname);
                        break;
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Counts nested transactions. Each end event decrements the count in EndTransaction, and
        /// only the last end triggers a refresh.
        /// </summary>
        private void PWBO_TransactionStartEvent(object sender, QuaneVelEventBeforeActionBaseArgs e)
        {
            lock (m_LockObject)
            {
                m_TransactionCount++;
            }
        }
        
        /// <summary>
        /// If the control was already disposed the count is left as it is, but no refresh could run
        /// then anyway.
        /// </summary>
        private void PWBO_TransactionEndEvent(object sender, QuaneVelEventActionBaseArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                EndTransaction();
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Mirrors a selection made elsewhere. SelectProjectNode blocks change notifications, so
        /// selecting the row does not call back into the business object through
        /// gridData_RowColChange.
        /// </summary>
        private void PWBO_SetSelectedProjectNodeEvent(object sender, QuaneVelEventActionProjectNodeArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (this.InvokeRequired)
                {
                    this.BeginInvoke(new SelectProjectNodeDelegate(SelectProjectNode), e.ProjectNode);
                }
                else
                {
                    SelectProjectNode(e.ProjectNode);
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Outside a transaction the grid is rebuilt at once with callbacks for the new nodes.
        /// Inside one, the flag makes the end-of-transaction refresh subscribe them instead.
        /// </summary>
        private void QuaneVelAction_NewProjectEvent(object sender, QuaneVelEventActionProjectArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                if (m_TransactionCount <= 0)
                {
                    if (this.InvokeRequired)
                    {
                        this.BeginInvoke(new FillProjectViewDelegate(FillProjectview), true, m_Source.PWBO.Project.Collection);
                    }
                    else
                    {
                        FillProjectview(true, m_Source.PWBO.Project.Collection);
                    }
                }
                else
                {
                    m_RefreshCallbacks = true;
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Opening a project is counted like a transaction, so node events during the load are
        /// ignored and Action_OpenProjectEvent triggers one refresh when the count reaches zero.
        /// </summary>
        private void Action_BeforeOpenProjectEvent(object sender, QuaneVelEventBeforeActionProjectArgs e)
        {
            lock (m_LockObject)
            {
                m_TransactionCount++;
            }
        }

        private void Action_OpenProjectEvent(object sender, QuaneVelEventActionProjectArgs e)
        {
            EndTransaction();
        }
        
        /// <summary>
        /// Cancels any pending rename and posts EditNode for the row recorded on the last
        /// mouse-down. Cancelling stops the grid's own double-click editing. Only a left
        /// double-click on a data row opens the node's dialog.
        /// </summary>
        private void gridData_BeforeDoubleClick(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
        {
            m_StartRowEditor = false;
            if (m_LastMouseButton == MouseButtons.Left && m_LastClickedRow > 0)
            {
                // Posted rather than called, so the dialog opens after the grid finishes its mouse
                // handling.
                this.BeginInvoke(new EditNodeDelegate(EditNode), m_LastClickedRow);
				e.Cancel = true;
            }
        }

        /// <summary>
        /// Arms renaming and records the clicked row that gridData_BeforeDoubleClick and the next
        /// call compare against.
        /// </summary>
        private void gridData_BeforeMouseDown(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hitRow;
            IQuaneVelProjectNode projectnode = null;

            m_StartRowEditor = false;
            hitRow = gridData.HitTest(new Point(e.X, e.Y));
            // A slow second click on the tag cell of the row that was already clicked arms the
            // rename editor. The node must also be the current selection and a device.
            if (e.Button == MouseButtons.Left && hitRow.Row > 0 && hitRow.Column == CCOL_ID_TAG && m_LastClickedRow == hitRow.Row) // clicked on relevant cell only
            {
                projectnode = m_Source.PWBO.Project.GetProjectNode((string)gridData[hitRow.Row, CCOL_NODEID]);
                if (projectnode != null && projectnode == m_Source.PWBO.SelectedProjectNode && projectnode.NodeTyp == QuaneVelEnumProjectNodeTyp.Device) // fieldbus device (no channels)
                {
                    m_StartRowEditor = true;
                    m_EditTimer.Start();
                }
            }
            // Updated after the check, so the comparison above always uses the previous click. For
            // example, clicking row 3 and then row 3 again arms the editor on the second click
            // only.
            m_LastClickedRow = hitRow.Row;
        }

        /// <summary>
        /// Records the clicked column and order so Dispose and GetProfileInformation save them. The
        /// sort itself runs on the hidden numeric column that GetSortColumn maps icon, address and
        /// status columns to. Setting e.Handled stops the grid's default sort.
        /// </summary>
        private void gridData_BeforeSort(object sender, C1.Win.C1FlexGrid.SortColEventArgs e)
        {
            m_SortColumnName = gridData.Cols[e.Col].Name;
            m_SortOrder = e.Order;
            int col = GetSortColumn(e.Col);

            if (m_TableView)
            {
                gridData.Sort(e.Order, col);
                for (int sortrow = 1; sortrow < gridData.Rows.Count; sortrow++)
                {
                    // After a flat sort, any host-PC root row is moved to the bottom instead of
                    // staying among the sorted nodes.
                    if (((NODETYPE)gridData[sortrow, CCOL_TYPE]) == NODETYPE.EMPTYROOT)
                    {
                        gridData.Rows[sortrow].Move(gridData.Rows.Count - 1);
                        break;
                    }
                }
            }
            else
            {
                for (int sortrow = 1; sortrow < gridData.Rows.Count; sortrow++)
                {
                    // In tree view only the children of nodes whose first child is a device are
                    // sorted, so channel order and tree structure are kept.
                    if (gridData.Rows[sortrow].Node.Children > 0)
                    {
                        // In tree layout the row after a parent is its first child, so that row's
                        // node type decides whether this level holds devices.
                        IQuaneVelProjectNode projnode = m_Source.PWBO.Project.GetProjectNode((string)gridData[sortrow + 1, CCOL_NODEID]);
                        if ((projnode != null) && (projnode.NodeTyp == QuaneVelEnumProjectNodeTyp.Device))
                        {
                            gridData.Rows[sortrow].Node.Sort(e.Order, col, col);
                        }
                    }
                }
                if (gridData.RowSel > 0)
                {
                    // Sorting inside collapsed or moved branches can scroll the selection away, so
                    // it is brought back into view.
                    gridData.Rows[gridData.RowSel].Node.EnsureVisible();
                }
            }
            e.Handled = true;
        }

        /// <summary>
        /// A user collapse marks the project as changed, because collapsed rows are saved in the
        /// profile. Collapses done by the code itself, such as restoring COLLAPSED during a
        /// refresh, happen while ChangeBlocked is set and are not reported.
        /// </summary>
        private void gridData_BeforeCollapse(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
        {
            if (!ChangeBlocked)
            {
                m_Source.PWBO.Project.BeginTriggerProjectChange(clsGuid.GetGuid(), null, null);
            }
            m_StartRowEditor = false;
        }

        /// <summary>
        /// The dropped text is an id. It is looked up first as a clipboard node and, if that fails,
        /// as a catalogue node. The target row's project node becomes the parent; the host-PC root
        /// row passes an empty id. The node is added only if IsValidParent accepts the pairing, the
        /// same test that gridData_DragOver uses to show the Move cursor.
        /// </summary>
        private void gridData_DragDrop(object sender, DragEventArgs e)
        {
            m_StartRowEditor = false;
            C1.Win.C1FlexGrid.HitTestInfo hitRow = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
            if (hitRow.Row > 0)
            {
                string guid = "";
                string clipnodeid = "";
                IQuaneVelClipboardNode clipnode = null;
                IQuaneVelCatalogueNode catalognode = null;

                if (e.Data.GetDataPresent(DataFormats.Text))
                {
                    this.Cursor = Cursors.WaitCursor;
                    guid = (string)e.Data.GetData(DataFormats.Text);
                    try
                    {
                        clipnode = m_Source.PWBO.Clipboard.GetClipboardNode(guid);
                    }
                    catch
                    {
                        clipnode = null;
                    }
                    if (clipnode == null)
                    {
                        foreach (IQuaneVelCatalogueNode node in m_Source.PWBO.Catalogue.Collection)
                        {
                            if (node.Id == guid)
                            {
                                catalognode = node;
                                break;
                            }
                        }
                    }
                    else
                    {
                        clipnodeid = guid;
                        catalognode = clipnode.CatalogueObject;
                    }
                    if (catalognode != null)
                    {
                        NODETYPE type = (NODETYPE)gridData[hitRow.Row, CCOL_TYPE];

                        switch (type)
                        {
                            case NODETYPE.PROJECTNODE:
                                guid = (string)gridData[hitRow.Row, CCOL_NODEID];
                                break;
                            default:
                                guid = "";
                                break;
                        }

                        if (IsValidParent(catalognode, m_Source.PWBO.Project.GetProjectNode(guid)))
                        {
                            if (clipnode != null)
                            {
                                // The clipboard node is fetched again by its saved id rather than
                                // reusing clipnode, whose variable was reused only for the parent
                                // lookup.
                                m_Source.PWBO.UserInterface.Action.ProjectAddClipboardNode(
                                    clsGuid.GetGuid(), 
                                    m_Source.PWBO.Project.GetProjectNode(guid),
                                    m_Source.PWBO.Clipboard.GetClipboardNode(clipnodeid)
                                    );
                            }
                            else
                            {
                                m_Source.PWBO.UserInterface.Action.ProjectAddCatalogueNode(
                                    clsGuid.GetGuid(),
                                    m_Source.PWBO.Project.GetProjectNode(guid),
                                    catalognode
                                    );
                            }
                        }
                    }
                    this.Cursor = null;
                }
            }
        }

        /// <summary>
        /// Repeats the drop's id resolution and parent check on every drag-over, so the Move cursor
        /// appears only where the drop would be accepted. Header and empty areas get None.
        /// </summary>
        private void gridData_DragOver(object sender, DragEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hitRow;
            DragDropEffects effect = DragDropEffects.None;
            m_StartRowEditor = false;

            hitRow = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
            if (hitRow.Row > 0)
            {
                string guid = "";
                IQuaneVelClipboardNode clipnode = null;
                IQuaneVelCatalogueNode catalognode = null;

                if (e.Data.GetDataPresent(DataFormats.Text))
                {
                    guid = (string)e.Data.GetData(DataFormats.Text);
                    try
                    {
                        clipnode = m_Source.PWBO.Clipboard.GetClipboardNode(guid);
                    }
                    catch
                    {
                        clipnode = null;
                    }
                    if (clipnode == null)
                    {
                        foreach (IQuaneVelCatalogueNode node in m_Source.PWBO.Catalogue.Collection)
                        {
                            if (node.Id == guid)
                            {
                                catalognode = node;
                                break;
                            }
                        }
                    }
                    else
                    {
                        catalognode = clipnode.CatalogueObject;
                    }
                    if (catalognode != null)
                    {
                        NODETYPE type = (NODETYPE)gridData[hitRow.Row, CCOL_TYPE];

                        switch (type)
                        {
                            case NODETYPE.PROJECTNODE:
                                guid = (string)gridData[hitRow.Row, CCOL_NODEID];
                                break;
                            default:
                                guid = "";
                                break;
                        }
                        if (IsValidParent(catalognode, m_Source.PWBO.Project.GetProjectNode(guid)))
                        {
                            effect = DragDropEffects.Move;
                        }
                    }
                }
            }

            e.Effect = effect;
        }

        /// <summary>
        /// Only unmodified keys or Ctrl combinations are handled; any Shift or Alt makes both flags
        /// false. Delete, copy, cut and paste need user flag 3, and DeleteSelectedProjectNode also
        /// checks the role and refuses connected or online nodes.
        /// </summary>
        private void gridData_KeyDown(object sender, KeyEventArgs e)
        {
            bool bDirect = false;
            bool bCtrl = false;

            if (!e.Handled)
            {
                if (!(e.Shift | e.Alt))
                {
                    if (e.Control)
                    {
                        bCtrl = true;
                    }
                    else
                    {
                        bDirect = true;
                    }
                }
                if (bDirect)
                {
                    switch (e.KeyCode)
                    {
                        case Keys.Delete:
                            if (m_UserFlags[3])
                            {
                                DeleteSelectedProjectNode(true);
                                e.Handled = true;
                            }
                            break;
                        case Keys.F2:
                            // F2 renames only in the TAG column of an editable row. The root row
                            // has AllowEditing false, so it cannot be renamed. The txtEditor check
                            // prevents starting a second edit.
                            if ((gridData.Row > 0) && (gridData.Rows[gridData.Row].AllowEditing) && (gridData.Cols[gridData.ColSel].Name == CCOL_TAG) && (!txtEditor.Visible))
                            {
                                gridData.StartEditing();
                                e.Handled = true;
                            }
                            break;
                    }
                }
                if (bCtrl)
                {
                    switch (e.KeyCode)
                    {
                        case Keys.C:
                            if (m_UserFlags[3])
                            {
                                CopySelectedProjectNodeToClipboard();
                                e.Handled = true;
                            }
                            break;
                        case Keys.X:
                            if (m_UserFlags[3])
                            {
                                // Cut deletes without asking, and only if the copy reported
                                // success, so a node that could not be copied is never removed.
                                if (CopySelectedProjectNodeToClipboard())
                                {
                                    DeleteSelectedProjectNode(false);
                                }
                                e.Handled = true;
                            }
                            break;
                        case Keys.V:
                            if (m_UserFlags[3])
                            {
                                // Pastes the clipboard node selected in the business object under
                                // the currently selected project node.
                                m_Source.PWBO.UserInterface.Action.ProjectAddClipboardNode(
                                    clsGuid.GetGuid(), 
                                    GetSelectedProjectNode(), 
                                    m_Source.PWBO.SelectedClipboardNode 
                                    );
                                e.Handled = true;
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// A right-click on the header opens a column menu. A right-click on a data row asks the UI
        /// kernel for the device menu, passing null for the root row.
        /// </summary>
        private void gridData_MouseDown(object sender, MouseEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hitRow;

            m_LastMouseButton = e.Button;
            hitRow = gridData.HitTest(new Point(e.X, e.Y));
            if (e.Button == MouseButtons.Right)
            {

                if (hitRow.Row == 0)
                {
                    System.Windows.Forms.ContextMenu mnuContextMenu = new System.Windows.Forms.ContextMenu();
                    System.Windows.Forms.MenuItem mnuMenuItem;
                    string colname = "";
                    int item;

                    item = 0;
                    // m_HeaderToolTip has CCOL_ID_DEVICE + 1 = 10 entries, and GetColnameFromIndex
                    // names every index from 0 to 9. So menu positions 0 to 9 equal the column
                    // ids, and mnHeaderColumn_Click maps item.Index back to the column. The TAG
                    // item is disabled so that column cannot be hidden.
                    for (; item < m_HeaderToolTip.Length; item++)
                    {
                        colname = GetColnameFromIndex(item);
                        if (colname != "")
                        {
                            mnuMenuItem = new System.Windows.Forms.MenuItem(GetHeaderTooltip(colname));
                            mnuMenuItem.Checked = gridData.Cols[colname].Visible;
                            mnuMenuItem.Enabled = (item > CCOL_ID_TAG);
                            mnuMenuItem.Click += new System.EventHandler(mnHeaderColumn_Click);
                            mnuContextMenu.MenuItems.Add(item, mnuMenuItem);
                        }
                    }
                    // Positions 10 to 12 hold the separator and the two view items. Only the view
                    // not currently shown is enabled, and both call the same toggle.
                    mnuMenuItem = new System.Windows.Forms.MenuItem("-");
                    mnuContextMenu.MenuItems.Add(item++, mnuMenuItem);
                    mnuMenuItem = new System.Windows.Forms.MenuItem(m_TreeViewStr);
                    mnuMenuItem.Checked = !m_TableView;
                    mnuMenuItem.Enabled = m_TableView;
                    mnuMenuItem.Click += new System.EventHandler(mnHeaderTableView_Click);
                    mnuContextMenu.MenuItems.Add(item++, mnuMenuItem);
                    mnuMenuItem = new System.Windows.Forms.MenuItem(m_TableViewStr);
                    mnuMenuItem.Checked = m_TableView;
                    mnuMenuItem.Enabled = !m_TableView;
                    mnuMenuItem.Click += new System.EventHandler(mnHeaderTableView_Click);
                    mnuContextMenu.MenuItems.Add(item++, mnuMenuItem);
                    mnuContextMenu.Show(this, new System.Drawing.Point(e.X, e.Y));
                }
                else if (hitRow.Row > 0)
                {
                    IQuaneVelProjectNode node = null;
                    NODETYPE type = (NODETYPE)gridData[hitRow.Row, CCOL_TYPE];

                    switch (type)
                    {
                        case NODETYPE.PROJECTNODE:
                            node = m_Source.PWBO.Project.GetProjectNode((string)gridData[hitRow.Row, CCOL_NODEID]);
                            break;
                    }
                    if ((m_Source != null) && (m_Source.PWPOUiKernel != null))
                    {
                        m_Source.PWPOUiKernel.BeginShowDeviceMenu(clsGuid.GetGuid(), node, null, null);
                    }
                }
            }
            // The drag box is centred on the press point and is the system drag size.
            // gridData_MouseMove starts a drag only once the pointer leaves it.
            if (e.Button == MouseButtons.Left)
            {
                // If the mouse moves outside the rectangle, start the drag.
                m_DragBox = new Rectangle(new Point(e.X - (SystemInformation.DragSize.Width / 2), e.Y - (SystemInformation.DragSize.Height / 2)), SystemInformation.DragSize);
            }
            else
            {
                m_DragBox = Rectangle.Empty;
            }
        }

        /// <summary>
        /// Sets the tooltip for the cell under the pointer: the header tooltip for header cells,
        /// the device caption for most data columns, and diagnosis text plus timestamp for the
        /// status column. Rows whose tag equals the host-PC text get no status tooltip. It then
        /// starts a drag of the hovered project node's id when the drag conditions hold.
        /// </summary>
        private void gridData_MouseMove(object sender, MouseEventArgs e)
        {
            C1.Win.C1FlexGrid.HitTestInfo hitTest;
            string data;

            hitTest = gridData.HitTest(new Point(e.X, e.Y));
            if (hitTest.Row == 0 && hitTest.Column > -1)
            {
                data = GetHeaderTooltip(gridData.Cols[hitTest.Column].Name);
            }
            else if (hitTest.Row > 0)
            {
                string colUse = gridData.Cols[hitTest.Column].Name;
                if ((colUse != CCOL_TAG) && (colUse != CCOL_STATUS))
                {
                    data = (string)gridData[hitTest.Row, CCOL_DEVICE];
                }
                else if (colUse == CCOL_STATUS && gridData[hitTest.Row, CCOL_TAG].ToString() != m_HostPcStr)
                {
                    IQuaneVelProjectNodeDiagnosis diag = m_Source.PWBO.Project.GetProjectNode((string)gridData[hitTest.Row, CCOL_NODEID]) as IQuaneVelProjectNodeDiagnosis;
                    if (diag != null)
                    {
                        string textDiag = DiagnosisInfo.GetText(diag.State);
                        string textTimeStamp = (string)gridData[hitTest.Row, CCOL_TIMESTAMP];
                        if (string.IsNullOrEmpty(textTimeStamp))
                        {
                            data = textDiag;
                        }
                        else
                        {
                            data = textDiag + " - " + textTimeStamp;
                        }
                    }
                    else
                    {
                        data = "";
                    }
                }
                else
                {
                    data = "";
                }
            }
            else
            {
                data = "";
            }

            // The tooltip is assigned only when its text changes, so mouse moves within the same
            // cell leave it alone.
            if (ToolTip.GetToolTip(gridData) != data)
            {
                ToolTip.SetToolTip(gridData, data);
            }

            if (m_UserFlags[3] && (e.Button == MouseButtons.Left) &&
                (m_DragBox != Rectangle.Empty) && !m_DragBox.Contains(e.X, e.Y) && (hitTest.Row > 0)) // valid data row and not some kind of root 
            {
                string id;

                // Only project-node rows can be dragged. The root row returns without starting a
                // drag, and the tooltip above is already set.
                NODETYPE type = (NODETYPE)gridData[hitTest.Row, CCOL_TYPE];
                switch (type)
                {
                    case NODETYPE.PROJECTNODE:
                        id = (string)gridData[hitTest.Row, CCOL_NODEID];
                        break;
                    default:
                        return;
                }

                gridData.DoDragDrop(id, DragDropEffects.Move);
            }
        }

        private void gridData_MouseUp(object sender, MouseEventArgs e)
        {
            // Reset the rectangle if the mouse is not held
            m_DragBox = Rectangle.Empty;
        }

        /// <summary>
        /// A row change made by the user is sent to the business object as the new selection: the
        /// root row or no row selects nothing. Changes made by the code while ChangeBlocked is set
        /// are not reported. The plant view's selection is then moved to the first plant node that
        /// refers to the same project node, unless it already points there.
        /// </summary>
        private void gridData_RowColChange(object sender, System.EventArgs e)
        {
            m_StartRowEditor = false;
            if (!ChangeBlocked)
            {
                if (gridData.RowSel > 0)
                {
                    if (gridData[gridData.RowSel, CCOL_TYPE] != null)
                    {
                        switch ((NODETYPE)gridData[gridData.RowSel, CCOL_TYPE])
                        {
                            case NODETYPE.EMPTYROOT:
                                m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), null, null, null);
                                break;
                            case NODETYPE.PROJECTNODE:
                                m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), m_Source.PWBO.Project.GetProjectNode((string)(gridData[gridData.RowSel, CCOL_NODEID])), null, null);
                                break;
                        }
                    }
                }
                else
                {
                    m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), null, null, null);
                }

                IQuaneVelProjectNode projectnode = GetSelectedProjectNode();
                if (projectnode != null)
                {
                    if ((m_Source.PWBO.SelectedPlantNode == null) || (m_Source.PWBO.SelectedPlantNode.ProjectNode != projectnode))
                    {
                        foreach (IQuaneVelPlantNode node in m_Source.PWBO.Plant.Collection)
                        {
                            if (node.ProjectNode == projectnode)
                            {
                                m_Source.PWBO.BeginSetSelectedPlantNode(clsGuid.GetGuid(), node, null, null);
                                break;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies a rename of the TAG cell to the node by waiting on EndSetTagname for the result.
        /// If the rename fails, the editor text is reset to the node's current tag, so the cell
        /// keeps the old name. An unchanged tag makes no call.
        /// </summary>
        private void gridData_ValidateEdit(object sender, C1.Win.C1FlexGrid.ValidateEditEventArgs arg)
        {
            IAsyncResult curResult = null;

            if (gridData.Cols[arg.Col].Name == CCOL_TAG)
            {
                bool bOk = false;
                string tagname = gridData.Editor.Text;
                IQuaneVelProjectNode projnode = m_Source.PWBO.Project.GetProjectNode((string)(gridData[gridData.RowSel, CCOL_NODEID]));

                if ((projnode != null) && (projnode.Tagname != tagname))
                {
                    string id = clsGuid.GetGuid();
                    curResult = projnode.BeginSetTagname(id, tagname, null, null);
                    if (curResult != null)
                    {
                        bOk = projnode.EndSetTagname(curResult);
                    }
                    if (!bOk)
                    {
                        gridData.Editor.Text = projnode.Tagname;
                    }
                }
            }
        }

        private void gridData_Enter(object sender, EventArgs e)
        {
            ChangeHighlightStyle(true);
        }

        private void gridData_Leave(object sender, EventArgs e)
        {
            ChangeHighlightStyle(false);
        }

        /// <summary>
        /// Copies the original highlight once, and builds a grey inactive variant once. Each call
        /// then copies one of them into the live Highlight style, so the selected row looks active
        /// only while the grid has focus.
        /// </summary>
        private void ChangeHighlightStyle(bool bActivated)
        {
            if (!gridData.Styles.Contains("_HighlightOriginal"))
            {
                gridData.Styles.Add("_HighlightOriginal", gridData.Styles.Highlight);
            }

            if (!gridData.Styles.Contains("_HighlightInactive"))
            {
                CellStyle style = gridData.Styles.Add("_HighlightInactive", gridData.Styles.Highlight);
                style.BackColor = SystemColors.Control;
                style.ForeColor = SystemColors.WindowText;
                style.Border.Color = SystemColors.ControlLightLight;
                style.Border.Direction = BorderDirEnum.Vertical;
            }

            // update
            CellStyle stlSource = bActivated ? gridData.Styles["_HighlightOriginal"] : gridData.Styles["_HighlightInactive"] ;
            gridData.Styles.Highlight.BackColor = stlSource.BackColor;
            gridData.Styles.Highlight.ForeColor = stlSource.ForeColor;
            gridData.Styles.Highlight.Border.Color = stlSource.Border.Color;
            gridData.Styles.Highlight.Border.Direction = stlSource.Border.Direction;
        }

        /// <summary>
        /// System.Timers raises Elapsed on a pool thread, so StartEdit is posted to the UI thread.
        /// StartEdit then opens the editor only if no double-click or other grid action cleared
        /// m_StartRowEditor in the meantime.
        /// </summary>
        private void m_EditTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            if (m_UserFlags[2] && !this.IsDisposed)
            {
                this.BeginInvoke(new StartEditDelegate(StartEdit));
            }
        }

        /// <summary>
        /// item.Index is the menu position, which equals the column id, as built in
        /// gridData_MouseDown. A column shown again with a width under 2 gets its designer default
        /// width back, so it does not reappear collapsed.
        /// </summary>
        private void mnHeaderColumn_Click(object sender, System.EventArgs e)
        {
            PWDebug.TraceIn();
            System.Windows.Forms.MenuItem item = ((System.Windows.Forms.MenuItem)sender);
            string colname = "";

            colname = GetColnameFromIndex(item.Index);
            if (colname != "")
            {
                gridData.Cols[colname].Visible = !gridData.Cols[colname].Visible;
                if (gridData.Cols[colname].Visible && (gridData.Cols[colname].Width < 2))
                {
                    gridData.Cols[colname].Width = GetDefColWidth(colname);
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Switching to table view flattens every row, resets row styles and removes row 1, which
        /// in tree view is the host-PC root row. Switching back clears the rows and rebuilds
        /// through FillProjectview, which restores the root, nesting and sorting.
        /// SetProfileInformation also calls this method to apply a saved VIEWMODE.
        /// </summary>
        private void mnHeaderTableView_Click(object sender, System.EventArgs e)
        {
            PWDebug.TraceIn();

            m_TableView = !m_TableView;

            if (m_TableView)
            {
                if (gridData.Rows.Count > 1)
                {
                    this.Cursor = Cursors.WaitCursor;
                    CellStyle stlNormal = gridData.Styles[CSTYLE_NORMAL];
                    for (int curRow = 1; curRow < gridData.Rows.Count; curRow++)
                    {
                        gridData.Rows[curRow].Style = stlNormal;
                        gridData.Rows[curRow].IsNode = false;
                    }
                    // The loop reset every row style to NORMAL, so online styling is not shown
                    // again until the next connect-state update or refresh.
                    gridData.Rows.Remove(1);
                    this.Cursor = null;
                }
            }
            else
            {
                gridData.Rows.RemoveRange(1, gridData.Rows.Count - 1);
                FillProjectview(false, m_Source.PWBO.Project.Collection);
            }


            PWDebug.TraceOut();
        }

        /// <summary>
        /// Re-posts itself on the UI thread. It then sets the status icon, status sort value and
        /// timestamp of the matching row; a node without diagnosis data gets a blank timestamp.
        /// </summary>
        private void Diagnosis_ProjectNodeDiagnosisUpdateEvent(object sender, QuaneVelEventDiagnosisDataItemArgs e)
        {
            PWDebug.TraceIn();
            if (!this.IsDisposed)
            {
                int row;
                string id;

                if (this.InvokeRequired)
                {
                    EventHandler<QuaneVelEventDiagnosisDataItemArgs> meth = Diagnosis_ProjectNodeDiagnosisUpdateEvent;
                    this.BeginInvoke(meth, sender, e);
                }
                else
                {
                    id = e.DataItem.Node.Id;

                    for (row = 1; row < gridData.Rows.Count; row++)
                    {
                        if ((string)gridData[row, CCOL_NODEID] == id)
                        {
                            IQuaneVelProjectNodeDiagnosis diag = e.DataItem.Node as IQuaneVelProjectNodeDiagnosis;
                            UpdateProjectNodeState(row, diag);

                            if (diag != null)
                            {
                                UpdateProjectNodeTimeStamp(row, diag.TimeStamp);
                            }
                            else
                            {
                                UpdateProjectNodeTimeStamp(row, DateTime.MinValue);
                            }
                            break;
                        }
                    }
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// The bold online styles are rebuilt from the current NORMAL font, so they follow font
        /// changes. Lookup failures are ignored.
        /// </summary>
        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);
            try
            {
                gridData.Styles[CSTYLE_ONLINE].Font = new Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
                gridData.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(gridData.Styles["NORMAL"].Font, FontStyle.Bold);
            }
            catch
            {
                // DoNothing
            }
        }
    }
}

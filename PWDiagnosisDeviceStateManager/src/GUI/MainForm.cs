/*
 * Provides the device state manager screen: a protocol grid with check boxes and a tree grid of
 * device nodes built from a Manager, from which the user starts one-shot or cyclical diagnosis
 * scans through the kernel's diagnosis interface. OnControlInitialise subscribes to diagnosis
 * events and calls RebuildNodesAndGrids, which disposes any previous Manager, creates a new one,
 * fills both grids and reapplies the stored sort; OnLoad then restores window, column and sort
 * settings from the registry, and OnControlUnload cancels scans, unhooks events and writes those
 * settings back. Manager and diagnosis events may arrive on other threads and are reposted to the
 * UI thread with BeginInvoke before rows are restyled or refilled. Rows are found by scanning
 * their UserData, which holds a PWNode in the tree and a QuaneVelProtocol in the protocol grid,
 * and all row styling goes through UpdateDsmNodeRowStyle under a lock shared with the highlight
 * methods.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using Microsoft.Win32;
using PWBaseAddin.BaseControls;
using PWDiagnosisDeviceStateManager.BusinessObjects;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using PWUtil5.ButtonLibrary;

namespace PWDiagnosisDeviceStateManager.GUI
{
    /// <summary>
    /// Add-in control hosting the whole screen; code run from OnLoad dereferences m_Manager, so a
    /// Manager must already exist from an earlier RebuildNodesAndGrids call when the form loads.
    /// </summary>
    public class MainForm : ctrlPWBaseAddinControl
    {
        // controls
        private System.Windows.Forms.Panel panelButtons;
        private System.Windows.Forms.GroupBox groupBoxProtocols;
        private System.Windows.Forms.GroupBox groupBoxTreeDisplay;
        private C1.Win.C1FlexGrid.C1FlexGrid gridProtocols;
        private C1.Win.C1FlexGrid.C1FlexGrid gridTree;
        private System.Windows.Forms.GroupBox gbSelection;
        private System.Windows.Forms.ImageList mImageList;
        private System.Windows.Forms.ToolTip mToolTip;
        private System.Windows.Forms.Panel panelStatusBar;
        private System.Windows.Forms.StatusStrip statusStrip;
        private System.Windows.Forms.Panel panelMain;
        private System.Windows.Forms.Panel panelSubstructure;
        private System.Windows.Forms.Panel panelProtocolSection;
        private System.Windows.Forms.Panel panelGrids;
        private System.Windows.Forms.Panel panelBody;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelCylceCount;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelLastCycleTime;
        private PWUtil5.ButtonLibrary.CommandButton bCloseShowStateView;
        private System.Windows.Forms.GroupBox groupBoxSummary;
        private System.Windows.Forms.PictureBox pictureBoxSummary;
        private System.Windows.Forms.Label labelSummary;
        private PWUtil5.ButtonLibrary.CommandButton bSelectNone;
        private PWUtil5.ButtonLibrary.CommandButton bSelectAll;
        private System.Windows.Forms.GroupBox gbAction;
        private System.Windows.Forms.Label labelCycicalSeconds;
        private System.Windows.Forms.NumericUpDown numericUpDown;
        private PWUtil5.ButtonLibrary.CommandButton bReadDeviceStateCyclical;
        private PWUtil5.ButtonLibrary.CommandButton bReadDeviceState;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelMinCycleTime;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabelMaxCycleTime;
        private System.ComponentModel.IContainer components;

        // member variables
        private PWNode mRootNode;
        /// <summary>
        /// Replaced on every rebuild: the form subscribes to its three events right after creating
        /// it and unsubscribes and disposes it in RememberSelectedNodesAndUnregisterEvents, so only
        /// one Manager is hooked to the form at a time.
        /// </summary>
        private Manager m_Manager;
        /// <summary>
        /// True only while Manager_ReselectProtocol ticks a protocol row, so
        /// gridProtocols_CellChanged updates the protocol list without running SelectByProtocol
        /// over the tree again.
        /// </summary>
        private bool OnGoingReselection;
        /// <summary>
        /// Host add-in object cast from SourceObject in OnControlInitialise; OnControlUnload sets
        /// it to null at its end and checks it first, so the unload cleanup runs only while it is
        /// set.
        /// </summary>
        private AddinBase m_Source;
        /// <summary>
        /// Row index from the hit test of the last mouse-down; it is 0 for the title row and
        /// negative when the click missed every row, which the double-click handler filters out
        /// with the &gt; 0 check.
        /// </summary>
        private int mLastClickedRowIndex;
        /// <summary>
        /// Node of the last left click on a node row; scans take the selection away from this row
        /// while it is being scanned and re-select it when a scan ends.
        /// </summary>
        private PWNode mLastClickedNode;
        /// <summary>
        /// Number of cycles reported as finished since the current cyclical scan was started; reset
        /// to 0 on start.
        /// </summary>
        private int m_CycleCount;
        /// <summary>
        /// Duration of the last finished cycle in seconds, already rounded to one decimal by the
        /// cycle-finished handler.
        /// </summary>
        private double m_CycleTimeRequired;
        /// <summary>
        /// Max starts at double.MinValue and min at double.MaxValue so the first finished cycle
        /// replaces both; UpdateCycleTimeState shows 0.0 while either still holds its starting
        /// value.
        /// </summary>
        private double m_CycleTimeRequiredMax = double.MinValue;
        private double m_CycleTimeRequiredMin = double.MaxValue;
        /// <summary>
        /// Status bar texts and tooltips; SetLanguage replaces them with localized strings, and the
        /// {0} placeholders receive the seconds already formatted as text with one decimal.
        /// </summary>
        private string m_CycleCountText = "Count of completed cycles:";
        private string mCycleCountTooltip = "Total number of completed cycles";
        private string m_CycleTimeReallyRequiredText = "Last cycle time: {0} s";
        private string mCycleTimeReallyRequiredTooltip = "The time the last cycle consumed";
        private string m_CycleTimeMinText = "Shortest cycle time: {0} s";
        private string mCycleTimeMinTooltip = "The shortest time a cycle consumed";
        private string m_CycleTimeMaxText = "Longest cycle time: {0} s";
        private string mCycleTimeMaxTooltip = "The longest time a cycle consumed";
        /// <summary>
        /// True from a successful cyclical start until Diagnosis_DiagnosisUpdateEvent clears it;
        /// decides whether the cyclical button starts a scan or requests cancellation.
        /// </summary>
        private bool mIsCyclicalScanActive;
        /// <summary>
        /// Display column name of the last sort, before mapping to a *_SORT column; when empty no
        /// sort is reapplied after a rebuild and an empty column name is saved.
        /// </summary>
        private string mSortColumnName = String.Empty;
        private SortFlags mSortOrder = SortFlags.Ascending;
        /// <summary>
        /// Set when the host opens the control with the view-menu marker; the Manager then gets
        /// null instead of the stored root node, and a missing persisted selection does not select
        /// all nodes.
        /// </summary>
        private bool m_IsStartedViaMenuView;
        /// <summary>
        /// Text for the online state entry of the header context menu; that column's header shows
        /// an icon, so its text is kept here instead of in the column caption.
        /// </summary>
        private string mOnlinStateColumnName = "Online state";
        private List<PWNode> mNodesToScanSorted = new List<PWNode>();
        /// <summary>
        /// One-shot counterpart of mIsCyclicalScanActive, cleared by the same diagnosis update
        /// event.
        /// </summary>
        private bool mIsOneShotScanActive;
        /// <summary>
        /// Filled in OnControlInitialise: index 0 compares the user role with OperatorType, then
        /// MaintenanceType, ParametrizationType, FactoryType and DesignerType up to index 4, each
        /// true when the role is at least that level.
        /// </summary>
        private bool[] m_UserFlags = new bool[5];

        // connection state

        // indexes of the icons in mImageList
        private const int mStateConnectedOffline = 0;
        /// <summary>
        /// These indexes pick images by position in mImageList, whose keys InitializeComponent sets
        /// in the same order; UpdateDsmNodeRowStyle also writes some of them as ONLINESTATE_SORT
        /// keys, so Offline sorts as 1 and Online as 3.
        /// </summary>
        private const int mStateNoConnection = 1;
        private const int mStateUnknown = 2;
        private const int mStateConnectedOnline = 3;
        /// <summary>
        /// Icon shown in the header cell of the online state column; it is stored directly in that
        /// cell, so gridTree_BeforeSort puts it back after clearing the sort glyph there.
        /// </summary>
        private const int mOnlineState = 4;
        /// <summary>
        /// Lock shared by UpdateDsmNodeRowStyle, HighLightCurrentlyScannedNode and
        /// RemoveScanHighLightFromRows; C# monitors are reentrant, so the highlight methods can
        /// call UpdateDsmNodeRowStyle while already holding it on the same thread.
        /// </summary>
        private object mProtectUpdateOfConnectState = new object();

        // row styles
        private const string CSTYLE_OFFLINE = "NORMAL";
        /// <summary>
        /// Style names looked up in gridTree.Styles; SetOnlineStylesToFlexGrid derives the bold
        /// fonts of the ONLINE, ONLINEHIGHLIGHT and SCANHIGHLIGHT styles from the NORMAL style's
        /// font.
        /// </summary>
        private const string CSTYLE_NORMAL = "NORMAL";
        private const string CSTYLE_ONLINE = "ONLINE";
        private const string CSTYLE_ONLINEHIGHLIGHT = "ONLINEHIGHLIGHT";
        private const string CSTYLE_SCAN_HIGHLIGHT = "SCANHIGHLIGHT";

        /// <summary>
        /// Enum values double as column indexes, as in GetCellCheck(row, (int)Columns.SELECTED),
        /// and their names are used as grid column names; the *_SORT columns hold numeric keys that
        /// Sort uses in place of the displayed STATUS, ONLINESTATE and ADDRESS values.
        /// </summary>
        private enum Columns
        {
            SELECTED = 1,
            NAME,
            ADDRESS,
            ONLINESTATE,
            STATUS,
            TIMESTAMP,
            DEVICETYPE,
            ONLINESTATE_SORT,
            STATUS_SORT,
            ADDRESS_SORT
        }

        private string mLastClickedNodeStyleName = String.Empty;

        // constants
        private const int DUMMY_ROOT_NODE_ROW_INDEX = 1;
        /// <summary>
        /// Row 0 is the title bar and row 1 the hidden dummy root that ShowTree inserts, so node
        /// rows start at index 2.
        /// </summary>
        private const int FIRST_NODE_ROW_INDEX = 2;

        private const int TITEL_BAR_ROW_INDEX = 0;
        private const string COL_SERIAL_NO_NAME = "Serial No";
        /// <summary>
        /// Design-time font scale units; UpdateAutoScrollMinSizeToCurrentFontScaling overwrites
        /// both with the ratio of the current scale to them and multiplies AutoScrollMinSize by
        /// that ratio.
        /// </summary>
        private float mCurrentAutoScaleDimensionsFactorXAtDesignTime = 6f;
        private float mCurrentAutoScaleDimensionsFactorYAtDesignTime = 13f;
        /// <summary>
        /// Kernel object and its diagnosis service, taken from m_Source in OnControlInitialise and
        /// set to null in OnControlUnload.
        /// </summary>
        private IQuaneVelKernel m_PWBO;
        private IQuaneVelDiagnosis m_Diagnosis;

        /// <summary>
        /// Wires the tree events the designer code does not hook, derives the bold styles, places
        /// the online state header icon and starts with the inactive highlight because the tree has
        /// no focus yet.
        /// </summary>
        public MainForm()
        {
            InitializeComponent();
            Font = new Font(SystemInformation.MenuFont, FontStyle.Regular);
            gridTree.BeforeDoubleClick += gridTree_BeforeDoubleClick;
            gridTree.BeforeSort += gridTree_BeforeSort;
            gridTree.AfterSort += gridTree_AfterSort;

            // A failure here is swallowed, so a missing style or column name leaves the form
            // without bold styles or the header icon instead of stopping construction.
            try
            {
                gridTree.Enter += gridTree_Enter;
                gridTree.Leave += gridTree_Leave;

                SetOnlineStylesToFlexGrid();
                // center image in cell for columnn online state
                // note: store image directly in cell to prevent losing images when using styles
                gridTree.SetCellImage(
                    TITEL_BAR_ROW_INDEX, gridTree.Cols[Columns.ONLINESTATE.ToString()].Index,
                    mImageList.Images[mOnlineState]);
            }
            catch (Exception)
            {
            }

            // Must run before any Enter event so that _HighlightOriginal saves the grid's
            // untouched Highlight colours before they are first replaced with the inactive ones.
            ChangeHighlightStyle(false);

            SetQuaneVelDescriptor("{98987B39-E17C-417e-9EEA-BFE64EF0798D}", "");
            // Loads the icon from an embedded resource looked up relative to the namespace of this
            // type.
            Icon = new Icon(GetType(), "MONITOR.ICO");
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">
        /// true if managed resources should be disposed; otherwise, false.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-style setup that creates the controls, applies sizes and texts from the form
        /// resources, nests the panels and hooks clicks and grid events; the cycle time selector is
        /// limited to 1 to 99999 seconds with 1 as the initial value, which
        /// ReadCyleTimeFromRegistry uses as its default.
        /// </summary>
        private void InitializeComponent()
        {
            components = new Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.panelButtons = new System.Windows.Forms.Panel();
            this.bCloseShowStateView = new PWUtil5.ButtonLibrary.CommandButton();
            this.gbSelection = new System.Windows.Forms.GroupBox();
            this.bSelectNone = new PWUtil5.ButtonLibrary.CommandButton();
            this.bSelectAll = new PWUtil5.ButtonLibrary.CommandButton();
            this.groupBoxSummary = new System.Windows.Forms.GroupBox();
            this.pictureBoxSummary = new System.Windows.Forms.PictureBox();
            this.labelSummary = new System.Windows.Forms.Label();
            this.gbAction = new System.Windows.Forms.GroupBox();
            this.bReadDeviceStateCyclical = new PWUtil5.ButtonLibrary.CommandButton();
            this.labelCycicalSeconds = new System.Windows.Forms.Label();
            this.numericUpDown = new System.Windows.Forms.NumericUpDown();
            this.bReadDeviceState = new PWUtil5.ButtonLibrary.CommandButton();
            this.groupBoxProtocols = new System.Windows.Forms.GroupBox();
            this.gridProtocols = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.groupBoxTreeDisplay = new System.Windows.Forms.GroupBox();
            this.gridTree = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.mImageList = new System.Windows.Forms.ImageList(this.components);
            this.mToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.panelStatusBar = new System.Windows.Forms.Panel();
            this.statusStrip = new System.Windows.Forms.StatusStrip();
            this.toolStripStatusLabelCylceCount = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabelLastCycleTime = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabelMinCycleTime = new System.Windows.Forms.ToolStripStatusLabel();
            this.toolStripStatusLabelMaxCycleTime = new System.Windows.Forms.ToolStripStatusLabel();
            this.panelMain = new System.Windows.Forms.Panel();
            this.panelBody = new System.Windows.Forms.Panel();
            this.panelGrids = new System.Windows.Forms.Panel();
            this.panelSubstructure = new System.Windows.Forms.Panel();
            this.panelProtocolSection = new System.Windows.Forms.Panel();
            this.panelButtons.SuspendLayout();
            this.gbSelection.SuspendLayout();
            this.groupBoxSummary.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSummary)).BeginInit();
            this.gbAction.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown)).BeginInit();
            this.groupBoxProtocols.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridProtocols)).BeginInit();
            this.groupBoxTreeDisplay.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridTree)).BeginInit();
            this.panelStatusBar.SuspendLayout();
            this.statusStrip.SuspendLayout();
            this.panelMain.SuspendLayout();
            this.panelBody.SuspendLayout();
            this.panelGrids.SuspendLayout();
            this.panelSubstructure.SuspendLayout();
            this.panelProtocolSection.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelButtons
            // 
            this.panelButtons.Controls.Add(this.bCloseShowStateView);
            this.panelButtons.Controls.Add(this.gbSelection);
            this.panelButtons.Controls.Add(this.groupBoxSummary);
            this.panelButtons.Controls.Add(this.gbAction);
            resources.ApplyResources(this.panelButtons, "panelButtons");
            this.panelButtons.Name = "panelButtons";
            // 
            // bCloseShowStateView
            // 
            resources.ApplyResources(this.bCloseShowStateView, "bCloseShowStateView");
            this.bCloseShowStateView.Name = "bCloseShowStateView";
            this.bCloseShowStateView.UseVisualStyleBackColor = true;
            this.bCloseShowStateView.Click += new System.EventHandler(this.bCloseShowStateView_Click);
            // 
            // gbSelection
            // 
            resources.ApplyResources(this.gbSelection, "gbSelection");
            this.gbSelection.Controls.Add(this.bSelectNone);
            this.gbSelection.Controls.Add(this.bSelectAll);
            this.gbSelection.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbSelection.Name = "gbSelection";
            this.gbSelection.TabStop = false;
            // 
            // bSelectNone
            // 
            resources.ApplyResources(this.bSelectNone, "bSelectNone");
            this.bSelectNone.Name = "bSelectNone";
            this.bSelectNone.Click += new System.EventHandler(this.bSelectNone_Click);
            // 
            // bSelectAll
            // 
            resources.ApplyResources(this.bSelectAll, "bSelectAll");
            this.bSelectAll.Name = "bSelectAll";
            this.bSelectAll.Click += new System.EventHandler(this.bSelectAll_Click);
            // 
            // groupBoxSummary
            // 
            resources.ApplyResources(this.groupBoxSummary, "groupBoxSummary");
            this.groupBoxSummary.Controls.Add(this.pictureBoxSummary);
            this.groupBoxSummary.Controls.Add(this.labelSummary);
            this.groupBoxSummary.Name = "groupBoxSummary";
            this.groupBoxSummary.TabStop = false;
            // 
            // pictureBoxSummary
            // 
            resources.ApplyResources(this.pictureBoxSummary, "pictureBoxSummary");
            this.pictureBoxSummary.Name = "pictureBoxSummary";
            this.pictureBoxSummary.TabStop = false;
            // 
            // labelSummary
            // 
            resources.ApplyResources(this.labelSummary, "labelSummary");
            this.labelSummary.Name = "labelSummary";
            // 
            // gbAction
            // 
            resources.ApplyResources(this.gbAction, "gbAction");
            this.gbAction.Controls.Add(this.bReadDeviceStateCyclical);
            this.gbAction.Controls.Add(this.labelCycicalSeconds);
            this.gbAction.Controls.Add(this.numericUpDown);
            this.gbAction.Controls.Add(this.bReadDeviceState);
            this.gbAction.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.gbAction.Name = "gbAction";
            this.gbAction.TabStop = false;
            // 
            // bReadDeviceStateCyclical
            // 
            resources.ApplyResources(this.bReadDeviceStateCyclical, "bReadDeviceStateCyclical");
            this.bReadDeviceStateCyclical.Name = "bReadDeviceStateCyclical";
            this.bReadDeviceStateCyclical.Click += new System.EventHandler(this.bReadDeviceStateCyclical_Click);
            // 
            // labelCycicalSeconds
            // 
            resources.ApplyResources(this.labelCycicalSeconds, "labelCycicalSeconds");
            this.labelCycicalSeconds.Name = "labelCycicalSeconds";
            // 
            // numericUpDown
            // 
            resources.ApplyResources(this.numericUpDown, "numericUpDown");
            this.numericUpDown.Maximum = new decimal(new int[] {
            99999,
            0,
            0,
            0});
            this.numericUpDown.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            this.numericUpDown.Name = "numericUpDown";
            this.numericUpDown.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // bReadDeviceState
            // 
            resources.ApplyResources(this.bReadDeviceState, "bReadDeviceState");
            this.bReadDeviceState.Name = "bReadDeviceState";
            this.bReadDeviceState.Click += new System.EventHandler(this.bReadDeviceState_Click);
            // 
            // groupBoxProtocols
            // 
            this.groupBoxProtocols.Controls.Add(this.gridProtocols);
            resources.ApplyResources(this.groupBoxProtocols, "groupBoxProtocols");
            this.groupBoxProtocols.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.groupBoxProtocols.Name = "groupBoxProtocols";
            this.groupBoxProtocols.TabStop = false;
            // 
            // gridProtocols
            // 
            resources.ApplyResources(this.gridProtocols, "gridProtocols");
            this.gridProtocols.ExtendLastCol = true;
            this.gridProtocols.HighLight = C1.Win.C1FlexGrid.HighLightEnum.WithFocus;
            this.gridProtocols.Name = "gridProtocols";
            this.gridProtocols.Rows.DefaultSize = 17;
            this.gridProtocols.CellChanged += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridProtocols_CellChanged);
            // 
            // groupBoxTreeDisplay
            // 
            this.groupBoxTreeDisplay.Controls.Add(this.gridTree);
            resources.ApplyResources(this.groupBoxTreeDisplay, "groupBoxTreeDisplay");
            this.groupBoxTreeDisplay.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.groupBoxTreeDisplay.Name = "groupBoxTreeDisplay";
            this.groupBoxTreeDisplay.TabStop = false;
            // 
            // gridTree
            // 
            resources.ApplyResources(this.gridTree, "gridTree");
            this.gridTree.ExtendLastCol = true;
            this.gridTree.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridTree.Name = "gridTree";
            this.gridTree.Rows.DefaultSize = 17;
            this.gridTree.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridTree.CellChanged += new C1.Win.C1FlexGrid.RowColEventHandler(this.fgTree_CellChanged);
            this.gridTree.MouseDown += new System.Windows.Forms.MouseEventHandler(this.fgTree_MouseDown);
            this.gridTree.MouseMove += new System.Windows.Forms.MouseEventHandler(this.fgTree_MouseMove);
            // 
            // mImageList
            // 
            this.mImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("mImageList.ImageStream")));
            this.mImageList.TransparentColor = System.Drawing.Color.Transparent;
            this.mImageList.Images.SetKeyName(0, "Connected.bmp");
            this.mImageList.Images.SetKeyName(1, "NotConnected.bmp");
            this.mImageList.Images.SetKeyName(2, "Unkown.ico");
            this.mImageList.Images.SetKeyName(3, "ConnectedOnline.bmp");
            this.mImageList.Images.SetKeyName(4, "connect16.ico");
            // 
            // panelStatusBar
            // 
            this.panelStatusBar.Controls.Add(this.statusStrip);
            resources.ApplyResources(this.panelStatusBar, "panelStatusBar");
            this.panelStatusBar.Name = "panelStatusBar";
            // 
            // statusStrip
            // 
            this.statusStrip.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabelCylceCount,
            this.toolStripStatusLabelLastCycleTime,
            this.toolStripStatusLabelMinCycleTime,
            this.toolStripStatusLabelMaxCycleTime});
            resources.ApplyResources(this.statusStrip, "statusStrip");
            this.statusStrip.Name = "statusStrip";
            this.statusStrip.ShowItemToolTips = true;
            // 
            // toolStripStatusLabelCylceCount
            // 
            this.toolStripStatusLabelCylceCount.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((System.Windows.Forms.ToolStripStatusLabelBorderSides.Right | System.Windows.Forms.ToolStripStatusLabelBorderSides.None)));
            this.toolStripStatusLabelCylceCount.Name = "toolStripStatusLabelCylceCount";
            resources.ApplyResources(this.toolStripStatusLabelCylceCount, "toolStripStatusLabelCylceCount");
            // 
            // toolStripStatusLabelLastCycleTime
            // 
            this.toolStripStatusLabelLastCycleTime.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((System.Windows.Forms.ToolStripStatusLabelBorderSides.Right | System.Windows.Forms.ToolStripStatusLabelBorderSides.None)));
            this.toolStripStatusLabelLastCycleTime.Name = "toolStripStatusLabelLastCycleTime";
            resources.ApplyResources(this.toolStripStatusLabelLastCycleTime, "toolStripStatusLabelLastCycleTime");
            // 
            // toolStripStatusLabelMinCycleTime
            // 
            this.toolStripStatusLabelMinCycleTime.BorderSides = ((System.Windows.Forms.ToolStripStatusLabelBorderSides)((System.Windows.Forms.ToolStripStatusLabelBorderSides.Right | System.Windows.Forms.ToolStripStatusLabelBorderSides.None)));
            this.toolStripStatusLabelMinCycleTime.Name = "toolStripStatusLabelMinCycleTime";
            resources.ApplyResources(this.toolStripStatusLabelMinCycleTime, "toolStripStatusLabelMinCycleTime");
            // 
            // toolStripStatusLabelMaxCycleTime
            // 
            this.toolStripStatusLabelMaxCycleTime.Name = "toolStripStatusLabelMaxCycleTime";
            resources.ApplyResources(this.toolStripStatusLabelMaxCycleTime, "toolStripStatusLabelMaxCycleTime");
            // 
            // panelMain
            // 
            resources.ApplyResources(this.panelMain, "panelMain");
            this.panelMain.Controls.Add(this.panelBody);
            this.panelMain.Controls.Add(this.panelStatusBar);
            this.panelMain.Name = "panelMain";
            // 
            // panelBody
            // 
            this.panelBody.Controls.Add(this.panelGrids);
            this.panelBody.Controls.Add(this.panelButtons);
            resources.ApplyResources(this.panelBody, "panelBody");
            this.panelBody.Name = "panelBody";
            // 
            // panelGrids
            // 
            this.panelGrids.Controls.Add(this.panelSubstructure);
            this.panelGrids.Controls.Add(this.panelProtocolSection);
            resources.ApplyResources(this.panelGrids, "panelGrids");
            this.panelGrids.Name = "panelGrids";
            // 
            // panelSubstructure
            // 
            this.panelSubstructure.Controls.Add(this.groupBoxTreeDisplay);
            resources.ApplyResources(this.panelSubstructure, "panelSubstructure");
            this.panelSubstructure.Name = "panelSubstructure";
            // 
            // panelProtocolSection
            // 
            this.panelProtocolSection.Controls.Add(this.groupBoxProtocols);
            resources.ApplyResources(this.panelProtocolSection, "panelProtocolSection");
            this.panelProtocolSection.Name = "panelProtocolSection";
            // 
            // MainForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.panelMain);
            this.Name = "MainForm";
            this.panelButtons.ResumeLayout(false);
            this.panelButtons.PerformLayout();
            this.gbSelection.ResumeLayout(false);
            this.groupBoxSummary.ResumeLayout(false);
            this.groupBoxSummary.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSummary)).EndInit();
            this.gbAction.ResumeLayout(false);
            this.gbAction.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown)).EndInit();
            this.groupBoxProtocols.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridProtocols)).EndInit();
            this.groupBoxTreeDisplay.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridTree)).EndInit();
            this.panelStatusBar.ResumeLayout(false);
            this.panelStatusBar.PerformLayout();
            this.statusStrip.ResumeLayout(false);
            this.statusStrip.PerformLayout();
            this.panelMain.ResumeLayout(false);
            this.panelBody.ResumeLayout(false);
            this.panelGrids.ResumeLayout(false);
            this.panelSubstructure.ResumeLayout(false);
            this.panelProtocolSection.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #region form load, unload, language

        /// <summary>
        /// Update the timing information in the status bar of the window.
        /// </summary>
        private void UpdateCycleTimeState()
        {
            // Renders the four status labels from the statistics fields; before any cycle the
            // sentinels turn into 0.0, so the labels read for example 'Shortest cycle time: 0.0
            // s'.
            double shownSeconds = 0.0;

            // Format F1 writes one decimal with the current culture's separator, so 1.5 shows as
            // '1.5' or '1,5'.
            toolStripStatusLabelLastCycleTime.Text = string.Format(m_CycleTimeReallyRequiredText,
                m_CycleTimeRequired.ToString("F1"));
            toolStripStatusLabelCylceCount.Text = m_CycleCountText + " " + m_CycleCount.ToString();

            shownSeconds = m_CycleTimeRequiredMin;
            if (shownSeconds == double.MaxValue)
            {
                shownSeconds = 0.0;
            }
            toolStripStatusLabelMinCycleTime.Text = string.Format(m_CycleTimeMinText,
                shownSeconds.ToString("F1"));

            shownSeconds = m_CycleTimeRequiredMax;
            if (shownSeconds == double.MinValue)
            {
                shownSeconds = 0.0;
            }
            toolStripStatusLabelMaxCycleTime.Text = string.Format(m_CycleTimeMaxText,
                shownSeconds.ToString("F1"));
        }

        /// <summary>
        /// Get the value for the cycle time from the registry.
        /// </summary>
        /// <returns>Value for cycle time.</returns>
        private decimal ReadCyleTimeFromRegistry()
        {
            // The default is the selector minimum; assigning a value outside the selector's range
            // to Value throws.
            decimal cycleTime = numericUpDown.Minimum;

            #region {0BC4953A-1E61-49c3-8CC9-D033EB1E04EE}

            // Reads CycleTime from the local machine key and falls back to the selector minimum
            // when the value is missing; a stored string such as '5', as written by
            // SaveCycleTimeToRegistry, converts to 5, while a non-numeric string throws up to
            // OnControlInitialise.
            cycleTime = Convert.ToDecimal(
                clsRegistry.GetRegValue(
                    Registry.LocalMachine,
                    @"Software\QuaneVel\QuaneVel 4.0\",
                    @"PWADDIN\{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                    "CycleTime",
                    numericUpDown.Minimum));

            #endregion

            return cycleTime;
        }

        /// <summary>
        /// Keep the state image near the title of the state group.
        /// </summary>
        private void AdjustSummaryPictureBoxPosition()
        {
            // Puts the image 2 px right of the label's right edge and 2 px above its top, so a
            // label at (10, 20) with width 150 gives (162, 18); UpdateDeviceStateSummary calls it
            // again after changing the label text.
            int x, y;
            Point p = labelSummary.Location;

            #region {2ECF0DF5-6194-47ca-92F5-8DF42B11F0BD}

            x = p.X + labelSummary.Width + 2;
            y = labelSummary.Location.Y - 2;
            pictureBoxSummary.Location = new Point(x, y);

            #endregion
        }

        /// <summary>
        /// Style definitions for the tree
        /// </summary>
        private void SetOnlineStylesToFlexGrid()
        {
            // Each style gets a bold copy of the NORMAL font as a separate Font object, so
            // OnFontChanged must call this again to follow later font changes.
            gridTree.Styles[CSTYLE_ONLINE].Font = new Font(gridTree.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
            gridTree.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(gridTree.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
            gridTree.Styles[CSTYLE_SCAN_HIGHLIGHT].Font = new Font(gridTree.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
        }

        #endregion

        // ************************************************************************
        /// <summary>
        /// Changes the highlight style of the flexgrid
        /// </summary>
        /// <param name="activated">Flag if activated is true</param>
        // ************************************************************************
        private void ChangeHighlightStyle(bool activated)
        {
            // The two saved styles are created once; the first call comes from the constructor, so
            // _HighlightOriginal captures the grid's original Highlight before the inactive
            // colours overwrite it.
            try
            {
                // Save original HighlightBackground
                if (!gridTree.Styles.Contains("_HighlightOriginal"))
                {
                    gridTree.Styles.Add("_HighlightOriginal", gridTree.Styles.Highlight);
                }

                // Save inactive HighlightBackground
                if (!(gridTree.Styles.Contains("_HighlightInactive")))
                {
                    // Grey control background with a vertical border, used for the selected row
                    // while the tree does not have focus.
                    C1.Win.C1FlexGrid.CellStyle GsNewHighlight = gridTree.Styles.Add("_HighlightInactive", gridTree.Styles.Highlight);
                    GsNewHighlight.BackColor = SystemColors.Control;
                    GsNewHighlight.ForeColor = SystemColors.WindowText;
                    GsNewHighlight.Border.Color = SystemColors.ControlLightLight;
                    GsNewHighlight.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Vertical;
                }

                // Change HighlightBackground
                C1.Win.C1FlexGrid.CellStyle GsHighlight;

                if (activated == true)
                {
                    GsHighlight = gridTree.Styles["_HighlightOriginal"];
                }
                else
                {
                    GsHighlight = gridTree.Styles["_HighlightInactive"];
                }

                // Copies single properties into the live Highlight style rather than replacing the
                // object, so the grid keeps using its own Highlight style.
                gridTree.Styles.Highlight.BackColor = GsHighlight.BackColor;
                gridTree.Styles.Highlight.ForeColor = GsHighlight.ForeColor;
                gridTree.Styles.Highlight.Border.Color = GsHighlight.Border.Color;
                gridTree.Styles.Highlight.Border.Direction = GsHighlight.Border.Direction;
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        /// <summary>
        /// Opens the project node associated to the given row.
        /// </summary>
        /// <param name="row">Index of the row to use.</param>
        private void EditNode(int row)
        {
            // Runs through BeginInvoke from the double-click handler with the row of the preceding
            // mouse-down; rows without a PWNode, such as the dummy root, are ignored.
            PWNode n = gridTree.Rows[row].UserData as PWNode;

            if (n != null)
            {
                // Asks the host UI kernel to run its project edit action for this node's project
                // node.
                m_Source.UIKernel.Action.DoProjectNodeAction(clsGuid.GetGuid(false), n.ProjectNode, QuaneVelEnumUserinterfaceType.ProjectEdit, "");
            }
        }

        /// <summary>
        /// Sorts the data in the flex grid.
        /// </summary>
        /// <param name="colName">Name of the column to sort for.</param>
        /// <param name="order">Sort order to use.</param>
        /// <param name="flexGrid">The flex grid to use.</param>
        private void Sort(string colName, SortFlags order, C1.Win.C1FlexGrid.C1FlexGrid flexGrid)
        {
            // The display name and order are stored before mapping, so saving and later reapplying
            // use the name the user clicked, not the *_SORT column.
            mSortColumnName = colName;
            mSortOrder = order;

            colName = GetSortColumnName(colName);

            int colNr = flexGrid.Cols[colName].Index;

            // Sorts each parent's children in place instead of the whole grid, so devices stay
            // under their parent; a parent's children are sorted only when the row right after it,
            // its first child in tree order, holds a device node.
            for (int i = 1; i < flexGrid.Rows.Count; i++)
            {
                if (flexGrid.Rows[i].Node.Children > 0)
                {
                    C1.Win.C1FlexGrid.Row r = flexGrid.Rows[i + 1];

                    if (r != null)
                    {
                        PWNode node = r.UserData as PWNode;

                        if ((node != null) && (node.ProjectNode != null) && (node.ProjectNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Device))
                        {
                            // Node.Sort with the same start and end column sorts only this node's
                            // children, using the single key column.
                            flexGrid.Rows[i].Node.Sort(order, colNr, colNr);
                        }
                    }
                }
            }

            // make sure the currently selected row is visible
            if (flexGrid.RowSel > 0)
            {
                // RowSel is negative when nothing is selected and 0 for the title row, so only a
                // node row is scrolled into view.
                flexGrid.Rows[flexGrid.RowSel].Node.EnsureVisible();
            }
        }

        /// <summary>
        /// Gets the name of the corresponding column where sort is enabled.
        /// </summary>
        /// <param name="colName">Column name which name is displayed in flex grid.
        /// This names might not be same as those given in the Columns enum.</param>
        /// <returns>The name of the column where sort is enabled.</returns>
        private string GetSortColumnName(string colName)
        {
            // Maps columns whose display is an image or free text to their numeric twins:
            // 'ADDRESS' becomes 'ADDRESS_SORT', where SetAddress stored the parsed number or -1,
            // and any other name is returned unchanged.
            if (colName == Columns.STATUS.ToString())
            {
                return Columns.STATUS_SORT.ToString();
            }
            else if (colName == Columns.ONLINESTATE.ToString())
            {
                return Columns.ONLINESTATE_SORT.ToString();
            }
            else if (colName == Columns.ADDRESS.ToString())
            {
                return Columns.ADDRESS_SORT.ToString();
            }
            else
            {
                return colName;
            }
        }

        #region overwriting abstract methods from abstract base addin class

        /// <summary>
        /// Builds the flex grid content with the current data and updates the gui components.
        /// </summary>
        /// <remarks>
        /// Call this method only from inside the main thread.
        /// </remarks>
        public void RebuildNodesAndGrids()
        {
            PWDebug.TraceIn();
            // When called from a worker thread the method reposts itself to the UI thread and
            // returns at once, so the caller cannot assume the grids are rebuilt when the call
            // returns.
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(RebuildNodesAndGrids));
            }
            else
            {
                this.Cursor = Cursors.WaitCursor;
                try
                {
                    SuspendLayout();
                    // Unhooks and disposes the old Manager before the new one is created, so its
                    // events cannot refill rows of the grid being rebuilt.
                    RememberSelectedNodesAndUnregisterEvents();

                    // From the view menu the Manager gets null as root; otherwise it starts from
                    // the node stored in m_Source.RootNode.
                    m_Manager = new Manager(m_Source, m_Source.PWBO, (m_IsStartedViaMenuView) ? null : m_Source.RootNode);
                    m_Manager.DoRefreshEvent += Manager_DoRefreshEvent;
                    m_Manager.ReselectProtocolEvent += Manager_ReselectProtocol;
                    m_Manager.BeforeStartDiagnosisUpdateEvent += Manager_BeforeStartDiagnosisUpdate;

                    mRootNode = m_Manager.RootNode;

                    // Truncates both grids to the title row; the tree's row 1 is then created
                    // again by ShowTree as the hidden root, while protocol rows start at index 1.
                    gridProtocols.Rows.Count = DUMMY_ROOT_NODE_ROW_INDEX;
                    gridProtocols.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox;

                    gridTree.Rows.Count = DUMMY_ROOT_NODE_ROW_INDEX;
                    gridTree.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox;
                    gridTree.Tree.Column = (int)Columns.NAME;

                    // CellChanged is detached while filling, so writing the unchecked boxes does
                    // not run SelectByProtocol once per protocol row.
                    gridProtocols.CellChanged -= gridProtocols_CellChanged;
                    C1.Win.C1FlexGrid.Row r;
                    int rRow;
                    foreach (QuaneVelProtocol prot in m_Manager.CollectedProtocols)
                    {
                        // The index is read before Add so it equals the new row's index; column 1
                        // holds the check box and column 2 the protocol name.
                        rRow = gridProtocols.Rows.Count;
                        r = gridProtocols.Rows.Add();
                        r.UserData = prot;
                        gridProtocols[rRow, 1] = false;
                        gridProtocols[rRow, 2] = prot.Name;
                    }
                    gridProtocols.CellChanged += gridProtocols_CellChanged;

                    // Starts the recursive fill at the dummy root row with level 0.
                    ShowTree(mRootNode, DUMMY_ROOT_NODE_ROW_INDEX, 0);
                    // Runs after ShowTree because the SortIndex update inside it reads the row
                    // index of every node row.
                    LoadSelectedNodesAndRegisterManagerEvents();

                    // Rebuilt rows arrive in tree order, so the user's last sort is applied again
                    // here.
                    if (!String.IsNullOrEmpty(mSortColumnName))
                    {
                        Sort(mSortColumnName, mSortOrder, gridTree);
                    }

                    UpdateDeviceStateSummary();

                    // auto adjust 
                    gridProtocols.AutoSizeRows();
                    gridTree.AutoSizeRows();

                    ResumeLayout(false);
                }
                finally
                {
                    // Restores the default cursor even when a step throws; the exception still
                    // propagates to the caller.
                    this.Cursor = this.DefaultCursor;
                }
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Saves the persistent settings of the currently shown nodes.
        /// </summary>
        public void SavePersistentData()
        {
            // Does nothing before the first rebuild, when no Manager exists yet.
            if (m_Manager != null)
            {
                m_Manager.SavePersistentData();
            }
        }

        /// <summary>
        /// Returns the setting if the state view add-in will be loaded after finish this add-in.
        /// </summary>
        public bool ShowStateViewAddin
        {
            get;
            private set;
        }

        /// <summary>
        /// Eventhandler for the 'Load' event. Rewritten so that further setup functions can be started.
        /// </summary>
        /// <param name="e">Event arguments.</param>
        protected override void OnLoad(EventArgs e)
        {
            // Base load first, then selection, window position and size, column layout and sort
            // are restored while layout is suspended.
            base.OnLoad(e);

            SuspendLayout();

            // Loads the persisted selection again for the Manager created during initialisation;
            // this throws if no Manager exists.
            LoadSelectedNodesAndRegisterManagerEvents();

            // load last column width and visibility state according to the settings in the registry
            LoadDeviceStateManagerLayout();
            // The second argument names the per-grid registry subsection, the same ones
            // SaveLayoutAndSortSettingsToRegistry writes on unload.
            LoadGridLayout(gridProtocols, "{B5B44029-9F4A-432f-8D5A-92A09DB9520E}");
            LoadGridLayout(gridTree, "{DA61887A-D21F-4312-94F9-051AC421EABE}");

            // Sort settings are read from the tree's subsection only; the protocol grid has no
            // stored sort.
            LoadSortSettings(gridTree, "{DA61887A-D21F-4312-94F9-051AC421EABE}");

            gridProtocols.AutoSizeRows();
            gridTree.AutoSizeRows();
            
            UpdateDeviceStateSummary();
            // Run once per load: the method replaces the design-time units with ratios, so a
            // second call would compute its ratios from those ratios instead.
            UpdateAutoScrollMinSizeToCurrentFontScaling();

            ResumeLayout(false);
        }

        protected override void OnFontChanged(EventArgs e)
        {
            // After the control font changes, the three bold styles are rebuilt from the NORMAL
            // style's current font.
            base.OnFontChanged(e);

            // Styles for fonts should be reset when FlexGrid font has been changed
            try
            {
                SetOnlineStylesToFlexGrid();
            }
            catch
            {
                // do nothing since this call is optional
            }
        }

        /// <summary>
        /// Host entry point that wires sources, subscribes to diagnosis events before the first
        /// rebuild, localises texts and restores the cycle time; if any step throws, the exception
        /// is shown, later steps are skipped and false is returned.
        /// </summary>
        protected override bool OnControlInitialise()
        {
            bool result = false;

            try
            {
                PWDebug.TraceIn();
                m_Source = (AddinBase)SourceObject;
                m_PWBO = m_Source.PWBO;
                m_Diagnosis = m_PWBO.Diagnosis;

                // Registers this window's parent id with the add-in object; OnControlUnload sets
                // it back to an empty string.
                m_Source.DeviceStateManagerWndId = ControlParent.Id;

                // This UiTypInfo marker switches on the view-menu mode described at
                // m_IsStartedViaMenuView; it must be detected before RebuildNodesAndGrids creates
                // the Manager.
                if (this.UiTypInfo == @"###PWDIAGNOSTICSCANPLUGINLOADVIAVIEMENU###")
                {
                    m_IsStartedViaMenuView = true;
                }

                m_Diagnosis.DiagnosisUpdateEvent += Diagnosis_DiagnosisUpdateEvent;
                m_Diagnosis.DiagnosisUpdateCycleFinishedEvent += Diagnosis_DiagnosisUpdateCycleFinishedEvent;

                // The state view button is enabled only when the host has the add-in with this id
                // loaded; bCloseShowStateView_Click repeats the same lookup on click.
                bCloseShowStateView.Enabled = (m_Source.UIKernel.GetAddin("{C8AC2041-0BCB-4268-84CE-E226F7734521}") == null) ? false : true;
                // Must follow the assignments above because the Manager is built from m_Source and
                // its kernel.
                RebuildNodesAndGrids();
                // Runs after the rebuild; it also re-renders the status bar through
                // UpdateCycleTimeState.
                SetLanguage();

                m_UserFlags[0] = (m_Source.PWBO.UserRole >= RoleType.OperatorType);
                m_UserFlags[1] = (m_Source.PWBO.UserRole >= RoleType.MaintenanceType);
                m_UserFlags[2] = (m_Source.PWBO.UserRole >= RoleType.ParametrizationType);
                m_UserFlags[3] = (m_Source.PWBO.UserRole >= RoleType.FactoryType);
                m_UserFlags[4] = (m_Source.PWBO.UserRole >= RoleType.DesignerType);

                // Assigning Value throws when the registry value is outside 1 to 99999; the catch
                // below then shows the exception and the method returns false.
                numericUpDown.Value = this.ReadCyleTimeFromRegistry();
                AdjustSummaryPictureBoxPosition();

                result = true;
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }

            return result;
        }

        protected override bool OnControlUnload()
        {
            // Cleanup runs only while m_Source is set, and m_Source is set to null at its end, so
            // a repeated call only reaches the base unload.
            bool result = false;

            try
            {
                PWDebug.TraceIn();

                if (m_Source != null)
                {
                    // Requests cancellation of any running scan before the diagnosis handlers are
                    // removed.
                    m_Diagnosis.BeginCancelDiagnosisUpdate(clsGuid.GetGuid(false), null, null);

                    m_Diagnosis.DiagnosisUpdateEvent -= Diagnosis_DiagnosisUpdateEvent;
                    m_Diagnosis.DiagnosisUpdateCycleFinishedEvent -= Diagnosis_DiagnosisUpdateCycleFinishedEvent;

                    // Disposes the Manager and detaches the project node handlers before the
                    // settings are written.
                    RememberSelectedNodesAndUnregisterEvents();

                    SaveCycleTimeToRegistry();
                    SaveLayoutAndSortSettingsToRegistry();

                    m_Source.DeviceStateManagerWndId = String.Empty;
                    // Clears the root node on the add-in object, which RebuildNodesAndGrids would
                    // otherwise pass to a new Manager.
                    m_Source.RootNode = null;
                    m_Source = null;
                    m_Diagnosis = null;
                    m_PWBO = null;
                }

                result = base.OnControlUnload();

                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }

            return result;
        }

        /// <summary>
        /// This virtual function can be overwritten to set the language.
        /// </summary>
        protected override void OnLanguage()
        {
            base.OnLanguage();

            try
            {
                PWDebug.TraceIn();

                // Reloads every caption, tooltip and status text whenever the host switches
                // language.
                SetLanguage();

                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }
        #endregion

        /// <summary>
        /// After the grid has reordered rows, writes each node's new row index into SortIndex; rows
        /// whose node has no project node keep their old value.
        /// </summary>
        private void gridTree_AfterSort(object sender, C1.Win.C1FlexGrid.SortColEventArgs e)
        {
            for (int r = 1; r < gridTree.Rows.Count; r++)
            {
                C1.Win.C1FlexGrid.Row row = gridTree.Rows[r];

                if (row != null)
                {
                    if (row.UserData is PWNode node)
                    {
                        if (node.ProjectNode != null)
                        {
                            node.SortIndex = row.Index;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Runs before a header click sorts the tree: clears the glyph from the previous sort
        /// column's header, restores the online state header icon if that column was the previous
        /// one, and then calls Sort for the clicked column.
        /// </summary>
        private void gridTree_BeforeSort(object sender, C1.Win.C1FlexGrid.SortColEventArgs e)
        {
            if (!String.IsNullOrEmpty(mSortColumnName))
            {
                // The header image of the previous sort column is cleared first so only one header
                // shows a glyph.
                if (gridTree.GetCellImage(
                    TITEL_BAR_ROW_INDEX, gridTree.Cols[mSortColumnName].Index) != null)
                {
                    // remove sort image
                    gridTree.SetCellImage(TITEL_BAR_ROW_INDEX,
                        gridTree.Cols[mSortColumnName].Index, null);
                }

                if (mSortColumnName == Columns.ONLINESTATE.ToString())
                {
                    // note: images embedded into the cell are not effected by styles, only setting directly

                    // restore image reset above
                    gridTree.SetCellImage(TITEL_BAR_ROW_INDEX,
                        gridTree.Cols[Columns.ONLINESTATE.ToString()].Index, mImageList.Images[mOnlineState]);
                }
            }

            // e.Col is the clicked column; its name is passed on and mapped to a *_SORT column
            // inside Sort where needed.
            string colName = gridTree.Cols[e.Col].Name;
            Sort(colName, e.Order, gridTree);
        }

        /// <summary>
        /// Defers the edit with BeginInvoke so the grid finishes its own double-click handling
        /// first; it uses the row stored at mouse-down, and the &gt; 0 check skips the title row
        /// and clicks outside rows.
        /// </summary>
        private void gridTree_BeforeDoubleClick(object sender, C1.Win.C1FlexGrid.BeforeMouseDownEventArgs e)
        {
            if (e.Button == MouseButtons.Left && mLastClickedRowIndex > 0)
            {
                EditNodeDelegate d = new EditNodeDelegate(EditNode);
                BeginInvoke(d, mLastClickedRowIndex);
            }
        }

        // event handler to open node by doubleclick
        private void gridTree_DoubleClick(object sender, EventArgs e)
        {
            if (mLastClickedRowIndex > 0)
            {
                PWNode node = gridTree.Rows[mLastClickedRowIndex].UserData as PWNode;

                if (node != null)
                {
                    m_Source.UIKernel.Action.DoProjectNodeAction(clsGuid.GetGuid(false), node.ProjectNode, QuaneVelEnumUserinterfaceType.ProjectEdit, "");
                }
            }
        }

        /// <summary>
        /// Enter and Leave swap the selection colours, so the selected row looks active only while
        /// the tree has focus.
        /// </summary>
        private void gridTree_Enter(object sender, EventArgs e)
        {
            ChangeHighlightStyle(true);
        }

        private void gridTree_Leave(object sender, EventArgs e)
        {
            ChangeHighlightStyle(false);
        }

        private void SaveCycleTimeToRegistry()
        {
            // Stores the seconds as decimal text, for example '5', in the same local machine value
            // that ReadCyleTimeFromRegistry reads.
            clsRegistry.SetRegValue(Registry.LocalMachine,
                @"Software\QuaneVel\QuaneVel 4.0\",
                @"PWADDIN\{90466FF6-06FC-4594-A9F2-7031560E49A3}",
                "CycleTime", numericUpDown.Value.ToString());
        }

        /// <summary>
        /// Turns the design-time units into ratios, for example a current 7 x 15 against 6 x 13
        /// gives about 1.167 x 1.154, and scales AutoScrollMinSize by them.
        /// </summary>
        private void UpdateAutoScrollMinSizeToCurrentFontScaling()
        {
            //It might be better to replace following workaround with a change of the AutoScaleMode to 'DPI'.
            mCurrentAutoScaleDimensionsFactorXAtDesignTime = CurrentAutoScaleDimensions.Width / mCurrentAutoScaleDimensionsFactorXAtDesignTime;
            mCurrentAutoScaleDimensionsFactorYAtDesignTime = CurrentAutoScaleDimensions.Height / mCurrentAutoScaleDimensionsFactorYAtDesignTime;
            // Convert.ToInt32 rounds to the nearest integer, so a width of 300 with factor 1.167
            // gives 350.
            this.AutoScrollMinSize = new Size(
                Convert.ToInt32(this.AutoScrollMinSize.Width * mCurrentAutoScaleDimensionsFactorXAtDesignTime),
                Convert.ToInt32(this.AutoScrollMinSize.Height * mCurrentAutoScaleDimensionsFactorYAtDesignTime));
        }

        /// <summary>
        /// When the Manager has no persisted selection every node is selected, except in view-menu
        /// mode; SortIndex is then refreshed from the current row order in every case.
        /// </summary>
        private void LoadSelectedNodesAndRegisterManagerEvents()
        {
            if (!m_Manager.LoadPersistentData())
            {
                if (!m_IsStartedViaMenuView)
                {
                    SelectAllNodes();
                }
            }

            UpdateSortIndex();
        }

        private void SelectAllNodes()
        {
            m_Manager.SelectAllNodes();
        }

        /// <summary>
        /// Records each node's current row index as its SortIndex; the scan buttons call it right
        /// before reading CurrentlySelectedDeviceNodesSorted from the Manager.
        /// </summary>
        private void UpdateSortIndex()
        {
            foreach (C1.Win.C1FlexGrid.Row row in gridTree.Rows)
            {
                if (row.UserData is PWNode node)
                {
                    node.SortIndex = row.Index;
                }
            }
        }

        private void RememberSelectedNodesAndUnregisterEvents()
        {
            // Does nothing for the Manager when none exists yet; otherwise the three handlers are
            // removed before Dispose so a late event cannot reach this form through the old
            // Manager.
            if (m_Manager != null)
            {
                m_Manager.DoRefreshEvent -= Manager_DoRefreshEvent;
                m_Manager.ReselectProtocolEvent -= Manager_ReselectProtocol;
                m_Manager.BeforeStartDiagnosisUpdateEvent -= Manager_BeforeStartDiagnosisUpdate;
                m_Manager.Dispose();
                m_Manager = null;
            }

            // Detaches the tagname and address handlers from every node of the project collection,
            // not only from nodes shown in the tree.
            if (m_PWBO != null)
            {
                foreach (IQuaneVelProjectNode pn in m_Source.PWBO.Project.Collection)
                {
                    pn.TagnameEvent -= ProjectNode_TagnameEvent;
                    pn.AddressEvent -= ProjectNode_AddressEvent;
                }
            }
        }

        /// <summary>
        /// Each grid's layout goes to its own subsection; the sort setting is written only into the
        /// tree's subsection, matching what LoadSortSettings reads in OnLoad.
        /// </summary>
        private void SaveLayoutAndSortSettingsToRegistry()
        {
            // save column width & visibility state according to the settings in the registry
            string flexGridUUID = @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\{B5B44029-9F4A-432f-8D5A-92A09DB9520E}";
            SaveGridLayoutToRegistry(gridProtocols,  flexGridUUID);

            flexGridUUID = @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\{DA61887A-D21F-4312-94F9-051AC421EABE}";
            SaveGridLayoutToRegistry(gridTree, flexGridUUID);

            // Stored as '<column>;<order>', with the SortFlags value written as its integer
            // number.
            SaveSortSettings(flexGridUUID, mSortColumnName, (int)mSortOrder);

            SaveDeviceStateManagerLayout();
        }

        private void SaveDeviceStateManagerLayout()
        {
            // Writes position and size under the current user key; LoadDeviceStateManagerLayout
            // reads the same four values back on load.
            try
            {
                clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    "{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Position_X", Location.X);
                clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    "{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Position_Y", Location.Y);
                clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    "{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Width", this.Width);
                clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    "{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Height", this.Height);
            }
            catch (Exception e1)
            {
                string errMsg = "Error occured in SaveDeviceStateManagerLayout of '" +
                    GetType().FullName + "'";

                PWDebug.ShowException(e1);
            }
        }

        #region safe and restore form layout settings

        private void SaveGridLayoutToRegistry(C1.Win.C1FlexGrid.C1FlexGrid grid, string subSection)
        {
            try
            {
                // Serialises every column, including column 0 and hidden ones, as
                // name|width|visible| triples such as 'NAME|120|1|ADDRESS|80|0|'; LoadGridLayout
                // reads them back in the same order.
                if (grid != null)
                {
                    string cols = "";
                    for (int i = 0; i < grid.Cols.Count; i++)
                    {
                        cols += grid.Cols[i].Name + "|" + grid.Cols[i].Width.ToString() + "|" +
                            ((grid.Cols[i].Visible) ? "1" : "0") + "|";
                    }
                    clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                        subSection, "ColWidth", cols);
                }
            }
            catch (Exception e1)
            {
                string errMsg = "Error occured in SaveGridLayoutToRegistry of '" +
                    GetType().FullName + "'";

                PWDebug.ShowException(e1);
            }
        }

        private void SaveSortSettings(string subSection, string sortColumnName, int sortOrder)
        {
            // An empty column name yields a value that starts with ';', which LoadSortSettings
            // maps to the serial number column.
            string sortSetting = sortColumnName + ";" + sortOrder;
            clsRegistry.SetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                subSection, "ColSort", sortSetting);
        }

        private void LoadSortSettings(C1.Win.C1FlexGrid.C1FlexGrid flexGrid, string flexGridUUID)
        {
            try
            {
                // Tries the current user key first and falls back to the machine-wide PWADDIN key;
                // an empty result from both means no sort.
                string regSortVal = "";
                string strDum = "";
                regSortVal = (string)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColSort", "");

                if (regSortVal == "")
                {
                    regSortVal = (string)clsRegistry.GetRegValue(Registry.LocalMachine, @"Software\QuaneVel\QuaneVel 4.0\PWADDIN",
                        @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColSort", "");
                }

                if (regSortVal != "")
                {
                    string columnName;
                    // The first NextString call returns the column part before ';' and leaves the
                    // order part in regSortVal for the second call.
                    columnName = PWUtil5.clsStringUtil.NextString(ref regSortVal, ";", ref strDum, true);
                    C1.Win.C1FlexGrid.Column column = null;

                    if (!string.IsNullOrEmpty(columnName))
                    {
                        column = flexGrid.Cols[columnName];
                    }
                    else
                    {
                        // An empty saved name falls back to the serial number column.
                        column = flexGrid.Cols[COL_SERIAL_NO_NAME];
                    }

                    if (column != null)
                    {
                        mSortColumnName = column.Name;
                    }
                    else
                    {
                        mSortColumnName = String.Empty;
                    }

                    try
                    {
                        // A missing or non-numeric order part falls back to ascending instead of
                        // aborting the load.
                        mSortOrder = (SortFlags)Convert.ToInt32(
                            PWUtil5.clsStringUtil.NextString(ref regSortVal, ";", ref strDum, true), 10);
                    }
                    catch (Exception)
                    {
                        mSortOrder = SortFlags.Ascending;
                    }
                }
                else
                {
                    mSortColumnName = String.Empty;
                    mSortOrder = SortFlags.Ascending;
                }

                // show image indicating current sort col and order
                if (!String.IsNullOrEmpty(mSortColumnName))
                {
                    // This changes the shared Fixed style, so every header cell, not only the sort
                    // column, aligns its image to the right.
                    C1.Win.C1FlexGrid.CellStyle sortColHeaderStyle = gridTree.Styles.Fixed;
                    sortColHeaderStyle.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.RightCenter; // set align to have column image placed to right side of cell

                    // Sort stores name and order again and sorts each parent's children on the
                    // mapped key column.
                    Sort(mSortColumnName, mSortOrder, flexGrid);

                    C1.Win.C1FlexGrid.GlyphEnum sortImage = C1.Win.C1FlexGrid.GlyphEnum.Ascending; // image for ascending is standard
                    if (mSortOrder == SortFlags.Descending)
                    {
                        sortImage = C1.Win.C1FlexGrid.GlyphEnum.Descending;
                    }

                    // The glyph goes into the header of the display column, not the *_SORT column
                    // used for sorting.
                    gridTree.SetCellImage(TITEL_BAR_ROW_INDEX,
                        gridTree.Cols[mSortColumnName].Index, gridTree.Glyphs[sortImage]);
                }
            }
            catch (Exception exc)
            {
                // After any failure no sort is active, so the next save writes an empty column
                // name.
                PWDebug.ShowException(exc);

                mSortColumnName = String.Empty;
                mSortOrder = SortFlags.Ascending;
            }
        }

        private void LoadDeviceStateManagerLayout()
        {
            try
            {
                // Each value defaults to the current location or size; the int casts throw when a
                // stored value is not an integer, and the catch then leaves the remaining values
                // unrestored.
                int posX = (int)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    @"{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Position_X", Location.X);
                int posY = (int)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    @"{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Position_Y", Location.Y);

                Location = new Point(posX, posY);

                this.Width = (int)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    @"{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Width", Width);
                this.Height = (int)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    @"{90466FF6-06FC-4594-A9F2-7031560E49A3}", "Height", Height);
            }
            catch (Exception e1)
            {
                string errMsg = "Error occured in LoadDeviceStateManagerLayout of '" +
                    GetType().FullName + "'";

                PWDebug.ShowException(e1);
            }
        }

        private void LoadGridLayout(C1.Win.C1FlexGrid.C1FlexGrid gridData, string flexGridUUID)
        {
            try
            {
                string strReg;
                int i = 0, width = 0;
                string sDum = "";
                String sWidth = "", sCols = "", sIsVisble = "";
                bool isVisble = false;
                C1.Win.C1FlexGrid.Column column = null;

                // Same lookup order as the sort settings: current user key, then the machine-wide
                // PWADDIN key, else an empty string and no change.
                strReg = (string)clsRegistry.GetRegValue(Registry.CurrentUser, @"Software\QuaneVel\QuaneVel 4.0\Settings",
                    @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColWidth", "");

                if (strReg == "")
                {
                    strReg = (string)clsRegistry.GetRegValue(Registry.LocalMachine, @"Software\QuaneVel\QuaneVel 4.0\PWADDIN",
                        @"{90466FF6-06FC-4594-A9F2-7031560E49A3}\Controls\" + flexGridUUID, "ColWidth", "");
                }

                // i is the target column position: each accepted triple moves its named column to
                // position i, so the saved order is rebuilt from left to right.
                i = 0;
                while (strReg != "")
                {
                    column = null;
                    // Reads one name|width|visible triple; a string that ends early leaves the
                    // later parts empty, which ends the loop below.
                    sCols = PWUtil5.clsStringUtil.NextString(ref strReg, "|", ref sDum, true);
                    sWidth = PWUtil5.clsStringUtil.NextString(ref strReg, "|", ref sDum, true);
                    sIsVisble = PWUtil5.clsStringUtil.NextString(ref strReg, "|", ref sDum, true);

                    // The width is applied once to whatever column currently sits at position i
                    // and again below to the named column after it has moved there; the online
                    // state column keeps its width in both places.
                    if (sWidth != "")
                    {
                        try
                        {
                            width = Convert.ToInt32(sWidth, 10);
                        }
                        catch
                        {
                            sWidth = "";
                        }

                        // Don't restore the width of the Online State column
                        if (sWidth != "" && gridData.Cols[i].Name != Columns.ONLINESTATE.ToString())
                        {
                            gridData.Cols[i].Width = width;
                        }
                    }

                    if (sWidth != "")
                    {
                        // A saved name that no longer exists in the grid clears sWidth, so the
                        // else branch below ends parsing.
                        if (gridData.Cols.IndexOf(sCols) < 0)
                        {
                            sWidth = "";
                        }
                        else
                        {
                            column = gridData.Cols[sCols];
                        }
                    }

                    if (sIsVisble == "1")
                    {
                        isVisble = true;
                    }
                    else if (sIsVisble == "0")
                    {
                        isVisble = false;
                    }
                    else
                    {
                        sIsVisble = "";
                    }

                    // Only a complete triple for an existing column is applied; the first
                    // incomplete or unknown one stops the loop, so all later columns keep their
                    // current position, width and visibility.
                    if ((sWidth != "") && (column != null) && (sIsVisble != ""))
                    {
                        column.Move(i);
                        column.Width = (gridData.Cols[i].Name != Columns.ONLINESTATE.ToString()) ? width : column.Width;
                        column.Visible = isVisble;
                        i++;

                        // Stops once every column position has been filled, ignoring any further
                        // saved entries.
                        if (i >= gridData.Cols.Count)
                        {
                            break;
                        }
                    }
                    else
                    {
                        break;
                    }
                }
            }
            catch (Exception e1)
            {
                string errMsg = "Error occured in LoadGridLayout of '" +
                    GetType().FullName + "'";

                PWDebug.ShowException(e1);
            }
        }
        #endregion

        /// <summary>
        /// Pushes check box edits in the SELECTED column back to the row's node; writes by
        /// SetCheckbox also raise this event and set the node to the value it already has.
        /// </summary>
        private void fgTree_CellChanged(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
        {
            int rownr = e.Row;
            int colnr = e.Col;

            if (colnr != (int)Columns.SELECTED)
            {
                return;
            }

            C1.Win.C1FlexGrid.Row row = gridTree.Rows[rownr];
            PWNode node = row.UserData as PWNode;

            if (node != null)
            {
                //apply changed device selection state for tree node
                C1.Win.C1FlexGrid.CheckEnum checkVal = gridTree.GetCellCheck(rownr, colnr);

                // None counts as unchecked; any other check state leaves the node's Selected flag
                // unchanged.
                switch (checkVal)
                {
                    case C1.Win.C1FlexGrid.CheckEnum.Checked:
                        node.Selected = true;
                        break;
                    case C1.Win.C1FlexGrid.CheckEnum.None:
                    case C1.Win.C1FlexGrid.CheckEnum.Unchecked:
                        node.Selected = false;
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Changes the node objects, not the cells; a row shows the new state only when FillColumns
        /// runs for it again.
        /// </summary>
        private void bSelectAll_Click(object sender, EventArgs e)
        {
            foreach (C1.Win.C1FlexGrid.Row row in gridTree.Rows)
            {
                if (row.UserData is PWNode node)
                {
                    node.Selected = true;
                }
            }
        }

        private void bSelectNone_Click(object sender, EventArgs e)
        {
            foreach (C1.Win.C1FlexGrid.Row row in gridTree.Rows)
            {
                if (row.UserData is PWNode node)
                {
                    node.Selected = false;
                }
            }
        }

        /// <summary>
        /// Linear search comparing UserData by reference; returns null when no row holds the object
        /// or when the search throws.
        /// </summary>
        private C1.Win.C1FlexGrid.Row GetRowForUserData(C1.Win.C1FlexGrid.C1FlexGrid fg, object o)
        {
            C1.Win.C1FlexGrid.Row retVal = null;
            try
            {
                foreach (C1.Win.C1FlexGrid.Row r in fg.Rows)
                {
                    if (r.UserData == o)
                    {
                        retVal = r;
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
            return retVal;
        }

        /// <summary>
        /// Collects, in row order, the protocol objects of rows whose column 1 box is checked; the
        /// title row has no checked box and adds nothing.
        /// </summary>
        private ArrayList GetSelectedProtocols()
        {
            ArrayList al = new ArrayList();
            QuaneVelProtocol prot;
            foreach (C1.Win.C1FlexGrid.Row row in gridProtocols.Rows)
            {
                C1.Win.C1FlexGrid.CheckEnum chk = gridProtocols.GetCellCheck(row.Index, 1);
                if (chk == C1.Win.C1FlexGrid.CheckEnum.Checked)
                {
                    prot = row.UserData as QuaneVelProtocol;
                    al.Add(prot);
                }
            }

            return al;
        }

        /// <summary>
        /// Determines whether at least one node has been selected
        /// </summary>
        /// <returns>Return true if at least one node has been selected, False
        /// otherwise</returns>
        private bool NodesSelected()
        {
            bool selected = false;
            foreach (C1.Win.C1FlexGrid.Row row in gridTree.Rows)
            {
                if (row.Index == TITEL_BAR_ROW_INDEX)
                {
                    // dummy root title row does not contain any information about selected node
                    // so jump over it.
                    continue;
                }

                C1.Win.C1FlexGrid.CheckEnum v =
                    gridTree.GetCellCheck(row.Index, (int)Columns.SELECTED);

                switch (v)
                {
                    case C1.Win.C1FlexGrid.CheckEnum.None:
                    case C1.Win.C1FlexGrid.CheckEnum.Unchecked:
                        // Do nothing because node is not selected, 
                        // proceed with next node
                        break;
                    case C1.Win.C1FlexGrid.CheckEnum.Checked:
                        selected = true;
                        break;
                    default:
                        System.Diagnostics.Debug.Assert(false,
                            "Unknown CheckEnum-Type '" + v.ToString() + "'");
                        break;
                }

                if (selected)
                {
                    // because at least one node has been selected we can leave
                    // the execution
                    break;
                }
            }

            return selected;
        }

        #region localization
        /// <summary>
        /// Replaces captions, tooltips and status texts with the host's localized strings, each
        /// looked up by context, key and an English default, and ends by re-rendering the status
        /// labels through UpdateCycleTimeState.
        /// </summary>
        private void SetLanguage()
        {
            #region localize main form title
            this.ControlParent.BeginSetCaption(clsGuid.GetGuid(false), m_Source.MainLanguage.GetString("MainForm", "mainFormTitle", "Device State Manager"), null, null);
            #endregion

            #region localize tooltips of buttons & base group boxes
            bReadDeviceState.Text =
                    m_Source.MainLanguage.GetString("MainForm", "bReadDeviceState",
                    "Read device state(s) from device(s)");
            bReadDeviceStateCyclical.Text =
                m_Source.MainLanguage.GetString("MainForm", "bReadDeviceStateCyclical",
                "Read device state(s) from device(s) cyclical");
            bCloseShowStateView.Text =
                m_Source.MainLanguage.GetString("MainForm", "bCloseShowStateView",
                    "Show state view");
            #endregion localize tooltips of buttons & base group boxes

            #region localize grid column captions

            gridTree.Cols["NAME"].Caption =
                    m_Source.MainLanguage.GetString("MainForm", "NameColumn",
                    "Name");
            gridTree.Cols["ADDRESS"].Caption =
                    m_Source.MainLanguage.GetString("MainForm", "AddressColumn",
                    "Address");
            // The online state header shows an icon, so this text is used only for the header
            // context menu instead of as the column caption.
            mOnlinStateColumnName = m_Source.MainLanguage.GetString("MainForm", "OnlineStateColumn",
                "Online state");
            gridTree.Cols["STATUS"].Caption =
                    m_Source.MainLanguage.GetString("MainForm", "StatusColumn",
                    "Status");
            gridTree.Cols["TIMESTAMP"].Caption =
                    m_Source.MainLanguage.GetString("MainForm", "TimestampColumn",
                    "Timestamp");
            gridProtocols.Cols["NAME"].Caption =
                    m_Source.MainLanguage.GetString("MainForm", "ProtocolNameColumn",
                    "Name");
            gridTree.Cols[Columns.DEVICETYPE.ToString()].Caption =
                m_Source.MainLanguage.GetString("MainForm", "DeviceTypeColumn",
                "Device type (DTM)");

            #endregion localize grid column captions

            this.groupBoxTreeDisplay.Text =
                m_Source.MainLanguage.GetString("MainForm", "groupBoxTreeDisplay", "Structure");
            this.groupBoxProtocols.Text =
                m_Source.MainLanguage.GetString("MainForm", "groupBoxProtocols", "Protocol selection");
            this.groupBoxSummary.Text =
                m_Source.MainLanguage.GetString("MainForm", "groupBoxSummary", "Device state summary");
            this.gbAction.Text =
                m_Source.MainLanguage.GetString("MainForm", "gbAction", "Action");
            this.gbSelection.Text =
                m_Source.MainLanguage.GetString("MainForm", "gbSelection", "Selection");
            this.bSelectAll.Text =
                m_Source.MainLanguage.GetString("MainForm", "bSelectAll", "all");
            this.bSelectNone.Text =
                m_Source.MainLanguage.GetString("MainForm", "bSelectNone", "none");
            mToolTip.SetToolTip(numericUpDown,
                m_Source.MainLanguage.GetString("MainForm", "numericUpDownToolTip", "Cycle time in seconds"));

            #region common statistics strings
            m_CycleCountText = m_Source.MainLanguage.GetString("MainForm", "cycleCount", "Count of completed cycles:");
            // Translated formats need the {0} placeholder, which receives the seconds text from
            // UpdateCycleTimeState.
            m_CycleTimeReallyRequiredText = m_Source.MainLanguage.GetString("MainForm", "cycleTimeRequired", "Last cycle time: {0} s");
            m_CycleTimeMinText = m_Source.MainLanguage.GetString("MainForm", "cycleTimeMin", "Shortest cycle time: {0} s");
            m_CycleTimeMaxText = m_Source.MainLanguage.GetString("MainForm", "cycleTimeMax", "Longest cycle time: {0} s");
            UpdateCycleTimeState();

            mCycleTimeMaxTooltip = m_Source.MainLanguage.GetString("MainForm", "cycleTimeMaxTooltip", "The longest time a cycle consumed");
            toolStripStatusLabelMaxCycleTime.ToolTipText = mCycleTimeMaxTooltip;
            mCycleTimeMinTooltip = m_Source.MainLanguage.GetString("MainForm", "cycleTimeMinTooltip", "The shortest time a cycle consumed");
            toolStripStatusLabelMinCycleTime.ToolTipText = mCycleTimeMinTooltip;
            mCycleTimeReallyRequiredTooltip = m_Source.MainLanguage.GetString("MainForm", "cycleTimeRequiredTooltip", "The time the last cycle consumed");
            toolStripStatusLabelLastCycleTime.ToolTipText = mCycleTimeReallyRequiredTooltip;
            mCycleCountTooltip = m_Source.MainLanguage.GetString("MainForm", "cycleCountTooltip", "Total number of completed cycles");
            toolStripStatusLabelCylceCount.ToolTipText = mCycleCountTooltip;
            #endregion

        }

        #endregion

        #region show tree
        /// <summary>
        /// Walks the PWNode tree depth first and adds rows only for device nodes; children of a
        /// non-device node stay at the same level, while children of a device are indented by one,
        /// so Root, Network, DeviceA, DeviceB puts DeviceA at level 0 and DeviceB at level 1.
        /// </summary>
        private void ShowTree(PWNode t, int rownr, int level)
        {
            PWNode pwnode = t;

            // Rootnodes
            if (rownr == DUMMY_ROOT_NODE_ROW_INDEX)
            {
                // create root node as child of title row
                C1.Win.C1FlexGrid.Node rootnode = gridTree.Rows.InsertNode(rownr, -1);
                rootnode.Row.Height = 0; // hide row
            }

            // Check next node type
            if ((pwnode != null) && (pwnode.Type == QuaneVelEnumProjectNodeTyp.Device))
            {
                // Rows are always appended at the end, so the grid order equals the depth-first
                // visit order.
                C1.Win.C1FlexGrid.Node gCurrent = InsertNode(t, gridTree.Rows.Count, level);
                FillColumns(gCurrent.Row, t);
            }

            // Requires t to be non-null, because Children is read without a check.
            if ((t.Children != null) && (t.Children.Count > 0))
            {
                for (int i = 0; i < t.Children.Count; i++)
                {
                    if ((pwnode != null) && (pwnode.Type == QuaneVelEnumProjectNodeTyp.Device))
                    {
                        ShowTree(t.Children[i], gridTree.Rows.Count, level + 1);
                    }
                    else
                    {
                        ShowTree(t.Children[i], gridTree.Rows.Count, level);
                    }
                }
            }
        }
        #endregion

        #region FpInsertNode
        /// <summary>
        /// Creates a tree row at the given level, attaches the PWNode as UserData, styles the row
        /// by its online state and records its row index as SortIndex.
        /// </summary>
        private C1.Win.C1FlexGrid.Node InsertNode(PWNode t, int rownr, int level)
        {
            PWDebug.TraceIn();
            C1.Win.C1FlexGrid.Node gNode = gridTree.Rows.InsertNode(rownr, level);
            gNode.Row.Height = 18;
            gNode.Row.UserData = t;

            gNode.Row.Style = gridTree.Styles[CSTYLE_NORMAL];

            PWNode pwnode = t;

            if (pwnode != null)
            {
                // UserData must already be set, because UpdateDsmNodeRowStyle finds the row by
                // scanning UserData.
                UpdateDsmNodeRowStyle(pwnode.ProjectNode);
                pwnode.ProjectNode.TagnameEvent -= ProjectNode_TagnameEvent;
                pwnode.ProjectNode.AddressEvent -= ProjectNode_AddressEvent;

                pwnode.SortIndex = gNode.Row.Index;
            }

            PWDebug.TraceOut();
            return gNode;
        }
        #endregion FpInsertNode

        #region FpFillColumns
        /// <summary>
        /// Writes all columns of one node row from its PWNode; diagnosis status and timestamp are
        /// written only when IsNodeDeviceDTM is true, so other rows keep empty status cells.
        /// </summary>
        private void FillColumns(C1.Win.C1FlexGrid.Row r, PWNode t)
        {
            PWNode pwnode = t;

            try
            {
                PWDebug.TraceIn();

                if (pwnode != null)
                {
                    SetCheckbox(r, pwnode.Selected);
                    SetName(r, pwnode.Name);
                    SetAddress(r, pwnode.Address);
                    UpdateDsmNodeRowStyle(pwnode.ProjectNode);

                    if (pwnode.IsNodeDeviceDTM)
                    {
                        SetDiagnosisScanState(r, pwnode.DiagnosisStateIcon, pwnode.DiagnosisState);
                        SetDiagnosisTimeStamp(r, pwnode.DiagnosisTimeStap);
                    }

                    SetDeviceType(r, pwnode.DeviceType);

                    if (pwnode.NodeIcon != null)
                    {
                        // Scales the node icon to 16 x 16 for the tree column; a new Bitmap is
                        // created each time the row is refilled.
                        r.Node.Image = new Bitmap(pwnode.NodeIcon.ToBitmap(), 16, 16);
                    }
                }

                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        private void SetDeviceType(C1.Win.C1FlexGrid.Row r, string device)
        {
            r[Columns.DEVICETYPE.ToString()] = device;
        }

        /// <summary>
        /// DateTime.MinValue means no timestamp and leaves the cell empty, which also keeps the
        /// status tooltip in fgTree_MouseMove without a timestamp suffix.
        /// </summary>
        private void SetDiagnosisTimeStamp(C1.Win.C1FlexGrid.Row r, DateTime timeStamp)
        {
            if (timeStamp != DateTime.MinValue)
            {
                r[Columns.TIMESTAMP.ToString()] = timeStamp;
            }
            else
            {
                r[Columns.TIMESTAMP.ToString()] = null;
            }
        }

        #endregion FpFillColumns

        /// <summary>
        /// Clears any earlier scan highlight, marks the given node as being scanned and restyles
        /// its row; when that row belongs to the last clicked node, its selection is removed so the
        /// highlight stays visible.
        /// </summary>
        private void HighLightCurrentlyScannedNode(PWNode nodeToHighLight)
        {
            C1.Win.C1FlexGrid.Row row;

            lock (mProtectUpdateOfConnectState)
            {
                PWDebug.TraceIn();
                // False here, so the user's selection is not restored for every node a scan
                // reaches.
                RemoveScanHighLightFromRows(false);

                if (nodeToHighLight != null)
                {
                    row = GetRowByProjectNode(nodeToHighLight.ProjectNode);
                    row.Node.EnsureVisible();

                    if (mLastClickedNode != null && mLastClickedNode == nodeToHighLight)
                    {
                        row.Selected = false;
                    }

                    nodeToHighLight.IsCurrentlyScanned = true;
                    UpdateDsmNodeRowStyle(nodeToHighLight.ProjectNode);
                }

                PWDebug.TraceOut();
            }
        }

        private void RemoveScanHighLightFromRow(PWNode node)
        {
            if (node != null)
            {
                UpdateDsmNodeRowStyle(node.ProjectNode);
            }
        }

        /// <summary>
        /// Picks the node shown in the summary: it starts with the first node row and replaces it
        /// with a later row whose priority is higher than both an earlier row's priority and the
        /// current pick's; with priorities A=1, B=3, C=2 the pick moves from A to B and stays
        /// there.
        /// </summary>
        private void UpdateDeviceStateSummary()
        {
            PWNode mostAdverseState = null;
            if ((gridTree.Rows.Count > FIRST_NODE_ROW_INDEX) && (gridTree.Rows[FIRST_NODE_ROW_INDEX] != null))
            {
                mostAdverseState = gridTree.Rows[FIRST_NODE_ROW_INDEX].UserData as PWNode;

                if (mostAdverseState != null)
                {
                    for (int n = FIRST_NODE_ROW_INDEX; n < gridTree.Rows.Count; n++)
                    {
                        C1.Win.C1FlexGrid.Row masterRow = gridTree.Rows[n];

                        if (masterRow.UserData is PWNode masterNode)
                        {
                            for (int m = n + 1; m < gridTree.Rows.Count; m++)
                            {
                                C1.Win.C1FlexGrid.Row slaveRow = gridTree.Rows[m];

                                if (slaveRow.UserData is PWNode slaveNode)
                                {
                                    if ((Manager.GetDiagnosisStatePriority(slaveNode.DiagnosisState) > masterNode.DiagnosisStatePriority)
                                        && (slaveNode.DiagnosisStatePriority > Manager.GetDiagnosisStatePriority(mostAdverseState.DiagnosisState)))
                                    {
                                        mostAdverseState = slaveNode;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // With no node rows nothing changes, so the previous summary text and image remain.
            if (mostAdverseState != null)
            {
                string diagnosisStateText = mostAdverseState.DiagnosisStateText;
                const string ctxStr = "MainForm";
                const string key = "labelSummary";
                // The localized string may contain {0}, which receives the state text; the English
                // default already contains that text.
                string defaultStr = $"One or more devices are in state '{mostAdverseState.DiagnosisStateText}'";

                labelSummary.Text = string.Format(m_Source.MainLanguage.GetString(ctxStr, key, defaultStr), diagnosisStateText);
                // The chosen node is expected to have a diagnosis icon, since it is converted
                // without a null check.
                pictureBoxSummary.Image = mostAdverseState.DiagnosisStateIcon.ToBitmap();
                AdjustSummaryPictureBoxPosition();
            }
        }

        private bool CheckFailureAvailable(PWNode node)
        {
            bool ret = false;

            if (node.DiagnosisState == QuaneVelEnumProjectNodeDiagnosisState.Failure)
            {
                ret = true;
            }

            return ret;
        }

        #region Filling table (cont.)
        /// <summary>
        /// Writing this cell raises gridTree's CellChanged, so fgTree_CellChanged sets
        /// node.Selected to the same value again.
        /// </summary>
        private void SetCheckbox(C1.Win.C1FlexGrid.Row r, bool check)
        {
            r[Columns.SELECTED.ToString()] = check;
        }

        /// <summary>
        /// A null name leaves the previous cell text unchanged.
        /// </summary>
        private void SetName(C1.Win.C1FlexGrid.Row r, string name)
        {
            if (name != null)
            {
                r[Columns.NAME.ToString()] = name;
            }
        }

        /// <summary>
        /// Shows the address as text and stores a numeric key in ADDRESS_SORT: '12' gives 12, while
        /// 'A-3', an empty or null address, or digits beyond the Int32 range such as '99999999999'
        /// give -1, so these sort before all numeric addresses.
        /// </summary>
        private void SetAddress(C1.Win.C1FlexGrid.Row r, string address)
        {
            r[Columns.ADDRESS.ToString()] = address;

            // set if address value is a numeric value only (contains no alphanumeric chars)
            if ((address != null) && (address != ""))
            {
                // The pattern allows only ASCII digits, so signs, spaces or separators take the -1
                // branch.
                if (Regex.IsMatch(address, "^[0-9]+$"))
                {
                    try
                    {
                        r[Columns.ADDRESS_SORT.ToString()] = Convert.ToInt32(address);
                    }
                    catch (ArgumentException)
                    {
                        r[Columns.ADDRESS_SORT.ToString()] = -1;
                    }
                    catch (FormatException)
                    {
                        r[Columns.ADDRESS_SORT.ToString()] = -1;
                    }
                    catch (OverflowException)
                    {
                        r[Columns.ADDRESS_SORT.ToString()] = -1;
                    }
                }
                else
                {
                    // not a number so use sort value -1 to displays them always above the number addresses
                    // which are lower than 0
                    r[Columns.ADDRESS_SORT.ToString()] = -1;
                    return;
                }
            }
            else
            {
                // use sort value -1 to display empty addresses above number addresses which are lower than 0
                // if address string is empty
                r[Columns.ADDRESS_SORT.ToString()] = -1;
            }
        }

        private void SetProtocol(C1.Win.C1FlexGrid.Row r, string prot)
        {
        }

        private void SetOnlineState(C1.Win.C1FlexGrid.Row r, QuaneVelEnumNodeOnlineState onlineState)
        {
            switch (onlineState)
            {
                case QuaneVelEnumNodeOnlineState.Connected:
                    gridTree.SetCellImage(r.Index,
                    gridTree.Cols[Columns.ONLINESTATE.ToString()].Index, mImageList.Images[mStateConnectedOffline]);
                    break;
                case QuaneVelEnumNodeOnlineState.Online:
                    gridTree.SetCellImage(r.Index, gridTree.Cols[Columns.ONLINESTATE.ToString()].Index,
                        mImageList.Images[mStateConnectedOnline]);
                    break;
                case QuaneVelEnumNodeOnlineState.Offline:
                    gridTree.SetCellImage(r.Index, gridTree.Cols[Columns.ONLINESTATE.ToString()].Index,
                        mImageList.Images[mStateNoConnection]);
                    break;
                case QuaneVelEnumNodeOnlineState.Undefined:
                    gridTree.SetCellImage(r.Index, gridTree.Cols[Columns.ONLINESTATE.ToString()].Index,
                        mImageList.Images[mStateUnknown]);
                    break;
            }
        }

        /// <summary>
        /// Shows the state icon in STATUS and stores the enum's integer value in STATUS_SORT, so
        /// sorting the status column orders by that value rather than by priority.
        /// </summary>
        private void SetDiagnosisScanState(C1.Win.C1FlexGrid.Row r, Icon diagnosisStateIcon, QuaneVelEnumProjectNodeDiagnosisState diagnosisState)
        {
            // A null icon keeps whatever image the cell already had.
            if (diagnosisStateIcon != null)
            {
                gridTree.SetCellImage(r.Index,
                    gridTree.Cols[Columns.STATUS.ToString()].Index, diagnosisStateIcon.ToBitmap());
            }

            gridTree[r.Index, gridTree.Cols[Columns.STATUS_SORT.ToString()].Index] = (int)diagnosisState;
        }

        #endregion

        /// <summary>
        /// Switches the one-shot button between its start and stop captions through separate
        /// localization keys.
        /// </summary>
        private void SetOneShotButtonText(bool isOneShotScanActive)
        {
            const string ctxStr = "MainForm";
            string key = null;
            string defaultStr = null;

            if (isOneShotScanActive)
            {
                key = "bReadDeviceStateStop";
                defaultStr = "Stop reading device state(s)";
            }
            else
            {
                key = "bReadDeviceState";
                defaultStr = "Read device state(s) from device(s)";
            }

            bReadDeviceState.Text = m_Source.MainLanguage.GetString(ctxStr, key, defaultStr);
        }

        private void ShowMessagePreviousScanStillActive()
        {
            const string ctxStr = "MainForm";
            const string key = "MessageBoxTextPreviousUpdateStillActive";
            const string _defaultStr = "Previous diagnosis scan is still active.\n\nPlease try again later.";
            string messageText = m_Source.MainLanguage.GetString(ctxStr, key, _defaultStr);

            const string titleKey = "MessageBoxTitlePreviousUpdateStillActive";
            const string _titleDefaultStr = "Diagnosis scan still acitve";
            string messageTitle = m_Source.MainLanguage.GetString(ctxStr, titleKey, _titleDefaultStr);

            MessageBox.Show(messageText, messageTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Maps the Manager's sorted selected device nodes to their project nodes, keeping that
        /// order for the diagnosis call.
        /// </summary>
        private List<IQuaneVelProjectNode> GetCurrentlySelectedDeviceNodes()
        {
            List<IQuaneVelProjectNode> selectedNodes = new List<IQuaneVelProjectNode>();
            foreach (PWNode node in m_Manager.CurrentlySelectedDeviceNodesSorted)
            {
                selectedNodes.Add(node.ProjectNode);
            }

            return selectedNodes;
        }

        // events
        private void bReadDeviceStateCyclical_Click(object sender, EventArgs e)
        {
            try
            {
                // The same button starts and stops: while a cyclical scan runs, a click only
                // requests cancellation, and the flags and controls are reset later by
                // Diagnosis_DiagnosisUpdateEvent.
                if (!mIsCyclicalScanActive)
                {
                    // Refreshes SortIndex from the current rows before the selected nodes are
                    // read.
                    UpdateSortIndex();

                    var selectedNodes = GetCurrentlySelectedDeviceNodes();

                    if (selectedNodes.Count > 0)
                    {
                        // Statistics are reset before starting so the first finished cycle
                        // replaces both min and max sentinels.
                        mIsCyclicalScanActive = true;
                        m_CycleCount = 0;
                        m_CycleTimeRequired = 0;
                        m_CycleTimeRequiredMin = double.MaxValue;
                        m_CycleTimeRequiredMax = double.MinValue;
                        UpdateCycleTimeState();

                        // Locks selection, protocols, interval and the one-shot button for the
                        // run, leaving this button active as the stop button.
                        EnableDisableControlsForCyclicScan(false);
                        SetReadCyclicalButtonText(mIsCyclicalScanActive);

                        const int millisInSec = 1000;
                        // Seconds become milliseconds, so 5 gives 5000; the selector maximum of
                        // 99999 gives 99,999,000, which still fits an int.
                        int cycleTime = Convert.ToInt32(numericUpDown.Value) * millisInSec;
                        // A null result means the update did not start, and the UI is put back to
                        // idle right away.
                        if (m_PWBO.Diagnosis.BeginDiagnosisUpdate(clsGuid.GetGuid(false), selectedNodes.AsReadOnly(), true, cycleTime, null, null)
                            == null)
                        {
                            EnableDisableControlsForCyclicScan(true);
                            mIsCyclicalScanActive = false;
                            SetReadCyclicalButtonText(mIsCyclicalScanActive);
                            // Handles the case that the diagnosis update is still busy, which can happen
                            // when the button is clicked faster than an action lasts.
                            RemoveScanHighLightFromRows(true);
                        }
                    }
                    else
                    {
                        ShowMessageNoNodeSelected();
                    }
                }
                else
                {
                    // Cancellation is requested only; the running flag stays set until the
                    // diagnosis update event arrives.
                    m_Diagnosis.BeginCancelDiagnosisUpdate(clsGuid.GetGuid(false), null, null);
                }
            }
            catch (Exception exc)
            {
                PWDebug.ShowData(this, 1, exc.ToString());

                // avoid deadlocks regardless of the exception
                m_Diagnosis.BeginCancelDiagnosisUpdate(clsGuid.GetGuid(false), null, null);
            }
        }

        /// <summary>
        /// Clears the scanned flag on every node from the Manager's root, then restyles all node
        /// rows so none keeps the scan style; with true, the last clicked node is also selected and
        /// scrolled into view again.
        /// </summary>
        private void RemoveScanHighLightFromRows(bool doSelectLastClickedNode)
        {
            lock (mProtectUpdateOfConnectState)
            {
                PWDebug.TraceIn();
                // Flags are cleared before restyling because UpdateDsmNodeRowStyle picks the scan
                // style from IsCurrentlyScanned.
                m_Manager.SetAllNodesIsCurrentlyScannedPropertyToFalse(m_Manager.RootNode);

                foreach (C1.Win.C1FlexGrid.Row row in gridTree.Rows)
                {
                    if (row.UserData is PWNode node)
                    {
                        UpdateDsmNodeRowStyle(node.ProjectNode);
                    }
                }

                if (doSelectLastClickedNode)
                {
                    SelectLastClickedNode();
                }

                PWDebug.TraceOut();
            }
        }

        private void SelectLastClickedNode()
        {
            if ((mLastClickedNode != null))
            {
                C1.Win.C1FlexGrid.Row r = GetRowByProjectNode(mLastClickedNode.ProjectNode);

                // highlight node for doing action
                // only highlight if node is still in tree
                if (r != null)
                {
                    r.Node.EnsureVisible();
                    r.Node.Select();
                }
            }
        }

        private void HighLightFirstScannedNode(IQuaneVelProjectNode node)
        {
            C1.Win.C1FlexGrid.Row r = GetRowByProjectNode(node);
            r.Node.EnsureVisible();
            r.Style = gridTree.Styles[CSTYLE_SCAN_HIGHLIGHT];

            if ((object)mLastClickedNode == node)
            {
                r.Selected = false;
            }
        }

        private void SetReadCyclicalButtonText(bool isCyclicalScanActive)
        {
            const string ctxStr = "MainForm";
            string key = null;
            string defaultStr = null;

            if (isCyclicalScanActive)
            {
                key = "bReadDeviceStateCyclicalStop";
                defaultStr = "Stop cylical reading device state(s)";
            }
            else
            {
                key = "bReadDeviceStateCyclical";
                defaultStr = "Read device state(s) from device(s) cyclical";
            }

            bReadDeviceStateCyclical.Text =
                m_Source.MainLanguage.GetString(ctxStr, key, defaultStr);
        }

        private void ShowMessageNoNodeSelected()
        {
            const string ctxStr = "MainForm";
            const string key = "MessageBoxTextNoDeviceSelected";
            const string _defaultStr = "No device selected. Please select at least one device!";
            string messageText = m_Source.MainLanguage.GetString(ctxStr, key, _defaultStr);

            const string titleKey = "MessageBoxTitleNoDeviceSelected";
            const string _titleDefaultStr = "Error";
            string messageTitle = m_Source.MainLanguage.GetString(ctxStr, titleKey, _titleDefaultStr);

            MessageBox.Show(messageText, messageTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Each scan kind disables the shared controls plus the other scan's button, leaving its
        /// own button enabled so it can act as the stop button.
        /// </summary>
        private void EnableDisableControlsForCyclicScan(bool enabled)
        {
            EnableDisableControlsForDiagnosisScan(enabled);
            this.bReadDeviceState.Enabled = enabled;
        }
        private void EnableDisableControlsForDiagnosisScan(bool enabled)
        {
            gridProtocols.Enabled = enabled;
            // Blocks check box edits through the column instead of disabling the tree, so the tree
            // can still be scrolled and clicked during a scan.
            gridTree.Cols[Columns.SELECTED.ToString()].AllowEditing = enabled;
            gbSelection.Enabled = enabled;
            numericUpDown.Enabled = enabled;
        }

        private void EnableDisableControlsForOneShotScan(bool enabled)
        {
            EnableDisableControlsForDiagnosisScan(enabled);
            this.bReadDeviceStateCyclical.Enabled = enabled;
        }

        #region FpMouseMove
        /// <summary>
        /// Chooses the tooltip from the cell under the pointer: header cells show the column
        /// caption, STATUS shows the diagnosis text plus the timestamp cell as '&lt;state&gt; -
        /// &lt;timestamp&gt;', NAME shows nothing and other columns show the project node's
        /// caption.
        /// </summary>
        private void fgTree_MouseMove(object sender, MouseEventArgs e)
        {
            try
            {
                C1.Win.C1FlexGrid.HitTestInfo hti = gridTree.HitTest(new Point(e.X, e.Y));

                string toolTipStr;
                if (hti.Row == TITEL_BAR_ROW_INDEX)
                {
                    // show column title in tool tip in title row
                    if (hti.Column > -1)
                    {
                        toolTipStr = gridTree.Cols[hti.Column].Caption;
                    }
                    else
                    {
                        toolTipStr = "";
                    }
                }
                else if (hti.Row > TITEL_BAR_ROW_INDEX)
                {
                    // hti.Row index is '0' based (see C1.Win.C1FlexGrid.HitTestInfo)
                    string colName = gridTree.Cols[hti.Column].Name;

                    // When the pointer is right of the last column, Column is -1 and the column
                    // name lookup throws; the empty catch at the end then keeps the previous
                    // tooltip.
                    PWNode node = gridTree.Rows[hti.Row].UserData as PWNode;

                    if (node != null)
                    {
                        PWID.Interfaces.IQuaneVelProjectNode projectNode = node.ProjectNode;

                        if (colName != Columns.NAME.ToString() && colName != Columns.STATUS.ToString())
                        {
                            toolTipStr = projectNode.Caption;
                        }
                        else if (colName == Columns.STATUS.ToString())
                        {
                            // The cast throws when the project node lacks the diagnosis interface,
                            // and that exception is swallowed by the catch at the end.
                            PWID.Interfaces.IQuaneVelProjectNodeDiagnosis nodediag = (PWID.Interfaces.IQuaneVelProjectNodeDiagnosis)projectNode;

                            if (nodediag != null)
                            {
                                string state = PWUtil5.DiagnosisInfo.GetText(nodediag.State);
                                string tip = Convert.ToString(gridTree[hti.Row, Columns.TIMESTAMP.ToString()]);

                                if (String.IsNullOrEmpty(tip))
                                {
                                    toolTipStr = state;
                                }
                                else
                                {
                                    toolTipStr = state + " - " + tip;
                                }
                            }
                            else
                            {
                                toolTipStr = "";
                            }
                        }
                        else
                        {
                            toolTipStr = "";
                        }
                    }
                    else
                    {
                        toolTipStr = "";
                    }
                }
                else
                {
                    toolTipStr = "";
                }

                // avoid update of tool-tip text when it had been set before
                if (mToolTip.GetToolTip(gridTree) != toolTipStr)
                {
                    mToolTip.SetToolTip(gridTree, toolTipStr);
                }
            }
            catch (Exception)
            {

            }
        }

        #endregion

        #region FpMouseDown
        /// <summary>
        /// Right click opens the header column menu or the host's device menu, left click selects
        /// the node in the host's project tree, and the hit row is stored for every button so the
        /// double-click handler uses the row of this mouse-down.
        /// </summary>
        private void fgTree_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                var hit = gridTree.HitTest(new Point(e.X, e.Y));

                if (e.Button == System.Windows.Forms.MouseButtons.Right)
                {
                    // come from grid title row ?
                    if (hit.Row == TITEL_BAR_ROW_INDEX)
                    {
                        ShowTitleBarContextMenu(e);
                    }
                    else
                        if (hit.Row > TITEL_BAR_ROW_INDEX)
                    {
                        ShowProjectNodeDeviceContextMenu(hit);
                    }
                }

                if (e.Button == System.Windows.Forms.MouseButtons.Left)
                {
                    SelectProjectNode(hit);
                }

                mLastClickedRowIndex = hit.Row;
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        #endregion

        /// <summary>
        /// Selects the project node the user clicked with the base add-in's underlying project node properties.
        /// </summary>
        /// <param name="hti">Flex grid specific hit test information.</param>
        private void SelectProjectNode(C1.Win.C1FlexGrid.HitTestInfo hti)
        {
            // come from grid row holding a node (not title row and not first node row which holds a
            // dummy node) ?
            if (hti.Row >= FIRST_NODE_ROW_INDEX)
            {
                PWNode node = gridTree.Rows[hti.Row].UserData as PWNode;
                if (node != null)
                {
                    mLastClickedNode = node;
                    // select in project tree
                    m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(false), node.ProjectNode, null, null);

                    // bring the row with the node to the front
                    gridTree.Rows[gridTree.RowSel].Node.Select();
                    gridTree.Rows[gridTree.RowSel].Node.EnsureVisible();
                }
            }
            else
            {
                // set selected project node to null (unselecting project nodes while DSM is active)
                m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(false), null, null, null);
            }
        }

        /// <summary>
        /// Shows the context menu for the node with the QuaneVel project tree.
        /// </summary>
        /// <param name="hti">Flex grid specific hit test information.</param>
        private void ShowProjectNodeDeviceContextMenu(C1.Win.C1FlexGrid.HitTestInfo hti)
        {
            PWNode node = gridTree.Rows[hti.Row].UserData as PWNode;
            // Rows without a PWNode, such as the hidden dummy root, show no menu.
            if ((node != null) && (node.ProjectNode != null))
            {
                m_Source.UIKernel.BeginShowDeviceMenu(clsGuid.GetGuid(false), node.ProjectNode, null, null);
            }
        }

        /// <summary>
        /// Shows the context menu for the title bar row.
        /// </summary>
        /// <param name="e">Mouse event for showing the context menu (to get the position).</param>
        private void ShowTitleBarContextMenu(MouseEventArgs e)
        {
            // Builds a new menu on every right click with one entry per column, checked when the
            // column is visible; the selection and *_SORT columns are skipped, and NAME is listed
            // but disabled so the tree column cannot be hidden.
            ContextMenu mn = new ContextMenu();

            //Create MenuItem for every header item
            MenuItem mnHeaderColumn;

            string colName = String.Empty;
            foreach (Columns gridCol in Enum.GetValues(typeof(Columns)))
            {
                switch (gridCol)
                {
                    case Columns.ONLINESTATE_SORT:
                    case Columns.STATUS_SORT:
                    case Columns.SELECTED:
                    case Columns.ADDRESS_SORT:
                        // skip (do not show context menu entry)
                        continue;

                }

                if (gridCol == Columns.ONLINESTATE)
                {
                    colName = mOnlinStateColumnName;
                }
                else
                {
                    colName = gridTree.Cols[gridCol.ToString()].Caption;
                }


                // Columns with an empty caption get no menu entry.
                if (!string.IsNullOrEmpty(colName))
                {
                    mnHeaderColumn = new MenuItem(colName);
                    // determines if a entry is visible
                    mnHeaderColumn.Checked = gridTree.Cols[gridCol.ToString()].Visible;
                    mnHeaderColumn.Click += new EventHandler(mnHeaderColumn_Click);
                    mnHeaderColumn.Enabled = (gridCol != Columns.NAME);
                    // The tag keeps the enum value as an int, which mnHeaderColumn_Click converts
                    // back to the column name.
                    mnHeaderColumn.Tag = (int)gridCol;
                    mn.MenuItems.Add(mnHeaderColumn);
                }
            }

            mn.Show(gridTree, new Point(e.X, e.Y));
        }

        /// <summary>
        /// Clicking on a menu item in header bar menu will enable/disable a column.
        /// </summary>
        /// <param name="sender">This object</param>
        /// <param name="e">Click event</param>
        private void mnHeaderColumn_Click(object sender, EventArgs e)
        {
            try
            {

                MenuItem headerItem = (MenuItem)sender;
                // The boxed int unboxes directly to Columns because the enum's underlying type is
                // int.
                Columns tag = (Columns)headerItem.Tag;
                gridTree.Cols[tag.ToString()].Visible = !gridTree.Cols[tag.ToString()].Visible;
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        /// <summary>
        /// Styles one node row by its project node's online state: Online and Connected rows get
        /// the bold style, or the scan style while the node is being scanned, other states the
        /// normal style, and the online cell gets the matching icon and sort key.
        /// </summary>
        private void UpdateDsmNodeRowStyle(PWID.Interfaces.IQuaneVelProjectNode projnode)
        {
            lock (mProtectUpdateOfConnectState)
            {
                PWDebug.TraceIn();
                int onlineCol = gridTree.Cols[Columns.ONLINESTATE.ToString()].Index;
                C1.Win.C1FlexGrid.Row row = GetRowByProjectNode(projnode);

                if (row != null)
                {
                    int index = row.Index;
                    // The range is the single online state cell of this row.
                    C1.Win.C1FlexGrid.CellRange range = gridTree.GetCellRange(index, onlineCol);

                    if (row.UserData is PWNode node)
                    {
                        switch (projnode.OnlineState)
                        {
                            case QuaneVelEnumNodeOnlineState.Online:
                                if (node.IsCurrentlyScanned)
                                {
                                    row.Style = gridTree.Styles[CSTYLE_SCAN_HIGHLIGHT];
                                }
                                else
                                {
                                    row.Style = gridTree.Styles[CSTYLE_ONLINE];
                                }
                                // Only an Online node gets the highlight style on its online cell;
                                // Connected keeps the normal cell style.
                                range.Style = gridTree.Styles[CSTYLE_ONLINEHIGHLIGHT];
                                gridTree.SetCellImage(index, onlineCol, mImageList.Images[mStateConnectedOnline]);
                                gridTree[index, Columns.ONLINESTATE_SORT.ToString()] = mStateConnectedOnline;
                                break;

                            case QuaneVelEnumNodeOnlineState.Connected:
                                if (node.IsCurrentlyScanned)
                                {
                                    row.Style = gridTree.Styles[CSTYLE_SCAN_HIGHLIGHT];
                                }
                                else
                                {
                                    row.Style = gridTree.Styles[CSTYLE_ONLINE];
                                }
                                range.Style = gridTree.Styles[CSTYLE_NORMAL];
                                gridTree.SetCellImage(index, onlineCol, mImageList.Images[mStateConnectedOffline]);
                                // Connected uses the literal 2 as sort key, between Offline (1)
                                // and Online (3); rows without an icon get 0.
                                gridTree[index, Columns.ONLINESTATE_SORT.ToString()] = 2;
                                break;

                            case QuaneVelEnumNodeOnlineState.Offline:
                                row.Style = gridTree.Styles[CSTYLE_NORMAL];
                                range.Style = gridTree.Styles[CSTYLE_NORMAL];
                                gridTree.SetCellImage(index, onlineCol, mImageList.Images[mStateNoConnection]);
                                gridTree[index, Columns.ONLINESTATE_SORT.ToString()] = mStateNoConnection;
                                break;

                            default:
                                row.Style = gridTree.Styles[CSTYLE_NORMAL];
                                range.Style = gridTree.Styles[CSTYLE_NORMAL];
                                gridTree.SetCellImage(index, onlineCol, null);
                                // default value for when no icon is set
                                gridTree[index, Columns.ONLINESTATE_SORT.ToString()] = 0;
                                break;
                        }

                        //center image in cell for columnn online state
                        if (gridTree.Styles.Contains("CenterImageOfColumnOnlineState"))
                        {
                            // The style name is removed before Add, which copies the state style
                            // chosen above under this name, so the name never exists twice.
                            gridTree.Styles.Remove("CenterImageOfColumnOnlineState");
                        }
                        C1.Win.C1FlexGrid.CellStyle styleForOnlineState = gridTree.Styles.Add("CenterImageOfColumnOnlineState", range.Style);
                        styleForOnlineState.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.CenterCenter;
                        range.Style = styleForOnlineState;
                    }
                    else
                    {
                        string text = string.Format("Could not find DSM node associated to project node '{0}'. Row style could not be set for this node.", projnode.Tagname);
                        PWDebug.ShowData(this, 1, text);
                    }
                }
                else
                {
                    string text = string.Format("Could not find row for project node '{0}'", projnode.Tagname);
                    PWDebug.ShowData(this, 1, text);
                }

                PWDebug.TraceOut();
            }
        }

        /// <summary>
        /// Linear scan comparing project nodes by reference; returns null when the node has no row,
        /// as for any non-device node.
        /// </summary>
        private C1.Win.C1FlexGrid.Row GetRowByProjectNode(PWID.Interfaces.IQuaneVelProjectNode projnode)
        {
            C1.Win.C1FlexGrid.Row retVal = null;

            foreach (C1.Win.C1FlexGrid.Row row in gridTree.Rows)
            {
                if (row.UserData is PWNode node)
                {
                    if (node.ProjectNode == projnode)
                    {
                        retVal = row;
                        break;
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Resets the UI to its initial state.
        /// </summary>
        /// <remarks>
        /// Method can be called from different threads.
        /// </remarks>
        public void Reset()
        {
            // Reposts itself to the UI thread and returns; the clearing then happens later on that
            // thread.
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(this.Reset));
                return;
            }

            // Keeps the title row of both grids and removes the dummy root and every node or
            // protocol row.
            RemoveRowsFromGrids();
            labelSummary.Text = String.Empty;
            pictureBoxSummary.Image = null;
        }

        /// <summary>
        /// Removes the rows from the tree and protocol grids.
        /// </summary>
        private void RemoveRowsFromGrids()
        {
            RemoveRowsFromGrid(gridTree, DUMMY_ROOT_NODE_ROW_INDEX);
            RemoveRowsFromGrid(gridProtocols, DUMMY_ROOT_NODE_ROW_INDEX);
        }

        /// <summary>
        /// Removes rows from the flex grid.
        /// </summary>
        /// <param name="flexGrid">The flex grid to use.</param>
        /// <param name="startRowIndex">Start row to jump to before removing the rows.</param>
        private void RemoveRowsFromGrid(C1.Win.C1FlexGrid.C1FlexGrid flexGrid, int startRowIndex)
        {
            if (flexGrid != null && flexGrid.Rows != null && flexGrid.Rows.Count > startRowIndex)
            {
                // With Count 5 and start 1, removes 4 rows from index 1, leaving only row 0.
                flexGrid.Rows.RemoveRange(startRowIndex, flexGrid.Rows.Count - startRowIndex);
            }
        }

        /// <summary>
        /// Builds the flex grid content with the current data and updates the GUI components.
        /// </summary>
        /// <param name="nodeIdToSelect">Id of the project node to look up after the grid content
        /// is rebuilt.</param>
        /// <remarks>
        /// Call this method only from inside the main thread.
        /// </remarks>
        public void RebuildNodesAndGrids(string nodeIdToSelect)
        {
            PWDebug.TraceIn();

            // From another thread the call is reposted with the id captured in a lambda, and the
            // method returns before the rebuild runs.
            if (InvokeRequired)
            {
                BeginInvoke(new MethodInvoker(() => { this.RebuildNodesAndGrids(nodeIdToSelect); }));
                return;
            }

            this.Cursor = Cursors.WaitCursor;
            try
            {
                // On the UI thread the parameterless rebuild runs synchronously, so the new
                // Manager exists for the lookup below.
                this.RebuildNodesAndGrids();

                // The id must exist both in the project and in the new Manager; otherwise the
                // rebuild stands without any extra selection.
                IQuaneVelProjectNode projNode = m_Source.PWBO.Project.GetProjectNode(nodeIdToSelect);

                if (projNode != null)
                {
                    PWNode selectedPWNode = m_Manager.GetNode(nodeIdToSelect);

                    if (selectedPWNode != null)
                    {
                        // The node to look up after the rebuild ends with its Selected flag
                        // set.
                        selectedPWNode.Selected = true;
                    }
                }
            }
            finally
            {
                this.Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// Every change refreshes the Manager's list of selected protocols; selecting tree nodes by
        /// protocol runs only for user edits, not while Manager_ReselectProtocol writes a row.
        /// </summary>
        private void gridProtocols_CellChanged(object sender, C1.Win.C1FlexGrid.RowColEventArgs e)
        {
            m_Manager.SelectedProtocols = GetSelectedProtocols();

            if (!OnGoingReselection)
            {
                m_Manager.SelectByProtocol(m_Manager.SelectedProtocols, mRootNode);
            }
        }

        private void bReadDeviceState_Click(object sender, EventArgs e)
        {
            try
            {
                // Start and stop toggle like the cyclical handler, but it requests a single pass
                // with interval 0 and leaves the cycle statistics untouched.
                if (!mIsOneShotScanActive)
                {
                    UpdateSortIndex();

                    var selectedNodes = GetCurrentlySelectedDeviceNodes();

                    if (selectedNodes.Count > 0)
                    {
                        mIsOneShotScanActive = true;

                        EnableDisableControlsForOneShotScan(false);

                        SetOneShotButtonText(mIsOneShotScanActive);

                        // A null result means the update did not start, and the one-shot controls
                        // are restored right away.
                        if (m_PWBO.Diagnosis.BeginDiagnosisUpdate(clsGuid.GetGuid(false), selectedNodes.AsReadOnly(), false, 0, null, null) == null)
                        {
                            EnableDisableControlsForOneShotScan(true);
                            mIsOneShotScanActive = false;
                            SetOneShotButtonText(mIsOneShotScanActive);
                            // Handles the case that the diagnosis update is still busy, which can happen
                            // when the button is clicked faster than an action lasts.
                            RemoveScanHighLightFromRows(true);
                        }
                    }
                    else
                    {
                        ShowMessageNoNodeSelected();
                    }
                }
                else
                {
                    m_Diagnosis.BeginCancelDiagnosisUpdate(clsGuid.GetGuid(false), null, null);
                }
            }
            catch (Exception exc)
            {
                PWDebug.ShowData(this, 1, exc.ToString());

                // avoid deadlocks regardless of the exception
                m_Diagnosis.BeginCancelDiagnosisUpdate(clsGuid.GetGuid(false), null, null);
            }
        }

        private void bClose_Click(object sender, EventArgs e)
        {
            ControlParent.BeginUnload(clsGuid.GetGuid(false), null, null);
        }

        /// <summary>
        /// Opens the state view add-in's window with a marker string as UI info when the host has
        /// it loaded; otherwise shows a localized warning through the host.
        /// </summary>
        private void bCloseShowStateView_Click(object sender, EventArgs e)
        {
            // Show Device state view
            IQuaneVelAddinKernel view = m_Source.UIKernel.GetAddin("{C8AC2041-0BCB-4268-84CE-E226F7734521}");

            if (view != null)
            {
                m_Source.UIKernel.BeginShowWindow(clsGuid.GetGuid(false), view, QuaneVelEnumUserinterfaceType.ProjectCustomView,
                    "###DiagnosisSTATEVIEWLOAD###", null, null);
            }
            else
            {
                string msg = m_Source.MainLanguage.GetString("MainForm",
                    "DSVAddinNotLoaded",
                    "The add-in \"Device state view\" is currently not loaded. Please use the Add-in manager to load this add-in!");
                string caption = m_Source.MainLanguage.GetString("MainForm",
                    "DSVAddinNotLoadedTitle",
                    "Add-in \"Device state view\" is not loaded");
                AsyncActionHelper.ShowMessageBox(m_Source.UIKernel, this, msg, caption,
                    QuaneVelEnumMessageTypes.Warning);
            }
        }

        #region Event handler of the Diagnosis manager
        /// <summary>
        /// Runs after each finished cycle: counts it, converts the reported milliseconds to
        /// seconds, updates min and max, refreshes the status bar and removes the scan highlight
        /// without re-selecting a row.
        /// </summary>
        private void Diagnosis_DiagnosisUpdateCycleFinishedEvent(object sender, PWID.EventArgs.QuaneVelEventActionUpdateCyleFinishArgs e)
        {
            try
            {
                PWDebug.TraceIn();

                // Events can arrive off the UI thread; the handler then reposts itself with the
                // same arguments and does no work on the calling thread.
                if (InvokeRequired)
                {
                    BeginInvoke(new EventHandler<PWID.EventArgs.QuaneVelEventActionUpdateCyleFinishArgs>(Diagnosis_DiagnosisUpdateCycleFinishedEvent), sender, e);
                }
                else
                {
                    m_CycleCount++;
                    // Milliseconds become seconds rounded to one decimal with midpoints away from
                    // zero, so 1250 ms gives 1.3 s.
                    m_CycleTimeRequired = Math.Round(Convert.ToDouble(e.CycleTimeReallyRequired) / 1000, 1, MidpointRounding.AwayFromZero);

                    if (m_CycleTimeRequiredMin > m_CycleTimeRequired)
                    {
                        m_CycleTimeRequiredMin = m_CycleTimeRequired;
                    }

                    if (m_CycleTimeRequiredMax < m_CycleTimeRequired)
                    {
                        m_CycleTimeRequiredMax = m_CycleTimeRequired;
                    }

                    UpdateCycleTimeState();
                    RemoveScanHighLightFromRows(false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        /// <summary>
        /// Treated as the end of any scan: both running flags are cleared, both buttons get their
        /// start captions, all scan controls are enabled again and the last clicked node is
        /// re-selected.
        /// </summary>
        private void Diagnosis_DiagnosisUpdateEvent(object sender, PWID.EventArgs.QuaneVelEventActionDiagnosisUpdateArgs e)
        {
            try
            {
                PWDebug.TraceIn();

                if (InvokeRequired)
                {
                    BeginInvoke(new EventHandler<PWID.EventArgs.QuaneVelEventActionDiagnosisUpdateArgs>(Diagnosis_DiagnosisUpdateEvent), sender, e);
                }
                else
                {
                    mIsCyclicalScanActive = false;
                    mIsOneShotScanActive = false;

                    // Both flags are false at this point, so each button gets its start caption.
                    SetOneShotButtonText(mIsCyclicalScanActive);
                    SetReadCyclicalButtonText(mIsOneShotScanActive);

                    EnableDisableControlsForCyclicScan(true);
                    EnableDisableControlsForOneShotScan(true);
                    RemoveScanHighLightFromRows(true);
                }

                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }
        #endregion

        #region Event handler methods called by the DSM Manager object
        /// <summary>
        /// Ticks the protocol's check box for the Manager; the flag makes gridProtocols_CellChanged
        /// skip SelectByProtocol during this write.
        /// </summary>
        private void Manager_ReselectProtocol(QuaneVelProtocol prot)
        {
            if (base.InvokeRequired)
            {
                BeginInvoke(new ReselectProtocolGuiInvoker(Manager_ReselectProtocol), new object[] { prot });
                return;
            }

            C1.Win.C1FlexGrid.Row r;
            OnGoingReselection = true;
            // The row is used without a null check, so the protocol must be one of the rows added
            // from CollectedProtocols.
            r = GetRowForUserData(gridProtocols, prot);
            r[1] = true;
            OnGoingReselection = false;
        }
        #endregion

        #region Event handler methods called by the DSM Manager object

        /// <summary>
        /// Raised before a node is scanned; reposts to the UI thread when needed and then
        /// highlights that node's row.
        /// </summary>
        private void Manager_BeforeStartDiagnosisUpdate(object sender, PWNode node)
        {
            PWDebug.TraceIn();

            if (InvokeRequired)
            {
                BeginInvoke(new PWDiagnosisDeviceStateManager.BusinessObjects.Manager.BeforeStartDiagnosisUpdateDelegate(Manager_BeforeStartDiagnosisUpdate), sender, node);
            }
            else
            {
                HighLightCurrentlyScannedNode(node);
            }

            PWDebug.TraceOut();
        }

        /// <summary>
        /// Refreshes one node's row and the summary after the Manager reports new data; calls after
        /// disposal are dropped, and calls from other threads are reposted with both arguments.
        /// </summary>
        private void Manager_DoRefreshEvent(PWNode n, bool isCalledByDiagnosisUpdateEvent)
        {
            try
            {
                if (!base.IsDisposed)
                {
                    if (base.InvokeRequired)
                    {
                        RefreshRowGuiInvoker d = new RefreshRowGuiInvoker(Manager_DoRefreshEvent);
                        base.BeginInvoke(d, new object[] { n, isCalledByDiagnosisUpdateEvent });
                    }
                    else
                    {
                        C1.Win.C1FlexGrid.Row r;
                        // Nodes without a row, such as non-device nodes, are ignored.
                        r = GetRowForUserData(gridTree, n);

                        if (r != null)
                        {
                            FillColumns(r, r.UserData as PWNode);
                            // The summary is recomputed over all rows on each single-row refresh.
                            UpdateDeviceStateSummary();
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                string errorText = $"Error occurred while trying to display updated diagnosis state for DTM '{n.ProjectNode.Caption}'.";
                PWDebug.ShowException(exc);
            }
        }

        #endregion


        #region Event handler methods to trap the project node events
        /// <summary>
        /// Event handler of tagname event to avoid overhead for updating columns.
        /// </summary>
        /// <param name="sender">Sending object</param>
        /// <param name="e">Event arguments</param>
        private void ProjectNode_TagnameEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
        {
            // Non-device senders have no row and are ignored; only the name cell of the renamed
            // device is rewritten.
            IQuaneVelProjectNode n = sender as IQuaneVelProjectNode;
            if ((n != null) && (n.NodeTyp == QuaneVelEnumProjectNodeTyp.Device))
            {
                C1.Win.C1FlexGrid.Row r = GetRowByProjectNode(n);
                if (r != null)
                {
                    SetName(r, n.Tagname);
                }
            }
        }

        /// <summary>
        /// Event handler of address event to avoid overhead for updating columns.
        /// </summary>
        /// <param name="sender">Sending object</param>
        /// <param name="e">Event arguments</param>
        private void ProjectNode_AddressEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
        {
            IQuaneVelProjectNode n = sender as IQuaneVelProjectNode;
            if ((n != null) && (n.NodeTyp == QuaneVelEnumProjectNodeTyp.Device))
            {
                C1.Win.C1FlexGrid.Row r = GetRowByProjectNode(n);
                if (r != null)
                {
                    // SetAddress also recomputes ADDRESS_SORT, so a later sort uses the new
                    // address.
                    SetAddress(r, n.Address);
                }
            }
        }
        #endregion

        #region delegates for invokes
        /// <summary>
        /// Delegate types for BeginInvoke; their signatures must match the wrapped handlers so the
        /// object array arguments bind in order.
        /// </summary>
        private delegate void EditNodeDelegate(int row);
        private delegate void ReselectProtocolGuiInvoker(QuaneVelProtocol p);
        private delegate void RefreshRowGuiInvoker(PWNode n, bool isCalledByDiagnosisUpdateEvent);

        #endregion

    }
}

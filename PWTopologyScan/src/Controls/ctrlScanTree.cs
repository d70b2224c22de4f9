using System;
using System.Collections.Generic;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using System.Drawing;
using PWUtil5;
using C1.Win.C1FlexGrid;

namespace PWTopologyScan.Controls
{
    /// <summary>
    /// Topology scan screen tree
    /// </summary>
    public partial class ctrlScanTree : PWTopologyScan.Controls.ctrlScanBase
    {
        /// <summary>
        /// Name of column "Tag"
        /// </summary>
        private const string CCOL_TAG = "TAG";
        /// <summary>
        /// Name of column "State"
        /// </summary>
        private const string CCOL_STATE = "STATE";
        /// <summary>
        /// Name of column "Address"
        /// </summary>
        private const string CCOL_ADDRESS = "ADDRESS";
        /// <summary>
        /// Name of column "Device-DTM"
        /// </summary>
        private const string CCOL_DEVICEDTM = "DEVICEDTM";
        /// <summary>
        /// Name of column "Issue + Solution"
        /// </summary>
        private const string CCOL_ISSUE = "ISSUE";
        /// <summary>
        /// Index column "Tag"
        /// </summary>
        private const int CCOL_ID_TAG =0;
        /// <summary>
        /// Index column "State"
        /// </summary>
        private const int CCOL_ID_STATE =1;
        /// <summary>
        /// Index column "Address"
        /// </summary>
        private const int CCOL_ID_ADDRESS = 2;
        /// <summary>
        /// Index column "DeviceDTM"
        /// </summary>
        private const int CCOL_ID_DEVICEDTM =3;
        /// <summary>
        /// Index column "ISSUE"
        /// </summary>
        private const int CCOL_ID_ISSUE =4;
        /// <summary>
        /// Grid cell style name for "normal" nodes
        /// </summary>
        private const string CSTYLE_NORMAL = "NORMAL";
        /// <summary>
        /// Grid cell style name for "placeholder" nodes
        /// </summary>
        private const string CSTYLE_PLACEHOLDER = "PLACEHOLDER";

        /// <summary>
        /// Index image list "Root node"
        /// </summary>
        private const int CIMG_ROOTNODE = 0;
        /// <summary>
        /// Index image list "Data changed"
        /// </summary>
        private const int CIMG_DATACHANGED = 1;
        /// <summary>
        /// Index image list "Device changed"
        /// </summary>
        private const int CIMG_DEVICECHANGED = 2;
        /// <summary>
        /// Index image list "Connect"
        /// </summary>
        private const int CIMG_CONNECT = 3;
        /// <summary>
        /// Index image list "Empty"
        /// </summary>
        private const int CIMG_EMPTY = 4;
        /// <summary>
        /// Index image list "Connected"
        /// </summary>
        private const int CIMG_CONNECTED = 5;
        /// <summary>
        /// Index image list "Not connected"
        /// </summary>
        private const int CIMG_NOTCONNECTED = 6;
        /// <summary>
        /// Index image list "Changed"
        /// </summary>
        private const int CIMG_CHANGED = 7;
        /// <summary>
        /// Index image list "Unknown"
        /// </summary>
        private const int CIMG_UNKNOWN = 8;
        /// <summary>
        /// Index image list "Connected online"
        /// </summary>
        private const int CIMG_CONNECTEDONLINE = 9;
        /// <summary>
        /// Index image list "Channel"
        /// </summary>
        private const int CIMG_CHANNEL = 10;
        /// <summary>
        /// Index image list "Device"
        /// </summary>
        private const int CIMG_DEVICE = 11;


        /// <summary>
        /// Delegate for scan tree grid row data updates
        /// </summary>
        /// <param name="node">Active node</param>
        private delegate void DelegateNodeUpdate(clsTopologyNode node);
        /// <summary>
        /// Event after node is selected
        /// </summary>
        public event DelegateOnNodeSelected OnNodeSelected;
        /// <summary>
        /// Gets the selected node
        /// </summary>
        public clsTopologyNode SelectedNode
        {
            get
            {
                // Row 0 is the header row, so null is returned when nothing below it is current.
                clsTopologyNode Result = null;
                // selected node in column "Tag"
                if (gridData.Row > 0)
                {
                    Result = gridData.Rows[gridData.Row].UserData as clsTopologyNode;
                }
                return(Result);
            }
        }

        /// <summary>
        /// Column captions
        /// </summary>
        private string[] m_ColName;
        /// <summary>
        /// Column definition width
        /// </summary>
        private int[] m_ColDefSize;
        /// <summary>
        /// Header tooltips
        /// </summary>
        private string[] m_HeaderToolTip = new string[5];
        /// <summary>
        /// Column name, after what is to be sorted
        /// </summary>
        private string m_SortColumnName= "";
        /// <summary>
        /// Sort order
        /// </summary>
        private C1.Win.C1FlexGrid.SortFlags m_SortOrder= C1.Win.C1FlexGrid.SortFlags.Ascending;
        /// <summary>
        /// Error text
        /// </summary>
        private string m_ErrorStr="Error";
        
        /// <summary>
        /// counter status active
        /// </summary>
        private int m_ScanActiveCounter = 0;

        /// <summary>
        /// Constructor
        /// </summary>
        public ctrlScanTree() : base()
        {
            InitializeComponent();
            try
            {
                // Only the font face changes; the designer size is kept. If the style is
                // unavailable, the designer font is left in place.
                gridData.Styles[CSTYLE_NORMAL].Font = new Font("Tahoma", gridData.Styles[CSTYLE_NORMAL].Font.Size);
            }
            catch
            {
            }

            // These two images are appended after the images loaded from the resource stream. The
            // designer names ten entries (0 to 9), so these become indices 10 and 11, which
            // CIMG_CHANNEL and CIMG_DEVICE rely on. The order of these two calls must not change.
            imglstData.Images.Add(DtmIcons.GetIcon(enumDtmIconType.Error));
            imglstData.Images.Add(DtmIcons.GetIcon(enumDtmIconType.NoDtm));
        }

        /// <summary>
        /// Cleanup
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    // remove event handlers
                    if (!(ScanEngine == null))
                    {
                        ScanEngine.OnNodeAdded -= ScanEngine_OnNodeAdded;
                        ScanEngine.OnNodeRemoved -= ScanEngine_OnNodeRemoved;
                    }
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Add row data
        /// </summary>
        /// <param name="node">Active node</param>
        /// <param name="position">Grid row position</param>
        private void AddRowData(clsTopologyNode node, int position)
        {
            int nRow;
            Row row=null;
            string IssueText="";
            Image Icon = null;

            // A negative position means "append". OnSetScanEngine uses this for the initial fill.
            if (position < 0)
            {
                row = gridData.Rows.Add();
            }
            else if (position > gridData.Rows.Count)
            {
                // A position past the end of the grid is clamped to an append rather than passed
                // to Insert.
                row = gridData.Rows.Insert(gridData.Rows.Count);
            }
            else
            {
                row = gridData.Rows.Insert(position);
            }
            nRow = row.Index;

            if (node.NodeType == enumTopologyNodeType.ScanPlaceholder)
            {
                row.Style = gridData.Styles[CSTYLE_PLACEHOLDER];
            }
            else
            {
                row.Style = gridData.Styles[CSTYLE_NORMAL];
            }
            row.AllowEditing = false;
            row.IsNode = true;
            // The tree level comes from the node, so rows must be inserted directly below their
            // parent for the tree lines to be correct.
            row.Node.Level = node.TreeLevel;
            row.Node.Expanded = true;
            // UserData links the row to its node. All later lookups compare this reference.
            row.UserData = node;

            row[CCOL_TAG] = node.DeviceTag;
            row[CCOL_DEVICEDTM] = node.DeviceName;
            row[CCOL_ADDRESS] = node.DeviceAddress;

            // show issues+solutions
            IssueText = "";
            if (node.ScanState == enumTopologyNodeScanState.Issue)
            {
                for (int nIssue = 0; nIssue < node.IssueList.Count; nIssue++)
                {
                    // Issue titles are joined with "/", e.g. "A" and "B" give "A/B". The column
                    // stays empty unless the state is Issue.
                    IssueText = IssueText + (IssueText != "" ? "/" : "") + node.IssueList[nIssue].Title;
                }
            }
            row[CCOL_ISSUE] = IssueText;

            // set icon
            if (node.NodeType == enumTopologyNodeType.ProjectChannel)
            {
                Icon = imglstData.Images[CIMG_CHANNEL];
            }
            else if (node.NodeType == enumTopologyNodeType.ScanPlaceholder)
            {
                Icon = imglstData.Images[CIMG_DEVICE];
            }
            else if (node.DeviceIcon!=null)
            {
                // The device icon is added to imglstData only long enough to read it back, so the
                // grid gets an image in the list's own size and format. It is then removed at
                // once. That keeps the list length fixed, so the CIMG_ index constants stay valid.
                imglstData.Images.Add(node.DeviceIcon);
                Icon = imglstData.Images[imglstData.Images.Count - 1];
                imglstData.Images.RemoveAt(imglstData.Images.Count - 1);
            }
            gridData.SetCellImage(nRow, gridData.Cols[CCOL_TAG].Index, Icon);

            // set status icon
            gridData.SetCellImage(nRow, gridData.Cols[CCOL_STATE].Index, imglstScanState.Images[(int)node.ScanState]);

            
            // add event handler
            node.OnScanState += Node_OnScanState;
            node.OnDeviceAddressChange += Node_OnDeviceAddressChange;
            node.OnDeviceTagChange += Node_OnDeviceTagChange;
        }

        /// <summary>
        /// Get header description by column name
        /// </summary>
        /// <param name="index">Index of scan tree grid column id</param>
        private string GetColnameFromIndex(int index)
        {
            string Result = "";
            switch (index)
            {
                // Maps a column id to its grid column name. Unknown ids give an empty string,
                // which callers treat as "no column".
                case CCOL_ID_TAG:
                    Result = CCOL_TAG;
                    break;
                case CCOL_ID_STATE:
                    Result = CCOL_STATE;
                    break;
                case CCOL_ID_ADDRESS:
                    Result = CCOL_ADDRESS;
                    break;
                case CCOL_ID_DEVICEDTM:
                    Result = CCOL_DEVICEDTM;
                    break;
                case CCOL_ID_ISSUE:
                    Result = CCOL_ISSUE;
                    break;
                default:
                    Result = "";
                    break;
            }
            return (Result);
        }

        /// <summary>
        /// Get header tool tip
        /// </summary>
        /// <param name="name">Name of grid column = header title</param>
        private string GetHeaderTooltip(string name)
        {
            string Result = "";
            for (int ni=0;ni<m_ColDefSize.Length;ni++)
            {
                if (m_ColName[ni]==name)
                {
                    // m_HeaderToolTip has a fixed length of five. Columns beyond that get an empty
                    // tooltip.
                    if (ni >= m_HeaderToolTip.Length)
                    {    
                        break;
                    }
                    Result = m_HeaderToolTip[ni];
                    break;
                }
            }
            return (Result);
        }

        /// <summary>
        /// Get default width size by column name
        /// </summary>
        /// <param name="name">Name of grid column</param>
        private int GetDefColWidth(string name)
        {
            int Result = 0;
            // This looks up the designer default width captured in OnSetScanEngine, or 0 if the
            // name is not found.
            for (int ni = 0; ni < m_HeaderToolTip.Length; ni++)
            {
                if (m_ColName[ni] == name)
                {
                    Result = m_ColDefSize[ni];
                    break;
                }
            }
            return (Result);
        }

        /// <summary>
        /// Connects the control to the scan engine and loads the column layout
        /// </summary>
        protected override void OnSetScanEngine()
        {
            string sValue = "";
            string sParse;
            string sPart = "";
            string sColName;
            int nColWidth = 0;
            Column colActive = null;
            int nIndex;
            string sWidth = "";
            bool bVisible = false;

            base.OnSetScanEngine();

            // add event handler
            ScanEngine.OnNodeAdded += ScanEngine_OnNodeAdded;
            ScanEngine.OnNodeRemoved += ScanEngine_OnNodeRemoved;

            // Default widths and names are captured before the stored layout is applied. They hold
            // the designer values, which mnHeaderColumn_Click uses to restore a width.
            m_ColName = new string[gridData.Cols.Count];
            m_ColDefSize = new int[gridData.Cols.Count];
            for (nIndex=0;nIndex<gridData.Cols.Count;nIndex++)
            {
                m_ColDefSize[nIndex] = gridData.Cols[nIndex].Width;
                m_ColName[nIndex] = gridData.Cols[nIndex].Name;
            }
            // get column width from registry
            sValue = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, QuaneVel.CurrentUserRegistryPath + "\\Settings", "{626AE439-775D-46E1-AC37-260AED5E0561}", "ColWidth", "");
            if (sValue!="")
            {
                sParse = sValue;
                sColName = clsStringUtil.NextString(ref sParse, "|", ref sPart, true);
                // The stored user layout is used only if its first column name is the Tag column.
                // Otherwise it is discarded and the machine-wide default from the LocalMachine key
                // is read instead.
                if (sColName!=CCOL_TAG)
                {
                    sValue = "";
                }
            }
            if (sValue == "")
            {
                sValue = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, QuaneVel.LocalMachineRegistryPath, "{626AE439-775D-46E1-AC37-260AED5E0561}", "ColWidth", "");
            }
            nIndex = 0;
            // The layout string is a sequence of "name|width|visible|" triples in display order,
            // e.g. "TAG|120|1|STATE|40|1|". Each valid triple moves that column to the next
            // display position. Parsing stops at the first malformed triple or unknown column
            // name, and the remaining columns keep their current order.
            while (sValue != "")
            {
                colActive = null;
                sColName = clsStringUtil.NextString(ref sValue, "|", ref sPart, true);
                sWidth = clsStringUtil.NextString(ref sValue, "|", ref sPart, true);
                if (sWidth != "")
                {
                    try
                    {
                        nColWidth = Convert.ToInt32(sWidth,10);
                    }
                    catch
                    {
                        sWidth = "";
                    }
                    if (sWidth != "")
                    {
                        gridData.Cols[nIndex].Width = nColWidth;
                    }
                }
                if (sWidth != "")
                {
                    if (gridData.Cols.IndexOf(sColName) < 0)
                    {
                        sWidth = "";
                    }
                    else
                    {
                        colActive = gridData.Cols[sColName];
                    }
                }
                string sVisible = clsStringUtil.NextString(ref sValue, "|", ref sPart, true);
                // Only "1" or "0" is accepted as the visibility flag. Any other value clears sVisible
                // and ends the parsing loop below.
                if (sVisible == "1")
                {
                    // The visibility flag is applied only when the whole triple is valid.
                    bVisible = true;
                }
                else if (sVisible == "0")
                {
                    bVisible = false;
                }
                else
                {
                    sVisible = "";
                }

                if ((sWidth != "") && (colActive != null) && (sVisible != ""))
                {
                    colActive.Move(nIndex);
                    colActive.Width = nColWidth;
                    colActive.Visible = bVisible;
                    nIndex++;
                    // This stops once every grid column has been placed. Extra triples in the
                    // stored string are ignored.
                    if (nIndex >= gridData.Cols.Count)
                    {
                        break;
                    }
                }
                else
                {
                    break;
                }
            }

            // The sort setting is stored as "columnName;flags", with SortFlags written as an
            // integer. If either part fails to parse, the field keeps its previous value, and an
            // empty column name falls back to the Tag column below.
            sValue = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.CurrentUser, QuaneVel.CurrentUserRegistryPath + "\\Settings", "{626AE439-775D-46E1-AC37-260AED5E0561}", "ColSort", "");
            if (sValue == "")
            {
                sValue = (string)clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, QuaneVel.LocalMachineRegistryPath, "{626AE439-775D-46E1-AC37-260AED5E0561}", "ColSort", "");
            }
            if (sValue!="")
            {
                // last known sort order
                try
                {
                    m_SortColumnName = clsStringUtil.NextString(ref sValue, ";", ref sPart, true);
                }
                catch
                {
                }
                try
                {
                    m_SortOrder =(C1.Win.C1FlexGrid.SortFlags) Convert.ToInt32(clsStringUtil.NextString(ref sValue, ";", ref sPart, true),10);
                }
                catch
                {
                }
            }
            if (m_SortColumnName == "")
            {
                m_SortColumnName = CCOL_TAG;
            }

            // Rows for nodes already known to the engine are appended in engine list order, after
            // the event handlers are attached. That way nodes added from now on are also shown.
            for (nIndex = 0; nIndex < ScanEngine.NodeListCount; nIndex++)
            {
                AddRowData(ScanEngine.GetNode(nIndex), -1);
            }
            // The first node is reported as selected so listeners show its parameters without a
            // user click.
            if ((OnNodeSelected != null) && (ScanEngine.NodeListCount > 0))
            {
                OnNodeSelected(this, ScanEngine.GetNode(0));
            }
        }

        /// <summary>
        /// Saves the column layout and sort order
        /// </summary>
        public override void OnControlUnload()
        {
            string sValue = "";

            if (QuaneVel != null)
            {
                // save customer column width and order in windows registry
                for (int nIndex = 0; nIndex < gridData.Cols.Count; nIndex++)
                {
                    // This writes the same "name|width|visible|" triple format, in current display
                    // order, that OnSetScanEngine parses. Both sides must be changed together.
                    sValue = sValue + gridData.Cols[nIndex].Name + "|" + gridData.Cols[nIndex].Width.ToString() + "|" + (gridData.Cols[nIndex].Visible ? "1" : "0") + "|";
                }
                clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, QuaneVel.CurrentUserRegistryPath + "\\Settings", "{626AE439-775D-46E1-AC37-260AED5E0561}", "ColWidth", sValue);
                // save sort order
                sValue = m_SortColumnName + ";" + ((int)m_SortOrder).ToString();
                clsRegistry.SetRegValue(Microsoft.Win32.Registry.CurrentUser, QuaneVel.CurrentUserRegistryPath + "\\Settings", "{626AE439-775D-46E1-AC37-260AED5E0561}", "ColSort", sValue);
            }
        }

        /// <summary>
        /// Update header texts
        /// </summary>
        protected override void OnUpdateLanguage()
        {
            clsControlLanguageHelper Lang = Language;
            if (Lang != null)
            {
                string defaultCaption = "";
                string colName = "";
                m_ErrorStr = Lang.GetString("Error", "Error");
                // localize grid header texts
                for (int i = 0; i < m_HeaderToolTip.Length; i++)
                {
                    switch (i)
                    {
                        case CCOL_ID_TAG:
                            m_HeaderToolTip[i] = "Device tag";
                            defaultCaption = m_HeaderToolTip[i];
                            colName = CCOL_TAG;
                            break;
                        case CCOL_ID_STATE:
                            m_HeaderToolTip[i] = "Scan state";
                            // The State column has no default header caption, only a tooltip,
                            // unless the language provides text for it.
                            defaultCaption = "";
                            colName = CCOL_STATE;
                            break;
                        case CCOL_ID_ADDRESS:
                            m_HeaderToolTip[i] = "Address";
                            defaultCaption = m_HeaderToolTip[i];
                            colName = CCOL_ADDRESS;
                            break;
                        case CCOL_ID_DEVICEDTM:
                            m_HeaderToolTip[i] = "Device type (DTM)";
                            defaultCaption = m_HeaderToolTip[i];
                            colName = CCOL_DEVICEDTM;
                            break;
                        case CCOL_ID_ISSUE:
                            m_HeaderToolTip[i] = "Issue+Solution";
                            defaultCaption = m_HeaderToolTip[i];
                            colName = CCOL_ISSUE;
                            break;
                        default:
                            colName = "";
                            break;
                    }
                    if (colName != "")
                    {
                        // Language keys are built from the column id, e.g. "HeaderTooltip2" and
                        // "gridData2" for the Address column.
                        m_HeaderToolTip[i] = Lang.GetString("HeaderTooltip" + i.ToString(), m_HeaderToolTip[i]);
                        gridData[0, colName] = Lang.GetString("gridData" + i.ToString(), defaultCaption);
                    }
                }
            }
        }

        /// <summary>
        /// display custom menu when row in grid is right-clicked
        /// </summary>
        private void gridData_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                C1.Win.C1FlexGrid.HitTestInfo hti = gridData.HitTest(new Point(e.X, e.Y));
                if (e.Button == MouseButtons.Right)
                {
                    // A right click on the header row opens the column visibility menu. A right
                    // click on a data row opens the node's own menu.
                    if (hti.Row == 0)
                    {
                        int nIndex;
                        ContextMenu mnuHeader = new ContextMenu();
                        MenuItem mnHeader;
                        string sColName = "";
                        for (nIndex = 0; nIndex < m_HeaderToolTip.Length; nIndex++)
                        {
                            sColName = GetColnameFromIndex(nIndex);
                            if (sColName != "")
                            {
                                mnHeader = new MenuItem(GetHeaderTooltip(sColName));
                                mnHeader.Checked = gridData.Cols[sColName].Visible;
                                // The first entry (the Tag column, which holds the tree) is
                                // disabled so it can never be hidden.
                                mnHeader.Enabled = (nIndex > 0);
                                mnHeader.Click += mnHeaderColumn_Click;
                                // Each menu item is inserted at its column id.
                                // mnHeaderColumn_Click relies on MenuItem.Index being equal to
                                // that id.
                                mnuHeader.MenuItems.Add(nIndex, mnHeader);
                            }
                        }
                        mnuHeader.Show(gridData, new Point(e.X, e.Y));
                    }
                    else if (hti.Row > 0)
                    {
                        clsTopologyNode nodeActive = gridData.Rows[hti.Row].UserData as clsTopologyNode;
                        if (nodeActive != null)
                        {
                            // select row where row is right-clicked (workaround if right-click will not trigger a rowcolumnchange event)
                            gridData.Row = hti.Row;
                            // show custom menu
                            nodeActive.ShowContextMenu(gridData, new Point(e.X, e.Y));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Node in scan tree was selected: show its parameters
        /// </summary>
        private void gridData_RowColChange(object sender, EventArgs e)
        {
            try
            {
                // current row selected in column "Tag"
                if (gridData.Row > 0)
                {
                    clsTopologyNode nodeActive = gridData.Rows[gridData.Row].UserData as clsTopologyNode;
                    // and show parameters belonging referring to this node
                    if (nodeActive != null && OnNodeSelected != null)
                    {
                        OnNodeSelected(this, nodeActive);
                    }
                }
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Left or right click on column button to enables / disables the display of the column in the Scan Tree
        /// </summary>
        private void mnHeaderColumn_Click(object sender, EventArgs e)
        {
            try
            {
                PWDebug.TraceIn();

                MenuItem mn = (MenuItem)sender;
                string sColname = "";

                // The menu item position equals the column id, as built in gridData_MouseDown.
                sColname = GetColnameFromIndex(mn.Index);
                if (sColname != "")
                {
                    gridData.Cols[sColname].Visible = !gridData.Cols[sColname].Visible;
                    // A column with a width below 2 would stay invisible after being re-shown, so
                    // it gets back its designer default width.
                    if (gridData.Cols[sColname].Visible && (gridData.Cols[sColname].Width < 2))
                    {
                        gridData.Cols[sColname].Width = GetDefColWidth(sColname);
                    }
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event handler: Update row data after changing node state
        /// </summary>
        /// <param name="source">Active tree node</param>
        private void Node_OnScanState(object source)
        {
            // throw GUI updates to main thread
            if (this.InvokeRequired)
            {
                // BeginInvoke queues the update on the UI thread without making the scan thread
                // wait for it.
                this.BeginInvoke(new DelegateNodeUpdate(DoNodeScanState), source);
                return;
            }
            DoNodeScanState((clsTopologyNode)source);
        }

        /// <summary>
        /// Event handler: Update row data after changing node address
        /// </summary>
        /// <param name="source">Active tree node</param>
        private void Node_OnDeviceAddressChange(object source)
        {
            // throw GUI updates to main thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new DelegateNodeUpdate(DoNodeAddressChange), source);
                return;
            }
            DoNodeAddressChange((clsTopologyNode)source);
        }

        /// <summary>
        /// Event handler: Update row data after changing node tag
        /// </summary>
        /// <param name="source">Active tree node</param>
        private void Node_OnDeviceTagChange(object source)
        {
            // throw GUI updates to main thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new DelegateNodeUpdate(DoNodeTagChange), source);
                return;
            }
            DoNodeTagChange((clsTopologyNode)source);
        }

        /// <summary>
        /// Event handler: Remove row in grid
        /// </summary>
        private void ScanEngine_OnNodeRemoved(object source, clsTopologyNode node)
        {
            // throw GUI updates to main thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new DelegateNodeUpdate(DoRemoveNode), node);
                return;
            }
            DoRemoveNode(node);
        }

        /// <summary>
        /// Event handler: Add row in grid
        /// </summary>
        private void ScanEngine_OnNodeAdded(object source, clsTopologyNode node)
        {
            // throw GUI updates to main thread
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new DelegateNodeUpdate(DoAddNode), node);
                return;
            }
            DoAddNode(node);
        }

        /// <summary>
        /// Update row data after changing node state
        /// </summary>
        /// <param name="node">Active tree node</param>
        private void DoNodeScanState(clsTopologyNode node)
        {
            string sValue = "";
            System.Drawing.Image Icon = null;

            // Queued BeginInvoke calls can run after the control started disposing. The grid is
            // not touched then.
            if (!IsDisposed && !Disposing)
            {
                // Row 0 is the header, so the search starts at row 1. Rows are matched by node
                // reference, and only the first match is updated.
                for (int nRow = 1; nRow < gridData.Rows.Count; nRow++)
                {
                    if (gridData.Rows[nRow].UserData == node)
                    {
                        Row row = gridData.Rows[nRow];

                        // set icon
                        if (node.NodeType == enumTopologyNodeType.ProjectChannel)
                        {
                            Icon = imglstData.Images[CIMG_CHANNEL];
                        }
                        else if (node.NodeType == enumTopologyNodeType.ScanPlaceholder)
                        {
                            Icon = imglstData.Images[CIMG_DEVICE];
                        }
                        else if (node.DeviceIcon!=null)
                        {
                            // Same add, read and remove sequence as in AddRowData. It keeps
                            // imglstData at a fixed length however many rows are refreshed.
                            imglstData.Images.Add(node.DeviceIcon);
                            Icon = imglstData.Images[imglstData.Images.Count - 1];
                            imglstData.Images.RemoveAt(imglstData.Images.Count - 1);
                        }
                        gridData.SetCellImage(nRow, gridData.Cols[CCOL_TAG].Index, Icon);

                        // set status icon
                        if (node.ScanState == enumTopologyNodeScanState.ScanActive)
                        {
                            // The Scanning state animates through four consecutive images starting
                            // at the Scanning index: the counter runs 1, 2, 3, 0, so the offset is
                            // always 0 to 3. The counter is shared by every node, so each Scanning
                            // update of any row advances the animation one frame. Keep four
                            // "active" images in imglstScanState at and after the Scanning index,
                            // or this index runs past the list.
                            m_ScanActiveCounter = (m_ScanActiveCounter + 1) % 4;
                            gridData.SetCellImage(nRow, gridData.Cols[CCOL_STATE].Index, imglstScanState.Images[(int)node.ScanState + m_ScanActiveCounter]);
                        }
                        else
                        {
                            enumTopologyNodeScanState nodeState = node.ScanState;
                            // A node that finished scanning but logged errors gets the Issue icon.
                            // Its text column shows the error string, not issue titles.
                            if ((nodeState == enumTopologyNodeScanState.Scanned) && (node.ErrorLogList.Count > 0))
                            {
                                nodeState = enumTopologyNodeScanState.Issue;
                            }
                            gridData.SetCellImage(nRow, gridData.Cols[CCOL_STATE].Index, imglstScanState.Images[(int)nodeState]);
                        }

                        // show error/issue
                        sValue = "";
                        switch (node.ScanState)
                        {
                            case enumTopologyNodeScanState.Scanned:
                                // show errors
                                if (node.ErrorLogList.Count > 0)
                                {
                                    sValue = m_ErrorStr;
                                }
                                break;
                            case enumTopologyNodeScanState.Issue:
                                // show issues+solutions
                                for (int nIssue = 0; nIssue < node.IssueList.Count; nIssue++)
                                {
                                    sValue = sValue + (sValue != "" ? "/" : "") + node.IssueList[nIssue].Title;
                                }
                                break;
                            case enumTopologyNodeScanState.ScanActive:
                                // next node automatically selected?
                                SetSelectedNode(node);
                                break;
                        }
                        gridData[nRow, CCOL_ISSUE] = sValue;

                        // update device texts
                        if (node.NodeType == enumTopologyNodeType.ScanPlaceholder)
                        {
                            row.Style = gridData.Styles[CSTYLE_PLACEHOLDER];
                        }
                        else
                        {
                            row.Style = gridData.Styles[CSTYLE_NORMAL];
                        }
                        row[CCOL_TAG] = node.DeviceTag;
                        row[CCOL_DEVICEDTM] = node.DeviceName;
                        row[CCOL_ADDRESS] = node.DeviceAddress;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Update row data after changing node address
        /// </summary>
        /// <param name="node">Active tree node</param>
        private void DoNodeAddressChange(clsTopologyNode node)
        {
            if (!IsDisposed && !Disposing)
            {
                for (int nRow = 1; nRow < gridData.Rows.Count; nRow++)
                {
                    if (gridData.Rows[nRow].UserData == node)
                    {
                        Row row = gridData.Rows[nRow];
                        // Only the address cell is refreshed; the icon and state cells are left as
                        // they are.
                        gridData[nRow, CCOL_ADDRESS] = node.DeviceAddress;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Update row data after changing node tag
        /// </summary>
        /// <param name="node">Active tree node</param>
        private void DoNodeTagChange(clsTopologyNode node)
        {
            if (!IsDisposed && !Disposing)
            {
                for (int nRow = 1; nRow < gridData.Rows.Count; nRow++)
                {
                    if (gridData.Rows[nRow].UserData == node)
                    {
                        Row row = gridData.Rows[nRow];
                        // Only the tag cell is refreshed.
                        gridData[nRow, CCOL_TAG] = node.DeviceTag;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Remove row data
        /// </summary>
        /// <param name="node">Active tree node</param>
        private void DoRemoveNode(clsTopologyNode node)
        {
            if (!IsDisposed && !Disposing)
            {
                // seek in grid row with clicked node
                for (int nRow = 1; nRow < gridData.Rows.Count; nRow++)
                {
                    if (gridData.Rows[nRow].UserData == node)
                    {
                        // remove event hanlders
                        node.OnScanState -= Node_OnScanState;
                        node.OnDeviceAddressChange -= Node_OnDeviceAddressChange;
                        node.OnDeviceTagChange -= Node_OnDeviceTagChange;
                        // and remove grid row
                        gridData.Rows.Remove(nRow);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Add row data
        /// </summary>
        /// <param name="node">Active tree node</param>
        private void DoAddNode(clsTopologyNode node)
        {
            if (!IsDisposed && !Disposing)
            {
                int nPosition = ScanEngine.GetNodePosition(node);
                // Grid row 0 is the header, so an engine position maps to grid row position + 1.
                AddRowData(node, nPosition + 1);
            }
        }
        
        /// <summary>
        /// Select node in the scan tree
        /// </summary>
        public void SetSelectedNode(clsTopologyNode node)
        {
            // search node in scan tree
            for (int nRow = 1; nRow < gridData.Rows.Count; nRow++)
            {
                if (gridData.Rows[nRow].UserData == node)
                {
                    // node was found
                    if (gridData.Row == nRow)
                    {
                        // node only from datachanged, simulated activating node
                        if (OnNodeSelected != null)
                        {
                            OnNodeSelected(this, node);
                        }
                        break;
                    }
                    // currently selected row may not the one affected...
                    // so to activate the parameter grid and...
                    gridData.Row = nRow;
                    // ...move scroll inside the tree view to view the given node
                    gridData.Rows[nRow].Node.EnsureVisible();
                    break;
                }
            }
        }
    }
}

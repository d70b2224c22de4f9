using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Resources;
using PWID.Interfaces;
using PWID.Classes;
using PWUtil5;
using PWCommon;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Components;
using C1.Win.C1FlexGrid;
using Microsoft.Win32;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Timers;
 
namespace PWPROJECT3
{
    public partial class ctrlProjectView
    {
        #region - variable declaration -

        private const string CCOL_TAG = "TAG";
        private const string CCOL_DATACHANGED = "DATACHANGED";
        private const string CCOL_DEVICECHANGED = "DEVICECHANGED";
        private const string CCOL_CONNECTED = "CONNECTED";
        private const string CCOL_CHANNEL = "CHANNEL";
        private const string CCOL_ADDRESS = "ADDRESS";
        private const string CCOL_DEVICEDTM = "DEVICEDTM";
        private const string CCOL_DEVICE = "DEVICE";
        private const string CCOL_TYPE = "TYPE";
        private const string CCOL_NODEID = "NODEID";
        private const string CCOL_DATACHANGEDSORT = "DATACHANGEDSORT";
        private const string CCOL_DEVICECHANGEDSORT = "DEVICECHANGEDSORT";
        private const string CCOL_CONNECTEDSORT = "CONNECTEDSORT";
        private const string CCOL_ADDRESSSORT = "ADDRESSSORT";
        private const string CCOL_STATUS = "STATUS";
        private const string CCOL_TIMESTAMP = "TIMESTAMP";
        private const string CCOL_STATUSSORT = "STATUSSORT";

        private const int CCOL_ID_TAG = 0;
        private const int CCOL_ID_DATACHANGED = 1;
        private const int CCOL_ID_DEVICECHANGED = 2;
        private const int CCOL_ID_CONNECTED = 3;
        private const int CCOL_ID_CHANNEL = 4;
        private const int CCOL_ID_ADDRESS = 5;
        private const int CCOL_ID_STATUS = 6;
        private const int CCOL_ID_TIMESTAMP = 7;
        private const int CCOL_ID_DEVICEDTM = 8;
        private const int CCOL_ID_DEVICE = 9;

        private const string CSTYLE_OFFLINE = "NORMAL";
        private const string CSTYLE_NORMAL = "NORMAL";
        private const string CSTYLE_ONLINE = "ONLINE";
        private const string CSTYLE_ONLINEHIGHLIGHT = "ONLINEHIGHLIGHT";

        private const int CIMG_ROOTNODE = 0;
        private const int CIMG_DATACHANGED = 1;
        private const int CIMG_DEVICECHANGED = 2;
        private const int CIMG_CONNECT = 3;
        private const int CIMG_EMPTY = 4;
        private const int CIMG_CONNECTED = 5;
        private const int CIMG_NOTCONNECTED = 6;
        private const int CIMG_CHANGED = 7;
        private const int CIMG_COMMUNICATION = 8;
        private const int CIMG_GATEWAY = 9;
        private const int CIMG_DEVICE = 10;
        private const int CIMG_UNKNOWN = 11;
        private const int CIMG_CONNECTEDONLINE = 12;

        enum NODETYPE
        {
            EMPTYROOT,
            PROJECTNODE
        }

        private delegate void AddProjectNodeDelegate(IQuaneVelProjectNode node);
        private delegate void EditNodeDelegate(int row);
        private delegate void FillProjectViewDelegate(bool updatecallbacks, ReadOnlyCollection<IQuaneVelProjectNode> prjcol);
        private delegate void RemoveProjectNodeDelegate(IQuaneVelProjectNode node);
        private delegate void SelectProjectNodeDelegate(IQuaneVelProjectNode node);
        private delegate void StartEditDelegate();
        private delegate void UpdateProjectNodeDelegate(IQuaneVelProjectNode node);
        private delegate void UpdateRowDataDelegate(int row, IQuaneVelProjectNode node);

        private object m_LockObject = new object();
        private IContainer components;
        private TextBox txtEditor;
        private ToolTip ToolTip;
        private ImageList imglstData;
        private C1.Win.C1FlexGrid.C1FlexGrid gridData;
        private int m_ChangeTrigger = 0;
        private clsAddin m_Source = null;
        private clsControlLanguageHelper m_Language = null;
        private string m_TableViewStr = "##TABLEVIEW##";
        private string m_TreeViewStr = "##TREEVIEW##";
        private string m_HostPcStr = "##HOST PC##";
        private string[] m_HeaderToolTip = new string[CCOL_ID_DEVICE + 1];
        private string[] m_ColName = null;
        private int[] m_ColDefSize = null;
        private string m_SortColumnName = "";
        private SortFlags m_SortOrder = SortFlags.Ascending;
        private bool[] m_UserFlags = new bool[5] { false, false, false, false, false };
        private bool m_RefreshCallbacks = false;
        private int m_TransactionCount = 0;
        private bool m_TableView = false;
        private Rectangle m_DragBox = Rectangle.Empty;
        private MouseButtons m_LastMouseButton = MouseButtons.None;
        private int m_LastClickedRow = -1;
        private bool m_StartRowEditor = false;
        private System.Timers.Timer m_EditTimer = null;
        #endregion - variable declaration -

        #region - private properties -
        private bool ChangeBlocked
        {
            get { return (m_ChangeTrigger > 0); }
        }
        #endregion - private properties -

        #region - private methods -

        private void ResetChangedBlocked()
        {
            lock (m_LockObject)
            {
                m_ChangeTrigger--;
                if (m_ChangeTrigger < 0)
                {
                    m_ChangeTrigger = 0;
                }
            }
        }

        private void SetChangedBlocked()
        {
            lock (m_LockObject)
            {
                m_ChangeTrigger++;
            }
        }

        private void EndTransaction()
        {
            bool bRefresh = false;

            lock (m_LockObject)
            {
                if (m_TransactionCount > 0)
                {
                    m_TransactionCount--;
                    if (m_TransactionCount <= 0)
                    {
                        m_TransactionCount = 0;
                        bRefresh = true;
                    }
                }
            }

            if (bRefresh)
            {
                TriggerTransactionRefresh();
            }
        }

        private IQuaneVelProjectNode GetSelectedProjectNode()
        {
            IQuaneVelProjectNode node = m_Source.PWBO.SelectedProjectNode;

            // treeview can get out of sync. with selectednode (IPC related)
            if (node == null)
            {
                if ((gridData.RowSel > 0) && (gridData[gridData.RowSel, CCOL_TYPE] != null) && ((NODETYPE)gridData[gridData.RowSel, CCOL_TYPE] == NODETYPE.PROJECTNODE))
                {
                    node = m_Source.PWBO.Project.GetProjectNode((string)gridData[gridData.RowSel, CCOL_NODEID]);
                }
            }

            return node;
        }

        private void TransactionRefresh(bool updatecallbacks)
        {
            string[] fields = null;
            string[] collapsed = null;
            string data = "";

            if (m_Source != null)
            {
                data = m_Source.ProfileInfoDataStream;
            }
            if (data != "")
            {
                foreach (string element in data.Split('\n'))
                {
                    fields = element.Split('=');
                    if (fields.Length > 1)
                    {
                        switch (fields[0])
                        {
                            case "COLLAPSED":
                                collapsed = fields;
                                break;
                            default:
                                SetProfileInformation(fields, false);
                                break;
                        }
                    }
                }
            }

            SetChangedBlocked();
            this.FillProjectview(updatecallbacks, m_Source.PWBO.Project.Collection);

            if (collapsed != null)
            {
                SetProfileInformation(collapsed, true);
            }
            ResetChangedBlocked();
        }

        private void SetProfileInformation(string[] items, bool refreshflag)
        {
            if (items.Length > 1)
            {
                switch (items[0])
                {
                    case "VIEWMODE":
                        if (m_TableView != (items[1] == "TABLEVIEW"))
                        {
                            mnHeaderTableView_Click(this, new System.EventArgs());
                        }
                        break;
                    case "ColSort":
                        bool bChangeSort = false;
                        string stemp = "";
                        string sortColumnName = "";
                        SortFlags sortOrder = m_SortOrder;
                        if (items[1] != "")
                        {
                            try
                            {
                                sortColumnName = clsStringUtil.NextString(ref items[1], ";", ref stemp, true);
                                if (sortColumnName == "")
                                {
                                    sortColumnName = CCOL_TAG;
                                }
                                if (sortColumnName != m_SortColumnName)
                                {
                                    bChangeSort = true;
                                    m_SortColumnName = sortColumnName;
                                }
                            }
                            catch
                            {
                            }
                            try
                            {
                                sortOrder = (SortFlags)Convert.ToInt32(clsStringUtil.NextString(ref items[1], ";", ref stemp, true), 10);
                                if (sortOrder != m_SortOrder)
                                {
                                    m_SortOrder = sortOrder;
                                    bChangeSort = true;
                                }
                            }
                            catch
                            {
                            }
                        }

                        if (bChangeSort && refreshflag)
                            FillProjectview(false, m_Source.PWBO.Project.Collection);

                        break;
                    case "ColWidth":
                        SetGridLayout(items[1]);
                        break;
                    case "COLLAPSED":
                        foreach (string id in items[1].Split(';'))
                        {
                            for (int row = 1; !m_TableView && id != "" && row < gridData.Rows.Count; row++)
                            {
                                if ((string)gridData[row, CCOL_NODEID] == id)
                                {
                                    gridData.Rows[row].Node.Expanded = false;
                                    break;
                                }
                            }
                        }
                        break;
                }
            }
        }

        private void SetGridLayout(string data)
        {
            int col = 0;
            string stcWidth;
            int colwidth = 0;
            string stcVisible = "";
            bool visible = false;
            Column column = null;
            string stemp = "";

            for (col = 0; data != ""; )
            {
                column = null;
                string stcColumnName = clsStringUtil.NextString(ref data, "|", ref stemp, true);
                stcWidth = clsStringUtil.NextString(ref data, "|", ref stemp, true);
                stcVisible = clsStringUtil.NextString(ref data, "|", ref stemp, true);
                if (stcWidth != "")
                {
                    try
                    {
                        colwidth = Convert.ToInt32(stcWidth, 10);
                    }
                    catch
                    {
                        stcWidth = "";
                    }
                    if (stcWidth != "")
                        gridData.Cols[col].Width = colwidth;
                }
                if (stcWidth != "")
                {
                    if (gridData.Cols.IndexOf(stcColumnName) < 0)
                    {
                        stcWidth = "";
                    }
                    else
                    {
                        column = gridData.Cols[stcColumnName];
                    }
                }
                if (stcVisible == "1")
                {
                    visible = true;
                }
                else if (stcVisible == "0")
                {
                    visible = false;
                }
                else
                {
                    stcVisible = "";
                }
                if ((stcWidth != "") && (column != null) && (stcVisible != ""))
                {
                    column.Move(col);
                    column.Width = colwidth;
                    column.Visible = visible;
                    col++;
                }
                else
                {
                    break;
                }
                if (col >= gridData.Cols.Count)
                {
                    break;
                }
            }
        }

        private void AddToSortCol(clsCollection scol, IQuaneVelProjectNode node)
        {
            if (scol.Item(node.Id, null) == null)
            {
                if ((node.Parents != null) && (node.Parents.Count > 0))
                {
                    AddToSortCol(scol, node.Parents[0]);
                }
                scol.Add(node, node.Id);
            }
        }

        private int GetSortColumn(int col)
        {
            switch (gridData.Cols[col].Name)
            {
                case CCOL_DATACHANGED:
                    col = gridData.Cols[CCOL_DATACHANGEDSORT].Index;
                    break;
                case CCOL_CONNECTED:
                    col = gridData.Cols[CCOL_CONNECTEDSORT].Index;
                    break;
                case CCOL_DEVICECHANGED:
                    col = gridData.Cols[CCOL_DEVICECHANGEDSORT].Index;
                    break;
                case CCOL_ADDRESS:
                    col = gridData.Cols[CCOL_ADDRESSSORT].Index;
                    break;
                case CCOL_STATUS:
                    col = gridData.Cols[CCOL_STATUSSORT].Index;
                    break;
            }

            return col;
        }

        private string GetColnameFromIndex(int index)
        {
            string colname = "";

            switch (index)
            {
                case CCOL_ID_TAG:
                    colname = CCOL_TAG;
                    break;
                case CCOL_ID_CHANNEL:
                    colname = CCOL_CHANNEL;
                    break;
                case CCOL_ID_ADDRESS:
                    colname = CCOL_ADDRESS;
                    break;
                case CCOL_ID_DEVICEDTM:
                    colname = CCOL_DEVICEDTM;
                    break;
                case CCOL_ID_DATACHANGED:
                    colname = CCOL_DATACHANGED;
                    break;
                case CCOL_ID_CONNECTED:
                    colname = CCOL_CONNECTED;
                    break;
                case CCOL_ID_DEVICECHANGED:
                    colname = CCOL_DEVICECHANGED;
                    break;
                case CCOL_ID_DEVICE:
                    colname = CCOL_DEVICE;
                    break;
                case CCOL_ID_STATUS:
                    colname = CCOL_STATUS;
                    break;
                case CCOL_ID_TIMESTAMP:
                    colname = CCOL_TIMESTAMP;
                    break;
                default:
                    colname = "";
                    break;
            }

            return colname;
        }

        private void StartEdit()
        {
            if (m_StartRowEditor)
            {
                m_StartRowEditor = false;
                if (!this.IsDisposed)
                {
                    gridData.StartEditing();
                }
            }
        }

        private void DeleteSelectedProjectNode(bool verbose)
        {
            if (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Maintenance)
            {
                // remove project device
                IQuaneVelProjectNode node = GetSelectedProjectNode();
                if ((node != null) && node.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.DeviceUseCaseConfiguration))
                {
                    QuaneVelEnumMessageReturn enumAnswer = QuaneVelEnumMessageReturn.Yes;

                    if (verbose)
                    {
                        enumAnswer = modMessage.ShowMessage(m_Source.MainLanguage, m_Source.PWPOUiKernel, modMessage.MSG_REMOVE_NODE, QuaneVelEnumMessageTypes.YesNo | QuaneVelEnumMessageTypes.Question, node.Caption);
                    }
                    if (enumAnswer == QuaneVelEnumMessageReturn.Yes)
                    {
                        if ((node.OnlineState == QuaneVelEnumNodeOnlineState.Connected) || (node.OnlineState == QuaneVelEnumNodeOnlineState.Online))
                        {
                            modMessage.ShowMessage(m_Source.MainLanguage, m_Source.PWPOUiKernel, modMessage.MSG_DELETE_NOT_POSSIBLE_CONNECT, QuaneVelEnumMessageTypes.Ok | QuaneVelEnumMessageTypes.Information, "");
                        }
                        else
                        {
                            m_Source.PWBO.Project.BeginRemoveProjectNode(clsGuid.GetGuid(), node.Id, null, null);
                        }
                    }
                }
            }
        }
        
        private bool CopySelectedProjectNodeToClipboard()
        {
            bool success = false;
            PWDebug.TraceIn();

            if (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Maintenance)
            {
                IQuaneVelProjectNode node = GetSelectedProjectNode();
                if ((node != null) && (node.NodeTyp != QuaneVelEnumProjectNodeTyp.Channel))
                {
                    success = m_Source.PWPOUiKernel.Action.ClipboardAddProjectNode(clsGuid.GetGuid(), node) != "";
                }
            }

            PWDebug.TraceOut();
            return success;
        }

        private void AddProjectNode(IQuaneVelProjectNode node)
        {
            AddRowData(node);
            if (m_TransactionCount <= 0)
            {
                m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), node, null, null);
            }
        }

        private void RemoveProjectNode(IQuaneVelProjectNode node)
        {
            string nodeID = node.Id;

            for (int row = 1; row < gridData.Rows.Count; row++)
            {
                if ((string)gridData[row, CCOL_NODEID] == nodeID)
                {
                    if (row > 1)
                    {
                        m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), m_Source.PWBO.Project.GetProjectNode((string)(gridData[row - 1, CCOL_NODEID])), null, null);
                    }
                    else
                    {
                        m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), null, null, null);
                    }
                    gridData.Rows.Remove(row);
                    break;
                }
            }
        }

        private void SelectProjectNode(IQuaneVelProjectNode node)
        {
            if (!this.IsDisposed)
            {
                string nodeID = "";

                SetChangedBlocked();
                if (node != null)
                {
                    nodeID = node.Id;
                }
                if (m_TableView)
                {
                    for (int row = 1; row < gridData.Rows.Count; row++)
                    {
                        gridData.Rows[row].Selected = false;
                    }
                }
                for (int row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == nodeID)
                    {
                        if (m_TableView)
                        {
                            gridData.Rows[row].Selected = true;
                        }
                        else
                        {
                            gridData.Rows[row].Node.Select();
                            gridData.Rows[row].Node.EnsureVisible();
                        }
                        break;
                    }
                }
                ResetChangedBlocked();
            }
        }

        private void EditNode(int row)
        {
            if (row > 0)
            {
                NODETYPE type = (NODETYPE)gridData[row, CCOL_TYPE];
                IQuaneVelProjectNode node = null;

                switch (type)
                {
                    case NODETYPE.PROJECTNODE:
                        node = m_Source.PWBO.Project.GetProjectNode((string)gridData[row, CCOL_NODEID]);
                        break;
                }

                if (node != null)
                {
                    string wndid = m_Source.PWPOUiKernel.Action.DoProjectNodeAction(clsGuid.GetGuid(), node, QuaneVelEnumUserinterfaceType.UserinterfaceTypeDialogBox, "");
                    if (!string.IsNullOrEmpty(wndid))
                    {
                        m_Source.ReactivateProjectView(wndid);
                    }
                }
            }
        }

        private bool IsValidParent(IQuaneVelCatalogueNode catalognod, IQuaneVelProjectNode parentnod)
        {
            bool bvalid = false;

            if (parentnod == null)
            {
                // protocollcontroller allowed add. as master
                bvalid = (catalognod.RequiredProtocols.Count == 0);
            }
            else
            {
                ReadOnlyCollection<QuaneVelProtocol> requiredprot = null;
                ReadOnlyCollection<QuaneVelProtocol> supportedprot = null;

                requiredprot = catalognod.RequiredProtocols;
                supportedprot = parentnod.CatalogueObject.SupportedProtocols;
                for (int index1 = 0; index1 < supportedprot.Count; index1++)
                {
                    for (int index2 = 0; index2 < requiredprot.Count; index2++)
                    {
                        if (supportedprot[index1].Id == requiredprot[index2].Id)
                        {
                            bvalid = true;
                            break;
                        }
                    }
                    if (bvalid)
                    {
                        break;
                    }
                }
            }

            return bvalid;
        }

        private string GetHeaderTooltip(string name)
        {
            string sztooltip = "";
            for (int index = 0; index < m_ColDefSize.Length; index++)
            {
                if (m_ColName[index] == name)
                {
                    if (index >= m_HeaderToolTip.Length)
                    {
                        break;
                    }
                    sztooltip = m_HeaderToolTip[index];
                    break;
                }
            }
            return sztooltip;
        }

        private int GetDefColWidth(string name)
        {
            int width = 0;
            for (int index = 0; index < m_HeaderToolTip.Length; index++)
            {
                if (m_ColName[index] == name)
                {
                    width = m_ColDefSize[index];
                    break;
                }
            }
            return width;
        }
        
        private void FillProjectview(bool updatecallbacks, ReadOnlyCollection<IQuaneVelProjectNode> prjcol)
        {
            int cnt;
            Hashtable hNodes = new Hashtable();
            int iSortCol = 0;
            clsCollection SortCol = null;

            if (gridData.Rows == null)
            {
                return;
            }

            this.Cursor = Cursors.WaitCursor;
            SetChangedBlocked();

            if (!m_TableView)
            {
                for (cnt = 1; cnt < gridData.Rows.Count - 1; cnt++)
                {
                     if ((NODETYPE)gridData[cnt, CCOL_TYPE] == NODETYPE.PROJECTNODE)
                    {
                        hNodes.Add((string)gridData[cnt, CCOL_NODEID], gridData.Rows[cnt].Node.Expanded);
                    }
                }
            }

            gridData.Rows.RemoveRange(1, gridData.Rows.Count - 1);
            if (!m_TableView)
            {
                AddEmptyRoot();
            }

            SortCol = new clsCollection();
            foreach (IQuaneVelProjectNode node in prjcol)
            {
                AddToSortCol(SortCol, node);
            }

            for (cnt = 1; cnt <= SortCol.Count; cnt++)
            {
                IQuaneVelProjectNode node = SortCol.Item(cnt, null) as IQuaneVelProjectNode;

                if (node != null)
                {
                    if (updatecallbacks)
                    {
                        node.IconEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
                        node.VisibleEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_VisibleEvent);
                        node.CaptionEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent);
                        node.OnlineStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
                        node.ChangeStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent);
                        node.DeviceChangeStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent);
                        node.AddressEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
                        node.TagnameEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
                    }
                    if (node.Visible)
                    {
                        AddRowData(node);
                    }
                }
            }

            iSortCol = GetSortColumn(gridData.Cols[m_SortColumnName].Index);
            if (!m_TableView)
            {
                for (cnt = 1; cnt < gridData.Rows.Count; cnt++)
                {
                    if (((NODETYPE)gridData[cnt, CCOL_TYPE] == NODETYPE.PROJECTNODE) && (hNodes.ContainsKey((string)gridData[cnt, CCOL_NODEID])))
                    {
                        gridData.Rows[cnt].Node.Expanded = (bool)hNodes[(string)gridData[cnt, CCOL_NODEID]];
                    }

                    if (gridData.Rows[cnt].Node.Children > 1)
                    {
                        IQuaneVelProjectNode node = m_Source.PWBO.Project.GetProjectNode((string)gridData[cnt + 1, CCOL_NODEID]);
                        if ((node != null) && (node.NodeTyp == QuaneVelEnumProjectNodeTyp.Device))
                        {
                            gridData.Rows[cnt].Node.Sort(m_SortOrder, iSortCol, iSortCol);
                        }
                    }
                }
            }
            else
            {
                gridData.Sort(m_SortOrder, iSortCol, iSortCol);
            }
            SelectProjectNode(m_Source.PWBO.SelectedProjectNode);
            ResetChangedBlocked();
            this.Cursor = null;
        }

        private void UpdateProjectNodeAddress(int row, string address)
        {
            gridData[row, CCOL_ADDRESS] = address; //display value
            if (address != null && address != "")
            {
                if (Regex.IsMatch(address, @"^[0-9]+$"))
                {
                    try
                    {
                        int addr = Convert.ToInt32(address);
                        gridData[row, CCOL_ADDRESSSORT] = addr;
                    }
                    catch (ArgumentException)
                    {
                        gridData[row, CCOL_ADDRESSSORT] = -1; 
                    }
                    catch (FormatException)
                    {
                        gridData[row, CCOL_ADDRESSSORT] = -1;
                    }
                    catch (OverflowException)
                    {
                        gridData[row, CCOL_ADDRESSSORT] = -1;
                    }
                }
                else // no parse possible use always bottom
                {
                    gridData[row, CCOL_ADDRESSSORT] = -1; 
                    return;
                }
            }
            else
            {
                gridData[row, CCOL_ADDRESSSORT] = -1; 
            }
        }

        private void UpdateProjectNodeTagname(int row, string tagname)
        {
            gridData[row, CCOL_TAG] = tagname;
        }

        private void UpdateProjectNodeCaption(int row, IQuaneVelProjectNode projnode)
        {
            gridData[row, CCOL_TAG] = projnode.Tagname;
            gridData[row, CCOL_DEVICE] = projnode.Caption;
            gridData[row, CCOL_DEVICEDTM] = projnode.DeviceName;
        }

        private void UpdateProjectNodeChangeState(int row, IQuaneVelProjectNode projnode)
        {
            QuaneVelEnumNodeChangeState curstate = projnode.ChangeState;
            switch (curstate)
            {
                case QuaneVelEnumNodeChangeState.CHANGED:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, imglstData.Images[CIMG_CHANGED]);
                    gridData[row, CCOL_DATACHANGEDSORT] = 1;
                    break;
                default:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, null);
                    gridData[row, CCOL_DATACHANGEDSORT] = 0;
                    break;
            }
        }

        private void UpdateProjectNodeState(int row, IQuaneVelProjectNodeDiagnosis diag)
        {
            Image imgIcon = null;
            int state = -1;

            if (diag != null)
            {
                imgIcon = PWUtil5.DiagnosisInfo.GetIcon(diag.State).ToBitmap();
                state = (int)diag.State;
            }

            gridData.SetCellImage(row, gridData.Cols[CCOL_STATUS].Index, imgIcon);
            gridData[row, CCOL_STATUSSORT] = state;
        }

        private void UpdateProjectNodeTimeStamp(int row, DateTime timeStamp)
        {
            string text = string.Empty;

            if (timeStamp != DateTime.MinValue)
            {
                text = timeStamp.ToShortDateString() + " " + timeStamp.ToLongTimeString();
            }
            gridData[row, CCOL_TIMESTAMP] = text;
        }

        private void UpdateProjectNodeDeviceChangeState(int row, IQuaneVelProjectNode projnode)
        {
            QuaneVelEnumDeviceChangeState curstate = projnode.DeviceChangeState;
            switch (curstate)
            {
                case QuaneVelEnumDeviceChangeState.Changed:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, imglstData.Images[CIMG_CHANGED]);
                    gridData[row, CCOL_DEVICECHANGEDSORT] = 1;
                    break;
                case QuaneVelEnumDeviceChangeState.Unknown:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, imglstData.Images[CIMG_UNKNOWN]);
                    gridData[row, CCOL_DEVICECHANGEDSORT] = 2;
                    break;
                default:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, null);
                    gridData[row, CCOL_DEVICECHANGEDSORT] = 0;
                    break;
            }
        }

        private void UpdateProjectNodeConnectState(int row, IQuaneVelProjectNode projnode)
        {
            int column = gridData.Cols[CCOL_CONNECTED].Index;
            CellRange range = gridData.GetCellRange(row, column);
            Row grdrow = gridData.Rows[row];
            QuaneVelEnumNodeOnlineState curstate = projnode.OnlineState;
            switch (curstate)
            {
                case QuaneVelEnumNodeOnlineState.Online:
                    grdrow.Style = gridData.Styles[CSTYLE_ONLINE];
                    range.Style = gridData.Styles[CSTYLE_ONLINEHIGHLIGHT];
                    gridData.SetCellImage(row, column, imglstData.Images[CIMG_CONNECTEDONLINE]);
                    gridData[row, CCOL_CONNECTEDSORT] = 3;
                    break;
                case QuaneVelEnumNodeOnlineState.Connected:
                    grdrow.Style = gridData.Styles[CSTYLE_ONLINE];
                    range.Style = gridData.Styles[CSTYLE_NORMAL];
                    gridData.SetCellImage(row, column, imglstData.Images[CIMG_CONNECTED]);
                    gridData[row, CCOL_CONNECTEDSORT] = 2;
                    break;
                case QuaneVelEnumNodeOnlineState.Offline:
                    grdrow.Style = gridData.Styles[CSTYLE_NORMAL];
                    range.Style = gridData.Styles[CSTYLE_NORMAL];
                    gridData.SetCellImage(row, column, imglstData.Images[CIMG_NOTCONNECTED]);
                    gridData[row, CCOL_CONNECTEDSORT] = 1;
                    break;
                default:
                    grdrow.Style = gridData.Styles[CSTYLE_NORMAL];
                    range.Style = gridData.Styles[CSTYLE_NORMAL];
                    gridData.SetCellImage(row, column, null);
                    gridData[row, CCOL_CONNECTEDSORT] = 0;
                    break;
            }
        }

        private void UpdateRowIcon(int row, IQuaneVelProjectNode node)
        {
            Image imgIcon = null;

            if (node.Icon != null)
            {
                imglstData.Images.Add(node.Icon);
                imgIcon = imglstData.Images[imglstData.Images.Count - 1];
                imglstData.Images.RemoveAt(imglstData.Images.Count - 1);
            }
            else
            {
                IQuaneVelCatalogueNode catalognod = node.CatalogueObject;
                if (catalognod != null)
                {
                    imgIcon = imglstData.Images[CIMG_GATEWAY];
                    if (catalognod.RequiredProtocols.Count == 0)
                    {
                        if (catalognod.SupportedProtocols.Count == 0)
                        {
                            imgIcon = null;
                        }
                        else
                        {
                            imgIcon = imglstData.Images[CIMG_COMMUNICATION];
                        }
                    } 
                    else if (catalognod.SupportedProtocols.Count == 0)
                    {
                        imgIcon = imglstData.Images[CIMG_DEVICE];
                    }
                }
            }

            gridData.SetCellImage(row, gridData.Cols[CCOL_TAG].Index, imgIcon);
            gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICEDTM].Index, imgIcon);
        }

        private void UpdateProjectNodeVisible(IQuaneVelProjectNode node)
        {
            this.Cursor = Cursors.WaitCursor;

            int row;
            string id;
            int curRow;
            Node curNode;
            Node pnode;
            int sortCol;
            int hitrow;
            int level;

            if (node.Visible) // add row
            {
                sortCol = 0;
                hitrow = AddRowData(node);
                sortCol = GetSortColumn(gridData.Cols[m_SortColumnName].Index);
                if (!m_TableView)
                {
                    curNode = gridData.Rows[hitrow].Node;
                    pnode = gridData.Rows[hitrow - 1].Node;
                    foreach (IQuaneVelProjectNode pchild in node.Children)
                    {
                        id = pchild.Id;
                        for (row = 1; row < gridData.Rows.Count; row++)
                        {
                            if ((string)gridData[row, CCOL_NODEID] == id)
                            {
                                gridData.Rows[row].Node.Move(NodeMoveEnum.ChildOf, curNode);
                            }
                        }
                    }
                    curNode.Sort(m_SortOrder, sortCol, sortCol);
                    if (node.NodeTyp != QuaneVelEnumProjectNodeTyp.Channel)
                    {
                        pnode.Sort(m_SortOrder, sortCol, sortCol);
                    }
                }
            }
            else // remove row
            {
                id = node.Id;
                for (row = 1; row < gridData.Rows.Count; row++)
                {
                    if ((string)gridData[row, CCOL_NODEID] == id)
                    {
                        level = gridData.Rows[row].Node.Level + 1;
                        for (curRow = row + 1; curRow < gridData.Rows.Count; curRow++)
                        {
                            if (level != gridData.Rows[curRow].Node.Level)
                            {
                                break;
                            }
                            gridData.Rows[curRow].Node.Level = level - 1;
                        }
                        gridData.Rows.Remove(row);
                        break;
                    }
                }
            }
            this.Cursor = null;
        }

        private int AddRowData(IQuaneVelProjectNode node)
        {
            int hitrow = -1;
            int index;
            string id;
            Row row;
            IQuaneVelProjectNode parentnode;
            int iIndex;
            int i;
            DateTime time;

            lock (m_LockObject)
            {
                id = "";
                id = node.Id;
                foreach (Row current in gridData.Rows)
                {
                    if (current[CCOL_NODEID] != null && current[CCOL_NODEID].ToString() == id)
                    {
                        hitrow = current.Index;
                    }
                }
                if (hitrow < 0)
                {
                    index = 0;
                    hitrow = 1;
                    parentnode = null;
                    if (node.Parents.Count > 0) 
                    {
                        parentnode = node.Parents[0];
                        do
                        {
                            if (parentnode.Visible)
                            {
                                break;
                            }
                            if (parentnode.Parents.Count > 0)
                            {
                                parentnode = parentnode.Parents[0];
                            }
                            else
                            {
                                parentnode = null;
                            }
                        }
                        while (parentnode != null);
                    }
                    if (m_TableView)
                    {
                        hitrow = 0;
                    }
                    else
                    {
                        hitrow = 1;
                    }
                    if (parentnode != null)
                    {
                        id = parentnode.Id;
                        for (iIndex = 1; iIndex < gridData.Rows.Count; iIndex++)
                        {
                            if ((string)gridData[iIndex, CCOL_NODEID] == id)
                            {
                                hitrow = iIndex;
                                break;
                            }
                        }
                    }

                    index = hitrow;
                    hitrow = hitrow + 1;

                    if (!m_TableView)
                    {
                        for (; hitrow < gridData.Rows.Count; hitrow++)
                        {
                            if (gridData.Rows[hitrow].Node.Level <= gridData.Rows[index].Node.Level)
                            {
                                break;
                            }
                        }
                    }
                    else
                    {
                        for (i = 1; i < gridData.Rows.Count; i++)
                        {
                            gridData.Rows[i].Selected = false;
                        }
                    }

                    gridData.Rows.Insert(hitrow);
                    row = gridData.Rows[hitrow];

                    if (!m_TableView)
                    {
                        row.IsNode = true;
                        row.Node.Level = gridData.Rows[index].Node.Level + 1;
                        row.Node.Expanded = true;
                    }
                    id = node.Id;
                    gridData[hitrow, CCOL_NODEID] = id;
                    string parentName = "";
                    if (node.NodeTyp == QuaneVelEnumProjectNodeTyp.Device && node.Parents != null && node.Parents.Count > 0)
                    {
                        parentName = node.Parents[0].Caption;
                    }
                    gridData[hitrow, CCOL_CHANNEL] = parentName;
                    UpdateProjectNodeAddress(hitrow, node.Address);
                    UpdateProjectNodeState(hitrow, node as IQuaneVelProjectNodeDiagnosis);

                    time = DateTime.MinValue;
                    if (node is IQuaneVelProjectNodeDiagnosis)
                    {
                        time = (node as IQuaneVelProjectNodeDiagnosis).TimeStamp;
                    }

                    UpdateProjectNodeTimeStamp(hitrow, time);
                    gridData[hitrow, CCOL_DEVICEDTM] = node.DeviceName;
                    row.Style = gridData.Styles[CSTYLE_NORMAL];
                    row.AllowEditing = true;
                    gridData[hitrow, CCOL_TYPE] = NODETYPE.PROJECTNODE;
                    UpdateProjectNodeCaption(hitrow, node);
                    UpdateProjectNodeTagname(hitrow, node.Tagname);
                    UpdateProjectNodeConnectState(hitrow, node);
                    UpdateProjectNodeChangeState(hitrow, node);
                    UpdateProjectNodeDeviceChangeState(hitrow, node);
                    UpdateRowIcon(hitrow, node);
                    row.Editor = txtEditor;
                }
            }

            return hitrow;
        }

        private void SetLanguage()
        {
            int index;
            string defString = "";
            string colname = "";

            if (m_Language == null)
            {
                return;
            }

            m_Language.Update();
            m_HostPcStr = m_Language.GetString("HostPc", "HOST PC");

	        for(index = 0; index < m_HeaderToolTip.Length; index++)
	        {
                switch (index)
		        {
		            case CCOL_ID_TAG:
			            m_HeaderToolTip[index] = "Device tag";
                        defString = m_HeaderToolTip[index];
			            colname = CCOL_TAG;
			            break;
		            case CCOL_ID_CHANNEL:
			            m_HeaderToolTip[index] = "Channel";
                        defString = m_HeaderToolTip[index];
			            colname = CCOL_CHANNEL;
			            break;
		            case CCOL_ID_ADDRESS:
			            m_HeaderToolTip[index] = "Address";
                        defString = m_HeaderToolTip[index];
			            colname = CCOL_ADDRESS;
			            break;
		            case CCOL_ID_DEVICEDTM:
			            m_HeaderToolTip[index] = "Device type (DTM)";
                        defString = m_HeaderToolTip[index];
			            colname = CCOL_DEVICEDTM;
			            break;
		            case CCOL_ID_DATACHANGED:
			            m_HeaderToolTip[index] = "Data changed in project";
                        defString = "";
			            colname = CCOL_DATACHANGED;
			            break;
		            case CCOL_ID_CONNECTED:
			            m_HeaderToolTip[index] = "Online state";
                        defString = "";
			            colname = CCOL_CONNECTED;
			            break;
		            case CCOL_ID_DEVICECHANGED:
			            m_HeaderToolTip[index] = "Data changed in device";
                        defString = "";
			            colname = CCOL_DEVICECHANGED;
			            break;
		            case CCOL_ID_DEVICE:
			            m_HeaderToolTip[index] = "Device";
                        defString = m_HeaderToolTip[index];
			            colname = CCOL_DEVICE;
			            break;
		            case CCOL_ID_STATUS:
			            m_HeaderToolTip[index] = "Status";
                        defString = m_HeaderToolTip[index];
			            colname = CCOL_STATUS;
			            break;
                    case CCOL_ID_TIMESTAMP:
                        m_HeaderToolTip[index] = "Timestamp";
                        defString = m_HeaderToolTip[index];
                        colname = CCOL_TIMESTAMP;
                        break;
                    default:
			            colname = "";
			            break;
		        }
     	        if (colname != "")
	            {
                    m_HeaderToolTip[index] = m_Language.GetString("HeaderTooltip" + index, m_HeaderToolTip[index]);
                    gridData[0, colname] = m_Language.GetString("gridData" + index, defString);
                }
            }
            m_TableViewStr = m_Language.GetString("TableView", "&Tableview");
            m_TreeViewStr = m_Language.GetString("TreeView", "&Treeview");
            if (gridData.Rows.Count > 1)
            {
                gridData[1, CCOL_TAG] = m_HostPcStr;
            }
        }

        private void AddEmptyRoot()
        {
            int row = 1;
            gridData.Rows.Add();
            Row nullrow = gridData.Rows[row];
            nullrow.IsNode = true;
            nullrow.Node.Level = -1;
            gridData[row, CCOL_NODEID] = "";
            gridData[row, CCOL_TAG] = m_HostPcStr;
            gridData[row, CCOL_TYPE] = NODETYPE.EMPTYROOT;
            gridData.SetCellImage(row, gridData.Cols[CCOL_TAG].Index, imglstData.Images[CIMG_ROOTNODE]);
            nullrow.AllowEditing = false;
        }
        #endregion - private methods - 
    }
}

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

// FlexGrid support
using C1.Win.C1FlexGrid;
// Zusätzliche Include-Dateien
using PWUtil5;                          // QuaneVel utilities (Logging, Language, String, XML, ...)
using PWBaseAddin.BaseControls;         // Basis-Klassen der QuaneVel-Addins
using PWCommon;

using PWID;
using PWID.Interfaces;
using PWID.Classes;
using PWID.EventArgs;
using PWID.ExceptionHandling;
using PWID.Enumerations;

namespace PWPLANT
{
    /// <summary>
    /// User control for plant view.
    /// </summary>
	public class ctrlPlantview : ctrlPWBaseAddinControl
	{
		/// <summary>
		/// Signature used with BeginInvoke to run EditNode on the UI thread after
		/// gridData_BeforeDoubleClick has cancelled the grid's own double-click handling.
		/// </summary>
		delegate void EditNodeDelegate();
		/// <summary>
		/// Lets Kernel_SetSelectedPlantNodeEvent pass the plant node to SelectPlantNode through
		/// BeginInvoke's argument array when the selection change arrives on a thread other than
		/// the UI thread.
		/// </summary>
		delegate void SelectPlantNodeDelegate(IQuaneVelPlantNode node);
        /// <summary>
        /// Used by m_EditTimer_Elapsed, which runs on a thread-pool thread, to run StartEdit on the
        /// UI thread where the grid may be touched.
        /// </summary>
        delegate void StartEditDelegate();

        #region Grid - column names, styles, images and node types

        /// <summary>
        /// Column name dictonary tags.
        /// </summary>
        private const string CCOL_TAG = "TAG";
        /// <summary>
        /// Column name dictonary data in project changed.
        /// </summary>
        private const string CCOL_DATACHANGED = "DATACHANGED";
        /// <summary>
        /// Column name dictonary device changed. 
        /// </summary>
        private const string CCOL_DEVICECHANGED = "DEVICECHANGED";
        /// <summary>
        /// Column name dictonary connect state.
        /// </summary>
        private const string CCOL_CONNECTED = "CONNECTED";
        /// <summary>
        /// Column name dictonary channel.
        /// </summary>
        private const string CCOL_CHANNEL = "CHANNEL";
        /// <summary>
        /// Column name dictonary address.
        /// </summary>
        private const string CCOL_ADDRESS = "ADDRESS";
        /// <summary>
        /// Column name dictonary device type.
        /// </summary>
        private const string CCOL_DEVICEDTM = "DEVICEDTM";
        /// <summary>
        /// Column name dictonary tagname.
        /// </summary>
        private const string CCOL_DEVICETAG = "DEVICETAG";
        /// <summary>
        /// Column name dictonary device.
        /// </summary>
        private const string CCOL_DEVICE = "DEVICE";
        /// <summary>
        /// Column name dictonary node type.
        /// </summary>
        private const string CCOL_TYPE = "TYPE";
        /// <summary>
        /// Column name dictonary node id (node.Id).
        /// </summary>
        private const string CCOL_NODEID = "NODEID";
        /// <summary>
        /// Column name dictonary project node id (node.ProjectNode.Id).
        /// </summary>
        private const string CCOL_PROJNODEID = "PROJNODEID";
        /// <summary>
        /// Column name dictonary sort index for data in project changed.
        /// </summary>
        private const string CCOL_DATACHANGEDSORT = "DATACHANGEDSORT";
        /// <summary>
        /// Column name dictonary sort index for data in device changed.
        /// </summary>
        private const string CCOL_DEVICECHANGEDSORT = "DEVICECHANGEDSORT";
        /// <summary>
        /// Column name dictonary sort index for connect state.
        /// </summary>
        private const string CCOL_CONNECTEDSORT = "CONNECTEDSORT";
        /// <summary>
        /// Column name dictonary sort index for address.
        /// </summary>
        private const string CCOL_ADDRESSSORT = "ADDRESSSORT";
        /// <summary>
        /// Column name dictonary display state.
        /// </summary>
        private const string CCOL_STATUS = "STATUS";
        /// <summary>
        /// Column name dictonary timestamp for display state.
        /// </summary>
        private const string CCOL_TIMESTAMP = "TIMESTAMP";
        /// <summary>
        /// Column name dictonary sort index for display state.
        /// </summary>
        private const string CCOL_STATUSSORT = "STATUSSORT";


        /// <summary>
        /// Column index dictonary tags.
        /// </summary>
        private const int CCOL_ID_TAG = 0;
        /// <summary>
        /// Column index dictonary data in project changed.
        /// </summary>
        private const int CCOL_ID_DATACHANGED = 1;
        /// <summary>
        /// Column index dictonary device changed. 
        /// </summary>
        private const int CCOL_ID_DEVICECHANGED = 2;
        /// <summary>
        /// Column index dictonary connect state.
        /// </summary>
        private const int CCOL_ID_CONNECTED = 3;
        /// <summary>
        /// Column index dictonary channel.
        /// </summary>
        private const int CCOL_ID_CHANNEL = 4;
        /// <summary>
        /// Column index dictonary address.
        /// </summary>
        private const int CCOL_ID_ADDRESS = 5;
        /// <summary>
        /// Column index dictonary status.
        /// </summary>
        private const int CCOL_ID_STATUS = 6;
        /// <summary>
        /// Column index dictonary timestamp.
        /// </summary>
        private const int CCOL_ID_TIMESTAMP = 7;
        /// <summary>
        /// Column index dictonary tagname.
        /// </summary>
        private const int CCOL_ID_DEVICETAG = 8;
        /// <summary>
        /// Column index dictonary device type.
        /// </summary>
        private const int CCOL_ID_DEVICEDTM = 9;
        /// <summary>
        /// Column index dictonary device.
        /// </summary>
        private const int CCOL_ID_DEVICE = 10;


        /// <summary>
        /// Row style normal.
        /// </summary>
        private const string CSTYLE_NORMAL = "NORMAL";
        /// <summary>
        /// Row style device offline, no connection.
        /// </summary>
        private const string CSTYLE_OFFLINE = "NORMAL";
        /// <summary>
        /// Row style selected.
        /// </summary>
        private const string CSTYLE_SELECTED = "SELECTED";
        /// <summary>
        /// Row style online.
        /// </summary>
        private const string CSTYLE_ONLINE = "ONLINE";
        /// <summary>
        /// Row style online but highlighted.
        /// </summary>
        private const string CSTYLE_ONLINEHIGHLIGHT = "ONLINEHIGHLIGHT";
        /// <summary>
        /// Row style with selected device instances.
        /// </summary>
        private const string CSTYLE_SELDEVICEINSTANCES = "SELDEVICEINSTANCES";


        /// <summary>
        /// Icon index for root node.
        /// </summary>
        private const int CIMG_ROOTNODE = 0;
        /// <summary>
        /// Icon index for data changed in project.
        /// </summary>
        private const int CIMG_DATACHANGED = 1;
        /// <summary>
        /// Icon index for data changed in device.
        /// </summary>
        private const int CIMG_DEVICECHANGED = 2;
        /// <summary>
        /// Icon index connect.
        /// </summary>
        private const int CIMG_CONNECT = 3;
        /// <summary>
        /// Icon index empty.
        /// </summary>
        private const int CIMG_EMPTY = 4;
        /// <summary>
        /// Icon index connected.
        /// </summary>
        private const int CIMG_CONNECTED = 5;
        /// <summary>
        /// Icon index not connected.
        /// </summary>
        private const int CIMG_NOTCONNECTED = 6;
        /// <summary>
        /// Icon index changed.
        /// </summary>
        private const int CIMG_CHANGED = 7;
        /// <summary>
        /// Icon index unknown.
        /// </summary>
        private const int CIMG_UNKNOWN = 8;
        /// <summary>
        /// Icon index connected and online.
        /// </summary>
        private const int CIMG_CONNECTEDONLINE = 9;
        #endregion

        /// <summary>
        /// Caption of the placeholder row; SetLanguage replaces this default with the translated
        /// text and renames the existing placeholder row in the same step. AddEmptyRoot and
        /// gridData_ValidateEdit compare cell text with it, so the field and the row text have to
        /// stay equal for those checks to work.
        /// </summary>
        private string m_PlantRootName = "##PLANTROOT##";
        /// <summary>
        /// One tooltip and menu text per column index CCOL_ID_TAG to CCOL_ID_DEVICE, 11 entries.
        /// SetLanguage fills it; its length also bounds the loops that build the header menu and
        /// look up default widths.
        /// </summary>
        private string [] m_HeaderToolTip = new string[CCOL_ID_DEVICE + 1];
        /// <summary>
        /// Role flags set in OnControlInitialise: index 0 means Observer or higher, up to index 4
        /// for Administrator. The code reads index 2 (Maintenance: placeholder row and delayed
        /// inline edit) and index 3 (Engineer: Delete key and dragging rows); until initialisation
        /// all are false and those features stay off.
        /// </summary>
        private bool  [] m_UserFlags  = new bool[5];
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Addin object that provides the business object, UI kernel and language; assigned in
        /// OnControlInitialise and set to null on unload, so deferred handlers depend on the
        /// m_Unloaded check before they use it.
        /// </summary>
        private clsAddin m_Source;
        private System.Windows.Forms.ToolTip ToolTip;
        private System.Windows.Forms.ImageList imglstData;
        private C1FlexGrid gridData;
        private System.Windows.Forms.TextBox txtEditor;
        /// <summary>
        /// Created in OnControlInitialise; while it is null SetLanguage does nothing, for example
        /// when OnLanguage is called before initialisation.
        /// </summary>
        private clsControlLanguageHelper m_Language;
        /// <summary>
        /// Menu caption for switching to the flat table; set by SetLanguage and read whenever the
        /// header context menu is built in gridData_MouseDown.
        /// </summary>
        private string m_TableViewStr;
        /// <summary>
        /// Menu caption for switching back to the tree; set and read like m_TableViewStr.
        /// </summary>
        private string m_TreeViewStr;
        /// <summary>
        /// While true, gridData_RowColChange ignores cursor moves, so rows inserted during bulk
        /// fills do not push a selection back to the business object. FillPlantview and
        /// Plant_AddPlantNodesEvent set it around their inserts.
        /// </summary>
        private bool m_ChangeBlocked = false;
        /// <summary>
        /// Stored in the hidden TYPE column of every data row: EMPTYROOT marks the placeholder row
        /// appended by AddEmptyRoot, PLANTNODE a row that shows a plant node. Most grid handlers
        /// branch on it before they read the node id.
        /// </summary>
        private enum NODETYPE { EMPTYROOT=0, PLANTNODE=1 };
        /// <summary>
        /// Column names captured in OnControlInitialise in the grid's designer order, before the
        /// saved layout moves columns; null until then.
        /// </summary>
        private string[] m_ColName = null;
        /// <summary>
        /// Designer widths at the same indices as m_ColName; mnHeaderColumn_Click restores a column
        /// to this width when it is shown again with a width below 2.
        /// </summary>
        private int[] m_ColDefSize = null;
        /// <summary>
        /// True only while gridData_BeforeSort reorders rows and requests the matching plant moves,
        /// so Plant_MovePlantNodeEvent skips move notifications raised during that time instead of
        /// moving rows the sort has already placed.
        /// </summary>
        private bool m_Sorting = false;
        /// <summary>
        /// False means tree mode with C1 tree nodes, true the flat table. AddRowData,
        /// UpdateHighlight, SelectPlantNode, gridData_BeforeSort and the drag handlers act
        /// differently per mode, and drops are refused in table mode.
        /// </summary>
        private bool m_TableView = false;
        /// <summary>
        /// Drag threshold around the last left mouse-down; Rectangle.Empty means no drag may start
        /// until the next left press.
        /// </summary>
        private Rectangle m_DragBox;
        /// <summary>
        /// Button of the last mouse-down in the grid, recorded by gridData_MouseDown and checked by
        /// gridData_BeforeDoubleClick, which opens the editor only for the left button.
        /// </summary>
        private MouseButtons m_LastMouseButton;
        /// <summary>
        /// True when the last mouse-down hit a data row rather than the header row, so
        /// double-clicks on the header do not open an editor.
        /// </summary>
        private bool m_InsideGridClick;
        /// <summary>
        /// Pending inline-edit request set by a click on the tag cell of the already selected plant
        /// row. Double-click, collapse, row change and drag clear it, and StartEdit edits only
        /// while it is still set.
        /// </summary>
        private bool m_StartRowEditor;
        /// <summary>
        /// One-shot timer that delays the inline edit; created in the constructor and disposed
        /// separately in Dispose because it is not part of components.
        /// </summary>
        private System.Timers.Timer m_EditTimer;
        /// <summary>
        /// Set near the end of OnControlUnload; handlers test it together with IsDisposed before
        /// touching the grid, which also stops BeginInvoke calls that were queued before unload.
        /// </summary>
        private bool m_Unloaded=false;
        /// <summary>
        /// Plant nodes reported by add events and waiting to be inserted on the UI thread; every
        /// access is inside lock(m_AddList) because add events can arrive on other threads.
        /// </summary>
        private List<IQuaneVelPlantNode> m_AddList;

        /// <summary>
        /// Adds all events of a project node.
        /// </summary>
        /// <param name="projnode">Project node.</param>
        private void AddProjectNodeEvents(IQuaneVelProjectNode projnode)
        {
            // Attaches the seven handlers that refresh the cells of every row showing this project
            // node. UpdateRowProjectNode calls it only for the first row that references the node,
            // so a project node gets one set of handlers however many plant rows point to it.
            projnode.IconEvent +=new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
            projnode.CaptionEvent +=new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent);
            projnode.ChangeStateEvent +=new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent);
            projnode.OnlineStateEvent +=new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
            projnode.DeviceChangeStateEvent += new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent);
            projnode.AddressEvent +=new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
            projnode.TagnameEvent +=new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
        }

        /// <summary>
        /// Removes all events of a project node.
        /// </summary>
        /// <param name="projnode">Project node.</param>
        private void RemoveProjectNodeEvents(IQuaneVelProjectNode projnode)
        {
            // Detaches the same seven handlers; callers do this when the last row showing the node
            // goes away and for every plant node on unload. The delegates are new instances, but
            // delegate equality compares target and method, so they match the ones added in
            // AddProjectNodeEvents.
            projnode.IconEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
            projnode.CaptionEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent);
            projnode.ChangeStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent);
            projnode.OnlineStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
            projnode.DeviceChangeStateEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent);
            projnode.AddressEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
            projnode.TagnameEvent -= new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
        }

        /// <summary>
        /// Selects specified plant node.
        /// </summary>
        private void SelectPlantNode(IQuaneVelPlantNode node)
        {
            // Reached directly or through BeginInvoke from Kernel_SetSelectedPlantNodeEvent when
            // the selected plant node changes elsewhere; exceptions are reported and swallowed so
            // they do not reach the event source.
            try
            {
                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    // A null node is matched against an empty id; in table mode the existing
                    // selection is still cleared first.
                    string nodeid = "";
                    if( node != null )
                    {
                        nodeid = node.Id;
                    }

                    // Selektierung losen
                    if( m_TableView == true )
                    {
                        // Table mode allows several selected rows, so all are deselected before
                        // the match is selected; in tree mode there is one cursor row, which
                        // Node.Select moves.
                        for( int i = 1; i < gridData.Rows.Count; i++ )
                        {
                            gridData.Rows[i].Selected = false;
                        }
                    }

                    // Neuen Selektieren
                    for( int i = 1; i < gridData.Rows.Count; i++ )
                    {
                        if( ((string)gridData[i,CCOL_NODEID]) == nodeid )
                        {
                            if( m_TableView == true )
                            {
                                gridData.Rows[i].Selected = true;
                            }
                            else
                            {
                                gridData.Rows[i].Node.Select();
                                // Expands collapsed ancestors and scrolls so the selected row can
                                // be seen; only the first row with the id is selected.
                                gridData.Rows[i].Node.EnsureVisible();
                            }
                            break;
                        }
                    }
                }
            }
            catch( Exception e )
            {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Gets columname from grid index.
        /// </summary>
        /// <param name="index">Index of column.</param>
        /// <returns>Name of column.</returns>
        private string GetColnameFromIndex(int index)
        {
            // Maps a CCOL_ID_ index to its column name, and anything outside 0 to 10 to an empty
            // string, which callers read as no column. Example: 5 gives ADDRESS. The header menu
            // depends on it because each column item is inserted at its column index, so
            // MenuItem.Index converts back to the name.
            string name = "";

            switch( index )
            {
                case CCOL_ID_TAG:
                    name = CCOL_TAG;
                    break;

                case CCOL_ID_CHANNEL:
                    name = CCOL_CHANNEL;
                    break;

                case CCOL_ID_ADDRESS:
                    name = CCOL_ADDRESS;
                    break;

                case CCOL_ID_DEVICEDTM:
                    name = CCOL_DEVICEDTM;
                    break;

                case CCOL_ID_DATACHANGED:
                    name = CCOL_DATACHANGED;
                    break;

                case CCOL_ID_CONNECTED:
                    name = CCOL_CONNECTED;
                    break;

                case CCOL_ID_DEVICECHANGED:
                    name = CCOL_DEVICECHANGED;
                    break;

                case CCOL_ID_DEVICE:
                    name = CCOL_DEVICE;
                    break;

                case CCOL_ID_DEVICETAG:
                    name = CCOL_DEVICETAG;
                    break;

                case CCOL_ID_STATUS:
                    name = CCOL_STATUS;
                    break;

                case CCOL_ID_TIMESTAMP:
                    name = CCOL_TIMESTAMP;
                    break;

                default:
                    name = "";
                    break;
            }

            return name;
        }

        /// <summary>
        /// Starts editor of selected row.
        /// </summary>
        private void StartEdit()
        {
            // Runs on the UI thread after the edit timer fires. The flag is consumed first so a
            // second tick cannot start another edit, and when a double-click, collapse, drag or
            // row change has cleared it in the meantime nothing happens.
            if( m_StartRowEditor == true )
            {
                m_StartRowEditor = false;

                if( ( m_Unloaded == false ) && ( IsDisposed == false ) )
                {
                    // Opens the row editor, txtEditor for plant rows as set in AddRowData, on the
                    // current cell; gridData_SetupEditor then prepares its text.
                    gridData.StartEditing();
                }
            }
        }

        /// <summary>
        /// Edits node item.
        /// </summary>
        private void EditNode()
        {
            // Runs through BeginInvoke after a left double-click on a data row; exceptions are
            // reported and not rethrown.
            try
            {
                IQuaneVelProjectNode projnode = null;

                // Row 0 is the header; for a data row the action runs only when the row's project
                // id resolves to a project node, so rows without a linked device do nothing.
                if( gridData.RowSel > 0 )
                {
                    projnode = m_Source.PWBO.Project.GetProjectNode((string)gridData[gridData.RowSel, CCOL_PROJNODEID]);

                    if( projnode != null )
                    {
                        // Asks the UI kernel to open the edit UI for the project node under a new
                        // action id; the returned window id is handed to ReactivatePlantView on
                        // the addin.
                        string wndid = m_Source.UIKernel.Action.DoProjectNodeAction(
                                            clsGuid.GetGuid(), projnode, QuaneVelEnumUserinterfaceType.EditProjectNode, "");

                        m_Source.ReactivatePlantView(wndid);
                    }
                }
            }
            catch( Exception e )
            {
                PWDebug.ShowException(e);
            }
        }
        
        /// <summary>
        /// Updates highlight.
        /// </summary>
        private void UpdateHighlight()
        {
            // Recolours rows after the cursor moves or rows change. In tree mode with a plant row
            // selected, the selected row and its subtree get the SELECTED style and other rows
            // showing the same project node get SELDEVICEINSTANCES; in all other cases every row
            // is reset to NORMAL.
            int i;
            bool devicenode = false;

            // SuspendLayout and ResumeLayout(true) bracket the per-row style changes so the grid
            // lays out once at the end instead of once per row.
            gridData.SuspendLayout();

            if( gridData.RowSel > 0 )
            {
                NODETYPE type = (NODETYPE)gridData[gridData.RowSel, CCOL_TYPE];

                if( type == NODETYPE.PLANTNODE )
                {
                    devicenode = true;
                }
            }

            CellStyle normal = gridData.Styles[CSTYLE_NORMAL];

            // Table mode has no levels that could define a subtree, so it resets all rows, as does
            // a selected placeholder row or no selection.
            if( (devicenode == false) || ( m_TableView == true) )
            {
                for( i = 1; i < gridData.Rows.Count; i++ )
                {
                    gridData.Rows[i].Style = normal;
                }
            }
            else
            {
                // Node Hervorhebungen ändern
                int level = gridData.Rows[gridData.RowSel].Node.Level;
                // Other rows showing the same device are found by this id; an empty id, a plant
                // node without project node, marks no other rows.
                string projnodeid = (string)gridData[gridData.RowSel, CCOL_PROJNODEID];

                CellStyle selected = gridData.Styles[CSTYLE_SELECTED];
                CellStyle selectedprojnode = gridData.Styles[CSTYLE_SELDEVICEINSTANCES];

                // Becomes true at the first row after the selection whose level is not deeper,
                // where the subtree ends; after that every row stays normal. Example: selection at
                // row 2 with level 1, rows 3 and 4 at level 2, row 5 at level 1, row 6 at level 2:
                // rows 2 to 4 get SELECTED, rows 5 and 6 stay normal.
                bool afterparent = false;
                for( i = 1; i < gridData.Rows.Count; i++ )
                {
                    // Plain style for rows before the selection, the first row that leaves the
                    // subtree and every row after it; the selected row itself falls through to
                    // SELECTED.
                    if( (i < gridData.RowSel) || 
                        ((i > gridData.RowSel) && (gridData.Rows[i].Node.Level <= level)) ||
                        (afterparent == true) )
                    {
                        gridData.Rows[i].Style = normal;
                    }
                    else
                    {
                        gridData.Rows[i].Style = selected;
                    }

                    if( (afterparent == false) && (i > gridData.RowSel)
                        && (gridData.Rows[i].Node.Level <= level) )
                    {
                        afterparent = true;
                    }

                    // Checked last so other instances of the selected project node are marked even
                    // inside the selected subtree; the selected row itself keeps SELECTED.
                    if( (projnodeid != "") && (i != gridData.RowSel) && ((string)gridData[i, CCOL_PROJNODEID] == projnodeid) )
                    {
                        gridData.Rows[i].Style = selectedprojnode;
                    }
                }
            }

            gridData.ResumeLayout(true);
        }

        /// <summary>
        /// Gets header tooltip.
        /// </summary>
        /// <param name="name">Name of column.</param>
        /// <returns>Tooltip or empty string.</returns>
        private string GetHeaderTooltip(string name)
        {
            // Looks the name up in m_ColName and returns the tooltip at the same index, or an
            // empty string for an unknown name. m_ColName follows the grid's designer column order
            // while m_HeaderToolTip is indexed by CCOL_ID_, so the text is right only while the
            // first eleven designer columns are in CCOL_ID_ order.
            string tooltip = "";

            for( int i = 0; i < m_ColDefSize.Length; i++ )
            {
                if( m_ColName[i] == name )
                {
                    tooltip = m_HeaderToolTip[i];
                    break;
                }
            }

            return tooltip;
        }

        /// <summary>
        /// Gets default width of collumn.
        /// </summary>
        /// <param name="name">Name of column.</param>
        /// <returns>Size or 0.</returns>
        private int GetDefColWidth(string name)
        {
            // Returns the width the named column had when the control initialised, or 0 when the
            // name is not among the first 11 entries. Example: if ADDRESS was 80 pixels wide at
            // start-up and was shrunk to 0, showing it again restores 80.
            int i;
            int width=0;

            for( i = 0; i < m_HeaderToolTip.Length; i++ )
            {
                if( m_ColName[i] == name )
                {
                    width = m_ColDefSize[i];
                    break;
                }
            }

            return width;
        }

        /// <summary>
        /// Adds new plant item.
        /// </summary>
        /// <param name="rowcol">Collection with already added plant node ids.</param>
        /// <param name="node">Plant node.</param>
        /// <param name="updatecallbacks">Update callbacks on add.</param>
        private void AddPlantItem(PWUtil5.clsCollection rowcol, IQuaneVelPlantNode node, bool updatecallbacks)
        {
            // Inserts one plant node's row at its tree position, first recursing into its parent
            // and its previous sibling so that both rows exist when the position is computed.
            // rowcol collects the ids handled during this fill; looking an id up with false as the
            // fallback makes unknown ids read as not yet added.
            int row = 0;
            int prevrow = 0;

            string pid = "";
            string previd = "";
            string id = "";

            // Parent vorhanden?
            id = node.Id;
            // The id is recorded before recursing, so if the parent or previous chain leads back
            // to this node the recursion stops here instead of looping.
            if( (bool)rowcol.Item(id, false) == true )     // Schon vorher angelgt?
            {
                return;
            }
            rowcol.Add(true, id, null, null);

            // Parent vorhanden?
            if( node.Parent != null )
            {
                pid = node.Parent.Id;
                if( (bool)rowcol.Item(pid, false) != true ) // Schon vorher angelgt?
                {
                    // Parents are inserted before their children so the scan below can find the
                    // parent row.
                    AddPlantItem(rowcol, node.Parent, updatecallbacks);
                }
            }

            // Previous vorhanden?
            if( node.Previous != null )
            {
                previd = node.Previous.Id;
                if( (bool)rowcol.Item(previd, false) != true ) // Schon vorher angelgt?
                {
                    // The previous sibling needs its row first, otherwise the new row could not be
                    // placed after it.
                    AddPlantItem(rowcol, node.Previous, updatecallbacks);
                }
            }

            // Einordnen in Grid
            int i;
            // Scans for the parent row (pid) and the previous sibling row (previd). As soon as both
            // are known, the loop stops. An empty id never matches because row 0 holds the header
            // text, not an empty node id.
            for( i = 0; i < gridData.Rows.Count; i++ )
            {
                // Parent row found; if the previous sibling was found earlier (prevrow above 0)
                // both positions are known and the scan ends.
                if( ((string)gridData[i, CCOL_NODEID] ) == pid )
                {
                    row = i;

                    if( prevrow > 0 ) // Direkt am Previous
                    {
                        break;
                    }
                }

                if( ((string)gridData[i, CCOL_NODEID]) == previd )
                {
                    // Previous sibling found: prevrow advances to the last row of its subtree,
                    // stopping before the first following row whose level is not deeper. Example:
                    // sibling at row 2 level 1, row 3 level 2, row 4 level 1: prevrow ends at 3,
                    // so the new row goes to 4, below the sibling's children.
                    prevrow = i;

                    // Ende des Ebene finden
                    for( ; prevrow < (gridData.Rows.Count - 1); prevrow++ )
                    {
                        if( gridData.Rows[prevrow + 1].Node.Level <= gridData.Rows[i].Node.Level )
                        {
                            break;
                        }
                    }

                    if( row > 0 ) // Direkt am Previous
                    {
                        break;
                    }
                }
            }

            // Position: right after the previous sibling's subtree; without one, directly below
            // the parent row as its first child; without both, row 1, the top of the grid.
            int insertrow = 0;

            if( prevrow > 0 ) // Previous vorhanden
            {
                insertrow = prevrow + 1;
            }
            else if( row > 0 ) // Kein Prev. kommt ans Ende der Ebene
            {
                insertrow = row + 1;
            }
            else             // Demnach am Ende einordnen
            {
                insertrow = 1;
            }
            // Rows.Insert creates an empty row at that index and shifts later rows down;
            // AddRowData fills it and sets its tree level.
            gridData.Rows.Insert(insertrow);
            AddRowData(insertrow, node, updatecallbacks);
        }

        /// <summary>
        /// Refills plantview.
        /// </summary>
        private void FillPlantview(bool updatecallbacks)
        {
            // Builds the plant rows from the plant collection, then appends the placeholder row
            // and recomputes the highlight. It runs on initialisation with updatecallbacks true
            // and after switching back to tree mode with false, since the handlers from the first
            // fill are still attached. Existing rows are not cleared here; callers start from a
            // grid holding only the header.
            clsCollection rowcol = new clsCollection();

            // Fill
            m_ChangeBlocked = true;

            this.Cursor = Cursors.WaitCursor;
            gridData.SuspendLayout();

            // The collection need not be in tree order: AddPlantItem places parents and previous
            // siblings first, and rowcol keeps each node to one row.
            foreach( IQuaneVelPlantNode node in m_Source.PWBO.Plant.Collection )
            {
                AddPlantItem(rowcol, node, updatecallbacks);
            }

            // force skips the check for an existing placeholder row at the end; the row is still
            // added only with Maintenance rights or higher.
            AddEmptyRoot(true);

            // Selection sync resumes only after all rows exist; cursor moves caused by the inserts
            // were ignored by gridData_RowColChange.
            m_ChangeBlocked = false;
            UpdateHighlight();

            gridData.ResumeLayout();
            this.Cursor = null;
        }

        /// <summary>
        /// Updates row project node informations.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="projnode">Project node.</param>
        /// <param name="updatecallbacks">Update node callbacks.</param>
        private void UpdateRowProjectNode(int row, IQuaneVelProjectNode projnode, bool updatecallbacks)
        {
            // Shows a project node's data in a plant row, or clears those cells when projnode is
            // null; with updatecallbacks true it keeps the project node handlers reference-counted
            // by row. Example: plant nodes P1 and P2 both link to device D; P1's row attaches D's
            // handlers (count 1), P2's row counts 2 and attaches nothing, and when P1 is relinked,
            // D still counts 2, so D keeps its handlers for P2.
            string projnodeid = "";

            // Remove Old
            if( updatecallbacks == true )
            {
                // The old id is still in this row's cell, so the count includes this row; a count
                // of 1 means no other row shows the old node and its handlers are detached.
                projnodeid = (string)gridData[row, CCOL_PROJNODEID];
                if( projnodeid != "" )
                {
                    IQuaneVelProjectNode oldprojnode = m_Source.PWBO.Project.GetProjectNode(projnodeid);

                    if( oldprojnode != null )
                    {
                        // Counting stops at 2, which is enough to know whether another row still
                        // shows the node.
                        int pncount = 0;
                        for( int i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ( projnodeid == (string)gridData[i, CCOL_PROJNODEID] ) )
                            {
                                pncount++;
                                if( pncount > 1 )
                                {
                                    break;
                                }
                            }
                        }
                        if( pncount <= 1 ) // Nur Anzeige in diesem Grid
                        {
                            RemoveProjectNodeEvents(oldprojnode);
                        }
                    }
                }
            }

            // Update new
            if( projnode == null ) // Empty
            {
                // Clearing resets the connect cell style and every image and text that belongs to
                // a project node, including the project id, so later id scans no longer match this
                // row.
                CellRange cell = gridData.GetCellRange(row, gridData.Cols[CCOL_CONNECTED].Index);
                cell.Style = gridData.Styles[CSTYLE_NORMAL];

                gridData.SetCellImage(row, gridData.Cols[CCOL_CONNECTED].Index, null);
                gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, null);
                gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, null);
                gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICEDTM].Index, null);
                gridData.SetCellImage(row, gridData.Cols[CCOL_STATUS].Index, null);

                gridData[row, CCOL_CHANNEL] = "";
                gridData[row, CCOL_ADDRESS] = "";
                gridData[row, CCOL_TIMESTAMP] = "";
                gridData[row, CCOL_DEVICEDTM] = "";
                gridData[row, CCOL_DEVICETAG] = "";
                gridData[row, CCOL_DEVICE] = "";
                gridData[row, CCOL_PROJNODEID] = "";
            }
            else
            {
                projnodeid = projnode.Id;
                // The id is written before counting, so this row is included; a count of 1 means
                // it is the first row showing the node and the handlers are attached now.
                gridData[row, CCOL_PROJNODEID] = projnodeid;

                if( updatecallbacks == true )
                {
                    int pncount = 0;
                    for( int i = 1; i < gridData.Rows.Count; i++ )
                    {
                        if( ( projnodeid == (string)gridData[i, CCOL_PROJNODEID] ) )
                        {
                            pncount++;
                            if( pncount > 1 )
                            {
                                break;
                            }
                        }
                    }

                    if( pncount <= 1 ) // Nur Anzeige in diesem Grid
                    {
                        AddProjectNodeEvents(projnode);
                    }
                }

                // Routing the icon through imglstData yields an image in the list's size and
                // colour depth; the ImageList indexer returns a separate bitmap, so the entry is
                // removed at once and the list keeps its designer entries, on which the CIMG_
                // indices depend.
                Image icon = null;
                if( projnode.Icon != null )
                {
                    imglstData.Images.Add(projnode.Icon);
                    icon = imglstData.Images[imglstData.Images.Count - 1];
                    imglstData.Images.RemoveAt(imglstData.Images.Count - 1);
                }
                gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICEDTM].Index, icon);

                string ch = "";
                // The channel column shows the caption of the project node's first parent, or
                // stays empty when it has none.
                if( (projnode.Parents != null) && ( projnode.Parents.Count > 0 ) )
                {
                    ch = projnode.Parents[0].Caption;
                }
                gridData[row, CCOL_CHANNEL] = ch;

                UpdateProjectNodeAddress(row, projnode.Address);
                // A node without the diagnosis interface passes null, which clears the status icon
                // and gives sort key -1.
                UpdateProjectNodeState(row, projnode as IQuaneVelProjectNodeDiagnosis);

                // DateTime.MinValue stands for no timestamp; UpdateProjectNodeTimeStamp shows it
                // as an empty cell.
                DateTime timeStamp = DateTime.MinValue;
                if( projnode is IQuaneVelProjectNodeDiagnosis )
                {
                    timeStamp = ((IQuaneVelProjectNodeDiagnosis)projnode).TimeStamp;
                }

                UpdateProjectNodeTimeStamp(row, timeStamp);

                string tagname = projnode.Tagname;
                UpdateProjectNodeTag(row, tagname);

                gridData[row, CCOL_DEVICEDTM] = projnode.DeviceName;
                UpdateProjectNodeCaption(row, projnode);

                // These updaters also write the hidden numeric sort columns that
                // gridData_BeforeSort sorts by instead of the image columns.
                UpdateProjectNodeConnectState(row, projnode);
                UpdateProjectNodeChangeState(row, projnode);
                UpdateProjectNodeDeviceChangeState(row, projnode);
            }
        }

        /// <summary>
        /// Updates address.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="newaddress">New address.</param>
        private void UpdateProjectNodeAddress(int row, string newaddress)
        {
            // Keeps the address text for display and a numeric copy in ADDRESSSORT so sorting is
            // numeric rather than alphabetical. Example: '9' sorts as 9 before '12' as 12, while
            // text such as 'A1' or a value beyond the Int32 range gets -1 and comes before
            // addresses 0 and above in ascending order; a null address converts to 0 without an
            // exception.
            gridData[row, CCOL_ADDRESS] = newaddress;

            try 
            { 
                gridData[row, CCOL_ADDRESSSORT] = Convert.ToInt32(newaddress); 
            }
            catch( System.ArgumentException )
            {
                gridData[row, CCOL_ADDRESSSORT] = -1;
            }
            catch( System.FormatException )
            {
                gridData[row, CCOL_ADDRESSSORT] = -1;
            }
            catch( System.OverflowException )
            {
                gridData[row, CCOL_ADDRESSSORT] = -1;
            }
        }

        /// <summary>
        /// Updates state.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="diag">Diagnosis.</param>
        private void UpdateProjectNodeState(int row, IQuaneVelProjectNodeDiagnosis diag)
        {
            // Sort key -1 marks rows without diagnosis data; otherwise the state's enum value is
            // the key, so sorting groups rows by state. The state icon is turned into a bitmap for
            // the cell.
            int state = -1;

            Image icon = null;
            if( diag != null )
            {
                state = (int)diag.State;
                icon = PWUtil5.DiagnosisInfo.GetIcon(diag.State).ToBitmap();
            }
            gridData[row, CCOL_STATUSSORT] = state;
            gridData.SetCellImage(row, gridData.Cols[CCOL_STATUS].Index, icon);
        }


        /// <summary>
        /// Updates timestamp.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="timeStamp">Timestamp.</param>
        private void UpdateProjectNodeTimeStamp(int row, DateTime timeStamp)
        {
            // Shown as short date, a space and long time in the current culture; DateTime.MinValue
            // leaves the cell empty, which gridData_MouseMove checks to omit the timestamp from
            // the status tooltip.
            string ch = String.Empty;

            if (timeStamp != DateTime.MinValue)
            {
                ch = timeStamp.ToShortDateString() + " " + timeStamp.ToLongTimeString();
            }

            gridData[row, CCOL_TIMESTAMP] = ch;
        }

        /// <summary>
        /// Updates caption.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="projnode">Project node.</param>
        private void UpdateProjectNodeCaption(int row, IQuaneVelProjectNode projnode)
        {
            // Called from UpdateRowProjectNode and, for every row of a project node, from
            // ProjectNode_CaptionEvent; the device caption is also the tooltip for most cells, and
            // the device type name is refreshed here as well.
            gridData[row, CCOL_DEVICE] = projnode.Caption;
            gridData[row, CCOL_DEVICEDTM] = projnode.DeviceName;
        }

        /// <summary>
        /// Updates tagname.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="tagname">Tagname of node.</param>
        private void UpdateProjectNodeTag(int row, string tagname)
        {
            // ProjectNode_TagnameEvent calls this for each row that shows the node.
            gridData[row, CCOL_DEVICETAG] = tagname;
        }

        /// <summary>
        /// Update state.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="projnode">Project node.</param>
        private void UpdateProjectNodeChangeState(int row, IQuaneVelProjectNode projnode)
        {
            // The visible cell holds only an image, so the hidden key gets 1 for changed and 0
            // otherwise, letting a sort on this column group changed devices together.
            QuaneVelEnumNodeChangeState state = projnode.ChangeState;

            if (state == QuaneVelEnumNodeChangeState.CHANGED)
            {
                gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, imglstData.Images[CIMG_CHANGED]);
                gridData[row, CCOL_DATACHANGEDSORT] = 1;
            }
            else
            {
                gridData.SetCellImage(row, gridData.Cols[CCOL_DATACHANGED].Index, null);
                gridData[row, CCOL_DATACHANGEDSORT] = 0;
            }
        }

        /// <summary>
        /// Update state.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="projnode">Project node.</param>
        private void UpdateProjectNodeDeviceChangeState(int row, IQuaneVelProjectNode projnode)
        {
            // Sort keys: 0 for not connected or any other value, 1 for changed, 2 for unknown, so
            // an ascending sort lists unmarked rows, then changed, then unknown; only changed and
            // unknown show an image.
            QuaneVelEnumDeviceChangeState state = projnode.DeviceChangeState;

            switch( state )
            {
                case QuaneVelEnumDeviceChangeState.Changed:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, 
                                                imglstData.Images[CIMG_CHANGED]);
                    gridData[row, CCOL_DEVICECHANGEDSORT] = 1;
                    break;

                case QuaneVelEnumDeviceChangeState.Unknown:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, 
                                                imglstData.Images[CIMG_UNKNOWN]);
                    gridData[row, CCOL_DEVICECHANGEDSORT] = 2;
                    break;

                case QuaneVelEnumDeviceChangeState.NotConnected:
                default:
                    gridData.SetCellImage(row, gridData.Cols[CCOL_DEVICECHANGED].Index, null);
                    gridData[row, CCOL_DEVICECHANGEDSORT] = 0;
                    break;
            }
        }

        /// <summary>
        /// Updates connect states of row.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="projnode">Project node.</param>
        private void UpdateProjectNodeConnectState(int row, IQuaneVelProjectNode projnode)
        {
            // Sets the connect image and sort key and styles two cells, the connect cell and the
            // device type cell. Keys are 0 no state, 1 offline, 2 connected, 3 online, so online
            // devices come last in ascending order. Connected and online make the device type cell
            // bold through ONLINE; online also marks the connect cell with ONLINEHIGHLIGHT.
            int column = gridData.Cols[CCOL_CONNECTED].Index;

            CellRange cell = gridData.GetCellRange(row, column);
            CellRange cell2 = gridData.GetCellRange(row, gridData.Cols[CCOL_DEVICEDTM].Index);

            switch( projnode.OnlineState )
            {
                case QuaneVelEnumNodeOnlineState.Online:
                    cell.Style = gridData.Styles[CSTYLE_ONLINEHIGHLIGHT];

                    cell2.Style = gridData.Styles[CSTYLE_ONLINE];
                    gridData.SetCellImage(row, column, imglstData.Images[CIMG_CONNECTEDONLINE]);
                    gridData[row, CCOL_CONNECTEDSORT] = 3;
                    break;

                case QuaneVelEnumNodeOnlineState.Connected:
                    cell.Style = gridData.Styles[CSTYLE_NORMAL];

                    cell2.Style = gridData.Styles[CSTYLE_ONLINE];
                    gridData.SetCellImage(row, column, imglstData.Images[CIMG_CONNECTED]);
                    gridData[row, CCOL_CONNECTEDSORT] = 2;
                    break;

                case QuaneVelEnumNodeOnlineState.Offline:
                    cell.Style = gridData.Styles[CSTYLE_NORMAL];

                    cell2.Style = gridData.Styles[CSTYLE_NORMAL];
                    gridData.SetCellImage(row, column, imglstData.Images[CIMG_NOTCONNECTED]);
                    gridData[row, CCOL_CONNECTEDSORT] = 1;
                    break;

                default:
                    cell.Style = gridData.Styles[CSTYLE_NORMAL];
                    cell2.Style = gridData.Styles[CSTYLE_NORMAL];

                    gridData.SetCellImage(row, column, null);
                    gridData[row, CCOL_CONNECTEDSORT] = 0;
                    break;
            }
        }


        /// <summary>
        /// Updates icon of row.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="node">Plant node.</param>
        private void UpdateRowIcon(int row, IQuaneVelPlantNode node)
        {
            // Puts the plant node's own icon into the tag column, with the same add, read and
            // remove pass through imglstData as project node icons so the list keeps its fixed
            // entries; a node without icon clears the image.
            Image icon;

            if (node.Icon != null)
            {
                imglstData.Images.Add(node.Icon);
                icon = imglstData.Images[imglstData.Images.Count - 1];
                imglstData.Images.RemoveAt(imglstData.Images.Count - 1);
            }
            else
            {
                icon = null;
            }

            gridData.SetCellImage(row, gridData.Cols[CCOL_TAG].Index, icon);
        }

        /// <summary>
        /// Adds row with data.
        /// </summary>
        /// <param name="row">Row.</param>
        /// <param name="node">Plant node.</param>
        /// <param name="updatecallbacks">Update callbacks.</param>
        private void AddRowData(int row, IQuaneVelPlantNode node, bool updatecallbacks)
        {
            // Level ermitteln
            int level = 0;
            // Level equals the number of ancestors: a root node is 0 and its child 1. The C1 tree,
            // UpdateHighlight and the insert scans all compare these values.
            IQuaneVelPlantNode p = node.Parent;
            while( p != null )
            {
                level++;
                p = p.Parent;
            }

            // Row
            Row rw = gridData.Rows[row];
            // In table mode rows stay plain rows without tree nodes; switching back to tree mode
            // rebuilds all rows through FillPlantview.
            if( m_TableView == false )
            {
                rw.IsNode = true;
                rw.Node.Level = level;
                // New nodes start expanded so children inserted later are visible at once.
                rw.Node.Expanded = true;
            }

            // Icon
            UpdateRowIcon(row, node);

            // Projektnode
            UpdateRowProjectNode(row, node.ProjectNode, updatecallbacks);

            // Text
            gridData[row, CCOL_NODEID] = node.Id;
            // NODEID is the key most handlers use to find this row; TAG shows the plant node's
            // caption.
            gridData[row, CCOL_TAG] = node.Caption;

            // Sonstiges
            rw.Style = gridData.Styles[CSTYLE_NORMAL];

            // The project node's events are subscribed in UpdateRowProjectNode, once per grid;
            // here only the plant node's own events.
            if( updatecallbacks == true )
            {
                // Detached again in Plant_RemovePlantNodeEvent and for all plant nodes in
                // OnControlUnload.
                node.SetProjectNodeEvent += new EventHandler<QuaneVelEventActionBaseArgs>(PlantNode_SetProjectNodeEvent);
                node.SetIconEvent += new EventHandler<QuaneVelEventActionBaseArgs>(PlantNoode_SetIconEvent);
            }

            gridData[row, CCOL_TYPE] = NODETYPE.PLANTNODE;
            // Plant rows use txtEditor for the inline rename opened by StartEdit, and the TYPE
            // cell marks the row as a plant row for the grid handlers.
            rw.Editor = txtEditor;
        }

        /// <summary>
        /// Setzt die benötigten Texte be einem Sprachwechsel
        /// </summary>
        private void SetLanguage()
        {
            // Runs from OnControlInitialise and OnLanguage; without the language helper there is
            // nothing to translate.
            if( m_Language == null )
            {
                return;
            }

            // Refreshes the helper for the current language before any string below is fetched.
            m_Language.Update();

            m_PlantRootName = m_Language.GetString("PlantRootName", "<New root entry>");
            // The placeholder is the last row, so the search runs from the bottom and renames the
            // first EMPTYROOT row it meets, keeping its text equal to m_PlantRootName.
            for( int i = gridData.Rows.Count - 1; i > 0; i-- )
            {
                if( (NODETYPE)gridData[i, CCOL_TYPE] == NODETYPE.EMPTYROOT )
                {
                    gridData[i, CCOL_TAG] = m_PlantRootName;
                    break;
                }
            }

            // Column names
            string tooltip="";
            string colname="";
            // For each column index i an English default tooltip is set and then replaced by the
            // translation under 'HeaderTooltip' plus i, while the header text comes from
            // 'gridData' plus i. Columns 1, 2, 3, 6 and 7 default to an empty header text.
            // Example: i = 5 reads 'HeaderTooltip5' and 'gridData5', both defaulting to 'Address'.
            for( int i = 0; i < m_HeaderToolTip.Length; i++ )
            {
                switch( i )
                {
                    case CCOL_ID_TAG:
                        m_HeaderToolTip[i] = "Process tag";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_TAG;
                        break;

                    case CCOL_ID_CHANNEL:
                        m_HeaderToolTip[i] = "Channel";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_CHANNEL;
                        break;

                    case CCOL_ID_ADDRESS:
                        m_HeaderToolTip[i] = "Address";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_ADDRESS;
                        break;

                    case CCOL_ID_DEVICETAG:
                        m_HeaderToolTip[i] = "Tag";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_DEVICETAG;
                        break;

                    case CCOL_ID_DEVICE:
                        m_HeaderToolTip[i] = "Device";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_DEVICE;
                        break;

                    case CCOL_ID_DEVICEDTM:
                        m_HeaderToolTip[i] = "Device type (DTM)";
                        tooltip = m_HeaderToolTip[i];
                        colname = CCOL_DEVICEDTM;
                        break;

                    case CCOL_ID_DATACHANGED:
                        m_HeaderToolTip[i] = "Data changed in project";
                        tooltip = "";
                        colname = CCOL_DATACHANGED;
                        break;

                    case CCOL_ID_CONNECTED:
                        m_HeaderToolTip[i] = "Online state";
                        tooltip = "";
                        colname = CCOL_CONNECTED;
                        break;

                    case CCOL_ID_DEVICECHANGED:
                        m_HeaderToolTip[i] = "Data changed in device";
                        tooltip = "";
                        colname = CCOL_DEVICECHANGED;
                        break;

                    case CCOL_ID_STATUS:
                        m_HeaderToolTip[i] = "Status";
                        tooltip = "";
                        colname = CCOL_STATUS;
                        break;

                    case CCOL_ID_TIMESTAMP:
                        m_HeaderToolTip[i] = "Timestamp";
                        tooltip = "";
                        colname = CCOL_TIMESTAMP;
                        break;

                    default:
                        colname = "";
                        break;
                }

                if (colname != "")
                {
                    m_HeaderToolTip[i] = m_Language.GetString("HeaderTooltip" + i.ToString(), m_HeaderToolTip[i]);
                    gridData[0, colname] = m_Language.GetString("gridData" + i.ToString(), tooltip);
                }
            }
            m_TableViewStr = m_Language.GetString("TableView", "&Tableview");
            m_TreeViewStr = m_Language.GetString("TreeView", "&Treeview");

            // ControlParent is the hosting window; its caption change is requested asynchronously
            // under a new action id.
            if( ControlParent != null )
            {
                ControlParent.BeginSetCaption(clsGuid.GetGuid(), m_Language.GetString("ctrlPlantView", "Plant view"), null, null);
            }
        }

        /// <summary>
        /// Adds empty root row at end of grid.
        /// </summary>
        /// <param name="force">Force add.</param>
        private void AddEmptyRoot(bool force)
        {
            // row is the index the new row will get, because Rows.Add appends. Unless forced, a
            // last row that already shows the placeholder text sets row to 0, which the check
            // below rejects, so the placeholder is not added twice.
            int row = gridData.Rows.Count;

            if( ( force == false ) && (row > 1) && ((string)gridData[row -1, CCOL_TAG] == m_PlantRootName) )
            {
                row = 0;
            }

            // The placeholder exists only with Maintenance rights or higher; row >= 1 holds
            // whenever the header row is present.
            if( m_UserFlags[2] && ( row >= 1 ) )
            {
                gridData.Rows.Add();
                Row rw = gridData.Rows[row];
                rw.IsNode = true;
                // Level -1 is below every plant row level, 0 and up, so the subtree scans in
                // UpdateHighlight, AddPlantItem and Plant_AddPlantNodesEvent stop at this row.
                rw.Node.Level = -1;
                gridData[row, CCOL_TAG] = m_PlantRootName;
                // No node id or project id is written; gridData_ValidateEdit recognises the row by
                // its TYPE and its caption.
                gridData[row, CCOL_TYPE] = NODETYPE.EMPTYROOT;
            }
        }

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ctrlPlantview()
        {
            // Durch den Aufruf ist der Designer gefordert.
            InitializeComponent();

            // Alle Zeichen- und Initialisierungsarbeiten nach dem InitializeComponent()-Aufruf durchführen.
            // Identifizierung des Addins in QuaneVel
            base.SetQuaneVelDescriptor("{4220B2E1-129A-4759-B39E-A0AA2295C523}", "");

            // NORMAL gets the font family at its current size, and both online styles a bold copy
            // of it; a failure is ignored and the styles keep their designer fonts.
            try
            {
                // Fett fuer online devices
                gridData.Styles[CSTYLE_NORMAL].Font = new Font("Tahoma", gridData.Styles[CSTYLE_NORMAL].Font.Size);
                gridData.Styles[CSTYLE_ONLINE].Font = new Font(gridData.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
                gridData.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(gridData.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
            }
            catch
            {
            }

            // Change highlight style
            ChangeHighlightStyle(false);

            // Zeit zum start der Inline-Bearbeitung
            m_EditTimer = new System.Timers.Timer();
            // Twice the system double-click time, e.g. 1000 ms for the 500 ms Windows default, so
            // a genuine double-click, which clears the pending edit, arrives well before the timer
            // fires.
            m_EditTimer.Interval = (double)(2 * SystemInformation.DoubleClickTime); // 2 time doubleclick time
            // AutoReset false makes each Start fire once; a click that qualifies again starts it
            // anew.
            m_EditTimer.AutoReset = false;
            // Elapsed is raised on a thread-pool thread, which is why m_EditTimer_Elapsed posts
            // StartEdit to the UI thread.
            m_EditTimer.Elapsed += new System.Timers.ElapsedEventHandler(m_EditTimer_Elapsed);

            // The add queue must exist before OnControlInitialise attaches the add event.
            m_AddList = new List<IQuaneVelPlantNode>();
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // components owns the tooltip and image list; the timer is not in components, so it is
            // disposed here on its own.
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }

                m_EditTimer.Dispose();
            }

            // These fields are cleared even when called from the finalizer; deferred handlers test
            // IsDisposed before using them.
            m_Language = null;
            m_EditTimer = null;
            m_AddList = null;

            base.Dispose( disposing );
        }

        #region Vom Komponenten-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung. 
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlPlantview));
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
            // 
            // gridData
            // 
            this.gridData.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.Both;
            this.gridData.ColumnInfo = resources.GetString("gridData.ColumnInfo");
            this.gridData.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gridData.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.gridData.ExtendLastCol = true;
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
            this.gridData.Tree.Style = ((C1.Win.C1FlexGrid.TreeStyleFlags)((C1.Win.C1FlexGrid.TreeStyleFlags.Symbols | C1.Win.C1FlexGrid.TreeStyleFlags.Lines | C1.Win.C1FlexGrid.TreeStyleFlags.Leaf)));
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
            this.gridData.SetupEditor += new C1.Win.C1FlexGrid.RowColEventHandler(this.gridData_SetupEditor);
            this.gridData.DragDrop += new System.Windows.Forms.DragEventHandler(this.gridData_DragDrop);
            this.gridData.MouseMove += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseMove);
            this.gridData.BeforeSort += new C1.Win.C1FlexGrid.SortColEventHandler(this.gridData_BeforeSort);
            this.gridData.RowColChange += new System.EventHandler(this.gridData_RowColChange);
            // 
            // txtEditor
            // 
            this.txtEditor.Location = new System.Drawing.Point(210, 164);
            this.txtEditor.Name = "txtEditor";
            this.txtEditor.Size = new System.Drawing.Size(100, 20);
            this.txtEditor.TabIndex = 3;
            this.txtEditor.Visible = false;
            // 
            // ctrlPlantview
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.txtEditor);
            this.Controls.Add(this.gridData);
            this.Name = "ctrlPlantview";
            this.Size = new System.Drawing.Size(446, 232);
            ((System.ComponentModel.ISupportInitialize)(this.gridData)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        #region Event-handler - PlantView/Project

        /// <summary>
        /// Eventhandler when plant node was removed.
        /// </summary>
        private void Plant_RemovePlantNodeEvent(Object sender, QuaneVelEventActionPlantNodeArgs e)
        {
            // Handles a completed removal from the plant; failed actions are ignored. Off the UI
            // thread the handler re-posts itself with the same sender and arguments, so the body
            // below runs on the UI thread and the guards are checked again there.
            try
            {
                PWDebug.TraceIn();

                if( (e.Success == true) && 
                    (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_RemovePlantNodeEvent), sender, e);
                    }
                    else
                    {
                        IQuaneVelPlantNode node = e.PlantNode;
                        string nodeid = node.Id;

                        // Searched from the bottom; the first matching row found is the one
                        // removed.
                        for( int i = gridData.Rows.Count - 1; i > 0; i-- )
                        {
                            if( ((string)gridData[i, CCOL_NODEID]) == nodeid )
                            {
                                string projid;
                                int pncount;

                                // Remove Node handler
                                node.SetProjectNodeEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PlantNode_SetProjectNodeEvent);
                                node.SetIconEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PlantNoode_SetIconEvent);

                                // Remove Old Projektnode
                                projid = (string)gridData[i, CCOL_PROJNODEID];
                                // Same reference count as in UpdateRowProjectNode: the row is
                                // still in the grid, so a count of 1 means it was the last row
                                // showing that project node.
                                if( projid != "" )
                                {
                                    IQuaneVelProjectNode oldprojnode = m_Source.PWBO.Project.GetProjectNode(projid);

                                    if( oldprojnode != null )
                                    {
                                        pncount = 0;
                                        for( int j = 1; j < gridData.Rows.Count; j++ )
                                        {
                                            if( ( projid == (string)gridData[j, CCOL_PROJNODEID] ) )
                                            {
                                                pncount++;
                                                if( pncount > 1 )
                                                {
                                                    break;
                                                }
                                            }
                                        }
                                        if( pncount <= 1 ) // Nur Anzeige in diesem Grid
                                        {
                                            RemoveProjectNodeEvents(oldprojnode);
                                        }
                                    }
                                }

                                // Removing a row can move the cursor, so the highlight is
                                // recomputed right after.
                                gridData.Rows.Remove(i);
                                UpdateHighlight();
                                break;
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Adds the queued plant nodes to grid.
        /// </summary>
        private void Plant_AddPlantNodesEvent(Object sender, EventArgs e)
        {
            // Drains m_AddList on the UI thread and inserts a row for each queued node in queue
            // order. Plant_AddPlantNodeEvent schedules it only when a node enters an empty queue,
            // so nodes added before it runs are handled in the same pass.
            int row = 0;

            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    // Selection sync stays off while rows are inserted; the finally block turns it
                    // back on even when an insert throws.
                    m_ChangeBlocked = true;
                    try
                    {
                        // The lock is held for the whole pass, so an add event on another thread
                        // waits instead of appending to the list being iterated, and the Clear
                        // below cannot drop a node that arrived after the loop.
                        lock( m_AddList )
                        {
                            // Reactivate plant view if more than one node was added
                            if (m_AddList.Count > 1)
                            {
                                m_Unloaded = false;
                            }

                            foreach( IQuaneVelPlantNode node in m_AddList )
                            {
                                string previd = "";
                                bool after = false;

                                // Einordnen in Grid
                                int i;
                                // Default position is row 1, the top of the grid, used for nodes
                                // with neither previous sibling nor parent and for nodes whose
                                // reference row is not found.
                                row = 1;

                                // With a previous sibling the row goes after that sibling's
                                // subtree (after = true); otherwise directly below the parent row,
                                // as its first child.
                                if( node.Previous != null )
                                {
                                    previd = node.Previous.Id;
                                    after = true;
                                }
                                else if( node.Parent != null )
                                {
                                    previd = node.Parent.Id;
                                    after = false;
                                }

                                if( previd != "" )
                                {
                                    // The scan does not stop at a match, so when several rows
                                    // carry the id the last one decides the position.
                                    for( i = 1; i < gridData.Rows.Count; i++ )
                                    {
                                        if( ((string)gridData[i, CCOL_NODEID] ) == previd )
                                        {
                                            row = i;
                                            if( after == true ) // Direkt am Previous
                                            {
                                                // Ende des Ebene finden
                                                for( ; row < (gridData.Rows.Count - 1); row++ )
                                                {
                                                    // Example: previous sibling at row 4 level 1, rows 5
                                                    // and 6 at level 2, row 7 at level 1: row stops at
                                                    // 6, and the increment below gives 7.
                                                    if( gridData.Rows[row + 1].Node.Level <= gridData.Rows[i].Node.Level )
                                                    {
                                                        break;
                                                    }
                                                }
                                            }
                                            // Steps past the reference row: past the parent row,
                                            // or past the last row of the sibling's subtree.
                                            row++;
                                        }
                                    }
                                }

                                gridData.Rows.Insert(row);
                                // With updatecallbacks true the node's own events and, if it has
                                // one, its project node's events are attached.
                                AddRowData(row, node, true);
                            }
                            // Cleared inside the lock, so the next add event finds an empty list
                            // and schedules a new pass.
                            m_AddList.Clear();
                        }
                    }
                    finally
                    {
                        m_ChangeBlocked = false;
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event-handler for plant node add event.
        /// </summary>
        private void Plant_AddPlantNodeEvent(Object sender, QuaneVelEventActionPlantNodeArgs e)
        {
            // Queues a successfully added plant node. Only the add that makes the queue length 1
            // schedules Plant_AddPlantNodesEvent; later adds join the pending pass. Example: three
            // adds arrive on a worker thread before the UI thread runs: the first posts the pass,
            // the other two only append, and the single pass inserts all three.
            try
            {
                PWDebug.TraceIn();

                if( (e.Success == true) && (m_Unloaded == false) && (IsDisposed == false) )
                {
                    bool refreshstart = false;

                    lock( m_AddList )
                    {
                        m_AddList.Add(e.PlantNode);
                        // Decided inside the lock, so two threads cannot both see a count of 1,
                        // and none can miss it.
                        refreshstart = (m_AddList.Count == 1);
                    }

                    if( refreshstart == true )
                    {
                        if (this.InvokeRequired == true)
                        {
                            // The grid may be touched only on its own thread, so the pass is
                            // posted there instead of running here.
                            this.BeginInvoke(new EventHandler(Plant_AddPlantNodesEvent), this, new EventArgs());
                        }
                        else
                        {
                            // Already on the UI thread, the queue is drained right away.
                            Plant_AddPlantNodesEvent(this, new EventArgs());
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event-handler when plant node was moved.
        /// </summary>
        private void Plant_MovePlantNodeEvent(Object sender, QuaneVelEventActionPlantNodeArgs e)
        {
            // Mirrors a completed plant move by moving the existing C1 tree node instead of
            // rebuilding rows; re-posts itself to the UI thread like the other handlers and does
            // nothing while m_Sorting is set.
            try
            {
                PWDebug.TraceIn();

                if( (e.Success == true) && 
                    (m_Unloaded == false) && (IsDisposed == false) 
                    && (m_Sorting == false ) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_MovePlantNodeEvent), sender, e);
                    }
                    else
                    {
                        string nodeid = "";
                        Node nodeitm=null;
                        Node parentnode=null;

                        nodeid = e.PlantNode.Id;
                        // Finds the moved node's row; when there is none, nothing changes.
                        for( int i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_NODEID]) == nodeid )
                            {
                                nodeitm = gridData.Rows[i].Node;
                                break;
                            }
                        }

                        if( nodeitm != null )
                        {
                            if( e.PlantNode.Parent != null )
                            {
                                nodeid = e.PlantNode.Parent.Id;
                                for( int i = 1; i < gridData.Rows.Count; i++ )
                                {
                                    if( ((string)gridData[i, CCOL_NODEID]) == nodeid )
                                    {
                                        parentnode = gridData.Rows[i].Node;
                                        break;
                                    }
                                }
                            }

                            if( parentnode != null )
                            {
                                // With a known parent row the node becomes a child of that row's
                                // tree node.
                                nodeitm.Move(NodeMoveEnum.ChildOf, parentnode);
                            }
                            else
                            {
                                // insert empty row at top level and sort it to top level
                                // Row erzeugen
                                Row addrow = null;
                                // Without a parent row the node moves to the top level: a helper
                                // row inserted before the placeholder becomes a tree node, the
                                // moved node is placed under it, moved Out one level to the top,
                                // then Up before the helper, which is removed again. Without a
                                // placeholder row no helper is created and the row stays where it
                                // was.
                                for( int i = 1; i < gridData.Rows.Count; i++ )
                                {
                                    if( (NODETYPE)gridData[i, CCOL_TYPE] == NODETYPE.EMPTYROOT )
                                    {
                                        addrow = gridData.Rows.Insert(i);              // vor dem leeren Element einfügen
                                        break;
                                    }
                                }

                                if( addrow != null )
                                {
                                    addrow.IsNode = true;                                        // Knoten bilden
                                    nodeitm.Move(NodeMoveEnum.ChildOf, addrow.Node);

                                    // Knoten in die hoechste Ebene schieben
                                    nodeitm.Move(NodeMoveEnum.Out);
                                    nodeitm.Move(NodeMoveEnum.Up);                                  // Vor die Hilfszeile verschieben

                                    // Row entfernen
                                    gridData.Rows.Remove(addrow);
                                }
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Eventhandler that PlantNode was resolved.
        /// </summary>
        private void PlantNode_SetProjectNodeEvent(Object sender, QuaneVelEventActionBaseArgs e)
        {
            // Raised when a plant node is linked to another project node. The first row with the
            // plant node's id is refreshed with updatecallbacks true, so the old project node
            // loses its handlers if this was its last row and the new one gains them if this is
            // its first.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventActionBaseArgs>(PlantNode_SetProjectNodeEvent), sender, e);
                    }
                    else
                    {
                        IQuaneVelPlantNode plnode = sender as IQuaneVelPlantNode;

                        if( plnode != null )
                        {
                            string plnodeid = plnode.Id;

                            for( int i = 1; i < gridData.Rows.Count; i++ )
                            {
                                if( ((string)gridData[i, CCOL_NODEID]) == plnodeid )
                                {
                                    UpdateRowProjectNode(i, plnode.ProjectNode, true);
                                    break;
                                }
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Eventhandler that Icon of plant node was set.
        /// </summary>
        private void PlantNoode_SetIconEvent(Object sender, QuaneVelEventActionBaseArgs e)
        {
            // Refreshes the tag icon of every row carrying the plant node's id, and only when the
            // icon action succeeded.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) && (e.Success == true) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventActionBaseArgs>(PlantNoode_SetIconEvent), sender, e);
                    }
                    else
                    {
                        int i;
                        IQuaneVelPlantNode plnode = sender as IQuaneVelPlantNode;
                        string plnodeid = plnode.Id;
                        for( i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_NODEID]) == plnodeid )
                            {
                                UpdateRowIcon(i, plnode);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Eventhandler when device icon has been changed.
        /// </summary>
        private void ProjectNode_IconEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_IconEvent), sender, e);
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Eventhandler when device caption has been changed.
        /// </summary>
        private void ProjectNode_CaptionEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            // The project node handlers share one pattern: re-post through BeginInvoke when off
            // the UI thread, then update every row whose PROJNODEID equals the sender's id,
            // because several plant rows can show the same project node. The sender must be the
            // project node itself.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_CaptionEvent), sender, e);
                    }
                    else
                    {
                        int i;
                        IQuaneVelProjectNode projnode=sender as IQuaneVelProjectNode;
                        string projnodeid = projnode.Id;

                        for( i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_PROJNODEID]) == projnodeid )
                            {
                                UpdateProjectNodeCaption(i, projnode);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event-handler.
        /// </summary>
        private void ProjectNode_ChangeStateEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            // Refreshes the data-changed image and sort key in every row showing the sender.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_ChangeStateEvent), sender, e);
                    }
                    else
                    {
                        int i;
                        IQuaneVelProjectNode projnode=sender as IQuaneVelProjectNode;
                        string projnodeid = projnode.Id;
                        for( i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_PROJNODEID]) == projnodeid )
                            {
                                UpdateProjectNodeChangeState(i, projnode);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event-handler.
        /// </summary>
        private void ProjectNode_OnlineStateEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            // Refreshes the connect image, the two connect-related cell styles and the sort key in
            // every row showing the sender.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent), sender, e);
                    }
                    else
                    {
                        int i;
                        IQuaneVelProjectNode projnode=sender as IQuaneVelProjectNode;
                        string projnodeid = projnode.Id;
                        for( i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_PROJNODEID]) == projnodeid )
                            {
                                UpdateProjectNodeConnectState(i, projnode);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// State update event for device change state.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">Event arguments.</param>
        private void ProjectNode_DeviceChangeStateEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            // Refreshes the device-changed image and sort key in every row showing the sender.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_DeviceChangeStateEvent), sender, e);
                    }
                    else
                    {
                        IQuaneVelProjectNode projnode = sender as IQuaneVelProjectNode;
                        string projnodeid = projnode.Id;

                        for( int i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_PROJNODEID]) == projnodeid )
                            {
                                UpdateProjectNodeDeviceChangeState(i, projnode);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event handler for node address update.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">Event args.</param>
        private void ProjectNode_AddressEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            // Refreshes the address text and its numeric sort key in every row showing the sender.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_AddressEvent), sender, e);
                    }
                    else
                    {
                        int i;
                        IQuaneVelProjectNode projnode=sender as IQuaneVelProjectNode;
                        string projnodeid = projnode.Id;
                        for( i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_PROJNODEID]) == projnodeid )
                            {
                                UpdateProjectNodeAddress(i, projnode.Address);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event handler for node tag update.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">Event args.</param>
        private void ProjectNode_TagnameEvent(Object sender, QuaneVelEventBaseArgs e)
        {
            // Refreshes the device tag column in every row showing the sender.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent), sender, e);
                    }
                    else
                    {
                        int i;
                        IQuaneVelProjectNode projnode=sender as IQuaneVelProjectNode;
                        string projnodeid = projnode.Id;
                        for( i = 1; i < gridData.Rows.Count; i++ )
                        {
                            if( ((string)gridData[i, CCOL_PROJNODEID]) == projnodeid )
                            {
                                UpdateProjectNodeTag(i, projnode.Tagname);
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Event handler state update.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">Event args.</param>
        private void Diagnosis_ProjectNodeDiagnosisUpdateEvent(object sender, QuaneVelEventDiagnosisDataItemArgs e)
        {
            // Diagnosis updates carry the project node inside a data item. Rows are matched
            // through the plant: each row's node id is resolved to a plant node and its project
            // node's id compared with the item's node id.
            try
            {
                PWDebug.TraceIn();

                if ((m_Unloaded == false) && (IsDisposed == false))
                {
                    if( this.InvokeRequired == true )
                    {
                        this.BeginInvoke(new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent), sender, e);
                    }
                    else
                    {
                        // Update all rows with this project node
                        IQuaneVelPlant plant = m_Source.PWBO.Plant;
                        if( plant != null )
                        {
                            IQuaneVelPlantNode plnode;
                            QuaneVelDiagnosisDataItem item = e.DataItem;
                            if( ( item != null ) && (item.Node != null) )
                            {
                                string projnodeid = item.Node.Id;
                                for( int i = 1; i < gridData.Rows.Count; i++ )
                                {
                                    plnode = plant.GetPlantNode((string)gridData[i, CCOL_NODEID]);

                                    if( (plnode != null) && (plnode.ProjectNode != null) 
                                        && (plnode.ProjectNode.Id == projnodeid) )
                                    {
                                        // The state comes from the item's node and the timestamp
                                        // from the item itself.
                                        UpdateProjectNodeState(i, item.Node as IQuaneVelProjectNodeDiagnosis);
                                        UpdateProjectNodeTimeStamp(i, item.TimeStamp);
                                    }
                                }
                            }
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        #endregion

        #region Eventhandler - Kernel

        /// <summary>
        /// Versucht einen Knoten zu selektieren
        /// </summary>
        private void Kernel_SetSelectedPlantNodeEvent(object sender, QuaneVelEventActionPlantNodeArgs e)
        {
            // Follows selection changes made elsewhere; off the UI thread the node is passed to
            // SelectPlantNode through BeginInvoke's argument array.
            try
            {
                PWDebug.TraceIn();

                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    // Werte anzeigen
                    if( this.InvokeRequired )
                    {
                        SelectPlantNodeDelegate dele = new SelectPlantNodeDelegate(this.SelectPlantNode);
                        object[] args = new object[1];
                        args[0] = e.PlantNode;
                        this.BeginInvoke(dele, args);
                    }
                    else
                    {
                        SelectPlantNode(e.PlantNode);
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        #endregion

        #region Eventhandler - GRID
        /// <summary>
        /// Handles before collapse on node.
        /// </summary>
        private void gridData_BeforeCollapse(object sender, RowColEventArgs e)
        {
            try
            {
                // Collapsing cancels a pending delayed inline edit, so collapsing right after a
                // click on the selected row does not open the editor.
                m_StartRowEditor = false;
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles mouse down.
        /// </summary>
        private void gridData_BeforeMouseDown(object sender, BeforeMouseDownEventArgs e)
        {
            try
            {
                // A left click on the tag cell of the plant node that is already selected arms the
                // delayed edit: the flag is set and the timer started. If no double-click,
                // collapse, drag or row change clears the flag before the timer fires, StartEdit
                // opens the editor.
                HitTestInfo info = gridData.HitTest(new Point(e.X, e.Y));

                if( ( e.Button == MouseButtons.Left ) 
                     && ( info.Row > 0 ) && ( info.Column == CCOL_ID_TAG )
                    )
                {
                    IQuaneVelPlantNode node = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);

                    // Compared with the business object's selection, which gridData_RowColChange
                    // keeps in step with the cursor; a first click on another row therefore does
                    // not arm the edit.
                    if( node == m_Source.PWBO.SelectedPlantNode )
                    {
                        m_StartRowEditor = true;
                        m_EditTimer.Start();
                    }
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles doubleclick on node.
        /// </summary>
        private void gridData_BeforeDoubleClick(object sender, BeforeMouseDownEventArgs e)
        {
            try
            {
                // A double-click always drops a pending inline edit. A left double-click on a data
                // row queues EditNode and sets Cancel, so the grid's own double-click handling is
                // skipped.
                m_StartRowEditor = false;

                if( ( m_LastMouseButton == MouseButtons.Left )
                    && ( m_InsideGridClick == true ) )
                {
                    this.BeginInvoke(new EditNodeDelegate(EditNode));
                    e.Cancel = true;
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles sorting of nodes.
        /// </summary>
        private void gridData_BeforeSort(object sender, SortColEventArgs e)
        {
            try
            {
                // Header sorting is taken over only while the cursor is on a plant row; otherwise
                // the grid sorts by itself. Image columns and the address are sorted by their
                // hidden numeric columns. Example: clicking the CONNECTED header sorts by
                // CONNECTEDSORT, grouping rows as 0 none, 1 offline, 2 connected, 3 online.
                if( gridData.RowSel > 0 )
                {
                    NODETYPE type = (NODETYPE)gridData[gridData.RowSel, CCOL_TYPE];

                    if( type == NODETYPE.PLANTNODE )
                    {
                        int col;

                        switch( gridData.Cols[e.Col].Name )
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
                            default:
                                col = e.Col;
                                break;
                        }

                        m_Sorting = true;

                        // Table mode sorts all rows, then moves the placeholder row back to the
                        // bottom.
                        if( m_TableView == true )
                        {
                            // Sortierung gemäß Zelleninhalt
                            gridData.Sort(e.Order, col);

                            // Template Row ist immer am Ende
                            for( int i = 1; i < gridData.Rows.Count; i++ )
                            {
                                if( (NODETYPE)gridData[i, CCOL_TYPE] == NODETYPE.EMPTYROOT )
                                {
                                    gridData.Rows[i].Move(gridData.Rows.Count - 1);
                                    break;
                                }
                            }
                        }
                        else
                        {
                            // Sortierung gemäß Zelleninhalt
                            gridData.Rows[gridData.RowSel].Node.Sort(e.Order, col, col);

                            // Plantview ändern
                            int level = gridData.Rows[gridData.RowSel].Node.Level;
                            // Tree mode sorts only the children of the selected node, then sends
                            // the new order to the plant: each direct child (level + 1) is moved
                            // under the selected node after the child before it, the first after
                            // none. Example: children C, A, B sorted ascending request A after
                            // none, B after A, C after B.
                            IQuaneVelPlantNode plnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[gridData.RowSel, CCOL_NODEID]);

                            IQuaneVelPlantNode prev=null;
                            IQuaneVelPlantNode plnode2;
                            for( int i = gridData.RowSel + 1; i < gridData.Rows.Count; i++ )
                            {
                                // The first row that is not deeper than the selected node ends its
                                // subtree.
                                if( gridData.Rows[i].Node.Level <= level )
                                {
                                    break;
                                }

                                if( gridData.Rows[i].Node.Level == level + 1 ) // Toplevel
                                {
                                    plnode2 = m_Source.PWBO.Plant.GetPlantNode((string)gridData[i, CCOL_NODEID]);
                                    m_Source.PWBO.Plant.BeginMovePlantNode(clsGuid.GetGuid(), plnode, prev, plnode2, null, null);
                                    prev = plnode2;
                                }
                            }
                        }

                        m_Sorting = false;
                        // Handled tells the grid the sort is done, so it does not sort again by
                        // the clicked column.
                        e.Handled = true;
                    }
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handels setup editor.
        /// </summary>
        private void gridData_SetupEditor(object sender, RowColEventArgs e)
        {
            try
            {
                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    // When the column's editor is a TextBox, all its text is selected so typing
                    // replaces the old caption.
                    TextBox txt = gridData.Cols[e.Col].Editor as TextBox;

                    if( txt != null )
                    {
                        txt.SelectAll();
                    }
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles change of row.
        /// </summary>
        private void gridData_RowColChange(object sender, EventArgs e)
        {
            try
            {
                // Any cursor move cancels a pending inline edit. Outside bulk inserts the cursor
                // is pushed to the business object: the placeholder row and the header select no
                // plant node, a plant row selects its plant node and, when found, that node's
                // project node; the highlight follows.
                m_StartRowEditor = false;

                if( m_ChangeBlocked == false )
                {
                    IQuaneVelPlantNode node = null;

                    if( gridData.RowSel > 0 )
                    {
                        switch( (NODETYPE)gridData[gridData.RowSel, CCOL_TYPE] )
                        {
                            // Project node
                            case NODETYPE.EMPTYROOT:
                                m_Source.PWBO.BeginSetSelectedPlantNode(clsGuid.GetGuid(), null, null, null);
                                break;

                            case NODETYPE.PLANTNODE:
                                node = m_Source.PWBO.Plant.GetPlantNode((string)gridData[gridData.RowSel, CCOL_NODEID]);
                                m_Source.PWBO.BeginSetSelectedPlantNode(clsGuid.GetGuid(), node, null, null);

                                // Set only if project node available
                                if( node != null )
                                {
                                    m_Source.PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), node.ProjectNode, null, null);
                                }
                                break;
                        }
                    }
                    else
                    {
                        m_Source.PWBO.BeginSetSelectedPlantNode(clsGuid.GetGuid(), null, null, null);
                    }

                    UpdateHighlight();
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Delete asks for confirmation and then requests removal of the business object's selected
        /// plant node, which need not be the row under the cursor; only with Engineer rights. The
        /// row disappears when Plant_RemovePlantNodeEvent reports success.
        /// </summary>
        private void gridData_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if( (m_UserFlags[3] == true) && (e.KeyCode == Keys.Delete) )
                {
                    IQuaneVelPlantNode node = m_Source.PWBO.SelectedPlantNode;
                    if( node != null )
                    {
                        if( modMessage.ShowMessage(m_Source.MainLanguage, m_Source.UIKernel, modMessage.MSG_REMOVE_NODE, 
                                                   QuaneVelEnumMessageTypes.YesNo, node.Caption) == QuaneVelEnumMessageReturn.Yes )
                        {
                            m_Source.PWBO.Plant.BeginRemovePlantNode(clsGuid.GetGuid(), node, null, null);
                        }
                    }
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles drag over
        /// </summary>
        private void gridData_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                // Chooses the drop effect shown while dragging; in table mode it stays None. Text
                // data holds an id, resolved first as project node and then as plant node; a file
                // drop is accepted when the first file loads as an icon and the pointer is over a
                // plant row.
                DragDropEffects effect = DragDropEffects.None;
                m_StartRowEditor = false;

                if( m_TableView == false )
                {
                    // Wenn Projektselektion dann altes Verhalten - > prüfe ob node oder plantnode
                    string projnodeid = "";
                    IQuaneVelPlantNode plantnode = null;
                    IQuaneVelPlantNode parentnode=null;
                    IQuaneVelProjectNode projnode=null;

                    if( e.Data.GetDataPresent(DataFormats.Text) == true )
                    {
                        projnodeid = (string)e.Data.GetData(DataFormats.Text);
                        try
                        {
                            // Lookups that throw count as not found, so text that is no known id
                            // only yields None.
                            projnode = m_Source.PWBO.Project.GetProjectNode(projnodeid);
                        }
                        catch
                        {
                            projnode = null;
                        }

                        if( projnode == null )
                        {
                            // plant Node ?
                            try
                            {
                                plantnode = m_Source.PWBO.Plant.GetPlantNode(projnodeid);
                            }
                            catch
                            {
                                plantnode = null;
                            }
                        }

                        if( projnode != null )
                        {
                            // Any project node except a channel may be dropped.
                            if( projnode.NodeTyp != QuaneVelEnumProjectNodeTyp.Channel )
                            {
                                effect = DragDropEffects.Move;
                            }
                        }
                        else if( plantnode != null )
                        {
                            // The node in row 1 may be dragged only if another top-level row
                            // exists among rows 2 to Count-2, the last row being skipped as the
                            // placeholder. Example: row 1 root A, row 2 its child, row 3
                            // placeholder: there is no second level-0 row, so A cannot be moved.
                            if( projnodeid == (string)gridData[1, CCOL_NODEID] )
                            {
                                int i = 0;
                                bool found = false;
                                for( i = 2; i < gridData.Rows.Count - 1; i++ )
                                {
                                    if( gridData.Rows[i].Node.Level == 0 )
                                    {
                                        found = true;
                                        break;
                                    }
                                }

                                if( found == false )
                                {
                                    plantnode = null;
                                }
                            }

                            if( plantnode != null )
                            {
                                // e.X and e.Y are screen coordinates and have to be converted to
                                // grid coordinates before the hit test.
                                HitTestInfo info = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
                                if( info.Row > 0 )
                                {
                                    NODETYPE type = (NODETYPE)gridData[info.Row, CCOL_TYPE];

                                    switch( type )
                                    {
                                        case NODETYPE.EMPTYROOT:
                                            effect = DragDropEffects.Move;
                                            break;

                                        case NODETYPE.PLANTNODE:
                                            parentnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);
                                            effect = DragDropEffects.Move;

                                            // Prüfung, ob Ziele nicht selbst oder Parent ist
                                            while( parentnode != null )
                                            {
                                                // Walking up from the target refuses a drop on the
                                                // dragged node or any of its descendants, which
                                                // would make the node its own ancestor. Example:
                                                // dragging A onto A's grandchild reaches A after two
                                                // steps, so the effect is None.
                                                if( parentnode == plantnode )
                                                {
                                                    effect = DragDropEffects.None;
                                                    break;
                                                }
                                                parentnode = parentnode.Parent;
                                            }
                                            break;
                                    }
                                }
                            }
                        }
                    }
                    else if( e.Data.GetDataPresent(DataFormats.FileDrop) == true )
                    {
                        // Wenn es eine gültige Dateiliste ist und ein Plantnode darunter liegt Move.. sonst None
                        string[] filenames = (string[])e.Data.GetData(DataFormats.FileDrop);

                        Icon icon=null;
                        try
                        {
                            // Only the first file is tried; the Icon constructor throws for files
                            // that are not icons, which leaves icon null.
                            icon = new Icon(filenames[0]);
                        }
                        catch
                        {
                        }

                        if( icon != null )
                        {
                            HitTestInfo info = gridData.HitTest(gridData.PointToClient(new Point(e.X, e.Y)));
                            if( info.Row > 0 )
                            {
                                NODETYPE type = (NODETYPE)gridData[info.Row, CCOL_TYPE];

                                if( type == NODETYPE.PLANTNODE )
                                {
                                    effect = DragDropEffects.Move;
                                }
                            }
                        }
                    }
                }

                e.Effect = effect;
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles drag drop.
        /// </summary>
        private void gridData_DragDrop(object sender, DragEventArgs e)
        {
            // Performs the drop by requesting changes from the plant; rows change when the
            // resulting events arrive. The checks are repeated here rather than taken from
            // gridData_DragOver. The text may hold several ids separated by ';': NextString takes
            // off the first one and leaves the rest in projnodeids.
            string projnodeid ="";
            string projnodeids ="";
            string projnodeidls ="";
            IQuaneVelPlantNode plantnode = null;
            IQuaneVelPlantNode refnode = null;
            IQuaneVelPlantNode parentnode    = null;
            IQuaneVelProjectNode projnode = null;

            try
            {
                m_StartRowEditor = false;

                if( e.Data.GetDataPresent(DataFormats.Text) == true )
                {
                    HitTestInfo info = gridData.HitTest( gridData.PointToClient(new Point(e.X,e.Y)));

                    if( info.Row > 0 )
                    {
                        projnodeids = (string)e.Data.GetData(DataFormats.Text);
                        projnodeid = clsStringUtil.NextString(ref projnodeids, ";", ref projnodeidls);

                        try
                        {
                            projnode = m_Source.PWBO.Project.GetProjectNode(projnodeid);
                        }
                        catch
                        {
                            projnode = null;
                        }

                        if( projnode == null )
                        {
                            try
                            {
                                plantnode = m_Source.PWBO.Plant.GetPlantNode(projnodeid);
                            }
                            catch
                            {
                                plantnode = null;
                            }
                        }

                        if( projnode != null )
                        {
                            bool addnodes = false;

                            // Drop own prjnode
                            switch( (NODETYPE)gridData[info.Row, CCOL_TYPE] )
                            {
                                // Platnodeaction
                                case NODETYPE.PLANTNODE:
                                    // A single project node dropped on any plant row cell other
                                    // than the tag links it to that plant node. A drop on the tag
                                    // cell, or of several ids, creates new plant nodes with the
                                    // target row's node as first position argument instead.
                                    if( ( gridData.Cols[info.Column].Name != CCOL_TAG ) && (projnodeids == "") )
                                    {
                                        // Change bei device bild, tag, connected, daneben neuer knoten
                                        plantnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);

                                        if( plantnode != null )
                                        {
                                            plantnode.BeginSetProjectNode(clsGuid.GetGuid(), projnode, null, null);
                                        }
                                    }
                                    else
                                    {
                                        addnodes = true;

                                        plantnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);
                                        parentnode = null;
                                    }
                                    break;

                                // Root element für den Plant
                                case NODETYPE.EMPTYROOT:
                                    // On the placeholder row the new nodes go to the top level
                                    // after the last level-0 row; the search skips the final row,
                                    // the placeholder itself. plantnode stays null here and
                                    // parentnode holds that last top-level node, in the argument
                                    // position where gridData_ValidateEdit passes the node to add
                                    // after.
                                    if( info.Row > 1 )
                                    {
                                        int prevrow = 0;

                                        for( int i = 1; i < gridData.Rows.Count - 1; i++ )
                                        {
                                            if( gridData.Rows[i].Node.Level == 0 )
                                            {
                                                prevrow = i;
                                            }
                                        }

                                        if( prevrow > 0 )
                                        {
                                            parentnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[prevrow, CCOL_NODEID]);
                                        }
                                    }
                                    addnodes = true;
                                    break;
                            }

                            if( addnodes == true ) // Add new plantnodes
                            {
                                PWUtil5.clsCollection nodes = new PWUtil5.clsCollection();

                                // The first id has been resolved already; further ids that resolve
                                // to no project node are skipped.
                                nodes.Add(projnode, null, null, null);
                                while( projnodeids != "" )
                                {
                                    projnodeid = clsStringUtil.NextString(ref projnodeids, ";", ref projnodeidls);

                                    projnode = m_Source.PWBO.Project.GetProjectNode(projnodeid);
                                    if( projnode != null )
                                    {
                                        nodes.Add(projnode, null, null, null);
                                    }
                                }

                                // The collection is 1-based; nodes are added from the last dropped
                                // id to the first, each with the same two position arguments, and
                                // each add is awaited with EndAddPlantNode. The loop stops at the
                                // first add that returns no async result, yields null or throws.
                                for( int i = nodes.Count; i >= 1; i-- )
                                {
                                    IAsyncResult ar = m_Source.PWBO.Plant.BeginAddPlantNode(clsGuid.GetGuid(), plantnode, 
                                                                                            parentnode, null, null, 
                                                                                            (IQuaneVelProjectNode)nodes.Item(i, null), null, null);
                                    if( ar == null )
                                    {
                                        break;
                                    }

                                    try
                                    {
                                        if( m_Source.PWBO.Plant.EndAddPlantNode(ar) == null )
                                        {
                                            break;
                                        }
                                    }
                                    catch
                                    {
                                        break;
                                    }
                                }

                            }

                        }

                        // Maybe plantnode
                        else if( plantnode != null )
                        {
                            // A plant node dropped on the placeholder moves to the top level after
                            // the last level-0 row, with refnode null if none is found; the
                            // arguments run parent, previous, node, as in gridData_BeforeSort.
                            if( (NODETYPE)gridData[info.Row, CCOL_TYPE] == NODETYPE.EMPTYROOT ) // Row == 0 then move
                            {
                                int prevrow = 0;

                                for( int i = 1; i < gridData.Rows.Count - 1; i++ )
                                {
                                    if( gridData.Rows[i].Node.Level == 0 )
                                    {
                                        prevrow = i;
                                    }
                                }

                                if( prevrow > 0 )
                                {
                                    refnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[prevrow, CCOL_NODEID]);
                                }

                                m_Source.PWBO.Plant.BeginMovePlantNode(clsGuid.GetGuid(), null, refnode, plantnode, null, null);
                            }
                            else // Else insert as child
                            {
                                // Dropped on a plant row, the node becomes a child of that row's
                                // node, with no previous sibling given.
                                refnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);
                                if( refnode != null )
                                {
                                    m_Source.PWBO.Plant.BeginMovePlantNode(clsGuid.GetGuid(), refnode, null, plantnode, null, null);
                                }
                            }
                        }
                    }
                }
                else if( e.Data.GetDataPresent(DataFormats.FileDrop) == true )
                {
                    // Wenn es eine gültige Dateiliste ist und ein Plantnode darunter liegt Icondialog sonst nix (NULL)
                    string[] filenames = (string[])e.Data.GetData(DataFormats.FileDrop);

                    Icon icon=null;
                    try
                    {
                        // A file drop sets the icon of the plant node under the pointer; as in
                        // gridData_DragOver only the first file counts.
                        icon = new Icon(filenames[0]);
                    }
                    catch
                    {
                    }

                    if( icon != null )
                    {
                        // Set new bitmap
                        HitTestInfo info = gridData.HitTest( gridData.PointToClient(new Point(e.X,e.Y)));

                        if( info.Row > 0 )
                        {
                            NODETYPE type = (NODETYPE)gridData[info.Row, CCOL_TYPE];

                            if( type == NODETYPE.PLANTNODE )
                            {
                                plantnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);
                                if( plantnode != null )
                                {
                                    plantnode.BeginSetIcon(clsGuid.GetGuid(), icon, null, null );
                                }
                            }
                        }
                    }
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Last mouse down for doubleclick.
        /// </summary>
        private void gridData_MouseDown(object sender, MouseEventArgs e)
        {
            try
            {
                HitTestInfo info;
                IQuaneVelPlantNode plantnode = null;
                // Button and header-or-data hit are recorded for gridData_BeforeDoubleClick;
                // right-clicks open context menus, and left presses arm the drag threshold below.
                m_LastMouseButton = e.Button;

                info = gridData.HitTest(new Point(e.X, e.Y));

                m_InsideGridClick = (info.Row > 0);

                if( ( e.Button == MouseButtons.Right ) )
                {
                    // Show context menu of header
                    if( info.Row == 0 )
                    {
                        int i;
                        ContextMenu cm = new ContextMenu();
                        MenuItem mnitm;
                        string colname = "";

                        // One check item per named column, captioned with the column's tooltip and
                        // checked when the column is visible; the tag column cannot be hidden.
                        // Items are inserted at the column index i, so mnHeaderColumn_Click can
                        // turn MenuItem.Index back into the column.
                        for( i = 0; i < m_HeaderToolTip.Length; i++ )
                        {
                            colname = GetColnameFromIndex(i);
                            if( colname != "" )
                            {
                                mnitm = new MenuItem(GetHeaderTooltip(colname));
                                mnitm.Checked = gridData.Cols[colname].Visible;
                                mnitm.Enabled = ( i > CCOL_ID_TAG ) ;
                                mnitm.Click += new EventHandler(mnHeaderColumn_Click);
                                cm.MenuItems.Add(i, mnitm);
                            }
                        }

                        // After the loop i equals m_HeaderToolTip.Length, 11, so the separator and
                        // the two view entries follow the column items.
                        mnitm = new MenuItem("-");
                        cm.MenuItems.Add(i++, mnitm);

                        // Both view entries call the same toggle, and only the entry for the view
                        // not currently shown is enabled, so clicking it switches to that view.
                        mnitm = new MenuItem(m_TreeViewStr);
                        mnitm.Checked = !m_TableView;
                        mnitm.Enabled = m_TableView;
                        mnitm.Click += new EventHandler(mnHeaderTableView_Click);
                        cm.MenuItems.Add(i++, mnitm);

                        mnitm = new MenuItem(m_TableViewStr);
                        mnitm.Checked = m_TableView;
                        mnitm.Enabled = !m_TableView;
                        mnitm.Click += new EventHandler(mnHeaderTableView_Click);
                        cm.MenuItems.Add(i++, mnitm);

                        // Shown at the click point relative to the control; the grid fills the
                        // control from its origin, so grid and control coordinates coincide.
                        cm.Show(this, new Point(e.X, e.Y));
                    }
                    else if( info.Row > 0 )
                    {
                        NODETYPE type = (NODETYPE)gridData[info.Row, CCOL_TYPE];

                        switch( type )
                        {
                            // Project node
                            case NODETYPE.PLANTNODE:
                                plantnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);

                                if( (plantnode != null) && (m_Source != null) && (m_Source.UIKernel != null )  )
                                {
                                    // Right-click on a plant row asks the UI kernel for the plant
                                    // node menu; the placeholder row gets no menu.
                                    m_Source.UIKernel.BeginShowPlantNodeMenu(clsGuid.GetGuid(), plantnode, null, null);
                                }
                                break;
                        }

                    }
                }


                // Set startpositon für drag operation
                if( e.Button == MouseButtons.Left )
                {
                    // Remember the point where the mouse down occurred. The DragSize indicates
                    // the size that the mouse can move before a drag event should be started.
                    m_DragBox = new Rectangle(new Point(e.X - (SystemInformation.DragSize.Width / 2), e.Y - (SystemInformation.DragSize.Height / 2)), SystemInformation.DragSize);
                }
                else
                {
                       // Reset the drag rectangle when the mouse button is raised.
                       m_DragBox = Rectangle.Empty;
                }

            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Handles mouse move (tooltip and drag start).
        /// </summary>
        private void gridData_MouseMove(object sender, MouseEventArgs e)
        {
            // Keeps the grid tooltip matched to the cell under the pointer and starts a row drag.
            // Header cells show the column tooltip, status cells the diagnosis text plus the
            // timestamp when one is shown, tag cells none, and other data cells the device
            // caption.
            try
            {
                HitTestInfo info;
                string tooltip = "";

                info = gridData.HitTest( new Point(e.X, e.Y));
                if( info.Row == 0 && info.Column > - 1 ) // Header
                {
                    tooltip = GetHeaderTooltip((gridData.Cols[info.Column]).Name);
                }
                else if( info.Row > 0 )
                {
                    string colname = (gridData.Cols[info.Column]).Name;

                    if( (colname != CCOL_TAG ) && (colname != CCOL_STATUS) )
                    {
                        tooltip = (string)gridData[info.Row, CCOL_DEVICE];
                    }
                    else if (colname == CCOL_STATUS)
                    {
                        // find node in plant collection
                        IQuaneVelPlantNode plnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[info.Row, CCOL_NODEID]);

                        if (plnode != null)
                        {
                            IQuaneVelProjectNodeDiagnosis diagNode = plnode.ProjectNode as IQuaneVelProjectNodeDiagnosis; // get project node for diagnosis data

                            if (diagNode != null)
                            {
                                string state = DiagnosisInfo.GetText(diagNode.State);
                                string timestamp = (string)gridData[info.Row, CCOL_TIMESTAMP];
                                if (string.IsNullOrEmpty(timestamp))
                                {
                                    tooltip = state;
                                }
                                else
                                {
                                    tooltip = state + " - " + timestamp;
                                }
                            }
                        }
                    }
                }

                // This runs on every mouse move, so the tooltip is set only when its text changes.
                if( ToolTip.GetToolTip(gridData) != tooltip )
                {
                    ToolTip.SetToolTip(gridData, tooltip);
                }

                // Prüfen, ob project node vorhanden ist        
                if( ( m_UserFlags[3] == true ) 
                    && ( e.Button == MouseButtons.Left ) 
                    && ( m_DragBox != Rectangle.Empty )
                    && ( m_DragBox.Contains(e.X, e.Y) == false )
                    && ( info.Row > 0 ) )
                {
                    // A drag starts with Engineer rights once a left-button move leaves the box
                    // centred on the press point. Example: a 4 by 4 drag size and a press at (100,
                    // 50) give a box spanning x 98 to 101 and y 48 to 51, so moving to (103, 50)
                    // starts the drag with the id of the plant row under the pointer as text,
                    // which gridData_DragOver and gridData_DragDrop resolve as a plant node.
                    NODETYPE type = (NODETYPE)gridData[info.Row, CCOL_TYPE];

                    switch( type )
                    {
                        // Project node
                        case NODETYPE.PLANTNODE:
                            gridData.DoDragDrop((string)gridData[info.Row, CCOL_NODEID], DragDropEffects.Move);
                            break;
                    }

                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Mouse up stops drag.
        /// </summary>
        private void gridData_MouseUp(object sender, MouseEventArgs e)
        {
            // Without an armed box gridData_MouseMove starts no drag until the next left press.
            try
            {
                // Reset the drag rectangle when the mouse button is raised.
                m_DragBox = Rectangle.Empty;
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
       }

        /// <summary>
        /// Handles validate edit.
        /// </summary>
        private void gridData_ValidateEdit(object sender, ValidateEditEventArgs arg)
        {
            // Turns a finished edit of the tag column into a plant request. On the placeholder row
            // a changed text requests a new root plant node with that caption, then the editor
            // text is reset so the placeholder keeps its caption and the new row arrives through
            // the add event. On a plant row a changed text requests a new caption for that node.
            try
            {
                if( (m_Unloaded == false) && (IsDisposed == false) )
                {
                    if( gridData.Cols[arg.Col].Name == CCOL_TAG )
                    {
                        if( (NODETYPE)gridData[arg.Row, CCOL_TYPE] == NODETYPE.EMPTYROOT )
                        {
                            if( ((string)gridData[arg.Row, CCOL_TAG] == m_PlantRootName) &&
                                (gridData.Editor.Text != m_PlantRootName ) )
                            {
                                IQuaneVelPlantNode pn2 = null;
                                if( arg.Row > 1 ) // Row -1 maximal = 0 -> Root
                                {
                                    // The row above the placeholder, the last plant row of the
                                    // grid, supplies the node to add after.
                                    pn2 = m_Source.PWBO.Plant.GetPlantNode((string)gridData[arg.Row - 1, CCOL_NODEID]);
                                }
                                m_Source.PWBO.Plant.BeginAddPlantNode(clsGuid.GetGuid(), 
                                                                  null,                                    // At root level 
                                                                  pn2,                                     // After last plant node
                                                                  gridData.Editor.Text, null,                                   // Tag, icon
                                                                  null, null, null);                       // No project
                                gridData.Editor.Text = m_PlantRootName;
                            }
                        }
                        else if( gridData.Editor.Text != (string)gridData[arg.Row, CCOL_TAG] )
                        {
                            // Nothing is requested when the text is unchanged.
                            IQuaneVelPlantNode plantnode = m_Source.PWBO.Plant.GetPlantNode((string)gridData[arg.Row, CCOL_NODEID]);

                            if( plantnode != null )
                            {
                                plantnode.BeginSetCaption(clsGuid.GetGuid(), gridData.Editor.Text, null, null);
                            }
                        }
                    }
                }
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// (de)activate highlight.
        /// </summary>
        private void gridData_Enter(object sender, EventArgs e)
        {
            ChangeHighlightStyle(true);
        }

        /// <summary>
        /// (de)activate highlight.
        /// </summary>
        private void gridData_Leave(object sender, EventArgs e)
        {
            ChangeHighlightStyle(false);
        }

        /// <summary>
        /// (de)activate highlight.
        /// </summary>
        /// <param name="bActivated">True=activate, False=deactivate.</param>
        private void ChangeHighlightStyle(bool bActivated)
        {
            // Switches the grid's Highlight colours and border between their original values while
            // the grid has focus and the SELECTED style's values when it does not. Both sources
            // are stored as named styles on the first call, made from the constructor before
            // Highlight is ever changed, so the original colours survive later switches.
            try
            {
                if (!gridData.Styles.Contains("_HighlightOriginal"))
                {
                    gridData.Styles.Add("_HighlightOriginal", gridData.Styles.Highlight);
                }
                if (!gridData.Styles.Contains("_HighlightInactive"))
                {
                    gridData.Styles.Add("_HighlightInactive", gridData.Styles[CSTYLE_SELECTED]);
                }

                CellStyle cs = (bActivated) ? gridData.Styles["_HighlightOriginal"] : gridData.Styles["_HighlightInactive"];
                gridData.Styles.Highlight.BackColor = cs.BackColor;
                gridData.Styles.Highlight.ForeColor = cs.ForeColor;
                gridData.Styles.Highlight.Border.Color = cs.Border.Color;
                gridData.Styles.Highlight.Border.Direction = cs.Border.Direction;
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }
        #endregion

        #region Eventhandler - Headermenu

        /// <summary>
        /// Menü spaligen unsichtbar schalten -Header.
        /// </summary>
        private void mnHeaderColumn_Click(object sender, System.EventArgs e)
        {
            try
            {
                // Flips the visibility of the column named by the menu item's index. A column
                // shown again with a width below 2 gets its start-up width back, for example 0
                // becomes the width stored in m_ColDefSize.
                PWDebug.TraceIn();

                MenuItem mnitm = (MenuItem)sender;
                string colname="";

                colname = GetColnameFromIndex(mnitm.Index);
                if( colname != "" )
                {
                    gridData.Cols[colname].Visible = ( gridData.Cols[colname].Visible == false );
                    if( gridData.Cols[colname].Visible == true )
                    {
                        if( gridData.Cols[colname].Width < 2 )
                        {
                            gridData.Cols[colname].Width = GetDefColWidth(gridData.Cols[colname].Name);
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Switch between table and tree view.
        /// </summary>
        private void mnHeaderTableView_Click(object sender, System.EventArgs e)
        {
            try
            {
                PWDebug.TraceIn();

                // Into table mode the rows keep their order and data but lose their tree nodes and
                // subtree styles. Back in tree mode all data rows, placeholder included, are
                // removed and rebuilt by FillPlantview, since the table order can differ from the
                // tree order; updatecallbacks is false because the handlers from the first fill
                // are still attached and removing rows did not detach them.
                m_TableView = (m_TableView == false);

                if( m_TableView == true )
                {
                    this.Cursor = Cursors.WaitCursor;

                    int row;
                    CellStyle cstyle = gridData.Styles[CSTYLE_NORMAL];

                    gridData.SuspendLayout();
                    for( row = 1; row < gridData.Rows.Count; row++ )
                    {
                        gridData.Rows[row].Style = cstyle;
                        gridData.Rows[row].IsNode = false;
                    }
                    gridData.ResumeLayout();

                    this.Cursor = null;
                }
                else
                {
                    // Clear Grid
                    gridData.Rows.RemoveRange(1, gridData.Rows.Count - 1);
                    FillPlantview(false);
                }

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }
        #endregion

        #region Eventhandler - Timer

        /// <summary>
        /// Runs on a thread-pool thread with Maintenance rights only; StartEdit is posted to the UI
        /// thread and rechecks m_StartRowEditor there, so an edit cancelled meanwhile is skipped.
        /// </summary>
        private void m_EditTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if( ( m_UserFlags[2] == true ) && ( m_Unloaded == false ) && ( IsDisposed == false ) )
            {
                BeginInvoke(new StartEditDelegate(StartEdit));
            }
        }

        #endregion

        #region Common

        /// <summary>
        /// Handles font change of the control.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected override void OnFontChanged(System.EventArgs e)
        {
            // Rebuilds the bold online styles from the NORMAL font after the control's font
            // changes; errors are ignored.
            base.OnFontChanged(e);

            try
            {
                gridData.Styles[CSTYLE_ONLINE].Font = new Font(gridData.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
                gridData.Styles[CSTYLE_ONLINEHIGHLIGHT].Font = new Font(gridData.Styles[CSTYLE_NORMAL].Font, FontStyle.Bold);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Überschriebene Funktionen
        /// </summary>
        protected override bool OnControlInitialise()
        {
            // Starts the view: wires the addin and business object, captures default column data,
            // restores the saved layout, derives the role flags and fills the grid. Returns true
            // on success; any exception is reported and gives false.
            bool result = false;

            try
            {
                PWDebug.TraceIn();

                string str, str2 = "";
                string widthstr;
                int icol, index;
                string key = "";
                int width = 0;
                string vis = "";
                bool isvis = false;
                Column col = null;
                CellStyle normal;

                // Startwerte laden etc.
                m_Source = (clsAddin)this.SourceObject;
                m_Language = new clsControlLanguageHelper(m_Source.MainLanguage, this, null);

                // Events
                m_Source.PlantViewWndId = ControlParent.Id;
                // Selection, diagnosis and plant events; OnControlUnload detaches them with equal
                // delegates.
                m_Source.PWBO.SetSelectedPlantNodeEvent += new EventHandler<QuaneVelEventActionPlantNodeArgs>(Kernel_SetSelectedPlantNodeEvent);

                m_Source.PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent += new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);

                m_Source.PWBO.Plant.RemovePlantNodeEvent += new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_RemovePlantNodeEvent);
                m_Source.PWBO.Plant.MovePlantNodeEvent += new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_MovePlantNodeEvent);

                m_Source.PWBO.Plant.AddPlantNodeEvent += new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_AddPlantNodeEvent);
                

                // Highlight
                normal = gridData.Styles.Normal;
                normal.TextAlign = TextAlignEnum.LeftCenter;
                normal.WordWrap = false;

                // Header
                gridData.SetCellImage(0, gridData.Cols[CCOL_CONNECTED].Index, imglstData.Images[CIMG_CONNECT]);
                // Header cells of the image columns show icons; SetLanguage gives these columns an
                // empty default text.
                gridData.SetCellImage(0, gridData.Cols[CCOL_DATACHANGED].Index, imglstData.Images[CIMG_DATACHANGED]);
                gridData.SetCellImage(0, gridData.Cols[CCOL_DEVICECHANGED].Index, imglstData.Images[CIMG_DEVICECHANGED]);

                // Store default size and cols index an name
                m_ColName = new string[gridData.Cols.Count];
                // Captured before the saved layout is applied, so names and default widths follow
                // the designer order.
                m_ColDefSize = new int[gridData.Cols.Count];
                for( int i = 0; i < gridData.Cols.Count; i++ )
                {
                    m_ColDefSize[i] = gridData.Cols[i].Width;
                    m_ColName[i] = gridData.Cols[i].Name;
                }

                // Und die Größe einlesen oder festlegen
                str = (string)clsRegistry.GetRegValue(m_Source.UIKernel.SystemInformation.KeySettings, "{46D40014-EF62-42a1-82D9-83CEF704E978}", "", "ColWidth", "");
                // The user setting is tried first, then the addin-wide setting.
                if( str == "" )
                {
                    str = (string)clsRegistry.GetRegValue(m_Source.UIKernel.SystemInformation.KeyAddins, "{46D40014-EF62-42a1-82D9-83CEF704E978}", "", "ColWidth", "");
                }
                // The layout is a series of name|width|visible| triples in display order; each
                // moves the named column to position icol and sets width and visibility. Example:
                // 'TAG|150|1|CHANNEL|80|0|' puts TAG first, 150 wide and visible, and CHANNEL
                // second, 80 wide and hidden.
                icol = 0;
                while (str != "")
                {
                    col = null;

                    key = clsStringUtil.NextString(ref str, "|", ref str2);
                    widthstr = clsStringUtil.NextString(ref str, "|", ref str2);
                    vis = clsStringUtil.NextString(ref str, "|", ref str2);
                    width = 0;

                    if (widthstr != "")
                    {
                        // Width
                        try { width = Convert.ToInt32(widthstr, 10); }
                        catch { widthstr = ""; }

                        if (widthstr != "")
                        {
                            gridData.Cols[icol].Width = width;
                        }
                    }

                    // Col exist?
                    if (widthstr != "")
                    {
                        index = gridData.Cols.IndexOf(key);
                        if (index < 0)
                        {
                            widthstr = "";
                        }
                        else
                        {
                            col = gridData.Cols[key];
                        }
                    }

                    // Visibility
                    if( vis == "1" )
                    {
                        isvis = true;
                    }
                    else if( vis == "0" )
                    {
                        isvis = false;
                    }
                    else
                    {
                        vis = "";
                    }

                    // Parsing ends at the first triple with a non-numeric width, an unknown name
                    // or a visibility other than 0 or 1; columns placed so far keep the saved
                    // values, the rest their designer values.
                    if( ( widthstr == "" ) || ( col == null ) || ( vis == "" ) )
                    {
                        break;
                    }

                    // Column settings
                    col.Move(icol);
                    col.Width = width;
                    col.Visible = isvis;

                    // Next
                    icol++;
                    if( icol >= gridData.Cols.Count )
                    {
                        break;
                    }
                }

                // User role
                m_UserFlags[0] = (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Observer);
                // The role enum is compared with >=, so each higher role holds the flags of all
                // lower ones.
                m_UserFlags[1] = (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Operator);
                m_UserFlags[2] = (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Maintenance);
                m_UserFlags[3] = (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Engineer);
                m_UserFlags[4] = (m_Source.PWBO.UserRole >= QuaneVelEnumUserRole.Administrator);

                // Fill Grid
                SetLanguage();

                // SetLanguage runs first so the placeholder row gets the translated caption, and
                // the role flags must be set before this fill because AddEmptyRoot reads flag 2;
                // this first fill attaches all node handlers.
                FillPlantview(true);

                result = true;

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }

            return result;
        }

        /// <summary>
        /// Detaches the handlers attached by OnControlInitialise and the fills, saves the column
        /// layout and marks the control unloaded; returns the base result, or false after a
        /// reported exception.
        /// </summary>
        protected override bool OnControlUnload()
        {
            bool result = false;

            try
            {
                PWDebug.TraceIn();

                if (m_Source != null)
                {
                    int i;
                    string colnames;

                    // Detached with equal delegates, matching the subscriptions in
                    // OnControlInitialise.
                    m_Source.PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent -= new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);
                    
                    m_Source.PlantViewWndId = "";

                    // Events
                    m_Source.PWBO.Plant.RemovePlantNodeEvent -= new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_RemovePlantNodeEvent);
                    m_Source.PWBO.Plant.MovePlantNodeEvent -= new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_MovePlantNodeEvent);

                    m_Source.PWBO.Plant.AddPlantNodeEvent -= new EventHandler<QuaneVelEventActionPlantNodeArgs>(Plant_AddPlantNodeEvent);
                    
                    m_Source.PWBO.SetSelectedPlantNodeEvent -= new EventHandler<QuaneVelEventActionPlantNodeArgs>(Kernel_SetSelectedPlantNodeEvent);

                    // Alle alten Eventhandler löschen von Planfview und ProjectNodes
                    ReadOnlyCollection<IQuaneVelPlantNode> nodes = m_Source.PWBO.Plant.Collection;
                    IQuaneVelProjectNode projnode;
                    // Every plant node in the collection is detached, plant node and project node
                    // alike, whether or not it still has a row in the grid.
                    foreach (IQuaneVelPlantNode node in nodes)
                    {
                        projnode = node.ProjectNode;

                        // Node
                        node.SetProjectNodeEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PlantNode_SetProjectNodeEvent);
                        node.SetIconEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PlantNoode_SetIconEvent);

                        if( projnode != null )
                        {
                            RemoveProjectNodeEvents(projnode);
                        }
                    }

                    // Die Spaltenbreite speichern
                    colnames="";
                    // Saved in the format read by OnControlInitialise, columns in their current
                    // display order, e.g. 'TAG|150|1|CHANNEL|80|0|', and always to the user
                    // settings key.
                    for (i = 0; i < gridData.Cols.Count; i++)
                    {
                        colnames += gridData.Cols[i].Name
                                 + "|" + gridData.Cols[i].Width.ToString()
                                 + "|" + (gridData.Cols[i].Visible ? "1" : "0")
                                 + "|";
                    }
                    clsRegistry.SetRegValue(m_Source.UIKernel.SystemInformation.KeySettings, "{46D40014-EF62-42a1-82D9-83CEF704E978}", "", "ColWidth", colnames);
                }

                // Queued BeginInvoke calls test this flag and return without touching the grid or
                // m_Source.
                m_Unloaded = true;
                m_Source = null;
                result = base.OnControlUnload();

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }

            return result;
        }
        #endregion

        #region EventHandler - Addins

        /// <summary>
        /// Sprachenunterstützung.
        /// </summary>
        protected override void OnLanguage()
        {
            // Re-applies all translated texts, including the placeholder caption and header texts,
            // after a language change.
            base.OnLanguage();

            try
            {
                PWDebug.TraceIn();

                SetLanguage();

                PWDebug.TraceOut();
            }
            catch( Exception ex )
            {
                PWDebug.ShowException(ex);
            }
        }
        #endregion
	}
}

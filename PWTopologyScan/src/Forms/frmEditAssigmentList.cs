/*
 * Shows every entry of the add-in's device assignment list in the upper grid and, for the selected
 * entry, its scanned semantic ids in the lower grid beside the catalogue match's values, with an
 * icon for each comparison. The constructor localizes the column captions and fills the grids.
 * RefreshDeviceList rebuilds the device rows and then calls RefreshSemanticList. A row change
 * refills only the semantic grid. Delete removes the selected assignment and rebuilds both grids.
 * In both grids row 0 is the header; data rows start at 1 and keep their source object in
 * UserData.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWUtil5;
using PWUtil5.ButtonLibrary;

namespace PWTopologyScan.Forms
{
    public partial class frmEditAssigmentList : Form
    {
        /// <summary>
        /// Column keys for the row indexers of both grids; each must name a column in the grid's
        /// column layout, which is loaded from resources.
        /// </summary>
        private const String CCOL_SEMANTICID = "SEMANTICID";
        private const String CCOL_SCANINFO = "SCANINFO";
        private const String CCOL_DEVICEINFO = "DEVICEINFO";
        private const String CCOL_DEVICEDTM = "DEVICEDTM";
        private const String CCOL_MATCH = "MATCH";
        private const String CCOL_SUPPORT = "SUPPORT";

        private const String CSTYLE_NORMAL = "NORMAL";

        /// <summary>
        /// Taken from the add-in in the constructor; the data rows of gridData follow its List in
        /// order.
        /// </summary>
        private clsDeviceAssignmentList m_DeviceAssignmentList;
        private clsControlLanguageHelper m_Language;

        public frmEditAssigmentList(clsPWAddin addin)
        {
            InitializeComponent();
            // Set after InitializeComponent so it replaces the designer font; with
            // AutoScaleMode.Font the layout scales to the menu font.
            this.Font = new Font(SystemInformation.MenuFont, FontStyle.Regular);
            //Sprache initialisieren
            m_Language = new clsControlLanguageHelper(addin.MainLanguage, this, null);

            // Caption keys are the grid name plus the column index; for example, column 2 of
            // gridData uses "gridData2". The designer caption is passed as the second argument.
            for (int i = 0; i < gridData.Cols.Count; i++)
            {
                gridData.Cols[i].Caption = m_Language.GetString("gridData" + i.ToString(), gridData.Cols[i].Caption);
            }

            for (int i = 0; i < gridSemantic.Cols.Count; i++)
            {
                gridSemantic.Cols[i].Caption = m_Language.GetString("gridSemantic" + i.ToString(), gridSemantic.Cols[i].Caption);
            }

            m_DeviceAssignmentList = addin.DeviceAssignmentList;

            // With an empty list both grids keep only their header row, and btDelete stays
            // disabled as set in the designer.
            if (m_DeviceAssignmentList.List.Count > 0)
            {
                RefreshDeviceList();
            }
        }

        /// <summary>
        /// The language helper is disposed only on an explicit dispose with components present; the
        /// fields are cleared on every call.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                if (m_Language != null)
                {
                    m_Language.Dispose();
                }
                components.Dispose();
            }

            m_DeviceAssignmentList = null;
            m_Language = null;

            base.Dispose(disposing);
        }

        /// <summary>
        /// Keeps the selection at the same row index across the rebuild. If RowSel is 3 and the
        /// list now holds 2 entries, Rows.Count is 3 and row 2 is selected. If RowSel is 0 or less,
        /// row 1 is selected.
        /// </summary>
        private void RefreshDeviceList()
        {
            int iSelected = gridData.RowSel;

            // Removing from index 1 keeps the header row.
            if (gridData.Rows.Count > 1)
            {
                gridData.Rows.RemoveRange(1, gridData.Rows.Count - 1);
            }

            C1.Win.C1FlexGrid.Row check;
            foreach (clsDeviceAssignment item in m_DeviceAssignmentList.List)
            {
                check = gridData.Rows.Add();
                check[CCOL_DEVICEDTM] = item.CatalogueMatch.CatalogueNode.Name;
                check[CCOL_MATCH] = item.CatalogueMatch.MatchValue;
                check[CCOL_SUPPORT] = item.CatalogueMatch.SupportLevelString;
                // UserData keeps the assignment so that RefreshSemanticList and btDelete_Click can
                // reach it from the row.
                check.UserData = item;
            }

            if (gridData.Rows.Count > 1)
            {
                if (iSelected <= 0)
                    iSelected = 1;
                if (iSelected < gridData.Rows.Count)
                    gridData.Row = iSelected;
                else
                    gridData.Row = gridData.Rows.Count - 1;
            }

            // Runs even when no data rows remain, so the semantic grid is cleared down to its
            // header.
            RefreshSemanticList();

            btDelete.Enabled = gridData.Rows.Count > 1;
        }

        /// <summary>
        /// Fills the semantic grid in three passes. First come scanned ids whose SemanticId is
        /// Undefined. Then come the remaining applicable ids, except IDENTIFICATION, PERSISTENT and
        /// ADDITIONALINFO. Finally each added row is compared with the catalogue match's list to
        /// set its icon and DEVICEINFO.
        /// </summary>
        private void RefreshSemanticList()
        {
            int iRow = gridData.Row;

            if (gridSemantic.Rows.Count > 1)
            {
                gridSemantic.Rows.RemoveRange(1, gridSemantic.Rows.Count - 1);
            }

            // A row index of 0 or less means the header or no selection, which leaves the grid
            // with its header only.
            if (iRow > 0)
            {
                clsDeviceAssignment device = gridData.Rows[iRow].UserData as clsDeviceAssignment;
                if (device != null)
                {
                    clsCatalogueMatch match = device.CatalogueMatch;

                    if (match != null)
                    {
                        clsSemanticIdList slist = device.ScanSemanticIdList;
                        if (slist != null)
                        {
                            C1.Win.C1FlexGrid.Row check = null;
                            int iRowCount;
                            foreach (clsSemanticId item in slist.List)
                            {
                                if (item.NotAppliccable == false)
                                {
                                    if (item.SemanticId == enumSemanticId.Undefined)
                                    {
                                        check = gridSemantic.Rows.Add();
                                        iRowCount = check.Index;
                                        check[CCOL_SEMANTICID] = item.Name;
                                        check[CCOL_SCANINFO] = item.DisplayValue;
                                        check.UserData = item;
                                        // The comparison result is cast to an index into
                                        // imgLstSemantic. The designer order INFO, NOMATCH, MATCH,
                                        // NOTAPPLICABLE, NOTAVAILBLE must match the numeric values
                                        // of that result.
                                        gridSemantic.SetCellImage(iRowCount, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)item.Compare(null)]);
                                    }
                                }
                            }

                            // The second pass appends the defined ids after the Undefined ones, so
                            // those always come first.
                            foreach (clsSemanticId item in slist.List)
                            {
                                if (item.NotAppliccable == false
                                    && item.SemanticId != enumSemanticId.Undefined
                                    && item.SemanticId != enumSemanticId.IDENTIFICATION
                                    && item.SemanticId != enumSemanticId.PERSISTENT
                                    && item.SemanticId != enumSemanticId.ADDITIONALINFO
                                    )
                                {
                                    check = gridSemantic.Rows.Add();
                                    iRowCount = check.Index;
                                    check[CCOL_SEMANTICID] = item.Name;
                                    check[CCOL_SCANINFO] = item.DisplayValue;
                                    check.UserData = item;
                                    gridSemantic.SetCellImage(iRowCount, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)item.Compare(null)]);
                                }
                            }

                            // Walks the data rows only. The grid row is i + 1 because of the
                            // header: after 3 rows are added, Rows.Count is 4 and i runs from 0 to
                            // 2 over rows 1 to 3.
                            clsSemanticId cmpItem = null;
                            {
                                clsSemanticId scanItem = null;
                                // slist now holds the catalogue list. GetItem returning null means
                                // the scanned id has no counterpart, which leaves DEVICEINFO
                                // empty.
                                slist = match.SemanticIdList;
                                for (int i = 0; i < gridSemantic.Rows.Count - 1; i++)
                                {
                                    scanItem = gridSemantic.Rows[i + 1].UserData as clsSemanticId;

                                    cmpItem = slist.GetItem(scanItem);

                                    // For user-added matches the INFO icon replaces the icon from
                                    // the earlier passes, but DEVICEINFO is still filled whenever
                                    // a catalogue item is found.
                                    if (match.SupportLevel == enumSupportLevel.UserAdded)
                                    {
                                        gridSemantic.SetCellImage(i + 1, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)enumICONTYPE.INFO]);
                                        cmpItem = slist.GetItem(scanItem);
                                    }
                                    else if (cmpItem != null)
                                    {
                                        gridSemantic.SetCellImage(i + 1, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)scanItem.Compare(cmpItem)]);
                                    }
                                    else
                                    {
                                        // Without a counterpart the icon comes from Compare(null),
                                        // which gives the same icon as the earlier passes.
                                        gridSemantic.SetCellImage(i + 1, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)scanItem.Compare(null)]);
                                    }
                                    check = gridSemantic.Rows[i + 1];
                                    if (cmpItem != null)
                                        check[CCOL_DEVICEINFO] = cmpItem.DisplayValue;
                                    else
                                        check[CCOL_DEVICEINFO] = "";
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Ignores moves to the header row; any exception is shown through PWDebug rather than
        /// escaping the event handler.
        /// </summary>
        private void gridData_RowColChange(object sender, EventArgs e)
        {
            try
            {
                if (gridData.Row > 0)
                {
                    RefreshSemanticList();
                }

            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// The grids are rebuilt only when RemoveDeviceAssignment reports success. The rebuild
        /// keeps the same row index, or selects the new last row if that index is now out of range.
        /// </summary>
        private void btDelete_Click(object sender, EventArgs e)
        {
            try
            {
                if (gridData.Row > 0)
                {
                    if (m_DeviceAssignmentList.RemoveDeviceAssignment(gridData.Rows[gridData.Row].UserData as clsDeviceAssignment))
                    {
                        RefreshDeviceList();
                    }
                }
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        } 
    }
}

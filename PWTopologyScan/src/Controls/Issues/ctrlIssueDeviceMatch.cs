/*
 * Lets the user pick which catalogue device to assign to a scanned topology node. The constructor
 * fills the lower grid with the scanned semantic identifiers and the upper grid with the issue's
 * catalogue candidates, sorted by match value descending. Whenever a candidate is selected,
 * RefreshSemanticList compares each scanned identifier with that candidate's identifiers and
 * updates icons and device values. More asks the kernel asynchronously to select a project node,
 * then opens the catalogue add-in modally and adds the chosen node as a user-added candidate if it
 * is new. Apply assigns the selected candidate and can also store the assignment.
 */
using System;
using Microsoft.Win32;
using PWBaseAddin;
using PWBaseAddin.TopologyScan;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Actions;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using System.Collections.Generic;
using System.Xml;
using System.Collections.ObjectModel;
using Fdt.Dtm;

namespace PWTopologyScan.Controls.Issues
{
	public partial class ctrlIssueDeviceMatch : ctrlIssueBase
	{
		/// <summary>
		/// These keys are looked up in the grids' column collections, so each must name an existing
		/// column.
		/// </summary>
		private const string CCOL_SEMANTICID  = "SEMANTICID";
		private const string CCOL_SCANINFO    = "SCANINFO";
		private const string CCOL_DEVICEINFO  = "DEVICEINFO";

		private const string CCOL_DEVICEDTM   = "DEVICEDTM";
		private const string CCOL_MATCH       = "MATCH";
		private const string CCOL_SUPPORT     = "SUPPORT";
		/// <summary>
		/// Null when the add-in is not found; this keeps More disabled and makes btMore_Click do
		/// nothing.
		/// </summary>
		private IQuaneVelDescriptor m_CatalogueAddin = null;
		/// <summary>
		/// When true, the match-calculation panel is shown and row captions also show semantic
		/// names.
		/// </summary>
		private bool m_ShowSemanticId = false;

		/// <summary>
		/// Matches PWBO_SetSelectedProjectNodeCallback so that method can re-post itself with
		/// BeginInvoke.
		/// </summary>
		private delegate void DelegateEndFuncton(IAsyncResult result);

		#region construction und destruction

		/// <summary>
		/// Privater Standardkonstruktor
		/// </summary>
		private ctrlIssueDeviceMatch()
		{}

		/// <summary>
		/// Standardkonstruktor.
		/// </summary>
		/// <param name="issue">Issue</param>
		/// <param name="addin">AddIn Klasse</param>
		public ctrlIssueDeviceMatch(clsIssueBase issue, clsPWAddin addin)
			: base(issue, addin)
		{
			
			// Must run before any of the grids, panels or buttons below are touched.
			InitializeComponent();

			// Upper-cased before comparing, so "yes" also counts; any other value leaves the flag
			// false.
			m_ShowSemanticId = clsRegistry.GetRegValue(Registry.LocalMachine,
																Addin.QuaneVel.LocalMachineRegistryPath + "PWADDIN",
																"{626AE439-775D-46E1-AC37-260AED5E0561}",
																"ShowSemanticId", "NO").ToString().ToUpper() == "YES";

			panelDebug.Visible = m_ShowSemanticId;

			// With at most one issue on the node, Cancel is hidden and Apply takes its position.
			if (issue.Node.IssueList.Count <= 1)
			{
				btCancel.Visible = false;
				btApply.Left = btCancel.Left;
			}

			m_CatalogueAddin = addin.UIKernel.GetAddin("{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}");
			btMore.Enabled = m_CatalogueAddin != null;
			// Two passes: identifiers with an undefined semantic id are listed first, then defined
			// ones. Not-applicable items are skipped, so each applicable item gets exactly one
			// row.
			List<clsSemanticId> semanticidlist = Issue.SemanticIdList.List;
			if (semanticidlist != null)
			{
				Row row = null;
				int rowidx;
				foreach (clsSemanticId item in semanticidlist)
				{
					if ((item.SemanticId == enumSemanticId.Undefined) && (!item.NotAppliccable))
					{
						row = gridSemantic.Rows.Add();
						rowidx = row.Index;
						if (m_ShowSemanticId)
						{
							row[CCOL_SEMANTICID] = item.Name + " (" + (item.IdValuesFlag ? "IdValues\\" : "") + item.SemanticName + ")";
						}
						else
						{
							row[CCOL_SEMANTICID] = item.Name;
						}
						row[CCOL_SCANINFO] = item.DisplayValue;
						// RefreshSemanticList reads this back to find the candidate's matching
						// item.
						row.UserData = item;

						// The enum value is used directly as the image index, so its order must
						// follow the image list: info, no match, match, not applicable, not
						// available.
						gridSemantic.SetCellImage(rowidx, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)item.Compare()]);
					}
				}

				foreach (clsSemanticId item in semanticidlist)
				{
					if ((item.SemanticId != enumSemanticId.Undefined) && (!item.NotAppliccable))
					{
						row = gridSemantic.Rows.Add();
						rowidx = row.Index;
						if (m_ShowSemanticId)
						{
							row[CCOL_SEMANTICID] = item.Name + " (" + item.SemanticName + ")";
						}
						else
						{
							row[CCOL_SEMANTICID] = item.Name;
						}
						row[CCOL_SCANINFO] = item.DisplayValue;
						row.UserData = item;

						gridSemantic.SetCellImage(rowidx, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)item.Compare()]);
					}
				}
			}

			RefreshDeviceList(null);

			if (gridData.Rows.Count > 1)
			{
				// Row 0 is the header, so row 1 holds the highest match value after the descending
				// sort.
				gridData.Sort(SortFlags.Descending, gridData.Cols.IndexOf(CCOL_MATCH));
				gridData.Row = 1;
			}

			RefreshSemanticList();
		}

		/// <summary>
		/// Interne Freigabefunktion.
		/// </summary>
		/// <param name="disposing">bool</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			m_CatalogueAddin = null;
			base.Dispose(disposing);
		}			
		
		#endregion

		protected override void OnUpdateLanguage()
		{
			// Keys combine the grid name and column index; for example, column 2 of gridSemantic
			// uses "gridSemantic2".
			for (int col = 0; col < gridData.Cols.Count; col++)
			{
				gridData.Cols[col].Caption = Language.GetString("gridData" + col.ToString(), gridData.Cols[col].Caption);
			}

			for (int col = 0; col < gridSemantic.Cols.Count; col++)
			{
				gridSemantic.Cols[col].Caption = Language.GetString("gridSemantic" + col.ToString(), gridSemantic.Cols[col].Caption);
			}
		}

		private void RefreshSemanticList()
		{
				
			// Row 0 is the header, so nothing is refreshed unless a data row is selected.
			int currentrow = gridData.Row;
			if (currentrow > 0)
			{
				clsCatalogueMatch cmatch = gridData.Rows[currentrow].UserData as clsCatalogueMatch;
				if (cmatch != null)
				{
					clsSemanticIdList semanticidlist = cmatch.SemanticIdList;
					lblMatchCalculation.Text = cmatch.MatchCalcStr;

					if (semanticidlist != null)
					{
						clsSemanticId deviceitem = null;
						clsSemanticId scanitem = null;
						Row row = null;
						// Covers data rows 1 to Count-1. With a header and 3 rows, Count is 4, idx
						// runs 0..2 and rows 1..3 are updated.
						for (int idx = 0; idx < gridSemantic.Rows.Count - 1; idx++)
						{
							scanitem = gridSemantic.Rows[idx + 1].UserData as clsSemanticId;
							deviceitem = semanticidlist.GetItem(scanitem);

							// User-added candidates show the info icon on every row instead of a
							// comparison result.
							if (cmatch.SupportLevel == enumSupportLevel.UserAdded)
							{
								gridSemantic.SetCellImage(idx + 1, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)enumICONTYPE.INFO]);
							}
							else
							{
								if (deviceitem != null)
								{
									gridSemantic.SetCellImage(idx + 1, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)scanitem.Compare(deviceitem)]);
								}
								else
								{
									// With no counterpart in the candidate, the scanned item's own
									// Compare result is shown, as in the constructor.
									gridSemantic.SetCellImage(idx + 1, gridSemantic.Cols[CCOL_SEMANTICID].Index, imgLstSemantic.Images[(int)scanitem.Compare()]);
								}
							}

							row = gridSemantic.Rows[idx + 1];
							if (deviceitem != null)
							{
								row[CCOL_DEVICEINFO] = deviceitem.DisplayValue;
							}
							else
							{
								// Cleared so a value from the previously selected candidate does
								// not remain.
								row[CCOL_DEVICEINFO] = "";
							}
						}

					}
				}
			}
		}

		private void RefreshDeviceList(clsCatalogueMatch selmatch)
		{
			// Stays -1 when selmatch is null or not found, so no row is explicitly selected.
			int rowidx = -1;

			// Liste löschen, außer der ersten ! (Dummy)
			if (gridData.Rows.Count > 1)
			{
				// The header row is kept; every data row is rebuilt from Issue.CatalogueList.
				gridData.Rows.RemoveRange(1, gridData.Rows.Count - 1);
			}

			Row row;
			foreach (clsCatalogueMatch item in Issue.CatalogueList)
			{
				row = gridData.Rows.Add();
				row[CCOL_DEVICEDTM] = item.CatalogueNode.Name;
				row[CCOL_MATCH] = item.MatchValue;
				row[CCOL_SUPPORT] = item.SupportLevelString;
				row.UserData = item;
				// Reference comparison finds the candidate to reselect after the rebuild.
				if (selmatch == item)
				{
					rowidx = row.Index;
				}
			}

			if (rowidx > 0)
			{
				gridData.Row = rowidx;
			}
		}

		private void btCancel_Click(object sender, EventArgs e)
		{
			IssueUIClosed();
		}

		private void btApply_Click(object sender, EventArgs e)
		{
			if (gridData.Row > 0)
			{
				clsCatalogueMatch cmatch = gridData.Rows[gridData.Row].UserData as clsCatalogueMatch;
				if (cmatch != null)
				{
					// Nothing happens unless a data row with a candidate is selected; only then is
					// the panel closed.
					Issue.Node.SetNewDevice(cmatch.CatalogueNode, Issue.SemanticIdList);
					if (chkSave.Checked)
					{
						// Devicezuordnung auch für andere Geräte gleicher Art speichern
						((clsPWAddin)ScanEngine.Addin).DeviceAssignmentList.AddDeviceAssignment(cmatch, Issue.SemanticIdList);
					}
					IssueUIClosed();
				}
			}
		}

		private void PWBO_SetSelectedProjectNodeCallback(IAsyncResult ar)
		{
			// The completion may arrive on another thread; the method re-posts itself to the UI
			// thread, so the rest always runs there.
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new DelegateEndFuncton(PWBO_SetSelectedProjectNodeCallback), new object[] { ar });
			}
			else
			{
				bool result = false;
				try
				{
					// Any exception is swallowed and treated as failure, which ends the method.
					result = Addin.UIKernel.QuaneVelKernel.EndSetSelectedProjectNode(ar);
				}
				catch
				{}
				if (result)
				{
					IQuaneVelCatalogueNode node = null;
					// After the modal window closes, the kernel's selected catalogue node is the
					// user's choice; null means nothing was chosen.
					AsyncActionHelper.ShowModalWindow(Addin.UIKernel, m_CatalogueAddin,
																	QuaneVelEnumUserinterfaceType.None,
											"####ADDDEVICETOPOLOGYSCAN####");
					node = Addin.UIKernel.QuaneVelKernel.SelectedCatalogueNode;
					if (node != null)
					{
						clsCatalogueMatch cmatch = null;
						// An existing candidate for the same node is reused, so no duplicate is
						// added.
						foreach (clsCatalogueMatch item in Issue.CatalogueList)
						{
							if (item.CatalogueNode == node)
							{
								cmatch = item;
								break;
							}
						}
						if (cmatch == null)
						{
							IQuaneVelCatalogueNodeInfo dtminfo = null;
							string info = null;
							ReadOnlyCollection<DeviceIdentInfo> devidentinfolist = null;
							DeviceIdentInfo ident = null;
							XmlElement devident = null;
							string transdetails = "";
							// Identification is only requested when this path is non-empty;
							// otherwise the candidate is created without identification data.
							string fdttransformationfile = clsActionScanBase.GetFDT121XslTransformationFile(Issue.Protocol.Id, Addin.UIKernel.SystemInformation);
							if (fdttransformationfile != "")
							{
								dtminfo = node as IQuaneVelCatalogueNodeInfo;
								if (dtminfo != null)
								{
									string asyncronousaction = clsGuid.GetGuid(false);
									IAsyncResult asyncresult;

									// End is called directly after Begin on the same thread.
									asyncresult = dtminfo.BeginGetIdentificationInformation(asyncronousaction, Issue.Protocol.Id, null, null);
									object value = null;
									if (asyncresult != null)
									{
										try
										{
											value = dtminfo.EndGetIdentificationInformation(asyncresult);
										}
										catch (Exception exc)
										{
											PWDebug.ShowData(1, "GetIdentificationInformation Exception: " + exc.Message);
										}
									}
									if (value != null)
									{
										// A string result is XML to transform; a DeviceIdentInfo
										// collection contributes only its first entry.
										if (value is string)
										{
											info = value as string;
											if (info != "")
											{
												info = clsActionScanBase.TransformXml(fdttransformationfile, info, ref transdetails);
											}
											else
											{
												// FDT1.2 Info meldet nicht, dann FDT1.2 Daten erzeugen und transformieren
												fdttransformationfile = clsActionScanBase.GetFDT12XslTransformationFile(Issue.Protocol.Id, Addin.UIKernel.SystemInformation);
												// An empty string falls back to a minimal document
												// built from the node's DeviceTypeId, transformed
												// with the second file.
												if (fdttransformationfile != "")
												{
													info = @"<?xml version=""1.0"" encoding=""ISO-8859-1""?>
<FDT xmlns=""x-schema:DTMInformationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"" xmlns:fdtappid=""x-schema:FDTApplicationIdSchema.xml"">
<DtmInfo>
<FDTVersion major=""1"" minor=""2""/>
<fdt:VersionInformation name="""" vendor="""" version="""" date="""" descriptor=""""/>
<DtmDeviceTypes>
" + node.DeviceTypeId + @"</DtmDeviceTypes>
</DtmInfo>
</FDT>
";
													info = clsActionScanBase.TransformXml(fdttransformationfile, info, ref transdetails);
												}

											}
										}
										else if (value is ReadOnlyCollection<DeviceIdentInfo>)
										{
											devidentinfolist = value as ReadOnlyCollection<DeviceIdentInfo>;
											if (devidentinfolist.Count > 0)
											{
												ident = devidentinfolist[0];
											}
										}
									}
								}
							}
							// devident is set only from a non-empty transformed document; the
							// candidate is created even when devident and ident are null.
							if (!String.IsNullOrEmpty(info))
							{
								clsXml idxml = new clsXml();
								idxml = new clsXml("DevId", "x-schema:DTMDeviceTypeIdentSchema.xml");
								idxml.XmlStream = info;
								devident = idxml.GetFirstElement("DevId:FDT/DevId:DeviceIdentifications/DevId:DeviceIdentification");
							}
							// UserAdded makes RefreshSemanticList show the info icon on every row
							// for this candidate.
							cmatch = new clsCatalogueMatch(node, Issue.Protocol, devident, ident, enumSupportLevel.UserAdded);
							Issue.CatalogueList.Add(cmatch);

						}
						// Reselects the new or reused candidate, then updates the lower grid for
						// it.
						RefreshDeviceList(cmatch);
						RefreshSemanticList();
					}
				}
			}
		}

		private void btMore_Click(object sender, EventArgs e)
		{
			if (m_CatalogueAddin != null)
			{
				IQuaneVelProjectNode node = null;

				// Walks up from the parent to the nearest ancestor with a project node; if there
				// is none, nothing happens.
				for (clsTopologyNode cnode = Issue.Node.Parent; cnode != null; cnode = cnode.Parent)
				{
					node = cnode.ProjectNode;
					if (node != null)
					{
						break;
					}
				}
				if (node != null)
				{
					string asyncronousaction = PWUtil5.clsGuid.GetGuid(false);

					// Continues in PWBO_SetSelectedProjectNodeCallback once the kernel finishes
					// the selection.
					Addin.UIKernel.QuaneVelKernel.BeginSetSelectedProjectNode(asyncronousaction, node, PWBO_SetSelectedProjectNodeCallback, new ActionParameterResult1<IQuaneVelProjectNode>(null, asyncronousaction, node));
				}
			}
		}

		private void gridData_RowColChange(object sender, EventArgs e)
		{
			try
			{
				// Exceptions are reported here instead of escaping the event handler.
				if (gridData.Row > 0)
				{
					RefreshSemanticList();
				}
			}
			catch (Exception exc)
			{
				PWDebug.ShowException(exc);
			}
		}

		protected clsIssueDeviceMatch Issue
		{
			get
			{
				// Null when the base issue is not a clsIssueDeviceMatch.
				return base.Issue as clsIssueDeviceMatch;
			}
		}

	}
}

/*
 * Runs a bus topology scan on one channel of a project node and shows each device found as a tree,
 * with a name and value list for the selected entry. StartScan connects the node if the user
 * agrees, gets the node's DTM object and chooses a path by its interface. One path uses FDT 1.2.x
 * scan requests, whose answers arrive through the IDtmEvents and IDtmScanEvents callbacks. The
 * other uses FDT2 BeginScanRequest calls, whose answers arrive through an AsyncCallback. Callbacks
 * match answers to the pending requests under m_LockObject and wait until every request has
 * answered. They then hand the whole set to an Interpret method on the UI thread, which calls
 * StopScan and fills treeScan.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Jigfdt.Fdt100;

namespace PWDO_FDT.Controls
{
	/// <summary>
	/// Summary description for ctrlScanList.
	/// </summary>
	public class ctrlScanList : PWUtil5.ctrlPWBase, IDtmEvents, IDtmScanEvents
	{
		#region UserInterface

		/// <summary>
		/// Cache of XSL file paths keyed by protocol id. It is static, so all instances share it.
		/// An empty result is stored too, so a protocol with no transformation found is not looked
		/// up again.
		/// </summary>
		private static Dictionary<string, string> m_FDT121XSLTransformList = new Dictionary<string, string>();

		/// <summary>
		/// Designer container. Dispose disposes it together with the tooltip created in it.
		/// </summary>
		private System.ComponentModel.IContainer components;
		public System.Windows.Forms.ToolTip ToolTip1;
		public System.Windows.Forms.Label lblModuleDesc;
		public System.Windows.Forms.Label lblHelp;
		public System.Windows.Forms.Panel picHelp;
		public System.Windows.Forms.PictureBox picNoHtml;
		public System.Windows.Forms.Label lblModule;
		internal System.Windows.Forms.TabControl tabData;
		internal System.Windows.Forms.TabPage tabDataPage1;
		internal System.Windows.Forms.TabPage tabDataPage2;
		public System.Windows.Forms.Label Label1;
		internal System.Windows.Forms.Button btCancel;
		public System.Windows.Forms.Label lblScan;
		internal System.Windows.Forms.Panel panelLeft;
		public System.Windows.Forms.TreeView treeScan;
		internal System.Windows.Forms.Splitter Splitter1;
		internal System.Windows.Forms.Panel pnlRight;
		public PWUtil5.ctrlListView lsvScan;
		internal System.Windows.Forms.ColumnHeader ColumnHeader1;
		internal System.Windows.Forms.ColumnHeader ColumnHeader2;
		private System.Windows.Forms.Panel panelBottom;
		public System.Windows.Forms.Button btRefresh;
		private System.Windows.Forms.Panel panel1;
		public System.Windows.Forms.ComboBox cmbChannel;
		public System.Windows.Forms.Label lblChannel;

		#endregion UserInterface

		/// <summary>
		/// Reads the XSL Transformation file from the registry or searches the xsl-files
		/// in the configured directory
		/// </summary>
		/// <param name="protid"></param>
		/// <param name="quanevel"></param>
		/// <returns>returns xsl-file</returns>
		private static string GetFDT121XslTransformationFile(string protid, PWID.Interfaces.IQuaneVelSystemInformation quanevel)
		{
			// Stays empty when neither the registry nor the directory search gives a file;
			// TransformXml then returns an empty string.
			string xslfile = "";

			// A protocol id is looked up in the registry and on disk only once; after that the
			// cached path is returned.
			if (!m_FDT121XSLTransformList.ContainsKey(protid))
			{
				// The value name is the protocol id passed through RemoveBraces, read under the
				// TopologyScan key below the machine registry path; the default "" marks a missing
				// value.
				xslfile = PWUtil5.clsRegistry.GetRegValue(
					Microsoft.Win32.Registry.LocalMachine,
					quanevel.LocalMachineRegistryPath + "TopologyScan",
					"FDT1.2.1IdentTransformations",
					PWUtil5.clsStringUtil.RemoveBraces(protid),
					"").ToString();

				// An empty registry value falls back to the schema directory named after the
				// upper-cased protocol id.
				if (xslfile == "")
				{
					string xslpath = quanevel.XMLSchemaPath + PWUtil5.clsStringUtil.RemoveBraces(protid).ToUpper();
					if (System.IO.Directory.Exists(xslpath))
					{
						// Only files with the .xsl extension count; with several, the first one
						// returned is used and the rest are ignored.
						string[] xslfiles = System.IO.Directory.GetFiles(xslpath, "*.xsl");
						if (xslfiles.Length > 0)
						{
							xslfile = xslfiles[0];
						}
						else
						{
							PWUtil5.PWDebug.ShowData(PWUtil5.enumMessageLevel.Error, "No XSL Transformation found in directory (" + xslpath + ")");
						}
					}
					else
					{
						PWUtil5.PWDebug.ShowData(PWUtil5.enumMessageLevel.Error, "XSL Transformation Directory not found (" + xslpath + ")");
					}
				}
				else
				{
					// The registry value may hold the $(QuaneVelPath) placeholder, which is
					// expanded to the installation path here. A value found by the directory
					// search is already an absolute path and needs no expansion.
					xslfile = xslfile.Replace("$(QuaneVelPath)", quanevel.Path);
				}

				// Stored even when xslfile is empty, so the failure is cached along with
				// successes.
				m_FDT121XSLTransformList.Add(protid, xslfile);
			}
			else
			{
				xslfile = m_FDT121XSLTransformList[protid];
			}

			return xslfile;
		}

		/// <summary>
		/// Transforms the response of a Topology Scan in FDT1.2.1 standard (x:FDT-Format) in
		/// a QuaneVel Standard XML (FDT:-Format)
		/// </summary>
		/// <param name="xslfile"></param>
		/// <param name="srcxml"></param>
		/// <param name="errortext"></param>
		/// <returns>FDT:-Format</returns>
		public static string TransformXml(string xslfile, string srcxml, ref string errortext)
		{
			// Returned unchanged when xslfile is empty or any step throws, so callers get "" for
			// "no transformation".
			string trgxml = "";

			// Reset first so a caller reusing its variable never sees an error from an earlier
			// call.
			errortext = "";
			if (xslfile != "")
			{
				try
				{
					// Create XSL Transform Object
					System.Xml.Xsl.XslCompiledTransform xslt = new System.Xml.Xsl.XslCompiledTransform();

					//Load Response-XML (String to XmlDocument)
					System.IO.TextReader trd = new System.IO.StringReader(srcxml);
					System.Xml.XmlReaderSettings readerSettings = new System.Xml.XmlReaderSettings();
					// DTDs are ignored and no resolver is set, so the reader does not load
					// external documents referenced by the response text.
					readerSettings.DtdProcessing = System.Xml.DtdProcessing.Ignore;
					readerSettings.XmlResolver = null;
					System.Xml.XPath.XPathDocument respDoc = new System.Xml.XPath.XPathDocument(System.Xml.XmlReader.Create(trd, readerSettings));

					//Create Target XML (after transformation)
					System.Text.StringBuilder sb = new System.Text.StringBuilder();
					System.IO.TextWriter writer = new System.IO.StringWriter(sb);

					// The stylesheet is loaded from disk on every call; a missing or invalid file
					// throws into the catch below and sets errortext.
					xslt.Load(xslfile);
					// No argument list is passed, so the stylesheet runs with its own parameter
					// defaults.
					xslt.Transform(respDoc, null, writer);

					trgxml = sb.ToString();

					PWUtil5.PWDebug.ShowData(PWUtil5.enumMessageLevel.Details, " Transformed Response <" + trgxml + ">");
				}
				catch (Exception ex)
				{
					// The exception is only recorded in errortext and the trace; the caller
					// decides what to do with the empty result.
					errortext = ex.Message;

					PWUtil5.PWDebug.ShowData(PWUtil5.enumMessageLevel.Details, " Transform exception <" + ex.Message + ">");
				}
			}

			return trgxml;
		}

		/// <summary>
		/// Request template for one protocol; the %s bus category is filled with the protocol id
		/// without braces in StartFDT12Scan.
		/// </summary>
		private string CSCANREQUEST =
			"<?xml version=\"1.0\"?>\n" +
			"<FDT xmlns=\"x-schema:FDTTopologyScanRequestSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">\n" +
			"<ScanMode scanMode=\"allAddresses\" fdt:busCategory=\"%s\"/>\n" +
			"</FDT>";

		/// <summary>
		/// The project node being scanned; its Children are the channels listed in cmbChannel,
		/// indexed the same way.
		/// </summary>
		private PWID.Interfaces.IQuaneVelProjectNode m_Source;
		private PWUtil5.clsControlLanguageHelper m_Language;
		private PWUtil5.clsLanguage m_MainLanguage;
		private PWID.Interfaces.IQuaneVelUIKernel m_PWPO;
		private PWUtil5.clsXml m_Xml;
		/// <summary>
		/// True while OnInitialized fills cmbChannel, so the selection change made there does not
		/// start a scan.
		/// </summary>
		private bool m_ChangeBlocked;

		/// <summary>
		/// Channel of the running FDT2 scan, read by StopScan to cancel requests; null when no FDT2
		/// scan is pending.
		/// </summary>
		private Fdt.Communication.ICommunicationChannel m_Fdt2Channel;

		/// <summary>
		/// Pending FDT2 requests per protocol. A completed entry is set to null, not removed, so
		/// its count stays equal to the number of requests started.
		/// </summary>
		private Dictionary<PWID.Classes.QuaneVelProtocol, IAsyncResult> m_Fdt2ResultList;
		/// <summary>
		/// Results gathered per protocol; when its count reaches m_Fdt2ResultList's count, every
		/// request has answered.
		/// </summary>
		private Dictionary<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>> m_Fdt2ScanList;

		/// <summary>
		/// Pending FDT 1.2.1 requests as protocol to invoke id; like the FDT2 list, answered
		/// entries are set to null.
		/// </summary>
		private Dictionary<PWID.Classes.QuaneVelProtocol, System.String> m_Fdt121ResultList;
		/// <summary>
		/// Transformed responses per protocol, compared by count with m_Fdt121ResultList to detect
		/// completion.
		/// </summary>
		private Dictionary<PWID.Classes.QuaneVelProtocol, System.String> m_Fdt121ScanList;

		private Dictionary<string, IAsyncResult> m_FDT2ScanResultList = new Dictionary<string, IAsyncResult>();
		/// <summary>
		/// Guards the four per-scan dictionaries and m_Fdt2Channel between the UI thread and the
		/// scan callbacks.
		/// </summary>
		private object m_LockObject = new Object();

		/// <summary>
		/// Invoke id of a sub-topology scan; IDtmEvents.OnScanResponse handles only a response
		/// carrying this id.
		/// </summary>
		private string m_InvokeId = "";
		/// <summary>
		/// Localized word used as the prefix of each channel entry in cmbChannel.
		/// </summary>
		private string m_ChannelStr = "";

		public ctrlScanList()
		{
			//This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Reused by InterpretFdt12ScanResponse and ShowElement, which read the same loaded
			// document.
			m_Xml = new PWUtil5.clsXml();

			// Wired here, after InitializeComponent has created the controls; btCancel is wired
			// inside InitializeComponent.
			btRefresh.Click += btRefresh_Click;
			cmbChannel.SelectedIndexChanged += cmbChannel_SelectedIndexChanged;
		}

		private void SetLanguage()
		{
			// The full type name is the lookup key for the caption text, with the German text as
			// default.
			string myuielemnts = GetType().ToString();
			m_ChannelStr = m_Language.GetString("Channel", "Kanal");

			// Re-applies translated texts to the child controls through the helper built in
			// OnInitialized.
			m_Language.Update();

			// set caption of control
			Wnd.BeginSetCaption(PWUtil5.clsGuid.GetGuid(), m_MainLanguage.GetString(myuielemnts, myuielemnts, "Busteilnehmerliste"), null, null);
		}

		/// <summary>
		/// Scan is started differently from FDT12 and FDT2
		/// FDT12: --> IFdtChannelScan.ScanRequest()
		/// FDT2:  --> ScanRequest.BeginRequest() with asynchronous CallBacks
		/// </summary>
		private void StartScan()
		{
			// If the node is not online, the user is asked whether to connect. The connect call is
			// awaited on the UI thread, which goes on processing messages (the connect's progress
			// window) until the connection attempt ends.
			if (m_Source.OnlineState != PWID.Enumerations.QuaneVelEnumNodeOnlineState.OnlineWithQuickScan && m_Source.OnlineState != PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online &&
				m_Source.OnlineState != PWID.Enumerations.QuaneVelEnumNodeOnlineState.OnlineWithFullScan)
			{
				// Without a Yes answer no connection is attempted, and the state check below skips
				// the scan.
				if (modMessage.ShowMessage(m_MainLanguage, m_PWPO, enumMessage.NoConnection, PWID.Enumerations.QuaneVelEnumMessageTypes.Question | PWID.Enumerations.QuaneVelEnumMessageTypes.YesNo, m_Source.Caption) == PWID.Enumerations.QuaneVelEnumMessageReturn.Yes)
				{
					// The connect is started asynchronously, then waited for and ended right away,
					// so the node state is settled before the check below.
					IAsyncResult ar = m_PWPO.QuaneVelKernel.Project.BeginConnectNode(PWUtil5.clsGuid.GetGuid(), m_Source.Id, false, true, null, null);
					if (ar != null)
					{
						PWUtil5.AsyncActionHelper.Wait(ar);
						m_PWPO.QuaneVelKernel.Project.EndConnectNode(ar);
					}
				}
			}

			// Checked again because the user may have declined or the connection attempt may have
			// failed.
			if (m_Source.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.OnlineWithQuickScan || m_Source.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online ||
				m_Source.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.OnlineWithFullScan)
			{
				bool success = false;
				object dtm = null;
				IAsyncResult result = null;

				// Switches to scanning mode: the panel shows the scan label and cancel button
				// instead of the help text.
				picHelp.Visible = true;
				lblHelp.Visible = false;
				btCancel.Visible = true;
				lblScan.Visible = true;

				// Refresh and channel selection stay disabled until StopScan re-enables them, so a
				// second scan cannot start over a running one.
				btRefresh.Enabled = false;
				cmbChannel.Enabled = false;
				lsvScan.Items.Clear();
				treeScan.Nodes.Clear();

				// The DTM object is borrowed from the node and returned below once the scan has
				// been started; the scan callbacks do not use this pointer.
				result = m_Source.BeginGetObjectPointer(PWUtil5.clsGuid.GetGuid(), null, null);
				if (result != null)
				{
					dtm = m_Source.EndGetObjectPointer(result);
				}
				if (dtm != null)
				{
					// The interface decides the path: the 1.2.x interfaces use string requests
					// with events, while the FDT2 interface uses asynchronous calls. Any other
					// object leaves success false.
					if (dtm is IDtm || dtm is IDtm2)
					{
						success = StartFDT12Scan(dtm);
					}
					else if (dtm is Fdt.Dtm.IDtm)
					{
						success = StartFDT2Scan(dtm);
					}

					// Released whether or not a scan started.
					result = m_Source.BeginReleaseObjectPointer(PWUtil5.clsGuid.GetGuid(), null, null);
					if (result != null)
					{
						m_Source.EndReleaseObjectPointer(result);
					}
				}

				// Covers a missing object pointer, an unknown interface and a rejected request;
				// StopScan undoes the UI changes made above.
				if (!success)
				{
					modMessage.ShowMessage(m_MainLanguage, m_PWPO, enumMessage.ScanRequestRejected,
						PWID.Enumerations.QuaneVelEnumMessageTypes.Ok |
						PWID.Enumerations.QuaneVelEnumMessageTypes.Information, "");

					StopScan();
				}
			}
		}

		/// <summary>
		/// Starts an FDT 1.2.x scan on the channel selected in cmbChannel and returns true if at
		/// least one request was accepted.
		/// </summary>
		private bool StartFDT12Scan(object obj)
		{
			bool success = false;

			if (obj is IDtmChannel)
			{
				// The control registers itself as callback observer so the DTM's scan events reach
				// it; a failed start removes it again below.
				IAsyncResult result = m_Source.BeginAddObjectCallbackObserver(PWUtil5.clsGuid.GetGuid(), this, null, null);
				if (result != null && m_Source.EndAddObjectCallbackObserver(result))
				{
					IDtmChannel idc = obj as IDtmChannel;
					IFdtChannelCollection channels = Classes.modFdtCall.GetChannels(m_Source, idc);

					if (channels != null)
					{
						//get first selected channel:
						int channelnumidx = PWUtil5.clsComboBox.GetComboItemData(cmbChannel);

						if (channelnumidx >= 0)
						{
							string channelname = m_Source.Children[channelnumidx].Caption;
							IFdtChannel myChannel = null;
							// FDT channel collections are indexed from 1. The channel is matched
							// on its channel path without the first segment, compared against
							// the caption of the selected child node.
							for (int index = 1; index <= channels.Count; index++)
							{
								myChannel = Classes.modFdtCall.get_Item(m_Source, channels, index);
								string channelstring = myChannel.GetChannelPath();
								if (PWUtil5.clsStringUtil.NextString(ref channelstring, "/", true) != null && channelstring == channelname)
								{
									// found object according to channelnumidx
									break;
								}
								// Reset on each mismatch, so myChannel is null after the loop when
								// no channel path matched.
								myChannel = null;
							}

							if (myChannel != null)
							{
								// A channel with the scan interface gets one request per supported
								// protocol; a sub-topology channel gets one request without
								// protocol.
								if (myChannel is IFdtChannelScan)
								{
									IFdtChannelScan ics = myChannel as IFdtChannelScan;

									// Fresh dictionaries per scan; callbacks of an earlier scan
									// find neither their invoke ids nor their lists.
									m_Fdt121ResultList = new Dictionary<PWID.Classes.QuaneVelProtocol, string>();
									m_Fdt121ScanList = new Dictionary<PWID.Classes.QuaneVelProtocol, string>();

									// Held while requests go out, so a response arriving on
									// another thread waits in OnScanResponse until every invoke id
									// is registered.
									lock (m_LockObject)
									{
										// Handle FDT1.21 topology scan
										foreach (PWID.Classes.QuaneVelProtocol prot in m_Source.Children[channelnumidx].CatalogueObject.SupportedProtocols)
										{
											string request = PWUtil5.clsStringUtil.FillString(CSCANREQUEST, PWUtil5.clsStringUtil.RemoveBraces(prot.Id));
											// A new id per protocol lets OnScanResponse tell which
											// protocol a response belongs to.
											string invokeid = PWUtil5.clsGuid.GetGuid(true);
											// Registered before the request is sent so an
											// immediate response already finds it.
											m_Fdt121ResultList.Add(prot, invokeid);

											if (!Classes.modFdtCall.ScanRequest(m_Source, ics, invokeid, request))
											{
												// A rejected request is removed, so completion waits
												// only for requests that were accepted.
												m_Fdt121ResultList.Remove(prot);
											}
										}
										success = m_Fdt121ResultList.Count > 0;
									}
								}
								else
									if (myChannel is IFdtChannelSubTopology)
								{
									// This id is answered through IDtmEvents.OnScanResponse, which
									// shows the raw topology instead of per-protocol results.
									m_InvokeId = PWUtil5.clsGuid.GetGuid(true);
									success = Classes.modFdtCall.ScanRequest(m_Source, myChannel as IFdtChannelSubTopology, m_InvokeId);
								}
							}
						}
					}

					// On failure no event is expected, so the observer registration is undone.
					if (!success)
					{
						result = m_Source.BeginRemoveObjectCallbackObserver(PWUtil5.clsGuid.GetGuid(), this, null, null);
						if (result != null)
						{
							m_Source.EndRemoveObjectCallbackObserver(result);
						}
					}
				}
			}

			return success;
		}

		/// <summary>
		/// Starts one FDT2 scan request per supported protocol on the channel whose key equals the
		/// selected child's caption; returns true if any request started.
		/// </summary>
		private bool StartFDT2Scan(object obj)
		{
			bool success = false;
			Fdt.Dtm.IDtm dtm = obj as Fdt.Dtm.IDtm;

			if (dtm.Channels != null)
			{

				//get first selected one:
				int channelnumidx = PWUtil5.clsComboBox.GetComboItemData(cmbChannel);
				Fdt.Communication.ICommunicationChannel cc = null;

				if (channelnumidx >= 0)
				{
					string channelname = m_Source.Children[channelnumidx].Caption;
					Fdt.Dtm.Channels.IChannels channels = dtm.Channels;
					// Channels are matched by exact key equality with the caption; no match leaves
					// cc null and no scan starts.
					foreach (KeyValuePair<string, Fdt.Communication.ICommunicationChannel> kv in channels.CommunicationChannels)
					{
						if (channelname == kv.Key)
						{
							cc = kv.Value;
							break;
						}
					}
					if (cc != null)
					{
						// Held while requests start so Scanning_ScanRequestCallback, which takes
						// the same lock, cannot run its completion check on a half-filled list.
						lock (m_LockObject)
						{
							m_Fdt2ResultList = new Dictionary<PWID.Classes.QuaneVelProtocol, IAsyncResult>();
							m_Fdt2ScanList = new Dictionary<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>>();

							// Kept so StopScan can cancel the pending requests on this channel.
							m_Fdt2Channel = cc;

							// Handle FDT2.0 topology scan by using one scan per protocol
							foreach (PWID.Classes.QuaneVelProtocol prot in m_Source.Children[channelnumidx].CatalogueObject.SupportedProtocols)
							{
								// Start Asynchrounous scan method
								IAsyncResult result = cc.Scanning.BeginScanRequest(
									new Fdt.Communication.ScanRequest(new Guid(prot.Id), Fdt.Communication.ScanMode.AllAddresses),
									new Fdt.ProgressCallback<Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>>(Scanning_ScanRequestProgressCallback),
									new AsyncCallback(Scanning_ScanRequestCallback), cc);
								if (result != null)
								{
									m_Fdt2ResultList.Add(prot, result);
								}
								else
								{
									// A request that did not start clears the stored channel;
									// StopScan then has no channel to cancel on.
									m_Fdt2Channel = null;
								}
							}

							// Requests that did not start are not in the list, so completion waits
							// only for those that did.
							success = m_Fdt2ResultList.Count > 0;
						}
					}
				}
			}

			return success;
		}

		/// <summary>
		/// Stops the scan asynchrounously by calling asynchronous CancelScan method
		/// </summary>
		private void StopScan()
		{
			// Read under the lock together with the pending results so both belong to the same
			// scan.
			Fdt.Communication.ICommunicationChannel myChannel = null;
			// FDT2: Copy asyncresults to a list because access to m_Fdt2ResultList could collide with BeginScanRequest
			List<IAsyncResult> results = new List<IAsyncResult>();

			lock (m_LockObject)
			{
				myChannel = m_Fdt2Channel;
				if (m_Fdt2ResultList != null)
				{
					// 
					//	m_Fdt2ResultList[prot] = null; is not possible -> interate one by one
					//
					foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, IAsyncResult> kp in m_Fdt2ResultList)
					{
						results.Add(kp.Value);
					}
				}
			}

			// Cancellation runs after the lock is released, working on the copied list; with no
			// FDT2 channel stored nothing is cancelled.
			if (myChannel != null)
			{
				foreach (IAsyncResult result in results)
				{
					myChannel.Scanning.CancelScanRequest(result);
				}
			}

			// Clearing the id makes a later sub-topology response for this scan be ignored.
			m_InvokeId = "";
			// Hiding the panel also hides the scan label and cancel button inside it; the tree
			// keeps whatever the Interpret methods added.
			picHelp.Visible = false;
			btRefresh.Enabled = true;
			cmbChannel.Enabled = true;
		}

		/// <summary>
		/// Gets Response from FDT12-Topology Scan
		/// </summary>
		/// <param name="response">FDT-Format with x-namespace</param>
		private void InterpretFdt12ScanResponse(string response)
		{
			// Runs on the UI thread; the event handler marshals it there with BeginInvoke.
			treeScan.Nodes.Clear();
			lsvScan.Items.Clear();

			//
			// stopscan() re-enables some controls disabled in StartScan():
			// stopscan() -> method operates synchronously:
			//
			StopScan();

			// An empty response leaves the tree empty after the UI has been reset.
			if (response != "")
			{
				System.Xml.XmlElement parent = null;

				// Loading into the shared m_Xml is needed because ShowElement walks the tree with
				// m_Xml's navigation methods.
				m_Xml.XmlStream = response;

				parent = m_Xml.GetFirstElement("x:TopologyScan", null);
				if (parent != null)
				{
					ShowElement(null, parent);
				}

				// Selecting the first node raises AfterSelect, which fills the list view with that
				// node's attributes.
				if (treeScan.Nodes.Count > 0)
				{
					treeScan.SelectedNode = treeScan.Nodes[0];
				}
			}
		}

		/// <summary>
		/// Adds one "name#FS#value" entry to slist for an element that has an ident:value
		/// attribute; elements without it add nothing.
		/// </summary>
		private void SetData(List<string> slist, System.Xml.XmlElement element, bool idvaluesflag)
		{
			string msg = "";

			if (element.HasAttribute("ident:protocolSpecificName"))
			{
				msg = element.Attributes["ident:protocolSpecificName"].Value;
			}

			// "not applicable" is replaced by ident:name when present; otherwise it stays as the
			// shown name.
			if (msg == "not applicable" &&
				element.HasAttribute("ident:name"))
			{
				msg = element.Attributes["ident:name"].Value;
			}

			// For IdValue elements (idvaluesflag true) an empty name stays empty, giving an entry
			// such as "#FS#7".
			if ((string.IsNullOrEmpty(msg) && !idvaluesflag))
			{
				msg = element.LocalName;
			}

			if (element.HasAttribute("ident:value"))
			{
				string val = element.Attributes["ident:value"].Value;
				// Example: protocolSpecificName "not applicable", ident:name "Tag" and ident:value
				// "7" give "Tag#FS#7".
				slist.Add(msg + "#FS#" + val);
			}
		}

		/// <summary>
		/// Get scan results un FDT1.2.1 format display them in QuaneVel
		/// </summary>
		/// <param name="list">FDT-Format with x-namespace</param>
		private void InterpretFdt121ScanResponse(Dictionary<PWID.Classes.QuaneVelProtocol, string> list)
		{
			// Receives the transformed response per protocol once every accepted request has
			// answered.
			treeScan.Nodes.Clear();
			lsvScan.Items.Clear();

			//
			// stopscan() re-enables some controls disabled in StartScan():
			//
			StopScan();

			// Counts protocols with a non-empty response, which decides below whether to group
			// nodes by protocol.
			int loopCount = 0;
			foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, string> kp in list)
			{
				if (!string.IsNullOrEmpty(kp.Value))
				{
					loopCount++;
				}
			}

			if (loopCount > 0)
			{
				foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, string> kp in list)
				{
					if (!string.IsNullOrEmpty(kp.Value))
					{
						TreeNode pnode = null;
						// Grouping only with more than one result: two protocols give two top
						// nodes each holding ScanInfo nodes, one protocol puts its ScanInfo nodes
						// at top level.
						if (loopCount > 1)
						{
							string protname = kp.Key.Name;
							if (string.IsNullOrEmpty(protname))
							{
								// A protocol without a name is shown by its id instead.
								protname = "Protocol <" + kp.Key.Id + ">";
							}
							pnode = treeScan.Nodes.Add(protname);
						}

						// response is a string of XML
						PWUtil5.clsXml xml = new PWUtil5.clsXml("x", "x-schema:DTMScanIdentSchema.xml");
						System.Xml.XmlElement parent = null;
						xml.XmlStream = kp.Value;
						parent = xml.GetFirstElement("x:FDT/x:ScanIdentifications");

						if (parent != null)
						{
							// Numbering restarts for each protocol and advances only for entries
							// that are shown.
							int cnt = 1;

							System.Xml.XmlElement scanidelm = null;

							for (int sidx = 0; sidx < parent.ChildNodes.Count; sidx++)
							{
								scanidelm = parent.ChildNodes[sidx] as System.Xml.XmlElement;

								// interpret scan ident
								if (scanidelm != null &&
									scanidelm.LocalName == "ScanIdentification")
								{
									bool valFlag = true;
									// Entries that are configured but absent, or present but not
									// configured, are skipped; an entry without the attribute is
									// shown.
									if (scanidelm.HasAttribute("configuredState"))
									{// Available configured state are: "availableAndConfigured" / "availableButNotConfigured" / "configuredAndNotPhysicallyAvailable" / "configuredAndPhysicallyAvailableButDefect"
										switch (scanidelm.Attributes["configuredState"].Value)
										{
											case "configuredAndNotPhysicallyAvailable":
												{
													valFlag = false;
												}
												break;
											case "availableButNotConfigured":
												{
													valFlag = false;
												}
												break;
											default:
												{// case "availableAndConfigured"
												 // case "configuredAndPhysicallyAvailableButDefect"
												}
												break;
										}
									}

									if (valFlag)
									{
										TreeNode node = null;
										List<string> slist = new List<string>();

										if (pnode == null)
										{
											// Example: of three identifications where the second
											// is skipped, the nodes are ScanInfo 1 and ScanInfo 2.
											node = treeScan.Nodes.Add("ScanInfo " + (cnt++));
										}
										else
										{
											node = pnode.Nodes.Add("ScanInfo " + (cnt++));
										}

										foreach (System.Xml.XmlNode child in scanidelm.ChildNodes)
										{
											System.Xml.XmlElement ele = child as System.Xml.XmlElement;
											if (ele != null)
											{
												switch (ele.LocalName)
												{
													// IdValue children are read with idvaluesflag true,
													// so an unnamed value is not labelled with its
													// element name.
													case "IdValues":
														{
															System.Xml.XmlElement ele2 = null;
															foreach (System.Xml.XmlNode aChild in ele.ChildNodes)
															{
																ele2 = aChild as System.Xml.XmlElement;
																if (ele2 != null && ele2.LocalName == "IdValue")
																{
																	SetData(slist, ele2, true);
																}
															}
														}
														break;
													// The bus protocol element adds no entry.
													case "IdBusProtocol":
														{
														}
														break;
													default:
														// Any other child element is labelled with its own
														// name when it has no protocolSpecificName.
														SetData(slist, ele, false);
														break;
												}
											}
										}

										// add data
										node.Tag = slist;
									}
								}
							}
						}

						// This runs inside the protocol loop, so after the last protocol the first
						// top node is selected, or its first child when nodes are grouped.
						if (treeScan.Nodes.Count > 0)
						{
							TreeNode tn = treeScan.Nodes[0];
							if (tn.FirstNode != null)
							{
								tn = tn.FirstNode;
							}
							treeScan.ExpandAll();
							treeScan.SelectedNode = tn;
						}
					}
				}
			}
		}

		/// <summary>
		/// Get scan results un FDT2 format display them in QuaneVel
		/// </summary>
		/// <param name="list">scan results per protocol</param>
		private void InterpretFdt2ScanResponse(Dictionary<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>> list)
		{
			// Receives the results of every FDT2 request; a null entry marks a request whose
			// EndScanRequest threw, for example after cancellation.
			treeScan.Nodes.Clear();
			lsvScan.Items.Clear();

			//
			// stopscan() re-enables some controls disabled in StartScan():
			// stopscan() -> method operates synchronously:
			// "InterpretFdt2ScanResponse" is the callback which collects the first, BUT ! all events
			//
			StopScan();

			// Counts protocols with a result list, deciding whether nodes are grouped by protocol
			// as in the FDT 1.2.1 display.
			int loopCount = 0;
			foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>> kp in list)
			{
				if (kp.Value != null)
				{
					loopCount++;
				}
			}

			if (loopCount > 0)
			{
				foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>> kp in list)
				{
					if (kp.Value != null)
					{
						TreeNode pnode = null;
						if (loopCount > 1)
						{
							string protname = kp.Key.Name;
							if (string.IsNullOrEmpty(protname))
							{
								protname = "Protocol <" + kp.Key.Id + ">";
							}
							pnode = treeScan.Nodes.Add(protname);
						}

						int cnt = 1;

						// Each device becomes one ScanInfo node numbered from 1 within its
						// protocol; an empty list adds only the protocol node.
						foreach (Fdt.Dtm.DeviceScanInfo dsi in kp.Value)
						{
							TreeNode node = null;
							List<string> slist = new List<string>();

							if (pnode == null)
							{
								node = treeScan.Nodes.Add("ScanInfo " + (cnt++));
							}
							else
							{
								node = pnode.Nodes.Add("ScanInfo " + (cnt++));
							}

							// Each identification value is added only when present, so the list
							// view shows just the fields the device reported.
							if (dsi.Address != null)
							{
								// The address has no protocol specific name, so it gets the fixed
								// label "Address".
								slist.Add("Address#FS#" + dsi.Address.Address);
							}

							if (dsi.DeviceTypeId != null)
							{
								slist.Add(dsi.DeviceTypeId.ProtocolSpecificName + "#FS#" + dsi.DeviceTypeId.Value);
							}

							if (dsi.ManufacturerId != null)
							{
								slist.Add(dsi.ManufacturerId.ProtocolSpecificName + "#FS#" + dsi.ManufacturerId.Value);
							}

							if (dsi.SerialNumber != null)
							{
								slist.Add(dsi.SerialNumber.ProtocolSpecificName + "#FS#" + dsi.SerialNumber.Value);
							}

							if (dsi.HardwareRevision != null)
							{
								slist.Add(dsi.HardwareRevision.ProtocolSpecificName + "#FS#" + dsi.HardwareRevision.Value);
							}

							if (dsi.SoftwareRevision != null)
							{
								slist.Add(dsi.SoftwareRevision.ProtocolSpecificName + "#FS#" + dsi.SoftwareRevision.Value);
							}

							if (dsi.ProtocolSpecificProperties != null)
							{
								// Protocol and device specific values are added in the order the
								// device returned them.
								foreach (Fdt.Dtm.DeviceScanValue val in dsi.ProtocolSpecificProperties)
								{
									slist.Add(val.ProtocolSpecificName + "#FS#" + val.Value);
								}
							}

							if (dsi.DeviceSpecificProperties != null)
							{
								foreach (Fdt.Dtm.DeviceScanValue val in dsi.DeviceSpecificProperties)
								{
									slist.Add(val.ProtocolSpecificName + "#FS#" + val.Value);
								}
							}

							// add data
							node.Tag = slist;
						}

						// As in the FDT 1.2.1 display, the final pass selects the first node and
						// raises AfterSelect.
						if (treeScan.Nodes.Count > 0)
						{
							TreeNode tn = treeScan.Nodes[0];
							if (tn.FirstNode != null)
							{
								tn = tn.FirstNode;
							}
							treeScan.ExpandAll();
							treeScan.SelectedNode = tn;
						}
					}
				}
			}
		}

		/// <summary>
		/// Shows formated tree of elements
		/// </summary>
		/// <param name="rnode">root node</param>
		/// <param name="relement">root element</param>
		private void ShowElement(TreeNode rnode, System.Xml.XmlElement relement)
		{
			// Walks the children depth first: each element gets a node and its own children go
			// below that node.
			System.Xml.XmlElement child = m_Xml.GetFirstChildElement(relement);
			while (child != null)
			{
				// A Schema element adds no node, and its subtree is not shown either.
				if (child.LocalName != "Schema")
				{
					TreeNode node = DisplayElement(rnode, child);
					ShowElement(node, child);
				}

				// Moving to the next sibling ends the loop when none is left.
				child = m_Xml.GetNextElement(child); ;
			}
		}

		/// <summary>
		/// Adds element to the tree
		/// </summary>
		/// <param name="rnode">root node</param>
		/// <param name="relement">root element</param>
		/// <returns>returns element info</returns>
		private TreeNode DisplayElement(TreeNode rnode, System.Xml.XmlElement relement)
		{
			TreeNode node = null;
			List<string> slist = new List<string>();

			// The label is the upper-cased qualified name; when NextString leaves str empty, the
			// part it returned is used instead. Example: "x:TopologyScan" shows as "TOPOLOGYSCAN".
			string str = relement.Name.ToUpper();
			string str2 = PWUtil5.clsStringUtil.NextString(ref str, ":");
			if (str == "")
			{
				str = str2;
			}

			// A null parent means a top-level node of the tree.
			if (rnode == null)
			{
				node = treeScan.Nodes.Add(str);
			}
			else
			{
				node = rnode.Nodes.Add(str);
			}

			for (int i = 0; i <= relement.Attributes.Count - 1; i++)
			{
				System.Xml.XmlAttribute lAttr = (System.Xml.XmlAttribute)relement.Attributes.Item(i);
				// An attribute whose value equals the element's namespace URI, such as its
				// namespace declaration, is left out.
				if (lAttr.Value != relement.NamespaceURI)
				{
					// Attribute names get the same prefix handling as element names.
					str = lAttr.Name.ToUpper();
					str2 = PWUtil5.clsStringUtil.NextString(ref str, ":");
					if (str == "")
					{
						str = str2;
					}

					slist.Add(str + "#FS#" + lAttr.Value);
				}
			}

			// add data
			node.Tag = slist;

			return node;
		}

		/// <summary>
		/// Initialization after creation of the control and setting the properties. You may want to load the content here.
		/// </summary>
		/// <returns>Returns true if the control is initialized successfully</returns>
		protected override bool OnInitialized()
		{
			bool result = false;

			try
			{
				PWUtil5.PWDebug.TraceIn();

				// Setup runs only when the base class initialized; result stays false otherwise.
				if (base.OnInitialized())
				{
					Classes.clsPWDO pwdo = null;

					// Source must be a project node and, for the cast below, a clsProjectNode,
					// which supplies the language and UI kernel.
					m_Source = Source as PWID.Interfaces.IQuaneVelProjectNode;
					pwdo = (m_Source as Classes.clsProjectNode).PWDO;

					m_MainLanguage = pwdo.PWMainLanguage;
					m_PWPO = pwdo.PWPOUiKernel;
					m_Language = new PWUtil5.clsControlLanguageHelper(m_MainLanguage, this);

					SetLanguage();

					// Only the first tab is used; the second page is removed from the tab control.
					tabData.TabPages.Remove(this.tabDataPage2);

					// Blocks cmbChannel_SelectedIndexChanged while items are added and selected;
					// the first scan is started by OnLoad.
					m_ChangeBlocked = true;
					PWID.Interfaces.IQuaneVelProjectNode dev = Source as PWID.Interfaces.IQuaneVelProjectNode;
					if (dev != null)
					{
						int cnt = 0;
						foreach (PWID.Interfaces.IQuaneVelProjectNode child in dev.Children)
						{
							// Example: children "A" and "B" give the item texts built from the
							// channel word plus " 1 (A)" and " 2 (B)", with data 0 and 1.
							PWUtil5.clsComboBox.AddComboItem(cmbChannel, m_ChannelStr + " " + (cnt + 1) + " (" + child.Caption + ")", cnt);
							cnt++;
						}
						if (cnt > 0)
						{
							// Selects the first channel so a scan has a channel to use.
							PWUtil5.clsComboBox.SetComboItemData(cmbChannel, 0, 0, true);
						}
						else
						{
							// With no children there is no channel to pick; the scan methods then
							// have no item data to look up.
							cmbChannel.Enabled = false;
						}
					}
					else
					{
						cmbChannel.Enabled = false;
					}
					m_ChangeBlocked = false;

					result = true;
				}

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}

			return result;
		}

		/// <summary>
		/// If the user changes the language at runtime, the multilanguage support can
		/// change all the control texts. Use PWUtil5.clsControlLanguageHelper.
		/// </summary>
		protected override void OnLanguage()
		{
			try
			{
				PWUtil5.PWDebug.TraceIn();
				base.OnLanguage();

				// The language object is switched before SetLanguage so the refreshed texts use
				// the new language.
				m_MainLanguage.SetLanguageLcid(Language, false);
				SetLanguage();

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// Automatically called if the control is loaded. Starts the scan.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			try
			{
				PWUtil5.PWDebug.TraceIn();

				// The first scan starts when the control loads, after OnInitialized has filled the
				// channel list.
				StartScan();

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// Windows forms resizes the child controls quite strangely, all controls are resized individually
		/// So this is an example that explains how to manually resize controls with docking, achoring, etc.
		/// This is no good programming style, better to avoid Docking and use only Anchoring style,
		/// even if it is not so pretty, but stable
		/// </summary>
		/// <param name="e"></param>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);

			// OnResize can run before the constructor's InitializeComponent has created the
			// buttons; btRefresh being null marks that case.
			if (btRefresh != null)
			{
				// if not initialized, we do not have anything to resize
				try
				{
					// Right-aligns the button with a gap equal to its top margin: 619 - 80 - 5 =
					// 534.
					btRefresh.Left = panelBottom.Width - btRefresh.Width - btRefresh.Top;			//  right, right aligned
					// Centers the scan panel in the control: (419 - 92) / 2 = 163 down and (619 -
					// 292) / 2 = 163 across.
					picHelp.Top = (Height - picHelp.Height) / 2;
					picHelp.Left = (Width - picHelp.Width) / 2;
				}
				catch (Exception)
				{
				}
			}
		}

		private void btRefresh_Click(object sender, System.EventArgs e)
		{
			try
			{
				PWUtil5.PWDebug.TraceIn();

				// A manual refresh repeats the whole StartScan path, including the connect
				// question when the node is offline.
				StartScan();

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// Cancel scan task: cancel scan routine
		/// </summary>
		private void btCancel_Click(object sender, System.EventArgs e)
		{
			try
			{
				PWUtil5.PWDebug.TraceIn();

				// Cancels pending FDT2 requests and restores the UI; pending FDT 1.2.1 invoke ids
				// stay registered.
				StopScan();

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}

		#region Implementation of IDtmEvents

		/// <summary>
		/// Event is triggered after request for FDT Topology Scan finishes with result; FDT 1.21 only
		/// </summary>
		/// <param name="invokeId">passed to the function call</param>
		/// <param name="response">Response to the invoked function</param>
		void Jigfdt.Fdt100.IDtmEvents.OnScanResponse(string invokeId, string response)
		{
			try
			{
				PWUtil5.PWDebug.TraceIn();
				// Only the sub-topology request started in StartFDT12Scan is handled; per-protocol
				// scan answers come through IDtmScanEvents.
				if (m_InvokeId == invokeId)
				{
					// end callback observer.
					IAsyncResult result = m_Source.BeginRemoveObjectCallbackObserver(PWUtil5.clsGuid.GetGuid(), this, null, null);
					if (result != null)
					{
						m_Source.EndRemoveObjectCallbackObserver(result);
					}

					// The event may arrive on another thread; tree and list view must be changed
					// on the control's own thread.
					if (InvokeRequired)
					{
						BeginInvoke(new Action<string>(InterpretFdt12ScanResponse), new object[] { response });
					}
					else
					{
						InterpretFdt12ScanResponse(response);
					}
				}

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// These events are not used by the scan and are implemented empty to satisfy the
		/// interface.
		/// </summary>
		void Jigfdt.Fdt100.IDtmEvents.OnApplicationClosed(string invokeId) { }
		void Jigfdt.Fdt100.IDtmEvents.OnChannelFunctionChanged(string systemTag, string channelPath) { }
		void Jigfdt.Fdt100.IDtmEvents.OnDownloadFinished(string invokeId, bool success) { }
		void Jigfdt.Fdt100.IDtmEvents.OnErrorMessage(string systemTag, string errorMessage) { }
		void Jigfdt.Fdt100.IDtmEvents.OnFunctionChanged(string systemTag) { }
		void Jigfdt.Fdt100.IDtmEvents.OnInvokedFunctionFinished(string invokeId, bool success) { }
		void Jigfdt.Fdt100.IDtmEvents.OnNavigation(string systemTag) { }
		void Jigfdt.Fdt100.IDtmEvents.OnOnlineStateChanged(string systemTag, bool onlineState) { }
		void Jigfdt.Fdt100.IDtmEvents.OnParameterChanged(string systemTag, string parameter) { }
		void Jigfdt.Fdt100.IDtmEvents.OnPreparedToRelease(string systemTag) { }
		void Jigfdt.Fdt100.IDtmEvents.OnPreparedToReleaseCommunication(string systemTag) { }
		void Jigfdt.Fdt100.IDtmEvents.OnPrint(string systemTag, string functionCall) { }
		void Jigfdt.Fdt100.IDtmEvents.OnProgress(string systemTag, string title, short percent, bool show) { }
		void Jigfdt.Fdt100.IDtmEvents.OnUploadFinished(string invokeId, bool success) { }

		#endregion

		#region Implementation of IDtmScanEvents

		/// <summary>
		/// Event is triggered after request for Scan; FDT 1.21 only
		/// </summary>
		/// <param name="invokeId">passed to the function call (ScanRequest)</param>
		/// <param name="response">Response to the invoked function</param>
		void IDtmScanEvents.OnScanResponse(string invokeId, string response)
		{
			// Set only when the last pending request has answered; then it holds all transformed
			// responses.
			Dictionary<PWID.Classes.QuaneVelProtocol, string> result = null;

			//
			// FDT1.21: Scan produces intermediate respone messages:
			// here provisional messages are ignored, filtered out
			// but resultState if applicable must be checked which ends the scan
			//
			lock (m_LockObject)
			{
				if (m_Fdt121ResultList != null)
				{
					// The invoke id identifies the protocol; an answered entry holds null and no
					// longer matches a repeated id.
					foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, string> kp in m_Fdt121ResultList)
					{
						if (kp.Value == invokeId)
						{
							bool resultHandled = true;

							PWUtil5.clsXml xml = new PWUtil5.clsXml();
							System.Xml.XmlElement child = null;
							System.Xml.XmlElement parent = null;
							xml.XmlStream = response;
							parent = xml.DocumentElement;
							// Only the document element's direct children are checked; the first
							// one with resultState decides, and a response with none counts as
							// final.
							foreach (System.Xml.XmlNode node in parent.ChildNodes)
							{
								child = node as System.Xml.XmlElement;
								if (child != null && child.HasAttribute("resultState"))
								{
									if (child.Attributes["resultState"].Value != "provisional")
									{
										break;//<< the scan has finished
									}
									else
									{
										resultHandled = false;
										// wait for the next OnScanResponse with the same invokeId
										break;//<< wait for next result!
									}
								}
							}

							if (!resultHandled)
							{
								break;//<< wait for next result
							}

							string errortext = "";
							// The response is converted with the protocol's stylesheet; with no
							// stylesheet or a failed transformation the stored value is "" and
							// that protocol is not shown.
							response = TransformXml(GetFDT121XslTransformationFile(kp.Key.Id, m_PWPO.SystemInformation), response, ref errortext);
							// The null written to the entry below keeps a second final answer for
							// this protocol from adding a duplicate key here.
							m_Fdt121ScanList.Add(kp.Key, response);
							// The value is cleared, not removed, so the count still covers every
							// request; each path breaks out right after this write, so the
							// enumerator does not advance after the change.
							m_Fdt121ResultList[kp.Key] = null;
							// Example: with three accepted requests, the first two final answers
							// give counts 3 and 1, then 3 and 2, and only the third completes the
							// scan.
							if (m_Fdt121ResultList.Count != m_Fdt121ScanList.Count)
							{
								break;//<< wait for next result
							}

							result = m_Fdt121ScanList;
							// Clearing the lists makes late or repeated responses find nothing to
							// match.
							m_Fdt121ResultList = null;
							m_Fdt121ScanList = null;
							break;
						}
					}
				}
			}

			// The observer removal and UI work run outside the lock so they do not hold up other
			// callbacks.
			if (result != null)
			{
				IAsyncResult res = m_Source.BeginRemoveObjectCallbackObserver(PWUtil5.clsGuid.GetGuid(), this, null, null);
				if (res != null)
				{
					m_Source.EndRemoveObjectCallbackObserver(res);
				}

				if (InvokeRequired)
				{
					BeginInvoke(new Action<Dictionary<PWID.Classes.QuaneVelProtocol, string>>(InterpretFdt121ScanResponse), new object[] { result });
				}
				else
				{
					InterpretFdt121ScanResponse(result);
				}
			}
		}

		/// <summary>
		/// Event is triggered after request for Scanhardware; FDT 1.21 only
		/// </summary>
		/// <param name="invokeId">passed to the function call (ScanHardware)</param>
		/// <param name="response">Response to the invoked function</param>
		void IDtmScanEvents.OnScanHardwareResponse(string invokeId, string response)
		{
		}

		#endregion Implementation of IDtmScanEvents

		#region Common Fdt2.0 Callback

		/// <summary>
		/// Progress reports of the FDT2 scan are not shown; the method exists because
		/// BeginScanRequest takes a progress callback.
		/// </summary>
		private void Scanning_ScanRequestProgressCallback(Fdt.ProgressInfo progressInfo, object asyncState)
		{
			// stub
		}

		private void Scanning_ScanRequestCallback(System.IAsyncResult result)
		{
			// Set only by the callback that completes the last pending FDT2 request.
			Dictionary<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>> scan = null;

			//
			// FDT2 result can not be in result (EndScanRequest) because otherwise the callback needs an
			// higher order synchronization context: hence it is available here:
			// as an alternative: create a new AsyncState object for one scan request per protocol and pass this through
			// BeginScanRequest() then SynchronizationContext must be preserved (needs interface change)
			//
			lock (m_LockObject)
			{
				if (m_Fdt2ResultList != null)
				{
					foreach (KeyValuePair<PWID.Classes.QuaneVelProtocol, IAsyncResult> kp in m_Fdt2ResultList)
					{
						// The IAsyncResult returned by BeginScanRequest identifies which protocol
						// this callback belongs to.
						if (kp.Value == result)
						{
							// Fdt2.0 has a single result by IAsyncResult
							Fdt.FdtList<Fdt.Dtm.DeviceScanInfo> res = null;

							// The channel passed as async state in StartFDT2Scan, used to end the
							// request it started.
							Fdt.Communication.ICommunicationChannel channel = result.AsyncState as Fdt.Communication.ICommunicationChannel;//<<this is CC

							if (channel != null)
							{
								try
								{
									res = channel.Scanning.EndScanRequest(result);
								}
								catch (Exception)
								{// exception will be thrown if its cancelled, hence ignore
								}
							}

							// A failed or cancelled request is stored as null, so completion still
							// counts it and the display skips it.
							m_Fdt2ScanList.Add(kp.Key, res);
							// Cleared rather than removed to keep the count, and the loop breaks
							// right after, so the enumerator is not advanced after the change.
							m_Fdt2ResultList[kp.Key] = null;
							if (m_Fdt2ResultList.Count != m_Fdt2ScanList.Count)
							{
								break;//<< wait for next result!
							}

							// With every request answered there is nothing left to cancel, so
							// StopScan finds no channel.
							m_Fdt2Channel = null;
							scan = m_Fdt2ScanList;
							m_Fdt2ResultList = null;
							m_Fdt2ScanList = null;
							break;
						}
					}
				}
			}

			if (scan != null)
			{
				// Scan callbacks may run on another thread, so the tree is filled through
				// BeginInvoke.
				if (InvokeRequired)
				{
					BeginInvoke(new Action<Dictionary<PWID.Classes.QuaneVelProtocol, Fdt.FdtList<Fdt.Dtm.DeviceScanInfo>>>(InterpretFdt2ScanResponse), new object[] { scan });
				}
				else
				{
					InterpretFdt2ScanResponse(scan);
				}
			}
		}
		#endregion

		private void treeScan_AfterSelect(object sender, TreeViewEventArgs e)
		{
			try
			{
				PWUtil5.PWDebug.TraceIn();

				// Cleared first so a node without a string list shows an empty list view.
				lsvScan.Items.Clear();

				if (treeScan.SelectedNode != null)
				{
					List<string> slist = treeScan.SelectedNode.Tag as List<string>;
					if (slist != null)
					{
						for (int cnt = 0; cnt < slist.Count; cnt++)
						{
							string str = slist[cnt];
							// Each entry is split at the first "#FS#": the text before it goes in
							// the first column and the rest in the second, so "Address#FS#12"
							// gives "Address" and "12".
							ListViewItem lvi = lsvScan.Items.Add(PWUtil5.clsStringUtil.NextString(ref str, "#FS#"));
							lvi.SubItems.Add(str);
						}
					}
				}

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}

		private void cmbChannel_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			try
			{
				PWUtil5.PWDebug.TraceIn();

				// Only a user change starts a new scan; the selection made during OnInitialized is
				// blocked.
				if (!m_ChangeBlocked)
				{
					StartScan();
				}

				PWUtil5.PWDebug.TraceOut();
			}
			catch (Exception ex)
			{
				PWUtil5.PWDebug.ShowException(ex);
			}
		}


		#region Component Designer generated code
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Disposes the designer container, which owns the tooltip; the child controls are
			// disposed by the base class as part of the control tree.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion  Component Designer generated code
		/// <summary>
		/// Creates and lays out the child controls; only btCancel and treeScan get their handlers
		/// here, and btRefresh and cmbChannel are wired in the constructor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ToolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.picHelp = new System.Windows.Forms.Panel();
			this.btCancel = new System.Windows.Forms.Button();
			this.lblScan = new System.Windows.Forms.Label();
			this.lblHelp = new System.Windows.Forms.Label();
			this.picNoHtml = new System.Windows.Forms.PictureBox();
			this.tabData = new System.Windows.Forms.TabControl();
			this.tabDataPage1 = new System.Windows.Forms.TabPage();
			this.pnlRight = new System.Windows.Forms.Panel();
			this.lsvScan = new PWUtil5.ctrlListView();
			this.ColumnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.ColumnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.Splitter1 = new System.Windows.Forms.Splitter();
			this.panelLeft = new System.Windows.Forms.Panel();
			this.treeScan = new System.Windows.Forms.TreeView();
			this.tabDataPage2 = new System.Windows.Forms.TabPage();
			this.Label1 = new System.Windows.Forms.Label();
			this.panelBottom = new System.Windows.Forms.Panel();
			this.btRefresh = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.cmbChannel = new System.Windows.Forms.ComboBox();
			this.lblChannel = new System.Windows.Forms.Label();
			this.picHelp.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.picNoHtml)).BeginInit();
			this.tabData.SuspendLayout();
			this.tabDataPage1.SuspendLayout();
			this.pnlRight.SuspendLayout();
			this.panelLeft.SuspendLayout();
			this.panelBottom.SuspendLayout();
			this.panel1.SuspendLayout();
			this.SuspendLayout();
			// 
			// picHelp
			// 
			this.picHelp.BackColor = System.Drawing.SystemColors.Info;
			this.picHelp.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.picHelp.Controls.Add(this.btCancel);
			this.picHelp.Controls.Add(this.lblScan);
			this.picHelp.Controls.Add(this.lblHelp);
			this.picHelp.Cursor = System.Windows.Forms.Cursors.Default;
			this.picHelp.ForeColor = System.Drawing.SystemColors.ControlText;
			this.picHelp.Location = new System.Drawing.Point(157, 147);
			this.picHelp.Name = "picHelp";
			this.picHelp.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.picHelp.Size = new System.Drawing.Size(292, 92);
			this.picHelp.TabIndex = 12;
			this.picHelp.Visible = false;
			// 
			// btCancel
			// 
			this.btCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btCancel.Location = new System.Drawing.Point(200, 58);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(80, 22);
			this.btCancel.TabIndex = 14;
			this.btCancel.TabStop = false;
			this.btCancel.Text = "&Abbruch";
			this.btCancel.Visible = false;
			this.btCancel.Click += new System.EventHandler(this.btCancel_Click);
			// 
			// lblScan
			// 
			this.lblScan.BackColor = System.Drawing.Color.Transparent;
			this.lblScan.Cursor = System.Windows.Forms.Cursors.Default;
			this.lblScan.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(192)))));
			this.lblScan.Location = new System.Drawing.Point(18, 18);
			this.lblScan.Name = "lblScan";
			this.lblScan.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.lblScan.Size = new System.Drawing.Size(249, 28);
			this.lblScan.TabIndex = 15;
			this.lblScan.Text = "Scan aktiv. Bitte haben Sie einen Moment Geduld.";
			this.lblScan.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			this.lblScan.UseMnemonic = false;
			this.lblScan.Visible = false;
			// 
			// lblHelp
			// 
			this.lblHelp.BackColor = System.Drawing.Color.Transparent;
			this.lblHelp.Cursor = System.Windows.Forms.Cursors.Default;
			this.lblHelp.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(192)))));
			this.lblHelp.Location = new System.Drawing.Point(20, 20);
			this.lblHelp.Name = "lblHelp";
			this.lblHelp.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.lblHelp.Size = new System.Drawing.Size(249, 28);
			this.lblHelp.TabIndex = 13;
			this.lblHelp.Text = "Um den Scanvorgang zu starten, drücken Sie <Aktualisieren>.";
			this.lblHelp.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			// 
			// picNoHtml
			// 
			this.picNoHtml.BackColor = System.Drawing.SystemColors.Window;
			this.picNoHtml.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.picNoHtml.Cursor = System.Windows.Forms.Cursors.Default;
			this.picNoHtml.ForeColor = System.Drawing.SystemColors.ControlText;
			this.picNoHtml.Location = new System.Drawing.Point(0, 0);
			this.picNoHtml.Name = "picNoHtml";
			this.picNoHtml.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.picNoHtml.Size = new System.Drawing.Size(133, 129);
			this.picNoHtml.TabIndex = 14;
			this.picNoHtml.TabStop = false;
			// 
			// tabData
			// 
			this.tabData.Controls.Add(this.tabDataPage1);
			this.tabData.Controls.Add(this.tabDataPage2);
			this.tabData.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tabData.Location = new System.Drawing.Point(0, 32);
			this.tabData.Name = "tabData";
			this.tabData.SelectedIndex = 0;
			this.tabData.Size = new System.Drawing.Size(619, 355);
			this.tabData.TabIndex = 1;
			// 
			// tabDataPage1
			// 
			this.tabDataPage1.Controls.Add(this.pnlRight);
			this.tabDataPage1.Controls.Add(this.Splitter1);
			this.tabDataPage1.Controls.Add(this.panelLeft);
			this.tabDataPage1.Location = new System.Drawing.Point(4, 22);
			this.tabDataPage1.Name = "tabDataPage1";
			this.tabDataPage1.Size = new System.Drawing.Size(611, 329);
			this.tabDataPage1.TabIndex = 0;
			this.tabDataPage1.Text = "Quelldaten";
			// 
			// pnlRight
			// 
			this.pnlRight.Controls.Add(this.lsvScan);
			this.pnlRight.Dock = System.Windows.Forms.DockStyle.Fill;
			this.pnlRight.Location = new System.Drawing.Point(152, 0);
			this.pnlRight.Name = "pnlRight";
			this.pnlRight.Size = new System.Drawing.Size(459, 329);
			this.pnlRight.TabIndex = 13;
			// 
			// lsvScan
			// 
			this.lsvScan.BackColor = System.Drawing.SystemColors.Control;
			this.lsvScan.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ColumnHeader1,
            this.ColumnHeader2});
			this.lsvScan.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lsvScan.Location = new System.Drawing.Point(0, 0);
			this.lsvScan.Name = "lsvScan";
			this.lsvScan.Size = new System.Drawing.Size(459, 329);
			this.lsvScan.TabIndex = 3;
			this.lsvScan.UseCompatibleStateImageBehavior = false;
			this.lsvScan.View = System.Windows.Forms.View.Details;
			// 
			// ColumnHeader1
			// 
			this.ColumnHeader1.Text = "Beschreibung";
			this.ColumnHeader1.Width = 171;
			// 
			// ColumnHeader2
			// 
			this.ColumnHeader2.Text = "Wert";
			this.ColumnHeader2.Width = 284;
			// 
			// Splitter1
			// 
			this.Splitter1.Location = new System.Drawing.Point(148, 0);
			this.Splitter1.Name = "Splitter1";
			this.Splitter1.Size = new System.Drawing.Size(4, 329);
			this.Splitter1.TabIndex = 12;
			this.Splitter1.TabStop = false;
			// 
			// panelLeft
			// 
			this.panelLeft.Controls.Add(this.treeScan);
			this.panelLeft.Dock = System.Windows.Forms.DockStyle.Left;
			this.panelLeft.Location = new System.Drawing.Point(0, 0);
			this.panelLeft.Name = "panelLeft";
			this.panelLeft.Size = new System.Drawing.Size(148, 329);
			this.panelLeft.TabIndex = 11;
			// 
			// treeScan
			// 
			this.treeScan.Dock = System.Windows.Forms.DockStyle.Fill;
			this.treeScan.FullRowSelect = true;
			this.treeScan.HideSelection = false;
			this.treeScan.Location = new System.Drawing.Point(0, 0);
			this.treeScan.Name = "treeScan";
			this.treeScan.Size = new System.Drawing.Size(148, 329);
			this.treeScan.TabIndex = 2;
			this.treeScan.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeScan_AfterSelect);
			// 
			// tabDataPage2
			// 
			this.tabDataPage2.Location = new System.Drawing.Point(4, 22);
			this.tabDataPage2.Name = "tabDataPage2";
			this.tabDataPage2.Size = new System.Drawing.Size(600, 258);
			this.tabDataPage2.TabIndex = 1;
			this.tabDataPage2.Text = "Geräteliste";
			// 
			// Label1
			// 
			this.Label1.BackColor = System.Drawing.Color.Transparent;
			this.Label1.Cursor = System.Windows.Forms.Cursors.Default;
			this.Label1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(0)))), ((int)(((byte)(192)))));
			this.Label1.Location = new System.Drawing.Point(0, 16);
			this.Label1.Name = "Label1";
			this.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.Label1.Size = new System.Drawing.Size(249, 41);
			this.Label1.TabIndex = 13;
			this.Label1.Text = "Um den Scanvorgang zu starten, drücken Sie <Aktualisieren>.";
			this.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter;
			// 
			// panelBottom
			// 
			this.panelBottom.Controls.Add(this.btRefresh);
			this.panelBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panelBottom.Location = new System.Drawing.Point(0, 387);
			this.panelBottom.Name = "panelBottom";
			this.panelBottom.Size = new System.Drawing.Size(619, 32);
			this.panelBottom.TabIndex = 13;
			// 
			// btRefresh
			// 
			this.btRefresh.BackColor = System.Drawing.SystemColors.Control;
			this.btRefresh.Cursor = System.Windows.Forms.Cursors.Default;
			this.btRefresh.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btRefresh.ForeColor = System.Drawing.SystemColors.ControlText;
			this.btRefresh.Location = new System.Drawing.Point(531, 5);
			this.btRefresh.Name = "btRefresh";
			this.btRefresh.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.btRefresh.Size = new System.Drawing.Size(80, 22);
			this.btRefresh.TabIndex = 5;
			this.btRefresh.Text = "&Aktualisieren";
			this.btRefresh.UseVisualStyleBackColor = false;
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.cmbChannel);
			this.panel1.Controls.Add(this.lblChannel);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(619, 32);
			this.panel1.TabIndex = 15;
			// 
			// cmbChannel
			// 
			this.cmbChannel.BackColor = System.Drawing.SystemColors.Window;
			this.cmbChannel.Cursor = System.Windows.Forms.Cursors.Default;
			this.cmbChannel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbChannel.ForeColor = System.Drawing.SystemColors.WindowText;
			this.cmbChannel.Location = new System.Drawing.Point(82, 5);
			this.cmbChannel.Name = "cmbChannel";
			this.cmbChannel.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.cmbChannel.Size = new System.Drawing.Size(161, 21);
			this.cmbChannel.TabIndex = 5;
			this.cmbChannel.Tag = "NOLANG";
			// 
			// lblChannel
			// 
			this.lblChannel.BackColor = System.Drawing.SystemColors.Control;
			this.lblChannel.Cursor = System.Windows.Forms.Cursors.Default;
			this.lblChannel.ForeColor = System.Drawing.SystemColors.ControlText;
			this.lblChannel.Location = new System.Drawing.Point(5, 8);
			this.lblChannel.Name = "lblChannel";
			this.lblChannel.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.lblChannel.Size = new System.Drawing.Size(129, 17);
			this.lblChannel.TabIndex = 6;
			this.lblChannel.Text = "Kanal";
			// 
			// ctrlScanList
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Control;
			this.Controls.Add(this.picHelp);
			this.Controls.Add(this.tabData);
			this.Controls.Add(this.panel1);
			this.Controls.Add(this.panelBottom);
			this.Cursor = System.Windows.Forms.Cursors.Default;
			this.Location = new System.Drawing.Point(0, 52);
			this.Name = "ctrlScanList";
			this.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.Size = new System.Drawing.Size(619, 419);
			this.picHelp.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.picNoHtml)).EndInit();
			this.tabData.ResumeLayout(false);
			this.tabDataPage1.ResumeLayout(false);
			this.pnlRight.ResumeLayout(false);
			this.panelLeft.ResumeLayout(false);
			this.panelBottom.ResumeLayout(false);
			this.panel1.ResumeLayout(false);
			this.ResumeLayout(false);

		}
	}
}

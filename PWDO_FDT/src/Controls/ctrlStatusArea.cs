/*
 * A Windows Forms status strip that shows a DTM's online state, communication activity, data
 * source, dataset sync, parameter summary, service mode and diagnosis as small icon labels.
 * Initialize stores the status facade, subscribes to its change events and to the kernel's
 * diagnosis event, then SetLanguage builds the text table and refreshes every label. Each event
 * handler ignores its arguments and re-reads the current value through SafeGet, builds a key such
 * as "OnlineState" plus the enum name, and UpdateStateValue turns that key into an image from
 * imgListState and a label/tooltip text, moving to the GUI thread when needed. A timer alternates
 * two images while communication is reported, and Dispose unsubscribes everything.
 */
using System;
using System.Text;
using System.Drawing;
using System.Collections.Generic;
using System.Windows.Forms;

using PWID.Interfaces;
using PWID.Classes;
using PWUtil5;

namespace PWDO_FDT.Controls
{
	public partial class ctrlStatusArea : UserControl
	{
		/// <summary>
		/// Index 0 or 1 into imgListCommunication, flipped by each communication update and each
		/// timer tick.
		/// </summary>
		private int m_CommInProgressTickCount;
		private IQuaneVelKernel m_PWBO;
		private IQuaneVelGUIThreadInvoker m_GUIThreadInvoker;
		private Fdt.ClrExtension.IUiStatusFacade m_UiStatus;
		/// <summary>
		/// Per-instance copy of the defaults with localized texts. It stays empty until SetLanguage
		/// runs, so earlier updates show images but no text.
		/// </summary>
		private Dictionary<string, string> m_StateText;
		/// <summary>
		/// Fallback texts in "label|tooltip" form, keyed by a prefix plus an enum name. For
		/// example, "OnlineStateConnecting" is both a text key here and an image key in
		/// imgListState.
		/// </summary>
		private static Dictionary<string, string> m_StateTextDefault;

		private static void LogExcepiton(Exception exception)
		{
		}

		/// <summary>
		/// Runs the getter and turns any exception into default(T) with succeed = false, so a
		/// failing facade property never escapes into an event handler.
		/// </summary>
		private static T SafeGet<T>(Func<T> getter, out bool succeed)
		{
			T result = default(T);
			succeed = false;

			try
			{
				result = getter();
				succeed = true;
			}
			catch (Exception ex)
			{
				LogExcepiton(ex);
			}

			return result;
		}

		private static string SafeGetToString<T>(Func<T> getter)
		{
			string result = "";
			bool succeed = false;

			result = SafeGet(getter, out succeed).ToString();

			// On failure the result becomes "". A failed OnlineState read then yields the key
			// "OnlineState" alone, which has neither text nor image, so the label is cleared.
			if (!succeed)
			{
				result = "";
			}

			return result;
		}


		static ctrlStatusArea()
		{
			// fallback values if language class not available
			m_StateTextDefault = new Dictionary<string, string>();
			// The part before '|' becomes the label text and the part after it becomes the tooltip
			// (see UpdateStateValue).
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.NotConnectedStandby.ToString(), "Nicht verbunden|Der DTM ist bereit für den Aufbau einer Verbindung zum Gerät");
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.Connecting.ToString(), "Verbinden|Der DTM verbindet sich mit dem Gerät");
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.ConnectedCheckingDevice.ToString(), "Verbindungsprüfung|Der DTM überprüft die Verbindung zum Gerät");
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.ConnectedOnline.ToString(), "Verbunden|Der DTM ist mit dem Gerät verbunden");
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.Disconnecting.ToString(), "Trennen|Der DTM trennt die Verbindung mit dem Gerät");
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.NotConnectedDisturbed.ToString(), "Gestört|Der DTM ist nicht mit dem Gerät verbunden: Falscher Gerätetyp gefunden oder Verbindungsabruch");
			m_StateTextDefault.Add("OnlineState" + Fdt.Dtm.OnlineState.Inactive.ToString(), "Getrennt|Der DTM ist nicht mit dem Gerät verbunden");

			m_StateTextDefault.Add("DataSource" + Fdt.Dtm.Ui.DataSource.DtmDataSet.ToString(), "Instanz-Daten");
			m_StateTextDefault.Add("DataSource" + Fdt.Dtm.Ui.DataSource.DtmDataSetLocked.ToString(), "Instanz-Daten gesperrt");
			m_StateTextDefault.Add("DataSource" + Fdt.Dtm.Ui.DataSource.Device.ToString(), "Gerät");
			m_StateTextDefault.Add("DataSource" + Fdt.Dtm.Ui.DataSource.DeviceLocked.ToString(), "Gerät gesperrt");
			m_StateTextDefault.Add("DataSource" + Fdt.Dtm.Ui.DataSource.Both.ToString(), "Gerät und Instanz-Daten");
			m_StateTextDefault.Add("DataSource" + Fdt.Dtm.Ui.DataSource.BothLocked.ToString(), "Gerät und Instanz-Daten gesperrt");

			m_StateTextDefault.Add("DataSetStateEqualDevice", "|DTM Datensatz synchron mit Gerätedatensatz");
			m_StateTextDefault.Add("DataSetStateUnequalDevice", "|DTM Datensatz ungleich Gerätedatensatz");

			// A leading '|' means no label text, only a tooltip, so these labels show just their
			// icon.
			m_StateTextDefault.Add("ParametersSummaryState" + Fdt.Dtm.Ui.ParametersSummaryState.Uncertain.ToString(), "|Unsicher");
			m_StateTextDefault.Add("ParametersSummaryState" + Fdt.Dtm.Ui.ParametersSummaryState.Invalid.ToString(), "|Ungültig");
			m_StateTextDefault.Add("ParametersSummaryState" + Fdt.Dtm.Ui.ParametersSummaryState.Modified.ToString(), "|Verändert");
			// Valid maps to no text, and imgListState has no "ParametersSummaryStateValid" image,
			// so a valid state leaves the label empty at its default width.
			m_StateTextDefault.Add("ParametersSummaryState" + Fdt.Dtm.Ui.ParametersSummaryState.Valid.ToString(), "");

			// Neither service mode key has an image; only the active state shows text.
			m_StateTextDefault.Add("ServieModeActive", "Servicemode");
			m_StateTextDefault.Add("ServieModeNotActive", "");
		}

		/// <summary>
		/// Last accepted diagnosis item, kept so SetLanguage can redraw it.
		/// </summary>
		private QuaneVelDiagnosisDataItem m_DiagnosisItem;
		/// <summary>
		/// Node id that incoming diagnosis items must match to be shown.
		/// </summary>
		private string m_SystemTag = "";

        /// <summary>
		/// If DTM defined in context of DIagnosis
        /// </summary>
		public ctrlStatusArea(PWID.Interfaces.IQuaneVelKernel pwbo, PWID.Interfaces.IQuaneVelGUIThreadInvoker guithreadinvoker, string systemtag)
		{
			// Designer setup must come first, because the next lines use the timer and the label
			// width it creates.
			InitializeComponent();

			m_PWBO = pwbo;
			m_GUIThreadInvoker = guithreadinvoker;
			m_SystemTag = systemtag;
			// The timer is only wired here; it starts once communication is reported in progress.
			communicationIconTimer.Tick += new EventHandler(HandleCommunicationIconTimerTick);
			m_StateText = new Dictionary<string, string>();
			// Designer width (22) of a label, captured before any AutoSize change and later used
			// to restore labels that become empty.
			m_DefaultWidth = toolstripConnectionState.Width;
		}

		private int m_DefaultWidth;
		/// <summary>
		/// ConnectEvents(false) needs m_UiStatus and m_PWBO still set, so both are cleared only
		/// after unsubscribing.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				ConnectEvents(false);

				if (components != null)
				{
					components.Dispose();
					components = null;
				}
			}

			m_PWBO = null;
			m_UiStatus = null;

			base.Dispose(disposing);
		}

		/// <summary>
		/// The facade must be stored before ConnectEvents, which does nothing while m_UiStatus is
		/// null. SetLanguage then refreshes all labels.
		/// </summary>
		public void Initialize(clsLanguage language, Fdt.ClrExtension.IUiStatusFacade uiStatus)
		{
			m_UiStatus = uiStatus;
			ConnectEvents(true);

			SetLanguage(language);
		}

		/// <summary>
		/// Can be called again to switch language. It rebuilds the table and redraws every label,
		/// including the stored diagnosis item.
		/// </summary>
		public void SetLanguage(clsLanguage language)
		{
			// The control name serves as the section for the language lookup.
			string controlName = this.Name;

			m_StateText = new Dictionary<string, string>();

			// Every fallback key is copied, through the language lookup when a language is given,
			// so the localized table always holds exactly the same keys as the defaults, with the
			// German text used where no translation exists.
			foreach (KeyValuePair<string, string> item in m_StateTextDefault)
			{
				m_StateText.Add(item.Key, language != null ? language.GetString(controlName, item.Key, item.Value) : item.Value);
			}

			UpdateConnectionState();
			UpdateCommunicationInProgress();
			UpdateDataSource();
			UpdateDatasetState();
			UpdateSummarizedParameterState();
            UpdateServiceMode();
			UpdateDiagnosisState(m_DiagnosisItem);
		}

		/// <summary>
		/// Returns null for keys with no image, such as "" or "ServieModeActive".
		/// </summary>
		private System.Drawing.Image GetImage(string name)
		{
			Image image = null;

			if (imgListState.Images.ContainsKey(name))
			{
				image = imgListState.Images[name];
			}

			return image;
		}

		/// <summary>
		/// Applies a key to a label: the image comes from the key unless one is given, the text
		/// comes from the table, and the tooltip is the table remainder unless one is given.
		/// </summary>
		private void UpdateStateValue(ToolStripStatusLabel lbl, string key, String tooltiptext = null, Image stateimage = null)
		{
			if (!this.IsDisposed)
			{
				// Off the GUI thread, the same arguments are queued asynchronously and this call
				// returns; the queued call does the work.
				if (m_GUIThreadInvoker.InvokeRequired)
				{
					m_GUIThreadInvoker.BeginInvoke(new Action<ToolStripStatusLabel, string, string, Image>(UpdateStateValue), new object[] { lbl, key, tooltiptext, stateimage });
					return;
				}

				string stateText = "";

				// An explicit image wins over the key lookup. The diagnosis label passes its own
				// image with an empty key.
				if (stateimage == null)
				{
					stateimage = GetImage(key);
				}

				if (m_StateText.ContainsKey(key))
				{
					stateText = m_StateText[key];
				}


				lbl.Image = stateimage;
				// NextString takes the text up to '|' as the label, and what is left in stateText
				// afterwards serves as the default tooltip.
				lbl.Text = clsStringUtil.NextString(ref stateText, "|");

				if (tooltiptext == null)
				{
					lbl.ToolTipText = stateText;
				}
				else
				{
					lbl.ToolTipText = tooltiptext;
				}

				// The label sizes itself only when it has an image or text. Otherwise it is fixed
				// at the default width; for example, "ServieModeNotActive" gives no image and "",
				// so the width is 22.
				lbl.AutoSize = stateimage != null || !string.IsNullOrEmpty(lbl.Text);
				if (!lbl.AutoSize)
				{
					lbl.Width = m_DefaultWidth;
				}
			}
		}

		/// <summary>
		/// Removal with a newly created delegate still matches, because delegate equality compares
		/// target and method.
		/// </summary>
		private void ConnectEvents(bool connect)
		{
			if (m_UiStatus != null)
			{
				if (connect)
				{
					m_UiStatus.CommunicationInProgressChanged += new Fdt.Dtm.CommunicationInProgressChangedEventHandler(UiStatus_CommunicationInProgressChanged);
					m_UiStatus.DataSourceChanged += new Fdt.Dtm.Ui.DataSourceChangedHandler(UiStatus_DataSourceChanged);
					m_UiStatus.ModifiedInDtmChanged += new Fdt.Dtm.DataAccess.ModifiedInDtmChangedEventHandler(UiStatus_ModifiedInDtmChanged);
					m_UiStatus.ModifiedInDeviceChanged += new Fdt.Dtm.DataAccess.ModifiedInDeviceChangedEventHandler(UiStatus_ModifiedInDeviceChanged);
					m_UiStatus.ParametersSummaryStateChanged += new Fdt.Dtm.Ui.ParametersSummaryStateChangedHandler(UiStatus_ParametersSummaryStateChanged);
					m_UiStatus.OnlineStateChanged += new Fdt.Dtm.OnlineStateChangedEventHandler(UiStatus_OnlineStateChanged);
                    m_UiStatus.ServiceModeActiveChanged += new Fdt.Dtm.Ui.ServiceModeActiveChangedHandler(HandleServiceModeActiveChanged);

					if (m_PWBO != null)
					{
						m_PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent += new EventHandler<PWID.EventArgs.QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);
					}
				}
				else
				{
					// Stopping the timer here keeps ticks from changing the icon after
					// disconnection.
					if (communicationIconTimer.Enabled)
					{
						communicationIconTimer.Stop();
					}

					m_UiStatus.CommunicationInProgressChanged -= new Fdt.Dtm.CommunicationInProgressChangedEventHandler(UiStatus_CommunicationInProgressChanged);
					m_UiStatus.DataSourceChanged -= new Fdt.Dtm.Ui.DataSourceChangedHandler(UiStatus_DataSourceChanged);
					m_UiStatus.ModifiedInDtmChanged -= new Fdt.Dtm.DataAccess.ModifiedInDtmChangedEventHandler(UiStatus_ModifiedInDtmChanged);
					m_UiStatus.ModifiedInDeviceChanged -= new Fdt.Dtm.DataAccess.ModifiedInDeviceChangedEventHandler(UiStatus_ModifiedInDeviceChanged);
					m_UiStatus.ParametersSummaryStateChanged -= new Fdt.Dtm.Ui.ParametersSummaryStateChangedHandler(UiStatus_ParametersSummaryStateChanged);
					m_UiStatus.OnlineStateChanged -= new Fdt.Dtm.OnlineStateChangedEventHandler(UiStatus_OnlineStateChanged);
                    m_UiStatus.ServiceModeActiveChanged -= new Fdt.Dtm.Ui.ServiceModeActiveChangedHandler(HandleServiceModeActiveChanged);

					if (m_PWBO != null)
					{
						m_PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);
					}
				}
			}
		}

		/// <summary>
		/// Unlike UpdateStateValue, this marshals with a synchronous Invoke.
		/// </summary>
		private void UpdateCommunicationInProgress()
		{
			if (m_UiStatus != null)
			{
				if (!this.IsDisposed)
				{
					if (m_GUIThreadInvoker.InvokeRequired)
					{
						m_GUIThreadInvoker.Invoke(new Action(UpdateCommunicationInProgress));
						return;
					}

					bool succeed = false;
					bool communicationInProgress = SafeGet(() => { return m_UiStatus.CommunicationInProgress; }, out succeed);

					// If the read fails, both the icon and the timer stay as they were.
					if (succeed)
					{
						if (communicationInProgress)
						{
							// The count goes 0 to 1 to 0, and so on. The timer then keeps flipping
							// the image every 1000 ms until communication ends.
							m_CommInProgressTickCount = (++m_CommInProgressTickCount) % 2;
							toolstripCommunicationInProgress.Image = this.imgListCommunication.Images[m_CommInProgressTickCount];
							communicationIconTimer.Start();
						}
						else
						{
							communicationIconTimer.Stop();
							toolstripCommunicationInProgress.Image = null;
						}
					}
				}
			}
		}

		private void UpdateConnectionState()
		{
			if (m_UiStatus != null)
			{
				// For example, ConnectedOnline gives "OnlineStateConnectedOnline", which shows its
				// image and "Verbunden".
				UpdateStateValue(toolstripConnectionState, "OnlineState" + SafeGetToString(() => { return m_UiStatus.OnlineState; }));
			}
		}

		private void UpdateDataSource()
		{
			if (m_UiStatus != null)
			{
				UpdateStateValue(toolstripDataSource, "DataSource" + SafeGetToString(() => { return m_UiStatus.DataSource; }));
			}
		}

        private void UpdateServiceMode()
        {
            if (m_UiStatus != null)
            {
                // The key stays "" when the active flag can't be read, so the label is cleared.
                string key = "";
                bool succeed = false;
                bool active = SafeGet(() => { return m_UiStatus.ServiceModeIsActive; }, out succeed);
                string descr = null;

                if (succeed)
                {
                    key = active ? "ServieModeActive" : "ServieModeNotActive";
                }

                // The descriptor becomes the tooltip. A failed read leaves it null, so the table
                // text after '|' is used instead.
                descr = SafeGet(() => { return m_UiStatus.ServiceModeDescriptor; }, out succeed);

                if (!succeed)
                {
                    descr = null;
                }

                UpdateStateValue(toolstripServiceMode, key, descr);
            }
        }

        private void UpdateDatasetState()
		{
			if (m_UiStatus != null)
			{
				bool succeed = false;
				string sKey = "";
				Fdt.Dtm.DataAccess.ModificationInDtm modInDtm = Fdt.Dtm.DataAccess.ModificationInDtm.Equal;
				Fdt.Dtm.DataAccess.ModificationInDevice modInDevice = Fdt.Dtm.DataAccess.ModificationInDevice.Equal;

				modInDtm = SafeGet(() => { return m_UiStatus.ModifiedInDtm; }, out succeed);

				if (succeed)
				{
					// A null device modification counts as unknown; the key stays "" and the label
					// is cleared.
					if (m_UiStatus.ModifiedInDevice != null)
					{
						modInDevice = SafeGet(() => { return (Fdt.Dtm.DataAccess.ModificationInDevice)m_UiStatus.ModifiedInDevice; }, out succeed);
					}
					else
					{
						succeed = false;
					}
				}

				if (succeed)
				{
					// Device Different always means unequal. Device Equal defers to the DTM value:
					// Equal gives equal, while Different or NotAvaliable give unequal. Other
					// device values leave the key "".
					switch (modInDevice)
					{
						case Fdt.Dtm.DataAccess.ModificationInDevice.Different:   sKey = "DataSetStateUnequalDevice"; break;
						case Fdt.Dtm.DataAccess.ModificationInDevice.Equal:
							{
								switch (modInDtm)
								{
									case Fdt.Dtm.DataAccess.ModificationInDtm.NotAvaliable:
									case Fdt.Dtm.DataAccess.ModificationInDtm.Different:  sKey = "DataSetStateUnequalDevice"; break;
									case Fdt.Dtm.DataAccess.ModificationInDtm.Equal:      sKey = "DataSetStateEqualDevice"; break;
								}
							}
							break;
					}
				}

				UpdateStateValue(toolstripDatasetState, sKey);
			}
		}

		private void UpdateSummarizedParameterState()
		{
			if (m_UiStatus != null)
			{
				UpdateStateValue(toolstripParameterState, "ParametersSummaryState" + SafeGetToString(() => { return m_UiStatus.ParameterSummaryState; }));
			}
		}

		private void UpdateDiagnosisState(QuaneVelDiagnosisDataItem item)
		{
			// Null means unknown state. Items for other nodes are ignored, so only this control's
			// node is shown.
			if (item == null || item.Node.Id == m_SystemTag)
			{
				string tooltiptext = "";
				Image image = null;

				m_DiagnosisItem = item;

				if (item != null)
				{
					// The tooltip is the state text plus the item's date and time.
					tooltiptext = PWUtil5.DiagnosisInfo.GetText(item.State) + " - " + item.TimeStamp.ToShortDateString() + " " + item.TimeStamp.ToLongTimeString();
					image = PWUtil5.DiagnosisInfo.GetIcon(item.State).ToBitmap();
				}
				else
				{
					image = PWUtil5.DiagnosisInfo.GetIcon(PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisState.Unknown).ToBitmap();
					tooltiptext = PWUtil5.DiagnosisInfo.GetText(PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisState.Unknown);
				}

				// The empty key gives no table text, so the explicit tooltip and image fully
				// define this label.
				UpdateStateValue(toolstripDiagnosis, "", tooltiptext, image);
			}
		}

		/// <summary>
		/// A Windows Forms timer, so this runs on the UI thread and needs no invoker.
		/// </summary>
		private void HandleCommunicationIconTimerTick(object sender, EventArgs e)
		{
			m_CommInProgressTickCount = (++m_CommInProgressTickCount) % 2;
			toolstripCommunicationInProgress.Image = this.imgListCommunication.Images[m_CommInProgressTickCount];
		}

        private void HandleServiceModeActiveChanged(bool serviceModeIsActive, string descriptor)
        {
            UpdateServiceMode();
        }

		/// <summary>
		/// The arguments are ignored; the value is re-read from the facade.
		/// </summary>
		private void UiStatus_CommunicationInProgressChanged(Guid dtmSystemTag, bool isCommunicating)
		{
			UpdateCommunicationInProgress();
		}

		private void UiStatus_DataSourceChanged(Fdt.Dtm.Ui.DataSource newDataSource)
		{
			UpdateDataSource();
		}

		private void UiStatus_ModifiedInDeviceChanged(Guid dtmSystemTag, bool modifiedOnline)
		{
			UpdateDatasetState();
		}

		private void UiStatus_ModifiedInDtmChanged(Guid dtmSystemTag, bool modifiedInDtm)
		{
			UpdateDatasetState();
		}

		private void UiStatus_ParametersSummaryStateChanged(Fdt.Dtm.Ui.ParametersSummaryState newSummaryState)
		{
			UpdateSummarizedParameterState();
		}

		private void UiStatus_OnlineStateChanged(Guid dtmSystemTag, Fdt.Dtm.OnlineState onlineState, Fdt.Communication.CommunicationError error)
		{
			UpdateConnectionState();
		}

		private void Diagnosis_ProjectNodeDiagnosisUpdateEvent(object sender, PWID.EventArgs.QuaneVelEventDiagnosisDataItemArgs e)
		{
			// Filtering by node happens in UpdateDiagnosisState.
			UpdateDiagnosisState(e.DataItem);
		}
	}


}

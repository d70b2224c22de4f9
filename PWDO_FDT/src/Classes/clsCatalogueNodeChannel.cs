namespace PWDO_FDT.Classes
{
    #region Using Directives

    using System;
    using System.Drawing;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using PWUtil5;
    using PWID.Interfaces;
    using PWID.Intern.Interfaces;
    using PWID.EventArgs;
    using PWID.Enumerations;
    using PWID.Classes;

    #endregion Using Directives

    /// <summary>
    /// Channelklasse
    /// </summary>
    public class clsCatalogueNodeChannel : clsPWBase, IQuaneVelCatalogueNode, IQuaneVelDescriptor, IQuaneVelNodePersistentData
	{
        #region var´s

        /// <summary>
        /// Channel - Icon
        /// </summary>
        private static readonly Icon m_Icon;

        private bool m_Visible = true;

        private EventHandler<QuaneVelEventBaseArgs> m_ChangedEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetVisibleEvent;
        private EventHandler<QuaneVelEventActionPersistentDataArgs> m_GetPersistentDataEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetPersistentDataEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_VisibleEvent;

        private IQuaneVelDeviceInt m_PWDO;
        private clsProjectNode m_ProjectNode;

        private Dictionary<string, string> m_PersDataCol;

        private bool m_Changed;
        private string m_Name = "";
        private string m_Vendor = "";

        private List<QuaneVelProtocol> m_SupportedProtocollCol;
        private List<QuaneVelProtocol> m_RequiredProtocollCol;

        #endregion

        #region .ctor´s

        /// <summary>
        /// Statischer .ctor
        /// </summary>
        static clsCatalogueNodeChannel()
        {
            // Loaded once for the type; every channel node returns this same icon instance.
            m_Icon = DtmIcons.GetIcon(enumDtmIconType.stDeviceDefault);
        }

        /// <summary>
        /// .ctor
        /// </summary>
        private clsCatalogueNodeChannel() : base()
        {
            // Created here so that every public construction path starts with empty, non-null
            // collections.
            m_PersDataCol = new Dictionary<string, string>();
            m_RequiredProtocollCol = new List<QuaneVelProtocol>();
            m_SupportedProtocollCol = new List<QuaneVelProtocol>();
        }

        /// <summary>
        /// .ctor
        /// </summary>
        /// <param name="pwdo"></param>
        /// <param name="prjnode"></param>
        /// <param name="name"></param>
        /// <param name="vendor"></param>
        /// <param name="suppprotcol"></param>
        public clsCatalogueNodeChannel(IQuaneVelDeviceInt pwdo, clsProjectNode prjnode, string name, string vendor, ReadOnlyCollection<QuaneVelProtocol> suppprotcol)
            : this()
        {
            m_PWDO = pwdo;
            m_ProjectNode = prjnode;
            m_Name = name;
            m_Vendor = vendor;
            // Copies the supplied protocols into a list owned by this node, so later changes to
            // the caller's collection are not seen here; SupportedProtocols may replace this list
            // on first read.
            m_SupportedProtocollCol.AddRange(suppprotcol);
        } //clsCatalogueNodeChannel

        #endregion

        #region Dispose

        /// <summary>
        /// Freigabe der Ressourcen
        /// </summary>
        /// <param name="disposing">bei True auch managed-Ressourcen freigeben</param>
        /// <returns>True...wenn erfolgreich</returns>
        protected override bool Dispose(bool disposing)
        {
            Boolean success = false;
            try
            {
                PWDebug.TraceIn();

                // Drops the references only; any later access to the persistent data or the
                // supported protocols after disposal will throw a NullReferenceException. The
                // required-protocol list is not cleared.
                m_PWDO = null;
                m_ProjectNode = null;
                m_PersDataCol = null;
                m_SupportedProtocollCol = null;
                success = true;

                PWDebug.TraceOut();
            }
            catch (Exception exp)
            {
                PWDebug.ShowException(exp);
            }
            // True only if every reference was dropped without an exception.
            return success;
        } //Dispose

		#endregion Dispose

        #region Interface - Members / Events

        /// <summary>
        /// Setzt das ChangeFlag neu und löst bei einer Änderung ein Changed-Event aus
        /// </summary>
        /// <param name="newflag">Neuer Wert vom ChangeFlag</param>
        private void SetChangeFlag(Boolean newflag)
        {
            // Raises ChangedEvent only on a real transition, so repeated calls with the same value
            // stay silent.
            if (newflag != m_Changed)
            {
                m_Changed = newflag;
                if (m_ChangedEvent != null)
                {
                    // The handler runs on the calling thread, which for the async actions is the
                    // worker thread started by AsyncResultFactory.
                    m_ChangedEvent(this, new QuaneVelEventBaseArgs());
                }
            }
        } //SetChangeFlag

        /// <summary>
        /// Felder-Änderung
        /// </summary>
        Boolean IQuaneVelCatalogueNode.Changed
        {
            get { return m_Changed; }
        }

        /// <summary>
        /// Ereignis für die Änderung des Channel.
        /// </summary>
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelCatalogueNode.ChangedEvent
        {
            add
            {
                // Locks on the instance, so subscription changes are serialised with the
                // SupportedProtocols getter, which takes the same lock.
                lock (this)
                {
                    m_ChangedEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_ChangedEvent -= value;
                }
            }
        }

        /// <summary>
        /// Stellt eine Beschreibung des Kanals als Text zur Verfügung.
        /// </summary>
        String IQuaneVelCatalogueNode.Description
        {
            get
            {
                return "";
            }
        } //Description

        /// <summary>
        /// Stellt die Bitmap-Beschreibung des Kanals (DTM-Bild) zur Verfügung. 
		/// (Dient zur Anzeige als Tooltip im Projektbaum der App.)
        /// </summary>
        Bitmap IQuaneVelCatalogueNode.DeviceBitmap
        {
            get
            {
                return null;
            }
        } //DeviceBitmap

        /// <summary>
        /// Stellt das DTM als Interface zur Verfügung.
        /// </summary>
        IQuaneVelDescriptor IQuaneVelCatalogueNode.DeviceObject
        {
            get
            {
                return m_PWDO;
            }
        } //DeviceObject

        /// <summary>
        /// DeviceTypeId
        /// </summary>
        String IQuaneVelCatalogueNode.DeviceTypeId
        {
            get
            {
                return "";
            }
        } //DeviceTypeId

        /// <summary>
        /// DeviceTypeVersion vom FDT-DeviceType
        /// </summary>
        String IQuaneVelCatalogueNode.DeviceTypeVersion
        {
            get
            {
                return "";
            }
        } //DeviceTypeVersion

        /// <summary>
        /// DeviceTypeVersionDate vom FDT-DeviceType
        /// </summary>
        String IQuaneVelCatalogueNode.DeviceTypeVersionDate
        {
            get
            {
                return "";
            }
        } //DeviceTypeVersionDate

        /// <summary>
        /// Stellt das DTM-RootPath des Kanals zur Verfügung. 
		/// Über diese Property kann QuaneVel das Wartungsverzeichnis des DTMs lesen.
        /// </summary>
        String IQuaneVelCatalogueNode.DtmRootPath
        {
            get
            {
                return "";
            }
        } //DtmRootPath

        /// <summary>
        /// DTMId
        /// </summary>
        String IQuaneVelCatalogueNode.DTMId
        {
            get
            {
                // The only identity string this node reports; the other FDT version and type
                // properties return empty strings.
                return base.IQuaneVelDescriptor_id;
            }
        } //DTMId

        /// <summary>
        /// DTMVersion
        /// </summary>
        String IQuaneVelCatalogueNode.DTMVersion
        {
            get
            {
                return "";
            }
        } //DTMVersion

        /// <summary>
        /// DTMVersionDate
        /// </summary>
        String IQuaneVelCatalogueNode.DTMVersionDate
        {
            get
            {
                return "";
            }
        } //DTMVersionDate

        /// <summary>
        /// Stellt die Beschreibung des Gerätetyps zur Verfügung, auf dem das Kanal-DTM eingesetzt wird.
        /// </summary>
        String IQuaneVelCatalogueNode.FDTDeviceType
        {
            get
            {
                return "";
            }
        } //FDTDeviceType

        /// <summary>
        /// Stellt die optionale Eigenschaft zur Verfügung, ob der Kanal zu einer Gruppe gehört.
        /// </summary>
        String IQuaneVelCatalogueNode.Group
        {
            get
            {
                return "";
            }
        } //Group

        /// <summary>
        /// Stellt das Icon, welches zum Channel gehört, zur Verfügung.
        /// </summary>
        Icon IQuaneVelCatalogueNode.Icon
        {
            get
            {
                return m_Icon;
            }
        } //Icon

        #endregion

        #region Asynchron - Actions

        /// <summary>
        ///  Action GetPersistentData
        /// </summary>
        /// <param name="state">Action-Parameter<ActionParameterResult1<IQuaneVelDescriptor></param>
        private void ActionGetPersistentData(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult1<IQuaneVelDescriptor> Parameter = (ActionParameterResult1<IQuaneVelDescriptor>)state;
                AsyncResult<string> asyncResult = (AsyncResult<string>)Parameter.AsyncResult;

                Exception exception = null;
                String data = "";
                try
                {
                    // A descriptor with no stored entry yields an empty string rather than an
                    // error. This read takes the same lock on m_PersDataCol as the write in
                    // ActionSetPersistentData.
                    lock (m_PersDataCol)
                    {
                        if (!m_PersDataCol.TryGetValue(Parameter.Result1.Id, out data))
                        {
                            data = "";
                        }
                    }
                }
                catch (Exception exp)
                {
                    exception = exp;
                }

                if (m_GetPersistentDataEvent != null)
                {
                    // The success flag is true only when non-empty data was found, so a missing
                    // entry reports false while the async result still completes normally with "".
                    m_GetPersistentDataEvent(this, new QuaneVelEventActionPersistentDataArgs(Parameter.InvokeId, ((!String.IsNullOrEmpty(data)) ? true : false), exception, data));
                }
                // The event is raised before the async result completes, so subscribers see the
                // data before the caller's callback or End method returns.
                if (exception != null)
                {
                    asyncResult.SetAsCompleted(exception, false);
                }
                else
                {
                    // da kein Fehler aufgetreten ist, kann das Result des asnyResults auf den Wert gesetzt werden.
                    asyncResult.SetAsCompleted(data, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception exp)
            {
                PWDebug.ShowException(exp);
            }
        } //ActionGetPersistentData

		/// <summary>
		/// Startet das Einlesen der Daten des DTMs bzw. des Geräts (obere Ebene von 2-Schichtsystem) 
		/// Die Werte an Parameter asynchronen Action BeginGetPersistentData sind vorbelegt
		/// asyncResult     AsyncResult
		///     Invoke          gesetzt
		///     state           von .Net gesetzt
		///     callback        von .Net gesetzt
		///     Result          Ergebnis der Funktion
		///     Visible         gesetzt
		///     
		/// </summary>
		/// <param name="invokeid">Kennung des Aufrufs</param>
		/// <param name="Descriptor">DTM-Deskriptor des DTM</param>
		/// <param name="callback">Optionale Methode, die nach Beenden der asynchronen Methode aufgerufen wird.</param>
		/// <param name="state">Vom Aufruf verwendetes Objekt, das Zustandsinformationen für diesen asynchronen Vorgang enthält.</param>
		/// <returns>Eine IAsyncResult-Schnittstelle, die den asynchronen Vorgang darstellt.</returns>
		IAsyncResult IQuaneVelNodePersistentData.BeginGetPersistentData(String invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, Object state)
        {
            // Returns at once; the lookup runs in ActionGetPersistentData and EndGetPersistentData
            // blocks until it has completed.
            return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelDescriptor>(new AsyncResult<String>(callback, state), invokeid, Descriptor), ActionGetPersistentData);
        } //IQuaneVelNodePersistentData.BeginGetPersistentData

		/// <summary>
		/// Beendet die Abfrage der Daten des DTMs bzw. des Geräts (obere Ebene von 2-Schichtsystem) 
		/// </summary>
		/// <param name="asyncResult">IAsyncResult</param>
		/// <returns>Das Ergebnis des asynchronen Aufrufs.</returns>
        String IQuaneVelNodePersistentData.EndGetPersistentData(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionString(asyncResult);
        } //IQuaneVelNodePersistentData.EndGetPersistentData

        /// <summary>
        /// Das QuaneVel-Gateway fragt persistente Daten vom DTM ab.
        /// Der persistente Datensatz enthält alle für den Kanal notwendigen Daten, die QuaneVel zum Öffnen bzw. Start des DTMs benötigt. 
        /// Ist für den DTM noch kein Datensatz vorhanden, wird ein leerer String als Ergebnis zurückgegeben.
        /// </summary>
        event EventHandler<QuaneVelEventActionPersistentDataArgs> IQuaneVelNodePersistentData.GetPersistentDataEvent
        {
            add
            {
                lock (this)
                {
                    m_GetPersistentDataEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_GetPersistentDataEvent -= value;
                }
            }
        }

        /// <summary>
        /// Stellt den Namen des Kanals zur Verfügung, der auch in QuaneVel angezeigt wird.
        /// </summary>
        String IQuaneVelCatalogueNode.Name
        {
            get
            {
                return m_Name;
            }
        } //Name

        /// <summary>
        /// Kennzeichnung, ob der Knoten mit einer öffentlichen oder privaten Kanalliste arbeiten soll. 
		/// True -> private Kanalliste / False -> öffentliche Kanalliste 
		/// (gemeinsame Channelliste) 
        /// </summary>
        Boolean IQuaneVelCatalogueNode.PrivateNode
        {
            // Always a private channel list for this node, independent of the PrivateNode registry
            // setting read by clsDtmBehavior.
            get { return true; }
        } //PrivateNode

        /// <summary>
        /// ProgId
        /// </summary>
        String IQuaneVelCatalogueNode.ProgId
        {
            get { return ""; }
        } //ProgId

        /// <summary>
        /// Erforderliche Protokolle
        /// </summary>
        ReadOnlyCollection<QuaneVelProtocol> IQuaneVelCatalogueNode.RequiredProtocols
        {
            get { return m_RequiredProtocollCol.AsReadOnly(); }
        } //RequiredProtocols

        /// <summary>
        /// Action SetPersistentData
        /// </summary>
        /// <param name="state">Action-Parameter<ActionParameterResult2<IQuaneVelDescriptor, string></param>
        private void ActionSetPersistentData(object state)
        {
            try
            {
                PWDebug.TraceIn();
                Boolean Result = false;
                ActionParameterResult2<IQuaneVelDescriptor, string> Parameter = (ActionParameterResult2<IQuaneVelDescriptor, string>)state;
                AsyncResult<Boolean> asyncResult = (AsyncResult<Boolean>)Parameter.AsyncResult;

                Exception exception = null;
                try
                {
                    // Replaces any existing entry for the same descriptor Id, so the last write
                    // per Id wins.
                    lock (m_PersDataCol)
                    {
                        if (m_PersDataCol.ContainsKey(Parameter.Result1.Id))
                        {
                            m_PersDataCol.Remove(Parameter.Result1.Id);
                        }
                        m_PersDataCol.Add(Parameter.Result1.Id, Parameter.Result2);
                    }
                    // Set outside the lock; the ChangedEvent fires only the first time the flag
                    // goes from false to true.
                    SetChangeFlag(true);
                    Result = true;
                }
                catch (Exception exp)
                {
                    exception = exp;
                }

                if (m_SetPersistentDataEvent != null)
                {
                    // Result is false only when storing failed, and in that case the exception is
                    // passed along with it.
                    m_SetPersistentDataEvent(this, new QuaneVelEventActionBaseArgs(Parameter.InvokeId, Result, exception));
                }
                if (exception != null)
                {
                    asyncResult.SetAsCompleted(exception, false);
                }
                else
                {
                    // da kein Fehler aufgetreten ist, kann das Result des asnyResults auf den Wert gesetzt werden.
                    asyncResult.SetAsCompleted(Result, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception exp)
            {
                PWDebug.ShowException(exp);
            }
        } //ActionSetPersistentData

        /// <summary>
        /// Das QuaneVel-Gateway übergibt persistente Daten vom DTM in QuaneVel. 
		/// Der persistente Datensatz enthält alle für den Parameterkanal notwendigen Daten, die QuaneVel sichert.
        /// </summary>
        /// <param name="invokeid">Kennung des Aufrufs</param>
        /// <param name="Descriptor">DTM-Deskriptor vom Gerät bzw. Channels</param>
        /// <param name="data">Übergabedatensatz an das DTM (Als Base64kodierter String)</param>
        /// <param name="callback"></param>
        /// <param name="state"></param>
        /// <returns>Eine IAsyncResult-Schnittstelle, die den asynchronen Vorgang darstellt.</returns>
		IAsyncResult IQuaneVelNodePersistentData.BeginSetPersistentData(String invokeid, IQuaneVelDescriptor Descriptor, String data, AsyncCallback callback, Object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult2<IQuaneVelDescriptor, String>(new AsyncResult<Boolean>(callback, state), invokeid, Descriptor, data), ActionSetPersistentData);
        } //IQuaneVelNodePersistentData.BeginSetPersistentData

        /// <summary>
        /// Beendet den Datenabgleich bzw. die Datenübergabe von/zum DTM
        /// </summary>
        /// <param name="asyncResult"></param>
        /// <returns>Das Ergebnis des asynchronen Aufrufs.</returns>
        Boolean IQuaneVelNodePersistentData.EndSetPersistentData(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        } //IQuaneVelNodePersistentData.EndSetPersistentData

        /// <summary>
        /// Ereignis, das nach der Übernahme persistenter Daten des DTMs ausgelöst wird.
        /// </summary>
        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelNodePersistentData.SetPersistentDataEvent
        {
            add
            {
                lock (this)
                {
                    m_SetPersistentDataEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_SetPersistentDataEvent -= value;
                }
            }
        }

        /// <summary>
        /// Dieser Parameter kennzeichnet die FDT-Spezifikationsversion, welche dem DTM zuletzt bei der Initialisierung (speziell QuaneVel-Start bzw. Einfügen vom DTM) übergeben wurde.
        /// </summary>
        String IQuaneVelCatalogueNode.SpecVersion
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// Protokollunterstützung
        /// </summary>
        ReadOnlyCollection<QuaneVelProtocol> IQuaneVelCatalogueNode.SupportedProtocols
        {
            get
            {
                lock (this)
                {
                    // The protocols are read from the DTM only on the first call that still has a
                    // project node. If the DTM has no channel whose Id equals m_Name, the list
                    // given to the constructor is kept.
                    if (m_ProjectNode != null && m_ProjectNode.DTMListItem != null)
                    {
                        // Opens the DTM through the proxy while holding the instance lock, so
                        // concurrent reads and event subscriptions wait until this finishes.
                        using (OEMFDTContainer.Runtime.IDTMProxy Proxy = m_ProjectNode.DTMListItem.OpenDTM())
                        {
                            foreach (OEMFDTContainer.Runtime.CommChannelInfo ch in Proxy.CommChannelInfos)
                            {
                                // Channels are matched by Id against the node name. If several
                                // channels match, the last one wins, because the list is recreated
                                // on each match.
                                if (ch.Id == m_Name)
                                {
                                    m_SupportedProtocollCol = new List<QuaneVelProtocol>();
                                    foreach (Fdt.BusCategory pro in ch.SupportedProtocols)
                                    {
                                        m_SupportedProtocollCol.Add(new QuaneVelProtocol(pro.ProtocolId.ToString(), pro.ProtocolName));
                                    }
                                }
                            }
                        }
                        // die Protokolle werden nur einmal ermittelt
                        m_ProjectNode = null;
                    }
                    return m_SupportedProtocollCol.AsReadOnly();
                }
            }
        } //SupportedProtocols

        /// <summary>
        /// Rückgabe, ob der Nutzfall des FDT-DeviceTypes unterstützt wird ?
        /// </summary>
        /// <param name="usecase"></param>
        /// <returns></returns>
        Boolean IQuaneVelCatalogueNode.UseCaseSupported(QuaneVelEnumDeviceUseCase usecase)
        {
            return false;
        } //UseCaseSupported

        /// <summary>
        /// Gerätebezeichnung des Bus-Masters, auf dem das Kanal-DTM aufgebracht wird.
        /// </summary>
        String IQuaneVelCatalogueNode.Vendor
        {
            get
            {
                return m_Vendor;
            }
        } //Vendor

        /// <summary>
        /// Action SetVisible
        /// </summary>
        /// <param name="state">Action-Parameter<ActionParameterResult1<bool></param>
        private void ActionSetVisible(object state)
        {
            try
            {
                PWDebug.TraceIn();
                Boolean Result = false;
                ActionParameterResult1<Boolean> Parameter = (ActionParameterResult1<bool>)state;
                AsyncResult<Boolean> asyncResult = (AsyncResult<Boolean>)Parameter.AsyncResult;

                Exception exception = null;
                try
                {
                    // Setting the current value again still succeeds, but it raises neither
                    // VisibleEvent nor the change flag.
                    if (m_Visible != Parameter.Result1)
                    {
                        m_Visible = Parameter.Result1;
                        if (m_VisibleEvent != null)
                        {
                            // VisibleEvent is raised before SetVisibleEvent, and both run before
                            // the async result completes.
                            m_VisibleEvent(this, new QuaneVelEventBaseArgs());
                        }
                        SetChangeFlag(true);
                    }
                    Result = true;
                }
                catch (Exception exp)
                {
                    exception = exp;
                }

                if (m_SetVisibleEvent != null)
                {
                    m_SetVisibleEvent(this, new QuaneVelEventActionBaseArgs(Parameter.InvokeId, Result, exception));
                }
                if (exception != null)
                {
                    asyncResult.SetAsCompleted(exception, false);
                }
                else
                {
                    // da kein Fehler aufgetreten ist, kann das Result des asnyResults auf den Wert gesetzt werden.
                    asyncResult.SetAsCompleted(Result, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception exp)
            {
                PWDebug.ShowException(exp);
            }
        } //ActionSetVisible

        /// <summary>
        /// Stellt die Funktionalität zum Setzen der Visible-Eigenschaft des Kanals zur Verfügung.
        /// </summary>
        /// <param name="invokeid">Kennung des Aufrufs</param>
        /// <param name="visible">true...sichtbar</param>
        /// <param name="callback">Optional. Eine AsyncCallback-Delegate-Methode, die aufgerufen wird, wenn der asynchrone Vorgang abgeschlossen ist.</param>
        /// <param name="state">Vom Aufruf verwendetes Objekt, das Zustandsinformationen für diesen asynchronen Vorgang enthält.</param>
        /// <returns>Eine IAsyncResult-Schnittstelle, die den asynchronen Vorgang darstellt.</returns>
        IAsyncResult IQuaneVelCatalogueNode.BeginSetVisible(String invokeid, Boolean visible, AsyncCallback callback, Object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult1<Boolean>(new AsyncResult<Boolean>(callback, state), invokeid, visible), ActionSetVisible);
		} //IQuaneVelCatalogueNode.BeginSetVisible

		/// <summary>
		/// Beendet das Setzen der Visible-Eigenschaft des Kanals.
		/// </summary>
		/// <param name="asyncResult">Verweis auf einen bestimmten asynchronen Vorgang</param>
		/// <returns>Ergebnis der Funktion Visible<returns>
        Boolean IQuaneVelCatalogueNode.EndSetVisible(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        } //IQuaneVelCatalogueNode.EndSetVisible

		/// <summary>
		/// Durch das Ereignis SetVisibleEvent kann ein DTM die Anzeige des Kanals in QuaneVel steuern.
		/// </summary>
        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelCatalogueNode.SetVisibleEvent
        {
            add
            {
                lock (this)
                {
                    m_SetVisibleEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_SetVisibleEvent -= value;
                }
            }
        } //IQuaneVelCatalogueNode.SetVisibleEvent

        /// <summary>
        /// Stellt die Visible-Eigenschaft des Kanals zur Verfügung.
        /// </summary>
        Boolean IQuaneVelCatalogueNode.Visible
        {
            get { return m_Visible; }
        } //Visible

        /// <summary>
        /// Ereignis Anzeigeart des Kanals. Dieses Ereignis tritt bei Änderung der Eigenschaft Visible auf.
        /// </summary>
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelCatalogueNode.VisibleEvent
        {
            add
            {
                lock (this)
                {
                    m_VisibleEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_VisibleEvent -= value;
                }
            }
        } //IQuaneVelCatalogueNode.VisibleEvent

        #endregion Interface - Members / Events

    } //clsCatalogueNodeChannel

} //PWDO_FDT.Classes

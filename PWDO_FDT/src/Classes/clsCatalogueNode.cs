/*
 * Presents one catalogue entry of the FDT container (a DeviceTypeInfoEntry) as a QuaneVel
 * catalogue node, turning its protocols, classifications, dataset formats, variants, help
 * documents and identification data into QuaneVel types. Cheap values are read straight from the
 * entry, while costlier ones (description, type-info provider, dataset formats, variants, icon)
 * are built on first use and cached, mostly under lock(this). Each Begin method hands a parameter
 * object to AsyncResultFactory.StartAction with a WaitCallback; the matching Action method does
 * the work, raises its event where it has one and completes the AsyncResult, which the End method
 * unwraps. Per-descriptor persistent strings live in m_PersDataCol: the reader constructor loads
 * them, SetPersistentData and SetVisible mark the node changed, and the internal GetPersistentData
 * writes them back out in the same key layout and clears the change flag.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows.Forms;

using PWID;
using PWID.Classes;
using PWID.EventArgs;
using PWID.Enumerations;
using PWID.Intern;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;
using PWUtil5.Resources;

using OEMFDTContainer.Runtime;
using OEMFDTContainer.Runtime.DTMCatalogData;
using PWDO_FDT.Classes.Helpers;


namespace PWDO_FDT.Classes
{
    /// <summary>
    /// Interface members are implemented explicitly, so callers reach them only through an
    /// interface reference; the internal members at the end serve other code in this assembly.
    /// </summary>
    public class clsCatalogueNode : clsPWBase, IQuaneVelCatalogueNode,IQuaneVelCatalogueNodeInfo, IQuaneVelCatalogueNodeInt, IQuaneVelControlInformation
    {
        #region Constructor

        /// <summary>
        /// Builds the node from a catalogue entry. pwdo must be a clsPWDO, because the last step
        /// casts it to fetch the DTM behaviour, and id becomes the descriptor id returned by
        /// IQuaneVelDescriptor_id.
        /// </summary>
        public clsCatalogueNode(IQuaneVelDeviceInt pwdo, OEMFDTContainer.Runtime.DTMCatalogData.DeviceTypeInfoEntry devinfoentry, string id)
        {
            this.m_PWDO = pwdo;
            this.m_CCDeviceInfoEntry = devinfoentry;
            m_Id = id;

            // Root path and ProgId are joined with no separator, so a root "A" and a ProgId "B"
            // give the DTM id "AB".
            m_DTMId = this.m_CCDeviceInfoEntry.DTM.DtmRootPath + this.m_CCDeviceInfoEntry.DTM.ProgId;
            m_PersDataCol = new Dictionary<string, string>();

            // The protocol lists are copied once here; Icon later picks its fallback from their
            // counts, and the protocol getters return read-only wrappers over them.
            m_SupportedProtocollCol = new List<QuaneVelProtocol>();
            foreach (ProtocolEntry item in m_CCDeviceInfoEntry.SupportedProtocols)
            {
                m_SupportedProtocollCol.Add(new QuaneVelProtocol(item.ProtocolId.ToString(), item.Name));
            }

            m_RequiredProtocollCol = new List<QuaneVelProtocol>();
            foreach (ProtocolEntry item in m_CCDeviceInfoEntry.RequiredProtocols)
            {
                m_RequiredProtocollCol.Add(new QuaneVelProtocol(item.ProtocolId.ToString(), item.Name));
            }

            m_ClassificationCol = new List<QuaneVelClassification>();

            // Every classification is added to the list, but the domain comes only from the first
            // classification whose DeviceTypes holds an entry with this entry's Name; the inner
            // break leaves only the inner loop, so this flag is what stops the outer search after
            // that match.
            bool isDeviceinClassFound = false;
            //set Device name to current variant		
            if (m_CCDeviceInfoEntry.CurrentDataSetFormatInfo != null)
            {
                // The current format is created with true in the flag that DataSetFormats sets
                // from a "full" support level; when the entry has no current format,
                // m_CurrentDatasetFormat stays null and CurrentDatasetFormat returns null.
                this.m_CurrentDatasetFormat = new QuaneVelDatasetFormat(this.m_CCDeviceInfoEntry.CurrentDataSetFormatInfo.Id.ToString(), m_CCDeviceInfoEntry.CurrentDataSetFormatInfo.Description, true);
            }
				foreach (OEMFDTContainer.Runtime.DTMCatalogData.DeviceClassificationEntry item in this.m_CCDeviceInfoEntry.Classifications)
            {
                m_ClassificationCol.Add(new QuaneVelClassification(item.Classification));
                    if (isDeviceinClassFound == false)
                    {
                        foreach (OEMFDTContainer.Runtime.DTMCatalogData.DeviceTypeInfoEntry deviceinfo in item.DeviceTypes)
                        {
                            if (deviceinfo.Name == m_CCDeviceInfoEntry.Name)
                            {
                                isDeviceinClassFound = true;
                                // A failure while reading Domain is swallowed and the domain keeps
                                // its empty default; the search still ends because the flag is
                                // already set.
                                try
                                {
                                    this.m_ClassificationDomain = item.Domain;
                                }
                                catch
                                { }
                                break;
                            }
                        }
                    }
               }

            // Fetched last, once the lists above are filled, with this node passed in;
            // UseCaseSupported, PrivateNode and SupportedScanProtocols all read from the returned
            // behaviour.
            m_DtmBehavior = ((clsPWDO)pwdo).GetDtmBehavior(this);
            // Upload/download is reported as supported by default; SetUploadDownloadFlag can
            // change that later.
            m_UploadDownloadFlag = true;
        }

        /// <summary>
        /// Restores a node written by the internal GetPersistentData: the main constructor runs
        /// first, then numbered DataIdN/DataN pairs are read from 1 upward until DataIdN is
        /// missing, so a stream with ids 1 and 2 but no 3 loads two entries.
        /// </summary>
        public clsCatalogueNode(IQuaneVelDeviceInt pwdo, OEMFDTContainer.Runtime.DTMCatalogData.DeviceTypeInfoEntry devinfoentry, string  id
                                , PWDataReader datareader)
            : this(pwdo, devinfoentry,id)
        {
           lock (m_PersDataCol)
            {
                int i = 1;
                string dataId = "";
                string dataValue = "";
                while (datareader.GetValue("DataId" + i.ToString(), out dataId, ""))
                {
                    datareader.GetValue("Data" + i.ToString(), out dataValue, "");
                    // Dictionary.Add throws on a repeated key, so a stream holding the same DataId
                    // twice makes the constructor throw; a gap in the numbering ends the loop and
                    // later pairs are not read.
                    m_PersDataCol.Add(dataId, dataValue);
                    i++;
                    }
                }
            // true is passed as the default argument, and the value read replaces the field's
            // initial true.
            datareader.GetValue("Visible", out m_Visible, true);
            }
            #endregion

        #region Dispose
        /// <summary>
        /// Drops every reference the node holds and returns true, or shows the exception and
        /// returns false. Members that dereference the entry or lock on the persistent dictionary
        /// throw after this, so the node must not be used once disposed.
        /// </summary>
        protected override bool Dispose(bool disposing)
            {
              bool bResult = false;
              try
              {
                  PWDebug.TraceIn();
                  m_DtmBehavior = null;
                  m_PersDataCol = null;
                  m_SupportedProtocollCol = null;
                  m_RequiredProtocollCol = null;
                  m_ClassificationCol = null;
                  m_DatasetFormatCol = null;
                  m_CurrentDatasetFormat = null;
                  m_DeciceVariantCol = null;
                  m_DocumentCol = null;
                  m_DeviceIcon = null;
                  m_PWDO = null;
                  m_CCDeviceInfoEntry = null;
                  
                  bResult = true;
                  PWDebug.TraceOut();
              }
              catch (Exception ex)
              {
                  PWDebug.ShowException(ex);
              }
              return bResult;
            }
        #endregion

        #region IQuaneVelCatalogueNode

        #region Changed
        /// <summary>
        /// Raises ChangedEvent only when the flag actually flips, in either direction: a second
        /// SetPersistentData before a save raises nothing, and the save's reset to false raises it
        /// again.
        /// </summary>
        private void SetChangeFlag(bool newflag)
            {
                if (newflag != m_Changed)
                {
                    m_Changed = newflag;
                    if (m_ChangedEvent != null)
                    {
                        m_ChangedEvent(this, new QuaneVelEventBaseArgs());
                    }
                }
            }

        /// <summary>
        /// Reports whether persistent data or visibility changed since the last internal
        /// serialization.
        /// </summary>
        bool IQuaneVelCatalogueNode.Changed
        {
            get
            {
                return m_Changed;
            }
        }
        /// <summary>
        /// Subscription goes through lock(this), the same monitor the lazy getters use.
        /// </summary>
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelCatalogueNode.ChangedEvent
        {
            add
            {
                lock(this)
                { m_ChangedEvent += value; }
            }
            remove
            {
                lock(this)
                { m_ChangedEvent -= value; }
            }
        }
        #endregion
        #region Description
        /// <summary>
        /// Built once and cached under lock(this). An entry with a ProgId has its FDTXml parsed and
        /// the deviceTypeInformation information extracted; one without a ProgId takes the FDT 2
        /// type information's Descriptor, and an empty string is cached when that is absent so the
        /// lookup is not repeated.
        /// </summary>
        string IQuaneVelCatalogueNode.Description
        {
            get
            {
                lock (this)
                {
                    if (m_Description == null)
                    {
                        if (!string.IsNullOrEmpty(m_CCDeviceInfoEntry.DTM.ProgId))
                        {
                            clsXml xml = new clsXml();
                            xml.XmlResolver = null;
                            xml.LoadXml(m_CCDeviceInfoEntry.FDTXml);
                            m_Description = xml.GetInformation("deviceTypeInformation");
                        }
                        else
                        {
                            // TypeInfoProvider takes lock(this) again; Monitor locks are
                            // re-entrant, so this nested lock on the same thread does not block.
                            Fdt2TypeInfoProvider typepro = TypeInfoProvider as Fdt2TypeInfoProvider;
							if ((typepro.Fdt2TypeInfo != null) && (typepro.Fdt2TypeInfo.Descriptor != null))
							{
								m_Description = typepro.Fdt2TypeInfo.Descriptor;
							}
							else
							{
								m_Description = string.Empty;
							}
                        }
					}
                    return m_Description;
                }
            }
        }
        #endregion

        #region DeviceBitmap
        /// <summary>
        /// Only a Fdt12xTypeInfoProvider yields a bitmap, the one for the Disconnected state; any
        /// other provider or any exception gives null, and nothing is cached, so each call asks the
        /// provider again.
        /// </summary>
        Bitmap IQuaneVelCatalogueNode.DeviceBitmap
        {
            get
            {
                Bitmap result = null;
                try
                {
                    Fdt12xTypeInfoProvider typepro = TypeInfoProvider as Fdt12xTypeInfoProvider;
                    if (typepro != null)
                    {
                        result = typepro.DeviceBitmaps.GetBitmap(DTMDeviceState.Disconnected);
                    }
                    else
                    {
                        result = null;
                    }
                }
                catch (Exception)
                {
                }
                return result;

            }
        }
        #endregion

        #region DeviceObject
        IQuaneVelDescriptor IQuaneVelCatalogueNode.DeviceObject
        {
            get
            {
                return m_PWDO;
            }
        }
        #endregion

        #region DeviceTypeId
        /// <summary>
        /// The type id is the entry's whole FDTXml text rather than a separate short key.
        /// </summary>
        string IQuaneVelCatalogueNode.DeviceTypeId
        {
            get
            {
                return m_CCDeviceInfoEntry.FDTXml;
            }
        }
        #endregion

        #region DeviceTypeVersion
        string IQuaneVelCatalogueNode.DeviceTypeVersion
        {
            get
            {
                return m_CCDeviceInfoEntry.Version;
            }
        }
        #endregion
        #region DeviceTypeVersionDate
        string IQuaneVelCatalogueNode.DeviceTypeVersionDate
        {
            get
            {
                return m_CCDeviceInfoEntry.Date;
            }
        }
        #endregion

        #region DtmRootPath
        string IQuaneVelCatalogueNode.DtmRootPath
        {
            get
            {
                return m_CCDeviceInfoEntry.DTM.DtmRootPath;
            }
        }
        #endregion
        #region DTMId
        string IQuaneVelCatalogueNode.DTMId
        {
            get
            {
                return m_DTMId;
            }
        }
        #endregion
        #region DTMVersion
        string IQuaneVelCatalogueNode.DTMVersion
        {
            get
            {
                return m_CCDeviceInfoEntry.DTM.Version;
            }
        }
        #endregion
        #region DTMVersionDate
        string IQuaneVelCatalogueNode.DTMVersionDate
        {
            get
            {
                return m_CCDeviceInfoEntry.DTM.Date;
            }
        }
        #endregion

        #region FDTDeviceType
        /// <summary>
        /// Wraps the DTM's FdtXml fragment in an FDT document with a DtmInfo element and the three
        /// schema namespaces; a null or empty fragment is returned unchanged, without wrapping.
        /// </summary>
        string IQuaneVelCatalogueNode.FDTDeviceType
        {
            get
            {
                string devicetyp = m_CCDeviceInfoEntry.DTM.FdtXml;
                if (!string.IsNullOrEmpty(devicetyp))
                {
                    devicetyp = "<?xml version=\"1.0\"?>\n" +
                                "<FDT xmlns=\"x-schema:DTMInformationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\" xmlns:fdtappid=\"x-schema:FDTApplicationIdSchema.xml\">\n" +
                                "<DtmInfo>\n" + devicetyp +"</DtmInfo>\n" +
                                "</FDT>";
                }
                return devicetyp;
            }
        }
        #endregion

        #region Group
        /// <summary>
        /// Falls back to "FDT" when the entry has no classifications; otherwise only the first
        /// classification counts, turned into a label by the owner's GetLabel with the
        /// classificationId_ prefix.
        /// </summary>
        string IQuaneVelCatalogueNode.Group
        {
            get
            {
                string result = "FDT";
                if (m_CCDeviceInfoEntry.Classifications != null && m_CCDeviceInfoEntry.Classifications.Length > 0)
                {
                    result = ((clsPWDO)m_PWDO).GetLabel(m_CCDeviceInfoEntry.Classifications[0].Classification, true, "classificationId_");
                }
                return result;
            }
        }
        #endregion
        #region Icon
        /// <summary>
        /// Resolved once and cached, without a lock. The entry's own icon wins, and an exception
        /// while reading it is ignored. Otherwise both protocol lists non-empty give ScannableBus,
        /// supported only gives Generic, and no supported protocols give NonGeneric; for example
        /// one supported and zero required yields Generic.
        /// </summary>
        Icon IQuaneVelCatalogueNode.Icon
        {
            get
            {
                if (m_DeviceIcon == null)
                {
                    try
                    {
                        m_DeviceIcon = m_CCDeviceInfoEntry.DeviceIcon;
                    }
                    catch (Exception)
                    { }

                    if (m_DeviceIcon == null)
                    {
                        if (m_SupportedProtocollCol != null
                            && m_SupportedProtocollCol.Count > 0)
                        {
                            if (m_RequiredProtocollCol != null
                                && m_RequiredProtocollCol.Count > 0)
                            {
                                m_DeviceIcon = DtmIcons.GetIcon(enumDtmIconType.ScannableBus);
                            }
                            else
                            {
                                m_DeviceIcon = DtmIcons.GetIcon(enumDtmIconType.Generic);
                            }
                        }
                        else
                        {
                            m_DeviceIcon = DtmIcons.GetIcon(enumDtmIconType.NonGeneric);
                        }
                    }
                }
                return m_DeviceIcon;
            }
        }
        #endregion

        #region GetPersistentData

        /// <summary>
        /// Worker side of BeginGetPersistentData: looks up the string stored under the descriptor's
        /// Id, raises GetPersistentDataEvent, and only then completes the AsyncResult, so handlers
        /// run before the operation is marked complete.
        /// </summary>
        private void ActionGetPersistentData(object state)
        {
            try
            {                PWDebug.TraceIn();
                ActionParameterResult1<IQuaneVelDescriptor> pars = (ActionParameterResult1<IQuaneVelDescriptor>)state;
                AsyncResult<string> asy = (AsyncResult<string>)pars.AsyncResult;
                Exception executeexception = null;
                string descriptiondata = "";
                try
                {
                    // Unknown descriptor ids give an empty string, and the event then reports
                    // failure because the data is empty; this read locks m_PersDataCol, as writes do.
                    lock (m_PersDataCol)
                    {
                        if(!m_PersDataCol.TryGetValue(pars.Result1.Id, out descriptiondata))
                        {
                            descriptiondata = "";
                        }
                    }
                }
                catch (Exception ex)
                {
                    executeexception = ex;
                }
                if (m_GetPersistentDataEvent != null)
                {
                    // Success in the event is simply non-empty data, so a value stored as an empty
                    // string is reported as failure too.
                    m_GetPersistentDataEvent(this, new QuaneVelEventActionPersistentDataArgs(pars.InvokeId, !string.IsNullOrEmpty(descriptiondata)
                                                                                            , executeexception, descriptiondata));
                }
                // An exception completes the AsyncResult with that exception instead of a value,
                // for EndGetPersistentData to deal with.
                if (executeexception != null)
                {
                    asy.SetAsCompleted(executeexception, false);
                }
                else
                {
                    asy.SetAsCompleted(descriptiondata, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        /// <summary>
        /// Packs the invoke id and descriptor with a new AsyncResult&lt;string&gt; and queues
        /// ActionGetPersistentData through AsyncResultFactory; the returned IAsyncResult is what
        /// EndGetPersistentData takes.
        /// </summary>
        IAsyncResult IQuaneVelNodePersistentData.BeginGetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelDescriptor>(new AsyncResult<string>(callback, state), invokeid, Descriptor), new WaitCallback(this.ActionGetPersistentData));
        }
        string IQuaneVelNodePersistentData.EndGetPersistentData(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionString(asyncResult);
        }
        event EventHandler<QuaneVelEventActionPersistentDataArgs> IQuaneVelNodePersistentData.GetPersistentDataEvent
        {
            add
            {
                lock (this)
                { m_GetPersistentDataEvent += value; }
            }
            remove
            {
                lock (this)
                { m_GetPersistentDataEvent -= value; }
            }
        }
        #endregion
        #region Name
        string IQuaneVelCatalogueNode.Name
        {
            get
            {
                return m_CCDeviceInfoEntry.Name;
            }
        }
        #endregion

        #region PrivateNode
        /// <summary>
        /// Delegates to the behaviour fetched in the constructor, so it throws once Dispose has
        /// cleared it.
        /// </summary>
        bool IQuaneVelCatalogueNode.PrivateNode
        {
            get
            {
                return m_DtmBehavior.PrivatNode;
            }
            
        }
        #endregion

        #region ProgId
        string IQuaneVelCatalogueNode.ProgId
        {
            get
            {
                return m_CCDeviceInfoEntry.DTM.ProgId;
            }
        }
        #endregion
        #region RequiredProtocols
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol> IQuaneVelCatalogueNode.RequiredProtocols
        {
            get
            {
                return m_RequiredProtocollCol.AsReadOnly();
            }
        }
        #endregion

        #region SetPersistentData

        /// <summary>
        /// Worker side of BeginSetPersistentData. Stores the data under the descriptor's Id,
        /// replacing any old value, and marks the node changed even when the new value equals the
        /// old one. A null Id or any other failure is handed to the event as the exception with
        /// false, then to the AsyncResult.
        /// </summary>
        private void ActionSetPersistentData(object state)
        {
            try
            {
                PWDebug.TraceIn();
            bool bResult = false;
            ActionParameterResult2<IQuaneVelDescriptor, string> pars = (ActionParameterResult2<IQuaneVelDescriptor, string>)state;
            AsyncResult<bool> asy = (AsyncResult<bool>)pars.AsyncResult;
            Exception executeexception = null;
            try
            {
                lock (m_PersDataCol)
                {
                    // Remove followed by Add acts as an overwrite; Add alone would throw on a key
                    // that already exists.
                    if (m_PersDataCol.ContainsKey(pars.Result1.Id))
                    {
                        m_PersDataCol.Remove(pars.Result1.Id);
                    }
                    m_PersDataCol.Add(pars.Result1.Id, pars.Result2);
                }

                // Runs outside the dictionary lock, so ChangedEvent handlers are not called while
                // it is held.
                SetChangeFlag(true);
                bResult = true;
            }
            catch(Exception ex)
                {
                    executeexception = ex;
            }
            if (m_SetPersistentDataEvent != null)
            {
                m_SetPersistentDataEvent(this, new QuaneVelEventActionBaseArgs(pars.InvokeId, bResult, executeexception));
            }
            if (executeexception != null)
            {
                asy.SetAsCompleted(executeexception, false);
            }
            else
            {
                asy.SetAsCompleted(bResult, false);
            }
        
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        IAsyncResult IQuaneVelNodePersistentData.BeginSetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, string data, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult2<IQuaneVelDescriptor, string>
                        (new AsyncResult<bool>(callback, state), invokeid, Descriptor, data), new WaitCallback(ActionSetPersistentData));
        }
        bool IQuaneVelNodePersistentData.EndSetPersistentData(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelNodePersistentData.SetPersistentDataEvent
        {
            add
            {
                lock (this)
                { m_SetPersistentDataEvent += value; }
            }
            remove
            {
                lock (this)
                { m_SetPersistentDataEvent -= value; }
            }
        }
        #endregion
        #region SpecVersion
        string IQuaneVelCatalogueNode.SpecVersion
        {
            get
            {
                return m_CCDeviceInfoEntry.FdtVersion.ToString();
            }
        }
        #endregion
        #region SupportedProtocols
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol> IQuaneVelCatalogueNode.SupportedProtocols
        {
            get
            {
                return m_SupportedProtocollCol.AsReadOnly();
            }
        }
        #endregion

        #region UseCaseSupported
        /// <summary>
        /// Maps each use case to one setting: both upload/download cases share
        /// m_UploadDownloadFlag, FrameCommunication, Aquisition and AutomaticModelDifferenceCheck
        /// read the DTM behaviour, and any other case counts as supported. An exception, such as
        /// from a behaviour cleared by Dispose, is shown and yields false.
        /// </summary>
        bool IQuaneVelCatalogueNode.UseCaseSupported(QuaneVelEnumDeviceUseCase usecase)
            {
                bool result = false;
                try
                {
                    PWDebug.TraceIn();
                switch (usecase)
                {
                        case QuaneVelEnumDeviceUseCase.UploadDownload:
                        case QuaneVelEnumDeviceUseCase.UploadDownloadChanged:
                            result = m_UploadDownloadFlag;
                            break;
                    case QuaneVelEnumDeviceUseCase.FrameCommunication:
                        result = m_DtmBehavior.FrameCommunication;
                        break;
                    case QuaneVelEnumDeviceUseCase.Aquisition:
                        result = m_DtmBehavior.IsGeneric;
                        break; 
                    case QuaneVelEnumDeviceUseCase.AutomaticModelDifferenceCheck:
                        result = m_DtmBehavior.UploadAfterTopologyScanAdd;
                        break;
                    default:
                        {
                            result = true;
                            break;
                        }
                }
                    PWDebug.TraceOut();
                }
                catch (Exception ex)
                {
                    PWDebug.ShowException(ex);
                }
                return result;
        }
        #endregion
        #region Vendor
        string IQuaneVelCatalogueNode.Vendor
        {
            get
            {
                return m_CCDeviceInfoEntry.Vendor.Name;
            }
        }
        #endregion

        #region SetVisible

        /// <summary>
        /// Worker side of BeginSetVisible. Only a real change stores the value, raises VisibleEvent
        /// and marks the node changed; an unchanged value still counts as success. The order is
        /// therefore VisibleEvent, ChangedEvent when the flag flips, SetVisibleEvent, and
        /// completion last.
        /// </summary>
        private void ActionSetVisible(object state)
        {
            try
            {
                PWDebug.TraceIn();
            bool bResult = false;
            ActionParameterResult1<bool> pars = (ActionParameterResult1<bool>)state;
            AsyncResult<bool> asy = (AsyncResult<bool>)pars.AsyncResult;
            Exception executeexception = null;
            try
            {
                if(m_Visible != pars.Result1)
                {
                        m_Visible = pars.Result1;
                        if (m_VisibleEvent != null)
                        {
                            m_VisibleEvent(this, new QuaneVelEventBaseArgs());
                        }
                        SetChangeFlag(true);
                }
                bResult = true;
            }
            catch(Exception ex)
                {
                    executeexception = ex;
            }
                if (m_SetVisibleEvent != null)
            {
                    m_SetVisibleEvent(this, new QuaneVelEventActionBaseArgs(pars.InvokeId, bResult, executeexception));
            }
            if (executeexception != null)
            {
                asy.SetAsCompleted(executeexception, false);
            }
            else
                {
                asy.SetAsCompleted(bResult, false);
            }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        /// <summary>
        /// A null invoke id is replaced by an empty string before it reaches the event arguments.
        /// </summary>
        IAsyncResult IQuaneVelCatalogueNode.BeginSetVisible(string invokeid, bool visible, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult1<bool>
                        (new AsyncResult<bool>(callback, state), invokeid ?? "", visible), new WaitCallback(ActionSetVisible));
        }
        bool IQuaneVelCatalogueNode.EndSetVisible(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelCatalogueNode.SetVisibleEvent
        {
            add
            {
                lock (this)
                { m_SetVisibleEvent += value; }
            }
            remove
            {
                lock (this)
                { m_SetVisibleEvent -= value; }
            }
        }
        #endregion
        #region Visible
        /// <summary>
        /// Read without a lock while ActionSetVisible writes it; the reader constructor restores it
        /// from a saved stream.
        /// </summary>
        bool IQuaneVelCatalogueNode.Visible
        {
            get
            {
                return this.m_Visible;
            }
        }
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelCatalogueNode.VisibleEvent
        {
            add
            {
                lock (this)
                { m_VisibleEvent += value; }
            }
            remove
            {
                lock (this)
                { m_VisibleEvent -= value; }
            }
        }
        #endregion
        #endregion
        #region IQuaneVelCatalogueNodeInfo

        #region ClassificationDomain
        /// <summary>
        /// Empty unless the constructor found a classification that lists a device type with this
        /// entry's name.
        /// </summary>
        string IQuaneVelCatalogueNodeInfo.ClassificationDomain
        {
            get
            {
                return m_ClassificationDomain;
            }
        }
        #endregion
        #region Classifications
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelClassification> IQuaneVelCatalogueNodeInfo.Classifications
        {
            get
            {
                return m_ClassificationCol.AsReadOnly();
            }
        }
        #endregion
        #region CurrentDatasetFormat
        /// <summary>
        /// Null when the entry had no current dataset format at construction.
        /// </summary>
        QuaneVelDatasetFormat IQuaneVelCatalogueNodeInfo.CurrentDatasetFormat
        {
            get
            {
                return m_CurrentDatasetFormat;
            }
        }
        #endregion
        #region DataSetFormats
        /// <summary>
        /// Built once under lock(this); a format counts as fully supported only when SupportLevel
        /// equals "full" exactly, since the string comparison is case-sensitive.
        /// </summary>
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelDatasetFormat> IQuaneVelCatalogueNodeInfo.DataSetFormats
        {
            get
            {
                lock (this)
                {
                    if (m_DatasetFormatCol == null)
                    {
                        m_DatasetFormatCol = new List<QuaneVelDatasetFormat>();
                        foreach(SupportedDataSetFormatEntry item in m_CCDeviceInfoEntry.SupportedDataSetFormatInfos)
                        {
							m_DatasetFormatCol.Add(new QuaneVelDatasetFormat(item.ID.ToString(), item.Description, item.SupportLevel == "full"));
						}
                    }
                }
                return m_DatasetFormatCol.AsReadOnly();
            }
        }
        #endregion
        #region DeviceVariants
        /// <summary>
        /// Built once under lock(this); only a Fdt12xTypeInfoProvider with a variant list adds
        /// entries, so any other provider leaves an empty list cached.
        /// </summary>
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelDeviceVariant> IQuaneVelCatalogueNodeInfo.DeviceVariants
        {
            get
            {
                lock (this)
                {
                    if (m_DeciceVariantCol == null)
                    {
                        Fdt12xTypeInfoProvider typepro = TypeInfoProvider as Fdt12xTypeInfoProvider;
                        m_DeciceVariantCol = new List<QuaneVelDeviceVariant>();
                        if (typepro != null && typepro.Fdt12XDeviceTypeVariants != null)
                        {
                            foreach (Fdt12XDeviceTypeVariant item in typepro.Fdt12XDeviceTypeVariants)
                            {
                                m_DeciceVariantCol.Add(new QuaneVelDeviceVariant(item.Variant, item.VariantInfo, item.OrderCode));
                            }
                        }
                    }
                }
                return m_DeciceVariantCol.AsReadOnly();
            }
        }
        #endregion
        #region Documents
        /// <summary>
        /// Unlike the other lists this one is rebuilt on every call and replaces m_DocumentCol, so
        /// each call returns a wrapper over a fresh list. Every help entry is classed as a user
        /// manual, with its LCID converted to a long and empty strings passed for two further text
        /// arguments.
        /// </summary>
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelDocument> IQuaneVelCatalogueNodeInfo.Documents
        {
            get
            {
                lock (this)
                {
                        m_DocumentCol = new List<QuaneVelDocument>();
                       foreach(HelpInfo item in m_CCDeviceInfoEntry.HelpInfos)
                       {
                            m_DocumentCol.Add(new QuaneVelDocument(item.Label, item.Help, QuaneVelEnumDocumentClassification.UserManual, Convert.ToInt64(item.LCID), item.FileUrl, "", "", item.Parameters));
                       }
                }
                return m_DocumentCol.AsReadOnly();
            }
        }
        #endregion
        #region GetIdentificationInformation

        /// <summary>
        /// Worker side of BeginGetIdentificationInformation; the requested protocol id arrives as
        /// Result1, and the result is an object whose shape depends on the entry's FDT version.
        /// </summary>
        private void ActionGetIdentificationInformation(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult1<string> pars = (ActionParameterResult1<string>)state;
                AsyncResult<object> asy = (AsyncResult<object>)pars.AsyncResult;
                Exception executeexception = null;
                object identifikationData = null;
                bool bResult = false;
                try
                {
					// In case of a 1.2 device with only one protocol the Protocol ID can be empty
					// so store valid identfication information in the device identification entry
					// even if the protocol ID is empty. So, we have to additionally test the FdtXml
					// type, if the FDT version is 1.2.
				    if (m_CCDeviceInfoEntry.FdtVersion.ToString() == "1.2.1.0"
						|| m_CCDeviceInfoEntry.FdtVersion.ToString() == "1.2.0.0")	
					{
						identifikationData = "";
						foreach (DeviceIdentificationEntry item in m_CCDeviceInfoEntry.DeviceIdentifications)
						{
							// ProtocolID.Value is compared to the requested id as text, so both
							// strings must be equal character for character.
							if (item.ProtocolID.Value == pars.Result1)
							{
								if (!string.IsNullOrEmpty(item.FDTXmlType))
								{
									identifikationData = item.FdtXml;
								}
								bResult = true;
								break;
							}
						}
					} // if FDT 1.2

					else if (m_CCDeviceInfoEntry.FdtVersion.ToString() == "2.0.0.0")
					{
						Fdt.BusCategory busCat = null;
						Guid protocolID = new Guid(pars.Result1);
						foreach (ProtocolEntry item in m_CCDeviceInfoEntry.RequiredProtocols)
						{
						    if (item.ProtocolId == protocolID)
							{
								busCat = new Fdt.BusCategory(protocolID, item.Name, Fdt.BusCategory.CategoryType.WellKnown);
								break;
							}
						}

						// With no matching required protocol, or a null query result, the result
						// stays null; otherwise the DeviceIdentInfo array is returned as a
						// read-only list.
						if (busCat != null)
						{
							Fdt.Dtm.DeviceIdentInfo[] diis = ((clsPWDO)m_PWDO).CCDtmCatalog.DeviceIdentInfoByProtocolQuery(this.DeviceInfoEntry.Id, busCat);
							if (diis != null)
							{
								List < Fdt.Dtm.DeviceIdentInfo > identinfos = new List<Fdt.Dtm.DeviceIdentInfo>(diis);
								identifikationData = identinfos.AsReadOnly();
							}
						}
					}

                }
                catch (Exception ex)
                {
                    executeexception = ex;
                }
                // Versions other than the three tested leave the result null and success false.
                // bResult is set only in the 1.2 branch, so for 2.0 the event's success flag stays
                // false and the list reaches callers through EndGetIdentificationInformation.
                if (m_GetIdentificationInformationEvent != null)
                {
                    m_GetIdentificationInformationEvent(this, new QuaneVelEventActionIdentificationInformationArgs(pars.InvokeId, bResult, executeexception, identifikationData));
                }
                if (executeexception != null)
                {
                    asy.SetAsCompleted(executeexception, false);
                }
                else
                {
                    asy.SetAsCompleted(identifikationData, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        IAsyncResult IQuaneVelCatalogueNodeInfo.BeginGetIdentificationInformation(string invokeid, string protocollid, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult1<string>
                        (new AsyncResult<object>(callback, state), invokeid, protocollid), new WaitCallback(ActionGetIdentificationInformation));
        }
        object IQuaneVelCatalogueNodeInfo.EndGetIdentificationInformation(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<object>(asyncResult);
        }
        event EventHandler<QuaneVelEventActionIdentificationInformationArgs> IQuaneVelCatalogueNodeInfo.GetIdentificationInformationEvent
        {
            add
            {
                lock (this)
                { m_GetIdentificationInformationEvent += value; }
            }
            remove
            {
                lock (this)
                { m_GetIdentificationInformationEvent -= value; }
            }
        }
        #endregion
        #region SupportedScanProtocols
        System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol> IQuaneVelCatalogueNodeInfo.SupportedScanProtocols
        {
            get
            {
                return m_DtmBehavior.SupportedScanProtocols;
            }
        }
        #endregion

        #region GetUserInterfaceInfo

        /// <summary>
        /// Worker side of BeginGetUserInterfaceInfo. Unlike the other actions it raises no event,
        /// and the typinfo string passed in as Result2 is not consulted.
        /// </summary>
        private void ActionGetUserInterfaceInfo(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> pars = (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;
                AsyncResult<QuaneVelUserInterfaceInformation> asy = (AsyncResult<QuaneVelUserInterfaceInformation>)pars.AsyncResult;
                Exception executeexception = null;
                QuaneVelUserInterfaceInformation uiinfo = null;
                try
                {
                    // Only the description type (the DTM info dialog the catalogue asks for) has a control; any other type completes with null.
                    switch (pars.Result1)
                    {
                        case QuaneVelEnumUserinterfaceType.DESCRIPTION:
                        case QuaneVelEnumUserinterfaceType.DTMInfoDialog:
                            {
                                // The control is named by its full type name string rather than
                                // created here.
                                uiinfo = new QuaneVelUserInterfaceInformation("PWDO_FDT.Controls.ctrlAboutCatalogueNode");
                                break;
                            }
                        default:
                            {
                                break;
                            }
                    }
                }
                catch (Exception ex)
                {
                    executeexception = ex;
                }
                if (executeexception != null)
                {
                    asy.SetAsCompleted(executeexception, false);
                }
                else
                {
                    asy.SetAsCompleted(uiinfo, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        /// <summary>
        /// An empty invoke id is passed, since no event carries it for this action.
        /// </summary>
        IAsyncResult IQuaneVelControlInformation.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>
                        (new AsyncResult<QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo), new WaitCallback(ActionGetUserInterfaceInfo));
        }
        QuaneVelUserInterfaceInformation IQuaneVelControlInformation.EndGetUserInterfaceInfo(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
        }
        #endregion
        #endregion
        #region QuaneVel Internal

        /// <summary>
        /// The descriptor id is the id given to the constructor, not the DTM id built from root
        /// path and ProgId.
        /// </summary>
        protected override string IQuaneVelDescriptor_id
        {
            get
            {
                return m_Id;
            }
        }
        #region Name
        /// <summary>
        /// The internal name is the DTM ProgId, while the public Name is the entry's device type
        /// name.
        /// </summary>
        protected override string IQuaneVelInfomation_Name
        {
            get
            {
                return m_CCDeviceInfoEntry.DTM.ProgId;
            }
        }
        #endregion
 
        #region GetPersistentData

        /// <summary>
        /// Serializes the node for the internal persistence path into a PWDataWriter stream headed
        /// CATALOGUENODE version 1: Version, Name, DeviceId, then the persistent pairs numbered
        /// from 1 as DataIdN and DataN, then Visible. The PWDataReader constructor reads this same
        /// layout back, so two stored entries become DataId1, Data1, DataId2, Data2, and the reader
        /// stops at DataId3.
        /// </summary>
        private void ActionGetPersistentDataInt(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameter pars = (ActionParameter)state;
                AsyncResult<string> asy = (AsyncResult<string>)pars.AsyncResult;
                Exception executeexception = null;
                string descriptiondata = "";
                try
                {
                    MemoryStream datastream = null;
                    PWDataWriter dataw = null;
                    int i = 0;

                    datastream = new MemoryStream();
                    dataw = new PWDataWriter(datastream, "CATALOGUENODE", "1");

                    dataw.AddData("Version", "1");
                    dataw.AddData("Name", m_CCDeviceInfoEntry.Name);
                    dataw.AddData("DeviceId", m_Id);
                    foreach (KeyValuePair<string, string> item in m_PersDataCol)
                    {
                        i++;
                        dataw.AddData("DataId" + i.ToString(), item.Key);
                        dataw.AddData("Data" + i.ToString(), item.Value);
                    }
                    dataw.AddData("Visible", m_Visible);

                    // Writer and stream are closed before the bytes are taken;
                    // MemoryStream.ToArray still returns the contents after Close.
                    dataw.Close();
                    datastream.Close();
                    // The change flag is cleared only after writing has succeeded, so a failure
                    // leaves the node marked changed; clearing it raises ChangedEvent if it was
                    // set.
                    SetChangeFlag(false);
                    // The written bytes are decoded as UTF-8 and returned as the persistent
                    // string.
                    descriptiondata = Encoding.UTF8.GetString(datastream.ToArray());

                }
                catch (Exception ex)
                {
                    executeexception = ex;
                }

                if (executeexception != null)
                {
                    asy.SetAsCompleted(executeexception, false);
                }
                else
                {
                    asy.SetAsCompleted(descriptiondata, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        /// <summary>
        /// Uses the plain ActionParameter with an empty invoke id; this path raises no event and
        /// only completes the AsyncResult&lt;string&gt;.
        /// </summary>
        IAsyncResult IQuaneVelCatalogueNodeInt.BeginGetPersistentData( AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<string>(callback, state), "")
                                                       , new WaitCallback(ActionGetPersistentDataInt));
        }
        string IQuaneVelCatalogueNodeInt.EndGetPersistentData(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionString(asyncResult);
        }
        #endregion
        #endregion

        #region Privat

        #region members

        /// <summary>
        /// Handler fields behind the explicit events; add and remove lock this, and each action
        /// raises its handler only when the field is non-null.
        /// </summary>
        private EventHandler<QuaneVelEventBaseArgs> m_ChangedEvent = null;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetVisibleEvent = null;
        private EventHandler<QuaneVelEventActionPersistentDataArgs> m_GetPersistentDataEvent = null;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetPersistentDataEvent = null;
        private EventHandler<QuaneVelEventBaseArgs> m_VisibleEvent = null;
        private EventHandler<QuaneVelEventActionIdentificationInformationArgs> m_GetIdentificationInformationEvent = null;

        private IQuaneVelDeviceInt m_PWDO = null;
        private OEMFDTContainer.Runtime.DTMCatalogData.DeviceTypeInfoEntry m_CCDeviceInfoEntry = null;
        /// <summary>
        /// Created on first use by the TypeInfoProvider property; read the field through that
        /// property.
        /// </summary>
        private OEMFDTContainer.Runtime.TypeInfoProvider m_CCTypeInfoProvider = null;
        /// <summary>
        /// Persistent strings keyed by descriptor Id; this same instance is the lock for the
        /// dictionary in the reader constructor and in the get and set actions.
        /// </summary>
        private Dictionary<string, string> m_PersDataCol = null;
        /// <summary>
        /// Set by SetPersistentData and by a visibility change, cleared by the internal
        /// serialization; changed only through SetChangeFlag, so every flip raises ChangedEvent.
        /// </summary>
        private bool m_Changed = false;
        /// <summary>
        /// Null means not built yet; Description stores an empty string when nothing is found, so
        /// the lookup runs once.
        /// </summary>
        private string m_Description = null;
        private List<QuaneVelProtocol> m_SupportedProtocollCol = null;
        private List<QuaneVelProtocol> m_RequiredProtocollCol = null;
        private List<QuaneVelClassification> m_ClassificationCol = null;
        private QuaneVelDatasetFormat m_CurrentDatasetFormat = null;
        /// <summary>
        /// Lazy caches where null means not built yet; m_DocumentCol is overwritten on every
        /// Documents call instead.
        /// </summary>
        private List<QuaneVelDatasetFormat> m_DatasetFormatCol = null;
        private List<QuaneVelDeviceVariant> m_DeciceVariantCol = null;
        private List<QuaneVelDocument> m_DocumentCol = null;
        private clsDtmBehavior m_DtmBehavior = null;
        /// <summary>
        /// Set true by the constructor and answered for both upload/download use cases.
        /// </summary>
        private bool m_UploadDownloadFlag = false;
        /// <summary>
        /// Defaults to true, overwritten by the reader constructor and by ActionSetVisible.
        /// </summary>
        private bool m_Visible = true;
        private Icon m_DeviceIcon = null;
        private string m_ClassificationDomain = "";
        private string  m_Id = "";
        private string m_DTMId = "";
        #endregion
        #region methods
        /// <summary>
        /// Lets assembly code switch the upload/download answer of UseCaseSupported; neither an
        /// event nor the change flag is raised.
        /// </summary>
        internal void SetUploadDownloadFlag(bool newvalue)
        {
            m_UploadDownloadFlag = newvalue;
        }
        #endregion
        #region propertique
        /// <summary>
        /// Gives assembly code direct access to the wrapped entry;
        /// ActionGetIdentificationInformation uses it for the entry Id in the catalog query.
        /// </summary>
        internal OEMFDTContainer.Runtime.DTMCatalogData.DeviceTypeInfoEntry DeviceInfoEntry
        {
            get
            {
                return m_CCDeviceInfoEntry;
            }
        }
        /// <summary>
        /// Created from the entry on first use and cached under lock(this), so each node holds one
        /// provider; Description, DeviceBitmap and DeviceVariants each cast it to the provider type
        /// they need.
        /// </summary>
        internal OEMFDTContainer.Runtime.TypeInfoProvider TypeInfoProvider
        {
            get
            {
                lock(this)
                {
                    if(m_CCTypeInfoProvider == null)
                    {
                        m_CCTypeInfoProvider = OEMFDTContainer.Runtime.TypeInfoProvider.Create(m_CCDeviceInfoEntry);
                    }
                }
                return m_CCTypeInfoProvider;
            }
        }
        internal clsDtmBehavior DtmBehavior
            {
            get
            {
                return m_DtmBehavior;
            }
        }
        #endregion
        #endregion

  
    }
}

/*
 * Builds the display and device data of an FDT project node and serves its asynchronous requests
 * for UI and diagnosis data. The bus address comes from the DTM proxy: an FDT 1.2x proxy reports
 * it directly, and an FDT 2 proxy reports it for the protocol shared with the first parent. Tag
 * name changes flow in a fixed order: the proxy's TAG, then the caption, then the tag name and
 * caption events, then the change state. The Begin/End pairs queue private Action methods through
 * AsyncResultFactory, and each Action completes the AsyncResult it was handed. Diagnosis results
 * pass through a pending-result field that one lock on the instance guards, so a finished or
 * cancelled update completes the caller's result at most once.
 */
using OEMFDTContainer.Runtime;
using OEMFDTContainer.Runtime.Exceptions;
using Fdt.Dtm.Functions;
using Fdt.Dtm.Network;
using System;
using System.Text;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWID.Intern;
using PWID.Intern.Interfaces;
using PWDO_FDT.Classes.Helpers;
using PWUtil5;
using PWDO_FDT.Interfaces;
using System.Windows.Forms;

namespace PWDO_FDT.Classes
{
    public partial class clsProjectNode : clsPWBase, IQuaneVelProjectNode, IQuaneVelDescriptor, IQuaneVelNodePersistentData, IQuaneVelProjectNodeDiagnosis, IQuaneVelProjectNodeDiagnosisInt, IQuaneVelProjectNodeInt, IQuaneVelControlInformation1, IQuaneVelControlInformation, IPropertySupport
    {
        /// <summary>
        /// Returns every address the DTM reports, joined by single spaces, or an empty string if
        /// there is no DTM list item, no proxy or no address. For example, one bus address with
        /// BusAddressString "3" and a second with an empty string whose XML holds a ModbusSerial
        /// slaveAddress of "17" give "3 17".
        /// </summary>
        private string GetAddress()
        {
            var retval = new StringBuilder();
            if (m_CCDtmListItem != null)
            {
                // The using block disposes the wrapper on every path, including when the catch
                // below swallows an exception.
                using (var proxywrapper = GetProxyWrapper())
                {
                    var proxy = proxywrapper.GetProxy();
                    if (proxy != null)
                    {
                        var proxyfdt12x = proxy as IFDT12xDTMProxy;
                        if (proxyfdt12x != null)
                        {
                            // A RuntimeFrameException ends the scan quietly, and any addresses
                            // already appended are still returned.
                            try
                            {
                                foreach (var ba in proxyfdt12x.BusAddress)
                                {
                                    string addr = ba.BusAddressString;
                                    // The bus XML is consulted only when the plain address string
                                    // is empty, so a non-empty BusAddressString always wins.
                                    if (string.IsNullOrEmpty(addr) && !string.IsNullOrEmpty(ba.BusInformationXml))
                                    {
                                        // search for address in xml for special busses
                                        PWUtil5.clsXml busxml = null;
                                        // XML that fails to load leaves busxml null, and that
                                        // entry adds nothing instead of aborting the whole scan.
                                        try
                                        {
                                            busxml = new PWUtil5.clsXml();
                                            busxml.XmlStream = ba.BusInformationXml;
                                        }
                                        catch
                                        {
                                            busxml = null;
                                        }
                                        if (busxml != null && busxml.DocumentElement.LocalName == "UserDefinedBus")
                                        {
                                            // Child elements are examined in document order. The
                                            // first of the three known kinds that yields a
                                            // non-empty address stops the scan through the break
                                            // below.
                                            foreach (System.Xml.XmlNode node in busxml.DocumentElement.ChildNodes)
                                            {
                                                if (node is System.Xml.XmlElement)
                                                {
                                                    System.Xml.XmlElement xe = null;
                                                    switch (node.LocalName)
                                                    {
                                                        case "ListOfH1NmaVfds": // MB+ H1
                                                            xe = (System.Xml.XmlElement)node;
                                                            if (xe.OuterXml != "")
                                                            {
                                                                // The address comes from the nodeId of the first
                                                                // H1NmaVfd, read through the x and fftypes namespace
                                                                // prefixes. If the query finds nothing, the third
                                                                // argument makes it return an empty string.
                                                                addr = new PWUtil5.clsXml() { XmlStream = xe.OuterXml }.GetInformation("x:ListOfH1NmaVfds/x:H1NmaVfd/fftypes:nodeId", null, "");
                                                            }
                                                            break;

                                                        case "ModbusTCP": // Modbus TCP
                                                            xe = (System.Xml.XmlElement)node;
                                                            if (xe.HasAttribute("tcpAddress"))
                                                            {
                                                                addr = xe.Attributes["tcpAddress"].Value;
                                                            }
                                                            break;

                                                        case "ModbusSerial": // Modbus Serial
                                                            xe = (System.Xml.XmlElement)node;
                                                            if (xe.HasAttribute("slaveAddress"))
                                                            {
                                                                addr = xe.Attributes["slaveAddress"].Value;
                                                            }
                                                            break;
                                                    }
                                                    if (!string.IsNullOrEmpty(addr))
                                                    {
                                                        // This break leaves the child-node loop, not the
                                                        // switch, because the switch has already ended.
                                                        break;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    // Entries that are still empty are skipped, so no doubled or
                                    // leading spaces appear.
                                    if (!string.IsNullOrEmpty(addr))
                                    {
                                        if (retval.Length != 0)
                                        {
                                            retval.Append(" ");
                                        }
                                        retval.Append(addr);
                                    }
                                }
                            }
                            catch (RuntimeFrameException)
                            {
                            }
                        }
                        else
                        {
                            // for FDT2 DTMs get the address info of the protocol shared with the parent
                            var proxyfdt2 = proxy as IFDT2DTMProxy;
                            if (proxyfdt2 != null)
                            {
                                var parentcol = ((IQuaneVelProjectNode)this).Parents;
                                if (parentcol != null)
                                {
                                    // Only the first parent counts, even if the collection holds
                                    // more.
                                    if (parentcol.Count > 0)
                                    {
                                        var supportedProtocols = parentcol[0].CatalogueObject.SupportedProtocols;
                                        var requiredProtocols = m_CatalogueNode.RequiredProtocols;
                                        if (supportedProtocols != null && supportedProtocols.Count > 0 && requiredProtocols != null && requiredProtocols.Count > 0)
                                        {
                                            QuaneVelProtocol foundprotocol = null;
                                            // The parent's supported protocols form the outer
                                            // loop, so when several protocols match, the one
                                            // listed first by the parent is chosen.
                                            foreach (var supprotocol in supportedProtocols)
                                            {
                                                foreach (var reqprotocol in requiredProtocols)
                                                {
                                                    if (supprotocol.Id == reqprotocol.Id)
                                                    {
                                                        foundprotocol = supprotocol;
                                                        break;
                                                    }
                                                }
                                                if (foundprotocol != null)
                                                {
                                                    break;
                                                }
                                            }

                                            if (foundprotocol != null)
                                            {
                                                // The protocol Id must be a GUID string, because new
                                                // Guid throws on any other format and no handler
                                                // encloses this call.
                                                var addrinfo = proxyfdt2.GetAddressInfo(new Guid(foundprotocol.Id));
                                                if (addrinfo != null)
                                                {
                                                    foreach (var deviceaddress in addrinfo.DeviceAddresses)
                                                    {
                                                        if (retval.Length != 0)
                                                        {
                                                            retval.Append(" ");
                                                        }
                                                        retval.Append(deviceaddress.Address);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }            
            return retval.ToString();
        }

        /// <summary>
        /// Stores a new change state and raises the change state event only when the stored value
        /// actually differs. While either the comment flag or the persistent data flag is set,
        /// every request is promoted to ChangedDownload. This method alone therefore cannot leave
        /// ChangedDownload once either flag is true.
        /// </summary>
        private void SetChangeState(PWID.Enumerations.QuaneVelEnumNodeChangeState value)
        {
            if(m_CommentChanged | m_PersistentDataChanged)
            {
                value = PWID.Enumerations.QuaneVelEnumNodeChangeState.ChangedDownload;
            }
            if (value != m_ChangeState)
            {
                this.m_ChangeState = value;
                // ChangedDownload and ChangedWriteBack mark the persistent data as dirty and stamp
                // the change date. Any other state clears the dirty flag and keeps the old date.
                if (value == PWID.Enumerations.QuaneVelEnumNodeChangeState.ChangedDownload | value == PWID.Enumerations.QuaneVelEnumNodeChangeState.ChangedWriteBack)
                {
                    this.m_PersistentDataChanged = true;
                    m_ChangeDate = DateTime.Now;
                }
                else
                {
                    this.m_PersistentDataChanged = false;
                }
                if (m_ChangeStateEvent != null)
                {
                    m_ChangeStateEvent(this, new QuaneVelEventBaseArgs());
                }
            }
        }

        /// <summary>
        /// update the caption for treeview
        /// </summary>
        /// <param name="docallbacks">if true, the callbacks will be executed</param>
        internal void UpdateCaption(bool docallbacks)
        {
            // Builds the caption as "<tag>" followed by the catalogue name. For example, tag
            // "TT101" and catalogue name "Transmitter" give "<TT101>Transmitter". A failed proxy
            // load appends "<LOAD ERROR>". With no tag, the angle brackets are left out.
            string str = "";
            if (m_Tagname != "")
            {
                str += (str != "" ? ", " : "") + m_Tagname;
            }
            if (str != "")
            {
                str = "<" + str + ">";
            }

            if (m_CatalogueNode != null)
            {
                str += m_CatalogueNode.Name;
            }
            if (m_CCProxyWrapper.ErrorOccured)
            {
                str += "<LOAD ERROR>";
            }

            // The caption event fires only on a real change and only if docallbacks is true. The
            // stored caption is updated either way, so a silent update followed by a repeat call
            // raises nothing.
            if (str != m_Caption)
            {
                m_Caption = str;
                if (docallbacks)
                {
                    OnCaptionEvent();
                }
            }
        }

        /// <summary>
        /// The caption is recalculated with callbacks first, so listeners receive the caption event
        /// before the tag name event.
        /// </summary>
        private void OnTagnameEvent()
        {
            UpdateCaption(true);
            if (m_TagnameEvent != null)
            {
                m_TagnameEvent(this, new QuaneVelEventBaseArgs());
            }
        }

        private void OnCaptionEvent()
        {
            if (m_CaptionEvent != null)
            {
                m_CaptionEvent(this, new QuaneVelEventBaseArgs());
            }
        }

        /// <summary>
        /// Searches the function tree depth-first and returns the first ExecutableFunction whose
        /// FunctionId matches. Groups are descended recursively. Any other item type, or no match,
        /// yields null.
        /// </summary>
        private FunctionItem GetFunctionItem(FunctionItem item, int functionid)
        {
            FunctionItem retval = null;
            if (item is FunctionGroup)
            {
                foreach (var fitem in ((FunctionGroup)item).FunctionItems)
                {
                    retval = GetFunctionItem(fitem, functionid);
                    if (retval != null)
                    {
                        break;
                    }
                }
            }
            else
            {
                var fitem = item as ExecutableFunction;
                if (fitem != null && fitem.FunctionId == functionid)
                {
                    retval = item;
                }
            }
            return retval;
        }

        /// <summary>
        /// Reads the DTM's function tree from the proxy and searches each top-level item in order.
        /// Returns null if there is no DTM list item or proxy, if reading DTMFunctions throws (the
        /// error is only traced), or if no function matches.
        /// </summary>
        private FunctionItem GetFunctionItem(int functionid)
        {
            FunctionItem retval = null;
            FunctionInfo info = null;
            if (m_CCDtmListItem != null)
            {
                using (var proxywrapper = GetProxyWrapper())
                {
                    var proxy = proxywrapper.GetProxy();
                    if (proxy != null)
                    {
                        try
                        {
                            info = proxy.DTMFunctions;
                        }
                        catch (Exception ex)
                        {
                            PWDebug.ShowData(this, 1, "IDTMProxy.DTMFunctions Error: " + ex.Message);
                        }
                    }
                }

                // The tree is walked after the proxy wrapper has been disposed, using the
                // FunctionInfo that was already fetched.
                if (info != null && info.FunctionItems != null)
                {
                    foreach (var fworker in info.FunctionItems)
                    {
                        retval = GetFunctionItem(fworker, functionid);
                        if (retval != null)
                        {
                            break;
                        }
                    }
                }
            }
            return retval;
        }

        /// <summary>
        /// Two encodings are accepted. CFUNCTIONIDPREFIX followed by an integer (for example the
        /// prefix plus "12") is looked up as function id 12 in the DTM's tree. Any other non-empty
        /// text is deserialized as a DocumentFunction. A prefix followed by non-numeric text
        /// returns null.
        /// </summary>
        internal FunctionItem GetFunctionItem(string funcinfo)
        {
            FunctionItem retval = null;
            if (!string.IsNullOrEmpty(funcinfo))
            {
                if (funcinfo.StartsWith(CFUNCTIONIDPREFIX))
                {
                    int functionid = 0;
                    if (int.TryParse(funcinfo.Substring(CFUNCTIONIDPREFIX.Length), out functionid))
                    {
                        retval = GetFunctionItem(functionid);
                    }
                }
                else
                {
                    retval = clsFdtHelpers.Deserialize<DocumentFunction>(funcinfo);
                }
            }
            return retval;
        }

        /// <summary>
        /// Accepts the control only while the execute mode is GetControl, checked and stored under
        /// m_ControlItemLock. The return value tells the caller whether the control was taken.
        /// </summary>
        internal bool SetGetWindowControlUserControl(Controls.ctrlFDTUserControl ctrl)
        {
            var retval = false;
            lock (m_ControlItemLock)
            {
                if (m_ExecuteFunctionMode == enumExecuteFunctionMode.GetControl)
                {
                    m_ControlItemUserControl = ctrl;
                    retval = true;
                }
            }
            return retval;
        }

        /// <summary>
        /// Replaces the parent collection with at most one parent, so passing null leaves it empty.
        /// GetAddress relies on the first entry for FDT 2 protocol matching.
        /// </summary>
        internal void SetParentNode(IQuaneVelProjectNode parentnode)
        {
            lock (m_ParentCol)
            {
                m_ParentCol.Clear();
                if (parentnode != null)
                {
                    m_ParentCol.Add(parentnode);
                }
            }
        }

        /// <summary>
        /// A null item clears only the stored item. The system tag, icon and caption keep their
        /// previous values.
        /// </summary>
        internal void SetDTMListItem(IDTMListItem dtmlistitem, bool docallbacks)
        {
            m_CCDtmListItem = dtmlistitem;
            if (m_CCDtmListItem != null)
            {
                // The DTM id becomes the node's system tag, which the descriptor id property
                // returns.
                m_SystemTag = m_CCDtmListItem.DTMID;
                m_Icon = m_CCDtmListItem.DeviceIcon;
                UpdateCaption(docallbacks);
            }
        }

        /// <summary>
        /// Unloads every window whose Source is this node and stops at the first window that
        /// refuses. Only when all unload does it destroy the proxy and mark deletion active. On
        /// false, nothing is destroyed and windows already unloaded stay closed.
        /// </summary>
        internal bool PrepareDeleteNode()
        {
            var retval = true;
            // unload all windows
            var coll = m_PWDOInt.PWPOUiKernel.WindowCollection;
            foreach (var win in coll)
            {
                if (win.Source == this)
                {
                    retval = AsyncActionHelper.UnloadWindow(win);
                    if (!retval)
                    {
                        break;
                    }
                }
            }

            if (retval)
            {
                m_CCProxyWrapper.DestroyProxy();
            }

            if (retval)
            {
                m_DeleteActive = true;
            }
            return retval;
        }

        /// <summary>
        /// Clears only the deletion flag. It does not recreate the proxy that PrepareDeleteNode
        /// destroyed.
        /// </summary>
        internal void CancelDeleteNode()
        {
            m_DeleteActive = false;
        }

        /// <summary>
        /// Takes the pending open-window result and clears it under the lock, so only the first
        /// call completes it. A later call, or a call with nothing pending, does nothing. The
        /// window id is passed on success and the exception otherwise.
        /// </summary>
        internal void OnOpenWindow(string id, Exception exception)
        {
            AsyncResult<string> ar = null;

            lock (m_OpenWindowResultLockObject)
            {
                ar = m_OpenWindowResult;
                m_OpenWindowResult = null;
            }
            if (ar != null)
            {
                if (exception == null)
                {
                    ar.SetAsCompleted(id, false);
                }
                else
                {
                    ar.SetAsCompleted(exception, false);
                }
            }
        }

        /// <summary>
        /// Does nothing if the tag name is unchanged. Otherwise it stores the tag locally,
        /// optionally pushes it to the DTM, raises the tag name and caption events, and marks the
        /// node CHANGED, which SetChangeState may promote to ChangedDownload.
        /// </summary>
        internal void SetTagname(string tagname, bool dtmupdate)
        {
            if (m_Tagname != tagname)
            {
                // update and raise tagname event
                m_Tagname = tagname;
                if (dtmupdate && m_CCDtmListItem != null)
                {
                    // Change events stay blocked while TAG is written to the proxy. Only the call
                    // that set the block clears it, so a nested call does not unblock events early
                    // for the outer one.
                    var blockevent = false;
                    lock (m_ChangeEventBlockedLockObject)
                    {
                        if (!m_ChangeEventBlocked)
                        {
                            m_ChangeEventBlocked = true;
                            blockevent = true;
                        }
                    }

                    try
                    {
                        using (var proxywrapper = GetProxyWrapper())
                        {
                            var proxy = proxywrapper.GetProxy();
                            if (proxy != null)
                            {
                                proxy.TAG = m_Tagname;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed proxy update is reported to the error handler. The local tag
                        // name is still kept and the events below are still raised.
                        this.m_PWDOInt.PWBO.ErrorHandler.BeginAdd(clsGuid.GetGuid(false), this, modMessage.GetMessage(this.m_PWDOInt.PWMainLanguage, enumMessage.UpdateTagNameFailed, ex.Message), null, null);
                    }
                    if (blockevent)
                    {
                        lock (m_ChangeEventBlockedLockObject)
                        {
                            m_ChangeEventBlocked = false;
                        }
                    }
                }
                OnTagnameEvent();
                SetChangeState(PWID.Enumerations.QuaneVelEnumNodeChangeState.CHANGED);
            }
        }

        internal IDTMListItem DTMListItem
        {
            get
            {
                return m_CCDtmListItem;
            }
        }
        internal clsPWDO PWDO
        {
            get
            {
                return m_PWDOInt;
            }
        }

        #region IQuaneVelControlInformation
        //IQuaneVelControlInformation members

        private void ActionGetUserInterfaceInfo(object state)
        {
            // Runs as the action that BeginGetUserInterfaceInfo queues. Result1 and Result2 of the
            // parameter carry the requested type and typinfo. The outer catch only traces
            // exceptions thrown outside the inner try.
            try
            {
                PWUtil5.PWDebug.TraceIn();
                var param = state as ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>;

                var ar = param.AsyncResult as AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation>;
                Exception exception = null;
                PWID.Classes.QuaneVelUserInterfaceInformation ret = null;
                PWID.Enumerations.QuaneVelEnumUserinterfaceType typ = param.Result1;
                string typinfo = param.Result2;
                try
                {

                    switch (typ)
                    {
                        case PWID.Enumerations.QuaneVelEnumUserinterfaceType.PWID_UI_PRINTING:
                            // The print window of a report: typinfo "<report UI type>|<report typinfo>", as DoPrint gives it.
                            ret = new PWID.Classes.QuaneVelUserInterfaceInformation(typeof(QuaneVel.Print.ctrlPWPrint).FullName, PWID.Enumerations.QuaneVelEnumWindowDisplayTyp.Docked, typ, typinfo);
                            break;
                        case PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTUserControl:
                            // The request's type and typinfo are replaced by those of the DTM's
                            // default function before the properties control is described.
                            GetDefaultFunctionInfo(out typ, out typinfo);
                            ret = new PWID.Classes.QuaneVelUserInterfaceInformation(typeof(PWDO_FDT.Controls.ctrlProperties).FullName, PWID.Enumerations.QuaneVelEnumWindowDisplayTyp.Docked, typ, typinfo);
                            break;

                        case PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTUserControlDeviceProperties:
                        {
                            ret = new PWID.Classes.QuaneVelUserInterfaceInformation(typeof(PWDO_FDT.Controls.ctrlProperties).FullName, PWID.Enumerations.QuaneVelEnumWindowDisplayTyp.Docked, PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTUserControlDeviceProperties, "");
                            break;
                        }
                        case PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTScanList:
                            // The scan list is described only for the CSCANLIST typinfo. Any other
                            // typinfo, and any type not listed here, completes with a null result.
                            if (param.Result2 == CSCANLIST)
                            {
                                ret = new PWID.Classes.QuaneVelUserInterfaceInformation(typeof(Controls.ctrlScanList).FullName, PWID.Enumerations.QuaneVelEnumWindowDisplayTyp.Docked, PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTScanList, CSCANLIST);
                            }
                            break;
                    }
                }
                catch (Exception ex)
                {
                    exception = ex;
                }

                // The exception is forwarded through the AsyncResult instead of being thrown, so
                // the caller receives it via EndGetUserInterfaceInfo.
                if (exception != null)
                {
                    ar.SetAsCompleted(exception, false);
                }
                else
                {
                    ar.SetAsCompleted(ret, false);
                }
                PWUtil5.PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWUtil5.PWDebug.ShowException(ex);
            }
        }

        IAsyncResult IQuaneVelControlInformation.BeginGetUserInterfaceInfo(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
        {
            // The caller's callback and state are wrapped in a new AsyncResult, and the action
            // receives that result together with the type and typinfo.
            return AsyncResultFactory.StartAction(new ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>(new AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo), ActionGetUserInterfaceInfo);
        }

        PWID.Classes.QuaneVelUserInterfaceInformation IQuaneVelControlInformation.EndGetUserInterfaceInfo(IAsyncResult asyncResult)
        {
            // Hands the asyncResult from BeginGetUserInterfaceInfo back to
            // AsyncResultFactory.EndAction for the QuaneVelUserInterfaceInformation that the
            // action completed it with.
            return AsyncResultFactory.EndAction<PWID.Classes.QuaneVelUserInterfaceInformation>(asyncResult);
        }
        #endregion

        #region IQuaneVelControlInformation1
        //IQuaneVelControlInformation1 members
        private void ActionGetEditUIInterfaceInfo(object state)
        {
            // Describes the edit UI with a null control type. It falls back to
            // FDTUserControlDeviceProperties with empty typinfo when there is no default function
            // or no menu item matches it.
            try
            {
                PWUtil5.PWDebug.TraceIn();
                var param = state as ActionParameter;

                var ar = param.AsyncResult as AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation>;
                Exception exception = null;
                PWID.Classes.QuaneVelUserInterfaceInformation ret = null;
                try
                {
                    PWID.Enumerations.QuaneVelEnumUserinterfaceType typ = PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTUserControlDeviceProperties;
                    string typinfo = "";

                    // check for menu windows
                    var defaultfunctionid = GetDefaultFunctionId();
                    if (defaultfunctionid.HasValue)
                    {
                        var menuitemcol = GetMenuDevice();
                        // The loop does not stop at a match, so if several menu items carry the
                        // default function id, the last one decides the type and typinfo.
                        foreach (clsFunctionMenuItem menuitem in menuitemcol)
                        {
                            if(menuitem.FunctionId == defaultfunctionid)
                            {
                                typ = menuitem.UiTyp;
                                typinfo = menuitem.UiTypInfo;
                            }
                        }
                    }

                    ret = new PWID.Classes.QuaneVelUserInterfaceInformation(null, PWID.Enumerations.QuaneVelEnumWindowDisplayTyp.Docked, typ, typinfo);
                }
                catch (Exception ex)
                {
                    exception = ex;
                }

                if (exception != null)
                {
                    ar.SetAsCompleted(exception, false);
                }
                else
                {
                    ar.SetAsCompleted(ret, false);
                }
                PWUtil5.PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWUtil5.PWDebug.ShowException(ex);
            }
        }


        IAsyncResult IQuaneVelControlInformation1.BeginGetEditUIInterfaceInfo(AsyncCallback callback, object state)
        {
            // No parameters are needed beyond the caller's callback and state, which are wrapped
            // into the AsyncResult the action completes.
            return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation>(callback, state), ""), ActionGetEditUIInterfaceInfo);
        }

        PWID.Classes.QuaneVelUserInterfaceInformation IQuaneVelControlInformation1.EndGetGetEditUIInterfaceInfo(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<PWID.Classes.QuaneVelUserInterfaceInformation>(asyncResult);
        }
        #endregion

        #region IQuaneVelDescriptor
        /// <summary>
        /// Returns the DTM id that SetDTMListItem copied into the system tag.
        /// </summary>
        protected override string IQuaneVelDescriptor_id
        {
            get
            {
                return m_SystemTag;
            }
        }

        protected override PWID.Enumerations.QuaneVelEnumObjectTyp IQuaneVelDescriptor_ObjectTyp
        {
            get
            {
                return PWID.Enumerations.QuaneVelEnumObjectTyp.DeviceFunction;
            }
        }
        #endregion

        #region IQuaneVelProjectNodeDiagnosis Members

        PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisSource IQuaneVelProjectNodeDiagnosis.DiagnosisSource
        {
            get
            {
                // While no diagnosis has happened yet (timestamp MinValue and source Undefined),
                // reading the source calls GetScanComponent first. Once either value is set, the
                // stored source is returned directly.
                if(m_DiagnosisTimeStamp == DateTime.MinValue && m_DiagnosisSource == PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisSource.Undefined)
                {
                    GetScanComponent();
                }
                return m_DiagnosisSource;
            }
        }

        PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisState IQuaneVelProjectNodeDiagnosis.State
        {
            get 
            {
                return m_DiagnosisState;
            }
        }

        DateTime IQuaneVelProjectNodeDiagnosis.TimeStamp
        {
            get 
            {
                return m_DiagnosisTimeStamp;
            }
        }
        #endregion

        #region IQuaneVelProjectNodeDiagnosisInt Members

        /// <summary>
        /// Cancels only if asyncResult is the pending scan result. Clearing it under the lock means
        /// DiagnosisUpdateFinished will not complete it later. If the scan component also accepts
        /// the cancel, the node held in the update result's AsyncState is disconnected.
        /// </summary>
        bool IQuaneVelProjectNodeDiagnosisInt.CancelUpdateDiagnosisData(IAsyncResult asyncResult)
        {
            var retval = false;
            try
            {
                PWDebug.TraceIn();
                AsyncResult<QuaneVelDiagnosisDataItem> ar = null;

                lock (this)
                {
                    if (m_DiagnosisScanResult == asyncResult)
                    {
                        ar = m_DiagnosisUpdateResult;
                        m_DiagnosisScanResult = null;
                        retval = true;
                    }
                }

                // The && chain calls CancelDiagnosisUpdate only after this call has claimed the
                // pending result and an update result exists.
                if (retval && ar != null && m_DiagnosisScanComponent.CancelDiagnosisUpdate())
                {
                    var pnode = ar.AsyncState as IQuaneVelProjectNode;
                    if (pnode != null)
                    {
                        m_PWDOInt.PWBO.Project.BeginDisconnectNode(clsGuid.GetGuid(false), pnode.Id, false, null, null);
                    }
                }
                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
            return retval;
        }

        /// <summary>
        /// Receives either an Exception or a diagnosis item and completes the pending result with
        /// it. Taking and clearing the field under the lock ensures that a cancel, or a second
        /// call, completes the result at most once.
        /// </summary>
        private void DiagnosisUpdateFinished(object value)
        {
            var ex = value as Exception;
            var result = value as QuaneVelDiagnosisDataItem;

            AsyncResult<QuaneVelDiagnosisDataItem> ar = null;
            lock (this)
            {
                ar = m_DiagnosisScanResult;
                m_DiagnosisScanResult = null;
            }
            if (ar != null)
            {
                if (ex != null)
                {
                    ar.SetAsCompleted(ex, false);
                }
                else
                {
                    ar.SetAsCompleted(result, false);
                }
            }
        }

        /// <summary>
        /// Runs as the BeginDisconnectNode callback. Its AsyncState is the diagnosis result or
        /// exception that DiagnosisDataUpdated passed in, so the caller is completed only after the
        /// disconnect finishes.
        /// </summary>
        private void Disconnect_DiagnosisUpdateFinished(object state)
        {
            try
            {
                PWDebug.TraceIn();
                var ar = state as IAsyncResult;
                DiagnosisUpdateFinished(ar.AsyncState);
                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }
        /// <summary>
        /// Collects the result of a diagnosis update and stores its state and timestamp. An
        /// exception or a null result records Failure with the current time.
        /// </summary>
        private void DiagnosisDataUpdated(object state)
        {
            try
            {
                PWDebug.TraceIn();
                var ar = state as AsyncResult<QuaneVelDiagnosisDataItem>;
                QuaneVelDiagnosisDataItem result = null;
                Exception resultex = null;
                var ownerpnode = ar.AsyncState as IQuaneVelProjectNode;
                object disconnectvalue = null;
                try
                {
                    result = ar.EndInvoke();
                    disconnectvalue = result;
                }

                catch (Exception ex)
                {
                    resultex = ex;
                    disconnectvalue = resultex;
                }

                if (resultex == null && result != null)
                {
                    m_DiagnosisState = result.State;
                    m_DiagnosisTimeStamp = result.TimeStamp;
                }
                else
                {
                    m_DiagnosisState = PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisState.Failure;
                    m_DiagnosisTimeStamp = DateTime.Now;
                }


                // When there is an owner node, finishing is deferred until its disconnect
                // completes. If there is no owner, or BeginDisconnectNode returns null, ownerpnode
                // is treated as null and the pending result is completed right away. The
                // short-circuit && skips the disconnect call when the owner is null.
                if (ownerpnode != null &&
                    m_PWDOInt.PWBO.Project.BeginDisconnectNode(clsGuid.GetGuid(false), ownerpnode.Id, false,
                        new AsyncCallback(Disconnect_DiagnosisUpdateFinished),
                        disconnectvalue) == null)
                {
                    ownerpnode = null;
                }
                if (ownerpnode == null)
                {
                    DiagnosisUpdateFinished(disconnectvalue);
                }
               
                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        #endregion
    }
}

/*
 * Builds the device, additional and print context menus of a device node from the function and
 * report lists of its DTM, and serves the node's asynchronous requests for a menu, the DTM object
 * pointer, persistent data and a print document. Each Begin method packs its arguments and a new
 * AsyncResult into an action parameter, and AsyncResultFactory.StartAction hands that to the
 * matching Action method as WaitCallback state. The Action method computes the value, raises the
 * matching event with the invoke id, and completes the AsyncResult, which the End method reads
 * back. Getting and releasing the object pointer share m_ObjectPointerReferenceCount and the
 * m_CCProxyWrapper field. The event accessors add and remove the backing delegate fields under
 * lock(this).
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using Fdt;
using Fdt.Dtm.Reporting;
using Jigfdt.Fdt100;
using OEMFDTContainer.Runtime;
using PWDO_FDT.Interfaces;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;

namespace PWDO_FDT.Classes
{
public partial class clsProjectNode : clsPWBase, IQuaneVelProjectNode, IQuaneVelDescriptor, IQuaneVelNodePersistentData,
    IQuaneVelProjectNodeDiagnosis, IQuaneVelProjectNodeDiagnosisInt, IQuaneVelProjectNodeInt,
    IQuaneVelControlInformation1, IQuaneVelControlInformation, IPropertySupport
{
#region ProjectNodeGetMenu
    /// <summary>
    /// Returns a flat list in which submenus are expressed through each item's Parent. The list
    /// holds the Parameter entry, then the monitoring, adjustment and diagnosis entries, then a
    /// channel section when the node has children. It is empty when no proxy is available.
    /// </summary>
    private List<QuaneVelMenuItem> GetMenuDevice()
    {
        List<QuaneVelMenuItem> result = new List<QuaneVelMenuItem>();
        // The using block disposes the wrapper on exit, so the proxy and everything read from it
        // is only used inside this block.
        using (clsCCProxyWrapper CCProxyWrapper = GetProxyWrapper())
        {
            IDTMProxy proxy = CCProxyWrapper.GetProxy();
            if (proxy != null)
            {
                Fdt.Dtm.Functions.FunctionInfo dtmFunctions = null;
                // A failure reading DTMFunctions is only logged; dtmFunctions stays null, the
                // function part is skipped and the channel section below is still built.
                try
                {
                    dtmFunctions = proxy.DTMFunctions;
                }
                catch (Exception ex)
                {
                    PWDebug.ShowData(this, 1, "IDTMProxy.DTMFunctions Error: " + ex.Message);
                }
                if (dtmFunctions != null)
                {
                    if (dtmFunctions.FunctionItems != null)
                    {
						List<ApplicationId> AppSequence = null;
                        List<QuaneVelMenuItem> AppItems = null;
                        
                        // Collects entries for Connect, Commissioning and Parameterization in this
                        // order; how many come back decides the shape of the Parameter entry
                        // below.
                        AppSequence = new List<ApplicationId>();
                        AppSequence.Add(ApplicationId.Connect);
                        AppSequence.Add(ApplicationId.Commissioning);
                        AppSequence.Add(ApplicationId.Parameterization);
                        AppItems = new List<QuaneVelMenuItem>();
                        AddStdMenuEntries(AppItems, AppSequence, dtmFunctions, proxy as IFDT12xDTMProxy, false);
                        // With exactly one entry it is collapsed into a single top-level Parameter
                        // item that takes over that entry's check state, enabled state, icon, UI
                        // type, type info and function id. The cast requires the entry to be a
                        // clsFunctionMenuItem; otherwise the exception reaches ActionGetMenu.
                        if (AppItems.Count == 1)
                        {
                            result.Add(new clsFunctionMenuItem(true, m_PWDOInt.GetLabel("pwParameter"),
                                AppItems[0].Checked
								, AppItems[0].Enabled
								, AppItems[0].Icon
                                , null
								, AppItems[0].UiTyp
								, AppItems[0].UiTypInfo
								, ((clsFunctionMenuItem)AppItems[0]).FunctionId
                                ));
                        }
                        else
                        {
                            if (AppItems.Count > 1)
                            {
								// With two or more entries a Parameter header is added and every
								// entry without a parent is hung under it, so they open as a
								// submenu. Entries that already have a parent keep it. For
								// example, Connect and Parameterization give a header plus two
								// children.
								clsFunctionMenuItem node = new clsFunctionMenuItem(true, m_PWDOInt.GetLabel("pwParameter"), false, true, null, null
									, QuaneVelEnumUserinterfaceType.Dtm);
								result.Add(node);
                                foreach (QuaneVelMenuItem item in AppItems)
                                {
									if (item.Parent == null)
										item.Parent = node; 

									result.Add(item);
                                }
							}
							else
							{
								// With no entries the Parameter item is still shown, but disabled,
								// so the menu keeps the same layout.
								result.Add(new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("pwParameter"), false, false, null, null
									, QuaneVelEnumUserinterfaceType.Dtm));
							}
						}

		                AppSequence = new List<ApplicationId>();
		                AppSequence.Add(ApplicationId.Monitoring);
		                AppSequence.Add(ApplicationId.Adjustment);
		                AppSequence.Add(ApplicationId.Diagnosis);
		                AppItems = new List<QuaneVelMenuItem>();
		                // The second group is appended as returned, without a wrapping header; the
		                // last argument here is true, unlike the first call.
		                AddStdMenuEntries(AppItems, AppSequence, dtmFunctions, proxy as IFDT12xDTMProxy, true);
	                    foreach (QuaneVelMenuItem item in AppItems)
	                    {
	                        result.Add(item);
	                    }
	                }
                }

                {
                    // The channel section depends only on the node's children, not on the function
                    // info above.
                    ReadOnlyCollection<IQuaneVelProjectNode> children = ((IQuaneVelProjectNode)this).Children;
                    if (children != null && children.Count > 0)
                    {
                        QuaneVelMenuItem newChannelItem = null;

                        //Trick to add a seperation line above the Channels tree
                        if (result.Count > 0)
                        { result.Add(new clsFunctionMenuItem(false, "-")); }

                        // The show/hide toggle is disabled when the catalogue behaviour declares
                        // channel visibility as Dynamic.
                        bool channelToggleEnabled = !(((clsCatalogueNode)m_CatalogueNode).DtmBehavior.ChannelInitialVisible == enumYesNoDynamic.Dynamic);
                        // Only the first child's Visible flag decides whether Hide or Show is
                        // offered.
                        if (children[0].Visible)
                            result.Add(new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("HideChannels"), 
                                                    false, channelToggleEnabled, null, 
                                                    null, QuaneVelEnumUserinterfaceType.None, 
                                                    CCHANNEL_HIDE, 
                                                    null));
                        else
                            result.Add(new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("ShowChannels"), 
                                                    false, channelToggleEnabled, null, 
                                                    null, QuaneVelEnumUserinterfaceType.None, 
                                                    CCHANNEL_SHOW, 
                                                    null));
                        // The scan list window of a DTM whose channel scans its bus.
                        if (ChannelScans(proxy))
                            result.Add(new clsFunctionMenuItem(true, m_PWDOInt.GetLabel("ScanMenue"), false, true, null, null,
                                                    QuaneVelEnumUserinterfaceType.None, CSCANLIST, null));

                        // Header under which every child device name is listed; the child entries
                        // are added disabled, so they only display the channel tree.
                        newChannelItem = new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("Channels"), 
                                                    false, true, null, 
                                                    null, QuaneVelEnumUserinterfaceType.None);
                        result.Add(newChannelItem);     

                        //Add a seperation line before the tree of channels
                        result.Add(new clsFunctionMenuItem(false, "-")); 
                        foreach (IQuaneVelProjectNode item in children)
                        {
                            result.Add(new clsFunctionMenuItem(false, item.DeviceName, false, false, null
                                , newChannelItem, QuaneVelEnumUserinterfaceType.None));
                        }   
                    }
                }
            }
        }
        return result;
    }

    /// <summary>
    /// True when a channel of the DTM scans: FDT 1.2 IFdtChannelScan or IFdtChannelSubTopology, FDT 2 Scanning.
    /// </summary>
    private bool ChannelScans(IDTMProxy proxy)
    {
        // FDT 2 DTM: true when any communication channel exposes a non-null Scanning. A null DTM
        // or null Channels gives false.
        if (proxy is IFDT2DTMProxy)
        {
            Fdt.Dtm.IDtm dtm = ((IFDT2DTMProxy)proxy).FDTDTM;
            return dtm != null && dtm.Channels != null && dtm.Channels.CommunicationChannels.Values.Any(c => c.Scanning != null);
        }
        // FDT 1.2x DTM: only a DTM that is an IDtmChannel is asked for its channels; any other
        // proxy or DTM leaves channels null and the method returns false.
        IDtmChannel dtm12 = proxy is IFDT12xDTMProxy ? ((IFDT12xDTMProxy)proxy).FDTDTM as IDtmChannel : null;
        IFdtChannelCollection channels = dtm12 == null ? null : modFdtCall.GetChannels(this, dtm12);
        // The channel collection is read 1-based, from index 1 to Count inclusive; the first
        // scanning or sub-topology channel ends the search with true.
        for (int index = 1; channels != null && index <= channels.Count; index++)
        {
            IFdtChannel channel = modFdtCall.get_Item(this, channels, index);
            if (channel is IFdtChannelScan || channel is IFdtChannelSubTopology)
                return true;
        }
        return false;
    }

    /// <summary>
    /// Adds a report tree to list recursively. An ExecutableReport becomes one item whose function
    /// id is CREPORTIDPREFIX followed by the report id, the form ActionGetPrintStream recognises
    /// later. A ReportGroup becomes a header item, and its members are added after it with that
    /// header as parent. Other ReportItem kinds are ignored.
    /// </summary>
    private void AddReport(List<QuaneVelMenuItem> list, QuaneVelMenuItem parent, ReportItem item, IFDT12xDTMProxy dtmproxy)
    {
        bool _checked = false;
        string strlabel;
        if (item is ExecutableReport)
        {
            strlabel = "";
            ExecutableReport rep = item as ExecutableReport;
            // Without an application id the DTM's own label is shown; with one, the localized
            // label is looked up under "fdt" plus the application id text.
            if (rep.ApplicationId == null)
            {
                strlabel = rep.Label;
            }
            else
            {
                strlabel = m_PWDOInt.GetLabel("fdt" + rep.ApplicationId);
            }
            // The check state comes from GetFunctionStatusChecked. dtmproxy is null when the proxy
            // is not an FDT 1.2x proxy, because of the "as" cast in the callers.
            _checked = GetFunctionStatusChecked(dtmproxy, rep.ReportId);
            list.Add(new clsFunctionMenuItem(false, strlabel, _checked, true, null, parent
                , QuaneVelEnumUserinterfaceType.None, CREPORTIDPREFIX + rep.ReportId.ToString()));
        }
        else if (item is ReportGroup)
        {
            ReportGroup group = item as ReportGroup;
            // The group header carries an empty function id, not a report id, so
            // ActionGetPrintStream would not treat it as a report.
            QuaneVelMenuItem newItem = new clsFunctionMenuItem(false, group.Label, false, true, null, parent
                , QuaneVelEnumUserinterfaceType.None, "");
            list.Add(newItem);
            foreach (ReportItem rep in group.ReportItems)
            {
                AddReport(list, newItem, rep, dtmproxy);
            }
        }
    }
    
    /// <summary>
    /// Builds the print menu from AvailableReports, with the top-level report items parentless. A
    /// failure reading the reports is only logged, and the list stays empty.
    /// </summary>
    private List<QuaneVelMenuItem> GetMenuPrint()
    {
        List<QuaneVelMenuItem> print = new List<QuaneVelMenuItem>(); 
        using (clsCCProxyWrapper CCProxyWrapper = GetProxyWrapper())
        {
            IDTMProxy proxy = CCProxyWrapper.GetProxy();
            if (proxy != null)
            {
                ReportInfo reportInfo = null;
                try
                {
                    reportInfo = proxy.AvailableReports;
                }
                catch (Exception ex)
                {
                    PWDebug.ShowData(this, 1, "IDTMProxy.AvailableReports Error: " + ex.Message);
                }
                if (reportInfo != null)
                {
                    if (reportInfo.AvailableReports != null)
                    {
                        foreach (ReportItem item in reportInfo.AvailableReports)
                        {
                            AddReport(print, null, item, proxy as IFDT12xDTMProxy);
                        }
                    }
                }
            }
        }
        return print;
    }

    /// <summary>
    /// Builds the additional device menu: the DTM's own functions and groups that carry no standard
    /// application id. With no proxy the list is empty.
    /// </summary>
    private List<QuaneVelMenuItem> GetMenuDeviceAdditional()
    {
        List<QuaneVelMenuItem> result = new List<QuaneVelMenuItem>();
        using (clsCCProxyWrapper CCProxyWrapper = GetProxyWrapper())
        {
            IDTMProxy proxy = CCProxyWrapper.GetProxy();
            Fdt.Dtm.Functions.FunctionInfo dtmFunctions = null;
            try
            {
                if (proxy != null)
                    dtmFunctions = proxy.DTMFunctions;
            }
            catch (Exception ex)
            {
                PWDebug.ShowData(this, 1, "IDTMProxy.DTMFunctions Error: " + ex.Message);
            }
            // Hidden items are skipped, and so are items with a standard application id, because
            // GetMenuDevice already places those through AddStdMenuEntries.
            if (dtmFunctions != null && dtmFunctions.FunctionItems != null)
            {
                foreach (Fdt.Dtm.Functions.FunctionItem item in dtmFunctions.FunctionItems)
                {
                    if (!item.Hidden && GetApplicationId(item) == null)
                        AddMenu(result, null, item, proxy as IFDT12xDTMProxy);
                }
            }
        }
        return result;
    }

    /// <summary>
    /// Only command functions, UI functions and function groups carry an application id; any other
    /// function kind yields null and is therefore treated as an additional function.
    /// </summary>
    private static ApplicationId? GetApplicationId(Fdt.Dtm.Functions.FunctionItem item)
    {
        if (item is Fdt.Dtm.Functions.CommandFunction) return ((Fdt.Dtm.Functions.CommandFunction)item).ApplicationId;
        if (item is Fdt.Dtm.Functions.UiFunction) return ((Fdt.Dtm.Functions.UiFunction)item).ApplicationId;
        if (item is Fdt.Dtm.Functions.FunctionGroup) return ((Fdt.Dtm.Functions.FunctionGroup)item).ApplicationId;
        return null;
    }
    
    /// <summary>
    /// Worker for BeginGetMenu: state holds the menu type in Result1 and the AsyncResult to
    /// complete. Without m_CCDtmListItem, or with a menu type not listed, the result stays null and
    /// the request completes with null.
    /// </summary>
    private void ActionGetMenu(object state)
    {
        try
        {
            PWDebug.TraceIn();
            ActionParameterResult1<QuaneVelEnumMenuTyp> actionParameter = (ActionParameterResult1<QuaneVelEnumMenuTyp>)state;
            AsyncResult<ReadOnlyCollection<QuaneVelMenuItem>> asyncResult = (AsyncResult<ReadOnlyCollection<QuaneVelMenuItem>>)actionParameter.AsyncResult;
            Exception exception = null;
            List<QuaneVelMenuItem> result = null;
            try
            {
                if (m_CCDtmListItem != null)
                {
                    switch(actionParameter.Result1)
                    {
                    case QuaneVelEnumMenuTyp.Device:
                        result = GetMenuDevice();
                        break;
                    case QuaneVelEnumMenuTyp.DeviceAdditional:
                        result = GetMenuDeviceAdditional();
                        break;
                    case QuaneVelEnumMenuTyp.Print:
                        result = GetMenuPrint();
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception from a menu builder is not thrown here; it is passed to the
                // AsyncResult so that the caller of EndGetMenu receives it.
                exception = ex;
            }

            // An exception takes precedence; otherwise the list is handed over as a read-only
            // wrapper.
            if (exception != null)
                asyncResult.SetAsCompleted(exception, false);
            else if (result != null)
                asyncResult.SetAsCompleted(result.AsReadOnly(), false);
            else
                asyncResult.SetAsCompleted(null, false);

            PWDebug.TraceOut();
        }
        catch (Exception ex)
        {
            // The outer catch only reports failures that occur outside the inner try, such as a
            // failing cast of state.
            PWDebug.ShowException(ex);
        }
    }
    
    /// <summary>
    /// The menu request carries an empty invoke id; the menu type travels as Result1 to
    /// ActionGetMenu.
    /// </summary>
    IAsyncResult IQuaneVelProjectNode.BeginGetMenu(QuaneVelEnumMenuTyp type, AsyncCallback callback, object state)
    {
        ActionParameterResult1<QuaneVelEnumMenuTyp> actionParameter = new ActionParameterResult1<QuaneVelEnumMenuTyp>(
                    new AsyncResult<ReadOnlyCollection<QuaneVelMenuItem>>(callback, state), "", type   
                    );
        return AsyncResultFactory.StartAction(actionParameter, new WaitCallback(ActionGetMenu));
    }
    
    ReadOnlyCollection<QuaneVelMenuItem> IQuaneVelProjectNode.EndGetMenu(IAsyncResult asyncResult)
    {
        // Pairs with BeginGetMenu and returns the value ActionGetMenu passed to SetAsCompleted,
        // which can be null.
        return AsyncResultFactory.EndAction<ReadOnlyCollection<QuaneVelMenuItem>>(asyncResult);
    }
    
    event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.MenuChangedEvent
    {
        add
        {
            // Locking on this serializes add and remove across threads; the Action methods copy
            // the delegate to a local before invoking it, so a concurrent remove cannot null it
            // between the check and the call.
            lock (this)
            {
                this.m_MenuChangedEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_MenuChangedEvent -= value;
            }
        }
    }

    #endregion
#region ProjectNodeGetObjectPointer
    /// <summary>
    /// Worker for BeginGetObjectPointer. Unlike the menu builders, it works on the m_CCProxyWrapper
    /// field without a using block, so the proxy is not disposed when this method returns and stays
    /// open until ActionReleaseObjectPointer disposes it.
    /// </summary>
    private void ActionGetObjectPointer(object state)
    {
        try
        {
            PWDebug.TraceIn();
            ActionParameter actionParameter = (ActionParameter)state;
            AsyncResult<object> asyncResult = (AsyncResult<object>)actionParameter.AsyncResult;
            Exception exception = null;
            object result = null;
            try
            {
                if (m_CCDtmListItem != null)
                {
                    IDTMProxy AnyProxy = m_CCProxyWrapper.GetProxy();
                    if( AnyProxy != null )
                    {
                        // Both FDT 1.2x and FDT 2 proxies return their FDTDTM object; any other
                        // proxy kind leaves the result null.
                        if (AnyProxy is IFDT12xDTMProxy)
                            result = ((IFDT12xDTMProxy)AnyProxy).FDTDTM;
                        else if (AnyProxy is IFDT2DTMProxy)
                            result = ((IFDT2DTMProxy)AnyProxy).FDTDTM;
                        
                        if (result == null)
                        {
                            // When no pointer was obtained and no earlier pointer is still
                            // outstanding, the wrapper is disposed; with outstanding references it
                            // is kept open for them.
                            if (m_ObjectPointerReferenceCount == 0)
                                m_CCProxyWrapper.Dispose();
                        }
                        else
                        {
                            lock (this)
                            {
                                // Each successful get adds one reference, so each needs one
                                // matching ReleaseObjectPointer call.
                                m_ObjectPointerReferenceCount++;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                exception = ex;
            }

            // The event fires before the AsyncResult completes; its success flag is true only when
            // a pointer was obtained.
            EventHandler<QuaneVelEventActionObjectArgs> getObjectPointerEvent = m_GetObjectPointerEvent;
            if (getObjectPointerEvent != null)
                getObjectPointerEvent(this, new QuaneVelEventActionObjectArgs(actionParameter.InvokeId, (result != null), exception, result));

            if (exception != null)
                ((AsyncResultNoResult)asyncResult).SetAsCompleted(exception, false);
            else
                asyncResult.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }
        catch (Exception ex)
        {
            PWDebug.ShowException(ex);
        }
    }
    
    /// <summary>
    /// Returns the FDT DTM interface pointer of the device. <br />
    /// Use methode ReleaseObjectPointer to release the interface pointer.
    ///</summary>
    IAsyncResult IQuaneVelProjectNode.BeginGetObjectPointer(string invokeid, AsyncCallback callback, object state)
    {
        // The invoke id is passed on to the GetObjectPointerEvent so listeners can match the event
        // to this call.
        return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<object>(callback, state), invokeid), new WaitCallback(ActionGetObjectPointer));
    }
    
    /// <summary>
    /// Returns 1. object if the asynchron method was successful.
    ///</summary>
    object IQuaneVelProjectNode.EndGetObjectPointer(IAsyncResult asyncResult)
    {
        return AsyncResultFactory.EndAction<object>(asyncResult);
    }
    
    event EventHandler<QuaneVelEventActionObjectArgs> IQuaneVelProjectNode.GetObjectPointerEvent
    {
        add
        {
            lock (this)
            {
                this.m_GetObjectPointerEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_GetObjectPointerEvent -= value;
            }
        }
    }
    #endregion
#region ProjectNodeGetPersistentData
    /// <summary>
    /// Worker for BeginGetPersistentData: looks up the descriptor's Id in m_PersDataCol while
    /// holding the dictionary's lock. A missing key, whose out value would otherwise be null, is
    /// turned into an empty string.
    /// </summary>
    private void ActionGetPersistentData(object state)
    {
        try
        {
            PWDebug.TraceIn();
            ActionParameterResult1<IQuaneVelDescriptor> actionParameter = (ActionParameterResult1<IQuaneVelDescriptor>)state;
            AsyncResult<string> asyncResult = (AsyncResult<string>)actionParameter.AsyncResult;
            Exception exception = null;
            string result = "";
            try
            {
                lock (m_PersDataCol)
                {
                    // A null descriptor makes the Id access throw; the exception is captured and
                    // completes the request instead of being thrown.
                    if (!m_PersDataCol.TryGetValue(actionParameter.Result1.Id, out result))
                        result = "";
                }
            }
            catch (Exception ex)
            {
                exception = ex;
            }

            EventHandler<QuaneVelEventActionPersistentDataArgs> getPersistentDataEvent = m_GetPersistentDataEvent;
            // The success flag is true only for a non-empty value, so an Id stored with an empty
            // string is reported as unsuccessful.
            if (getPersistentDataEvent != null)
                getPersistentDataEvent(this, new QuaneVelEventActionPersistentDataArgs(actionParameter.InvokeId, (String.IsNullOrEmpty(result) == false), exception, result));

            if (exception != null)
                asyncResult.SetAsCompleted(exception, false);
            else
                asyncResult.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }
        catch (Exception ex)
        {
            PWDebug.ShowException(ex);
        }
    }

    /// <summary>
    /// Get persistent data for the given descriptor.
    ///</summary>
    IAsyncResult IQuaneVelNodePersistentData.BeginGetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, object state)
    {
        // The descriptor travels as Result1 of the action parameter; the lookup itself runs in
        // ActionGetPersistentData.
        return AsyncResultFactory.StartAction(
            new ActionParameterResult1<IQuaneVelDescriptor>(
                new AsyncResult<string>(callback, state), invokeid, Descriptor)
            , new WaitCallback(ActionGetPersistentData));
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
            {
                this.m_GetPersistentDataEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_GetPersistentDataEvent -= value;
            }
        }
    }

#endregion
    #region ProjectNodeGetPrintStream

    /// <summary>
    /// Worker for BeginGetPrintStream. Only the user interface type None is handled; any other type
    /// completes with an empty string and an unsuccessful event.
    /// </summary>
    private void ActionGetPrintStream(object state)
    {
        try
        {
            PWDebug.TraceIn();
            ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> actionParameter = 
                (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;
            AsyncResult<string> asyncResult = (AsyncResult<string>)actionParameter.AsyncResult;
            Exception exception = null;
            string result = "";
 
            try
            {
                string path = "";

                switch (actionParameter.Result1)
                {
                    case QuaneVelEnumUserinterfaceType.None:
                        string typinfo = actionParameter.Result2;
                        // typinfo must start with CREPORTIDPREFIX, the form AddReport gives report
                        // items. NextString is called by ref with that prefix, and the remaining
                        // text is used as the id below. A null typinfo throws here, and the
                        // exception is captured.
                        if (typinfo.StartsWith(CREPORTIDPREFIX))
                        {
                            PWUtil5.clsStringUtil.NextString(ref typinfo, CREPORTIDPREFIX);
                            if (typinfo!="")
                            {
                                using (clsCCProxyWrapper CCProxyWrapper = GetProxyWrapper())
                                {
                                    IDTMProxy proxy = CCProxyWrapper.GetProxy();
                                    if (proxy != null)
                                    {
                                        if (proxy is IFDT12xDTMProxy)
                                        {

                                            // FDT 1.2x: the id is placed as functionId into an FDT
                                            // function call XML document and passed to
                                            // IDtmDocumentation. If the DTM does not implement
                                            // that interface, the result stays empty.
                                            IDtmDocumentation dtmdocu = ((IFDT12xDTMProxy)proxy).FDTDTM as IDtmDocumentation;
                                            if (dtmdocu != null)
                                            {
                                                string xmlcall = "<?xml version=\"1.0\"?>\n<FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\" xmlns:func=\"x-schema:DTMFunctionsSchema.xml\" xmlns:appId=\"x-schema:FDTApplicationIdSchema.xml\" xmlns:ops=\"x-schema:FDTOperationPhaseSchema.xml\" >\n  <FDTFunctionCall func:functionId=\"" + typinfo + "\"/>\n</FDT>";
                                                result = dtmdocu.GetDocumentation(xmlcall);
                                                // Only a non-empty documentation string goes through
                                                // the print transformation; an empty one is returned
                                                // as is.
                                                if (!string.IsNullOrEmpty(result))
                                                {
                                                    result = 
                                                        m_PWDOInt.XmlTransformer.TransformPrintDoc(this, result);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Other proxies: the id must parse as Int32, otherwise
                                            // the FormatException is captured. GetReport writes
                                            // into the temp folder and returns a path; an empty
                                            // path leaves the result empty.
                                            path = proxy.GetReport(Convert.ToInt32(typinfo), new Uri(System.IO.Path.GetTempPath()));
                                            if (path != "")
                                            {
                                                // Path.Combine keeps a rooted path as returned and
                                                // prefixes a relative one with the temp folder. The
                                                // file is read whole and then deleted, so it does
                                                // not stay in the temp folder.
                                                path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), path);
                                                result = System.IO.File.ReadAllText(path);
                                                System.IO.File.Delete(path);
                                            }

                                        }
                                    }

                                }
                            }
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                exception = ex;
            }

            EventHandler<QuaneVelEventActionPrintStreamArgs> getPrintStreamEvent = m_GetPrintStreamEvent;
            // Listeners see success only when a non-empty document was produced; the same string
            // is then set as the async result.
            if (getPrintStreamEvent != null)
                getPrintStreamEvent(this, new QuaneVelEventActionPrintStreamArgs(actionParameter.InvokeId,
                    (String.IsNullOrEmpty(result) == false), exception, result));

            if (exception != null)
                asyncResult.SetAsCompleted(exception, false);
            else
                asyncResult.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }
        catch (Exception ex)
        {
            PWDebug.ShowException(ex);
        }
    }

    /// <summary>
    /// Get the print document  for the given userinterface type and the type information.
    /// </summary>
    IAsyncResult IQuaneVelProjectNode.BeginGetPrintStream(string invokeid, QuaneVelEnumUserinterfaceType type,
        string typinfo, AsyncCallback callback, object state)
    {
        // type and typinfo travel as Result1 and Result2 to ActionGetPrintStream; typinfo is
        // expected to be the function id of a print menu item.
        return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(
            new AsyncResult<string>(callback, state), invokeid, type, typinfo), new WaitCallback(ActionGetPrintStream));
    }

    string IQuaneVelProjectNode.EndGetPrintStream(IAsyncResult asyncResult)
    {
        return AsyncResultFactory.EndActionString(asyncResult);
    }

    event EventHandler<QuaneVelEventActionPrintStreamArgs> IQuaneVelProjectNode.GetPrintStreamEvent
    {
        add
        {
            lock (this)
            {
                this.m_GetPrintStreamEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_GetPrintStreamEvent -= value;
            }
        }
    }

#endregion
#region ProjectNode_Icon
    /// <summary>
    /// The node's own m_Icon takes precedence; otherwise the catalogue node's icon is used, and
    /// with neither the result is null.
    /// </summary>
    Icon IQuaneVelProjectNode.Icon
    {
        get
        {
            Icon result = null;
            if (m_Icon != null)
                result = m_Icon;
            else
                if (m_CatalogueNode != null)   //catalogue
                    result = m_CatalogueNode.Icon;
            return result;
        }
    }
    
    event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.IconEvent
    {
        add
        {
            lock (this)
            {
                this.m_IconEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_IconEvent -= value;
            }
        }
    }

#endregion
#region ProjectNode IF-Methods
    bool IQuaneVelProjectNode.Loaded
    {
        // Always reports loaded.
        get { return true; }
    }
    
    event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.LoadedEvent
    {
        add
        {
            lock (this)
            {
                this.m_LoadedEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_LoadedEvent -= value;
            }
        }
    }
    
    QuaneVelEnumProjectNodeTyp IQuaneVelProjectNode.NodeTyp
    {
        // Nodes of this class always report themselves as devices.
        get { return QuaneVelEnumProjectNodeTyp.Device; }
    }
    
    QuaneVelEnumNodeOnlineState IQuaneVelProjectNode.OnlineState
    {
        get { return m_OnlineState; }
    }
    
    event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.OnlineStateEvent
    {
        add
        {
            lock (this)
            {
                this.m_OnlineStateEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_OnlineStateEvent -= value;
            }
        }
    }
    
    /// <summary>
    /// Returns a copy of m_ParentCol, so callers cannot change the node's parent list and later
    /// changes to it do not show in the returned collection. Without parents it returns an empty
    /// collection, not null.
    /// </summary>
    ReadOnlyCollection<IQuaneVelProjectNode> IQuaneVelProjectNode.Parents
    {
        get 
        {
            List<IQuaneVelProjectNode> list = null;
            if (m_ParentCol != null)
                list = new List<IQuaneVelProjectNode>(m_ParentCol);
            else
                list = new List<IQuaneVelProjectNode>();
            return list.AsReadOnly();
        }
    }
    
    QuaneVelEnumProjectNodeState IQuaneVelProjectNode.ProjectNodeState
    {
        get 
        { 
            // Always reports HasNone, independent of the node's actual data.
            return QuaneVelEnumProjectNodeState.HasNone;
        }
    }
    
    event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.ProjectNodeStateEvent
    {
        add
        {
            lock (this)
            {
                this.m_ProjectNodeStateEvent += value;
            }
        }
        remove
        {
            lock (this)
            {
                this.m_ProjectNodeStateEvent -= value;
            }
        }
    }
    #endregion
#region ProjectNodeReleaseObjectPointer
    /// <summary>
    /// Worker for ReleaseObjectPointer. The count is decremented under lock only while it is
    /// positive, and only then is the result true; a release without an outstanding get returns
    /// false.
    /// </summary>
    private void ActionReleaseObjectPointer(object state)
    {
        try
        {
            PWDebug.TraceIn();
            ActionParameter actionParameter = (ActionParameter)state;
            AsyncResult<bool> asyncResult = (AsyncResult<bool>)actionParameter.AsyncResult;
            Exception exception = null;
            bool result = false;

            try
            {
                lock (this)
                {
                    if (m_ObjectPointerReferenceCount > 0)
                    {
                        m_ObjectPointerReferenceCount--;
                        result = true;
                    }
                }
                
                // When no references remain, including a release called without any get, the
                // shared proxy wrapper is disposed.
                if (m_ObjectPointerReferenceCount <= 0)
                    m_CCProxyWrapper.Dispose();
            }
            catch (Exception ex)
            {
                exception = ex;
            }

            // The event carries the invoke id and the same true/false result that completes the
            // AsyncResult.
            EventHandler<QuaneVelEventActionBaseArgs> releaseObjectPointerEvent = m_ReleaseObjectPointerEvent;
            if (releaseObjectPointerEvent != null)
                releaseObjectPointerEvent(this, new QuaneVelEventActionBaseArgs(actionParameter.InvokeId, result, exception));

            if (exception != null)
                asyncResult.SetAsCompleted(exception, false);
            else
                asyncResult.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }
        catch (Exception ex)
        {
            PWDebug.ShowException(ex);
        }
    }
    #endregion
}
}

/*
 * Reacts to events from a node's device driver proxy and mirrors them onto the project node. A
 * driver state change sets the node's online state; only a real change raises the online event and
 * passes the new state to each channel child. A parameter change refreshes the tag name, adds or
 * deletes channel child nodes so that their count follows the proxy's channel list, recomputes the
 * address and marks the node changed. Progress events open, update or close a non-modal progress
 * window, and upload and download completion hand their success flag to the pending async result.
 * Print requests are queued to the GUI thread, which then shows a print control.
 */
namespace PWDO_FDT.Classes {
    using Fdt.Dtm;
    using QuaneVel;
    using QuaneVel.Print;
    using PWDO_FDT;
    using PWDO_FDT.Classes.Helpers;
    using PWDO_FDT.Interfaces;
    using PWID;
    using PWID.Classes;
    using PWID.Enumerations;
    using PWID.EventArgs;
    using PWID.Interfaces;
    using PWID.Intern.Interfaces;
    using PWUtil5;
    using PWUtil5.Resources;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Windows.Forms;
    
    using OEMFDTContainer.Runtime;

    public partial class clsProjectNode : clsPWBase, IQuaneVelProjectNode, IQuaneVelDescriptor, IQuaneVelNodePersistentData, IQuaneVelProjectNodeDiagnosis, IQuaneVelProjectNodeDiagnosisInt, IQuaneVelProjectNodeInt, IQuaneVelControlInformation1, IQuaneVelControlInformation, IPropertySupport {

        /// <summary>
        /// Maps the driver state onto m_OnlineState: Online and Offline map directly, while
        /// Connected and New both map to Undefined. Any other state leaves the field and the change
        /// flag untouched. Example: a node that is already Offline and receives Offline gets change
        /// false, so no event fires and no child is updated.
        /// </summary>
        internal void DtmProxy_Events_DTMStateChanged(object sender, string dtmId, DTMStateEnum dtmState, CommunicationError error) {
            bool change = false;
            EventHandler<QuaneVelEventBaseArgs> onlineevent;
            switch (dtmState) {
                case DTMStateEnum.Online:
                    change = m_OnlineState != QuaneVelEnumNodeOnlineState.Online;
                    m_OnlineState = QuaneVelEnumNodeOnlineState.Online;
                    break;
                case DTMStateEnum.Offline:
                    change = m_OnlineState != QuaneVelEnumNodeOnlineState.Offline;
                    m_OnlineState = QuaneVelEnumNodeOnlineState.Offline;
                    break;
                case DTMStateEnum.Connected:
                case DTMStateEnum.New:
                    change = m_OnlineState != QuaneVelEnumNodeOnlineState.Undefined;
                    m_OnlineState = QuaneVelEnumNodeOnlineState.Undefined;
                    break;
            }
            if (change) {
                // Copying the delegate to a local first means that a handler removed on another
                // thread between the null check and the call cannot cause a null invocation.
                onlineevent = m_OnlineStateEvent;
                if (onlineevent != null) {
                    onlineevent(this, new QuaneVelEventBaseArgs());
                }
                // Channels take the parent's state. The cast requires every child to be a
                // clsProjectNodeChannel.
                foreach (clsProjectNodeChannel subnode in ((IQuaneVelProjectNode)this).Children) {
                    subnode.SetOnlineState(this.m_OnlineState);
                }
            }
        }

        /// <summary>
        /// Reentrancy guard: the flag is tested and set under the lock, so only one call at a time
        /// runs the body. A concurrent or nested call skips the work instead of waiting, and the
        /// finally block clears the flag even when an exception escapes.
        /// </summary>
        internal void DtmProxy_Events_DTMParameterChanged(object sender, string dtmId) {
            PWDebug.TraceFdtIn("DtmProxy_Events_DTMParameterChanged", this);
            bool bDo = false;
            lock (m_ChangeEventBlockedLockObject) {
                if (!m_ChangeEventBlocked) {
                    m_ChangeEventBlocked = true;
                    bDo = true;
                }
            }
            if (bDo) {
                try {
                    string strNewAddress = "";
                    bool change = false;
                    // Without a catalogue list item the proxy is never consulted, so only the
                    // address check below runs.
                    if (m_CCDtmListItem != null) {
                        // analyze channel collection
                        using (clsCCProxyWrapper proxywrapper = GetProxyWrapper()) {
                            IDTMProxy proxy = proxywrapper.GetProxy();
                            if (proxy != null) {
                                // Update tagname
                                if (proxy.TAG != m_Tagname) {
                                    change = true;
                                    m_Tagname = proxy.TAG;
                                    this.OnTagnameEvent();
                                }
                                // Check if child processing is allowed
                                if (!this.m_DeleteActive && this.m_ChildrenFilled) {
                                    ReadOnlyCollection<IQuaneVelProjectNode> lstChildren = ((IQuaneVelProjectNode)this).Children;
                                    ReadOnlyCollection<CommChannelInfo> channelinfos = proxy.CommChannelInfos;
                                    // receive visible state before any children are deleted or created
                                    if (lstChildren.Count > 0) {
                                        // The first child's visibility is read before the list
                                        // changes and is reused for channels created below, so new
                                        // channels match the existing ones.
                                        m_ChildrenVisible = lstChildren[0].Visible;
                                    }
                                    // Channels are matched by comparing channel Id with child
                                    // DeviceName, and reconciliation runs only when the counts
                                    // differ. Example: 3 children and 2 channel infos take the
                                    // delete branch, 2 children and 3 infos take the create
                                    // branch, and equal counts leave the children as they are.
                                    if (channelinfos.Count != lstChildren.Count) {
                                        // Check if children can not be found -> delete them
                                        if (channelinfos.Count < lstChildren.Count) {
                                            foreach (IQuaneVelProjectNode node in lstChildren) {
                                                bool bFound = false;
                                                foreach (CommChannelInfo channelinfo in channelinfos) {
                                                    if (channelinfo.Id == node.DeviceName) {
                                                        bFound = true;
                                                        break;
                                                    }
                                                }
                                                if (!bFound) {
                                                    // A channel that still has children of its own is
                                                    // kept and only logged.
                                                    if (node.Children.Count > 0) {
                                                        PWDebug.ShowData(this, 1, "No longer available channel <" + node.DeviceName + "> can not be deleted. (Still has children)");
                                                    } else {
                                                        // PrepareDeleteNode must succeed before DeleteNode
                                                        // is asked to remove the node. Otherwise the channel
                                                        // stays and the failure is logged.
                                                        if (((clsProjectNodeChannel)node).PrepareDeleteNode()) {
                                                            m_PWDOInt.DeleteNode(node, null);
                                                        } else {
                                                            PWDebug.ShowData(this, 1, "No longer available channel <" + node.DeviceName + "> can not be deleted. (PrepareDeleteNode failed)");
                                                        }
                                                    }
                                                }
                                            }
                                        } else if (channelinfos.Count > lstChildren.Count) {
                                            foreach (CommChannelInfo channelinfo in channelinfos) {
                                                bool bFound = false;
                                                foreach (IQuaneVelProjectNode node in lstChildren) {
                                                    if (channelinfo.Id == node.DeviceName) {
                                                        bFound = true;
                                                        break;
                                                    }
                                                }
                                                if (!bFound) {
                                                    // Each supported bus category becomes a protocol
                                                    // entry keyed by its numeric protocol id as a
                                                    // string, so the new channel lists the protocols the
                                                    // driver reports for it.
                                                    List<QuaneVelProtocol> protocols = new List<QuaneVelProtocol>();
                                                    foreach (Fdt.BusCategory busCat in channelinfo.SupportedProtocols) {
                                                        protocols.Add(new QuaneVelProtocol(busCat.ProtocolId.ToString(), busCat.ProtocolName));
                                                    }
                                                    // The new channel gets the saved visibility and is
                                                    // added through the begin/end pair. EndOnAddChild is
                                                    // skipped when BeginOnAddChild returns null.
                                                    clsProjectNodeChannel subnode = new clsProjectNodeChannel(this, m_PWDOInt, channelinfo.Id, protocols.AsReadOnly(), false, m_ChildrenVisible, null);
                                                    IAsyncResult iasyncresult = ((IQuaneVelProjectNodeInt)this).BeginOnAddChild(subnode, null, null);
                                                    if (iasyncresult != null) {
                                                        ((IQuaneVelProjectNodeInt)this).EndOnAddChild(iasyncresult);
                                                    }
                                                    // OnCreatedNode is called after the add, whether or
                                                    // not the add returned an async result.
                                                    m_PWDOInt.OnCreatedNode(subnode);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // The address is recomputed on every unblocked call, even without a list item
                    // or proxy, and any difference raises the address event.
                    strNewAddress = GetAddress();
                    if (strNewAddress != m_Address) {
                        m_Address = strNewAddress;
                        change = true;
                        EventHandler<QuaneVelEventBaseArgs> addressevent = m_AddressEvent;
                        if (addressevent != null) {
                            addressevent(this, new QuaneVelEventBaseArgs());
                        }
                    }
                    // Only a new tag name or a new address marks the node CHANGED. Adding or
                    // deleting channels alone does not set the change flag.
                    if (change) {
                        SetChangeState(QuaneVelEnumNodeChangeState.CHANGED);
                    }
                } catch (Exception e) {
                    throw e;
                } finally {
                    lock (m_ChangeEventBlockedLockObject) {
                        m_ChangeEventBlocked = false;
                    }
                }
            }
            PWDebug.TraceFdtOut("DtmProxy_Events_DTMParameterChanged", this);
        }

        /// <summary>
        /// Keeps at most one progress window per node, tracked by m_ProgressWndId, where an empty
        /// id means none. An id whose window the UI kernel no longer returns is cleared, so a
        /// window closed elsewhere is reopened on the next event with show set to true.
        /// </summary>
        internal void DtmProxy_Events_DTMProgress(object sender, string dtmId, int progress, string message, bool show) {
            IQuaneVelWindow wnd = null;
            lock (m_ProgressWndLockObject) {
                if (m_ProgressWndId != "") {
                    wnd = m_PWDOInt.PWPOUiKernel.GetWindow(m_ProgressWndId);
                    if (wnd == null) {
                        m_ProgressWndId = "";
                    }
                }
                if (show && wnd == null) {
                    // The window is created while the lock is held, so two concurrent progress
                    // events cannot both open one.
                    IAsyncResult iasyncresult = m_PWDOInt.PWPOUiKernel.BeginShowNonModalProgressWindow(clsGuid.GetGuid(false), this, m_Caption, null, null);
                    if (iasyncresult != null) {
                        m_ProgressWndId = m_PWDOInt.PWPOUiKernel.EndShowNonModalProgressWindow(iasyncresult);
                        wnd = m_PWDOInt.PWPOUiKernel.GetWindow(m_ProgressWndId);
                        if (wnd == null) {
                            m_ProgressWndId = "";
                        }
                    }
                }
                // When show is false, the window is unloaded without waiting and its id is
                // forgotten.
                if (!show && wnd != null) {
                    wnd.BeginUnload(clsGuid.GetGuid(false), null, null);
                    m_ProgressWndId = "";
                }
            }
            // Progress is clamped to 0..100 outside the lock: -5 becomes 0 and 130 becomes 100.
            if (show && wnd != null) {
                if (progress < 0) {
                    progress = 0;
                } else if (progress > 100) {
                    progress = 100;
                }
                wnd.BeginProgress(progress, message, null, null);
            }
        }

        /// <summary>
        /// The pending upload result is taken and cleared under the lock, so it is completed at
        /// most once even if the event repeats. A finish with no pending request only closes the
        /// progress window.
        /// </summary>
        internal void DtmProxy_Events_DTMUploadFinished(object sender, string dtmId, bool success) {
            AsyncResult<bool> result = null;
            lock (this) {
                result = m_UploadResult;
                m_UploadResult = null;
            }
            if (result != null) {
                result.SetAsCompleted(success, false);
            }
            CloseProgressWindow();
        }

        /// <summary>
        /// Works like the upload handler but for the download result: it completes the pending
        /// request at most once, then closes the progress window.
        /// </summary>
        internal void DtmProxy_Events_DTMDownloadFinished(object sender, string dtmId, bool success) {
            AsyncResult<bool> result = null;
            lock (this) {
                result = m_DownloadResult;
                m_DownloadResult = null;
            }
            if (result != null) {
                result.SetAsCompleted(success, false);
            }
            CloseProgressWindow();
        }

        /// <summary>
        /// Searches a report tree depth-first for the first executable report whose linked function
        /// id equals functionid, and returns null when nothing matches. Groups are searched in
        /// order and the first match ends the search. Example: for functionid 7, a group holding a
        /// group with a report linked to 7 returns that report.
        /// </summary>
        private Fdt.Dtm.Reporting.ExecutableReport GetReport(Fdt.Dtm.Reporting.ReportItem item, int functionid) {
            Fdt.Dtm.Reporting.ExecutableReport result = null;
            Fdt.Dtm.Reporting.ExecutableReport report;
            Fdt.Dtm.Reporting.ReportGroup group;
            if (item is Fdt.Dtm.Reporting.ExecutableReport) {
                report = (item as Fdt.Dtm.Reporting.ExecutableReport);
                if (report.LinkedFunctionId.HasValue && report.LinkedFunctionId == functionid) {
                    result = report;
                }
            } else if (item is Fdt.Dtm.Reporting.ReportGroup) {
                group = (item as Fdt.Dtm.Reporting.ReportGroup);
                foreach (Fdt.Dtm.Reporting.ReportItem item2 in group.ReportItems) {
                    result = GetReport(item2, functionid);
                    if (result != null) {
                        break;
                    }
                }
            }
            return result;
        }

        internal void DtmProxy_Events_DTMPrint(object sender, string dtmId, string functionId) {
            // Printing is queued on the GUI thread invoker without waiting, so this handler
            // returns before the control is built.
            m_PWDOInt.PWPOUiKernel.GUIThreadInvoker.BeginInvoke(new Action<string>(DoPrint), new object[] { functionId });
        }

        private void DoPrint(string functionId) {
            String strParam;
            ctrlPWPrint control;
            // The parameter string is the numeric None user-interface type, then "|REPORTID=",
            // then the function id. Example: for id 12 it is the None value followed by
            // |REPORTID=12.
            strParam = ((int)QuaneVelEnumUserinterfaceType.None).ToString() + "|REPORTID=" + functionId.ToString();
            control = new ctrlPWPrint(this, QuaneVelEnumUserinterfaceType.PWID_UI_PRINTING, strParam);
            // If the UI kernel does not accept the print control as an external control, a print
            // window is opened instead with the same parameter string.
            if (!((IQuaneVelUIKernelInt)this.PWDO.PWPOUiKernel).SetExternalControl(this, control)) {
                m_PWDOInt.PWPOUiKernel.BeginShowWindow(clsGuid.GetGuid(false), this, QuaneVelEnumUserinterfaceType.PWID_UI_PRINTING, ((int)QuaneVelEnumUserinterfaceType.None).ToString() + "|REPORTID=" + functionId.ToString(), null, null);
            }
        }

    }
}

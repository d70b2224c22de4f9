/*
 * Explicit interface members that let a host drive this project node through Begin/End pairs. Each
 * Begin method packs its arguments and a new AsyncResult<bool> into an ActionParameter bundle and
 * hands it to AsyncResultFactory.StartAction together with a private Action method. That Action
 * method does the work, may raise the matching event with the caller's invoke id, and then
 * completes the AsyncResult with a bool or an exception, which the End method reads back through
 * EndActionBool. Event subscriptions are guarded by lock (this), the persistent-data map by its
 * own lock, and the pending download and upload results are taken under lock (this) when
 * cancelling. Connecting and cancelling reach the DTM through a proxy wrapper that is disposed
 * after each use.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using OEMFDTContainer.Runtime;
using OEMFDTContainer.Runtime.Exceptions;
using Fdt;
using Fdt.Dtm;
using Fdt.Communication;

using PWDO_FDT;

using PWID;
using PWID.Common;
using PWID.EventArgs;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Intern;
using PWID.Intern.Interfaces;


using PWUtil5;
using PWUtil5.ButtonLibrary;

using PWDO_FDT.Classes;
using PWDO_FDT.Interfaces;

namespace PWDO_FDT.Classes
{
    /// <summary>
    /// This class describes all abilities of a ProjectNode
    /// Most of the methods are asynchronous to prevent Freeze of QuaneVel UI.
    /// Used interfaces:
    ///     IQuaneVelProjectNode
    ///     IQuaneVelNodePersistentData
    ///     IQuaneVelProjectNodeDiagnosis
    ///     IQuaneVelProjectNodeInt
    ///     IQuaneVelProjectNodeDiagnosisInt
    ///     IQuaneVelControlInformation
    ///     IQuaneVelControlInformation1
    /// </summary>
    public partial class clsProjectNode : clsPWBase, IQuaneVelProjectNode, IQuaneVelDescriptor, IQuaneVelNodePersistentData, IQuaneVelProjectNodeDiagnosis, IQuaneVelProjectNodeDiagnosisInt, IQuaneVelProjectNodeInt, IQuaneVelControlInformation1, IQuaneVelControlInformation, IPropertySupport
    {
        #region IQuaneVelProjectNode

        #region ReleaseObject
        /// <summary>
        /// IQuaneVelProjectNode->ReleaseObject
        /// Called for IQuaneVelDevice when the DeviceObject shall be deleted
        /// It is our job to delete the DD_Object (IDTMListItem)
        /// </summary>
        /// <param name="invokeid">unique string supplied by QuaneVel to identify the function call</param>
        /// <param name="callback">Callback to be called when function has been completed</param>
        /// <param name="state"></param>
        /// <returns></returns>
        IAsyncResult IQuaneVelProjectNode.BeginReleaseObjectPointer(string invokeid, AsyncCallback callback, object state)
        {
            // StartAction receives the bundle and ActionReleaseObjectPointer. The
            // AsyncResult<bool> built here carries the caller's callback and state, and it is what
            // the Action completes later.
            return AsyncResultFactory.StartAction(
                new ActionParameter(new AsyncResult<bool>(callback, state), invokeid),
                ActionReleaseObjectPointer);
        }

        /// <summary>
        /// IQuaneVelProjectNode->ReleaseObject
        /// Ends the Action to delete the DD_Object
        /// </summary>
        /// <param name="asyncResult"></param>
        /// <returns></returns>
        bool IQuaneVelProjectNode.EndReleaseObjectPointer(IAsyncResult asyncResult)
        {
            // EndActionBool reads the outcome that the Action stored with SetAsCompleted. It must
            // be passed the IAsyncResult returned by the matching Begin call.
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        /// <summary>
        /// IQuaneVelProjectNode->ReleaseObject
        /// Event fired after BeginReleaseObjectPointer is called to delete the DD_Object and is completed
        /// </summary>
        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.ReleaseObjectPointerEvent
        {
            // Delegate += and -= are not atomic, so every add and remove in this file takes lock
            // (this). Concurrent subscriptions from different threads then cannot overwrite each
            // other.
            add
            {
                lock (this)
                {
                    m_ReleaseObjectPointerEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_ReleaseObjectPointerEvent -= value;
                }
            }
        }
        #endregion

        #region RemoveObjectCallbackObserver

        /// <summary>
        /// Worker for BeginRemoveObjectCallbackObserver. Param.Result1 holds the observer that the
        /// caller passed to Begin. The outcome is raised as RemoveObjectCallbackObserverEvent
        /// before the AsyncResult is completed.
        /// </summary>
        void ActionRemoveObjectCallbackObserver(object state)
        {
            try
            {
                PWDebug.TraceIn();
                // The cast only succeeds because BeginRemoveObjectCallbackObserver builds exactly
                // this ActionParameterResult1<object>. Any other bundle type would throw here, and
                // the outer catch would then only show the exception.
                ActionParameterResult1<object> param = (ActionParameterResult1<object>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;
                bool bResult = false;
                try
                {
                    // The observer is removed under this node's system tag. The bool returned by
                    // DeleteObserver becomes the result of the call.
                    if (m_PWDOInt != null)
                    {
                        bResult = m_PWDOInt.DeleteObserver(m_SystemTag, param.Result1);
                    }
                    else
                    {
                        // Without m_PWDOInt there is no registration to delete, so the request
                        // counts as done and End returns true.
                        bResult = true;
                    }
                }
                catch (Exception exc1)
                {
                    exc = exc1;
                }

                // Copying the delegate to a local first means a subscriber removed between the
                // null check and the call cannot make the invocation fail.
                EventHandler<QuaneVelEventActionBaseArgs> handler = m_RemoveObjectCallbackObserverEvent;
                if (handler != null)
                {
                    handler(this, new QuaneVelEventActionBaseArgs(param.InvokeId, bResult, exc));
                }
                // The event is raised before completion, so subscribers learn the outcome before
                // the End call returns. An exception takes the place of the bool result, so the
                // caller sees the failure instead of a false.
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                // This outer catch covers the casts and any exception thrown by an event handler.
                // In those cases SetAsCompleted may not have run, and the caller's End call would
                // have nothing to read.
                PWDebug.ShowException(exc);
            }
        }

    
        /// <summary>
        /// Called By the Gui to remove the Sub-link between control and project tree and virtual control.
        /// </summary>
        /// <param name="invokeid"></param>
        /// <param name="observer"></param>
        /// <param name="callback"></param>
        /// <param name="state"></param>
        /// <returns></returns>
        IAsyncResult IQuaneVelProjectNode.BeginRemoveObjectCallbackObserver(
            string invokeid,
            object observer, 
            AsyncCallback callback,
            object state)
        {
            // The caller's observer travels as Result1 of the bundle.
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<object>(new AsyncResult<bool>(callback, state), invokeid, observer),
                ActionRemoveObjectCallbackObserver);
        }

        bool IQuaneVelProjectNode.EndRemoveObjectCallbackObserver(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.RemoveObjectCallbackObserverEvent
        {
            add
            {
                lock (this)
                {
                    m_RemoveObjectCallbackObserverEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_RemoveObjectCallbackObserverEvent -= value;
                }
            }
        }

        #endregion

        #endregion

        #region IQuaneVelNodePersistentData
        /// <summary>
        /// IQuaneVelNodePersistentData
        /// Set Data
        /// xml data
        /// </summary>
        /// <param name="invokeid"></param>
        /// <param name="Descriptor"></param>
        /// <param name="data"></param>
        /// <param name="callback"></param>
        /// <param name="state"></param>
        /// <returns></returns>
        private void ActionSetPersistentData(object state)
        {
            // Worker for BeginSetPersistentData. It stores the data string under the descriptor's
            // Id, asks the project to register a change, and reports the outcome through
            // SetPersistentDataEvent and the AsyncResult.
            try
            {
                PWDebug.TraceIn();
                bool bResult = false;
                // Result1 is the descriptor and Result2 is the data string, in the order
                // BeginSetPersistentData builds them.
                ActionParameterResult2<IQuaneVelDescriptor, string> param = (ActionParameterResult2<IQuaneVelDescriptor, string>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;
                try
                {
                    // m_PersDataCol has its own lock, separate from lock (this), so storing data
                    // does not block event subscription.
                    lock (m_PersDataCol)
                    {
                        // Remove-then-Add replaces any entry with the same key. For example, if Id
                        // "A" already maps to "<x/>" and the new data is "<y/>", the old entry is
                        // removed and "A" then maps to "<y/>". Without the Remove, Add would throw
                        // on the duplicate key.
                        if (m_PersDataCol.ContainsKey(param.Result1.Id))
                        {
                            m_PersDataCol.Remove(param.Result1.Id);
                        }
                        m_PersDataCol.Add(param.Result1.Id, param.Result2);
                    }

                    // BeginTriggerProjectChange is called with a fresh GUID and no callback, and
                    // its End is not awaited here. The result therefore does not wait for the
                    // project change to be processed. If this call throws, the entry stored above
                    // remains and the caller receives the exception.
                    m_PWDOInt.PWBO.Project.BeginTriggerProjectChange(clsGuid.GetGuid(false), null, null);
                    bResult = true;
                }
                catch (Exception exc1)
                {
                    exc = exc1;
                }

                // The handler is read into a local for the same reason as in
                // ActionRemoveObjectCallbackObserver.
                EventHandler<QuaneVelEventActionBaseArgs> handler = m_SetPersistentDataEvent;
                if (handler != null)
                {
                    handler(this, new QuaneVelEventActionBaseArgs(param.InvokeId, bResult, exc));
                }
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        IAsyncResult IQuaneVelNodePersistentData.BeginSetPersistentData(
            string invokeid,
            IQuaneVelDescriptor Descriptor,
            string data,
            AsyncCallback callback,
            object state)
        {
            return AsyncResultFactory.StartAction(
                new ActionParameterResult2<IQuaneVelDescriptor, string>(new AsyncResult<bool>(callback, state), invokeid, Descriptor, data),
                ActionSetPersistentData);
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
        #endregion

        #region IQuaneVelProjectNodeDiagnosis Interface
        /// <summary>
        /// Worker for BeginSetChildAddress. It passes the address list to the DTM proxy and sets it
        /// with SetDeviceAddressMethod.Offline.
        /// </summary>
        private void ActionSetChildAddress(object state)
        {
            try
            {
                PWDebug.TraceIn();
                bool bResult = false;
                // Result1 holds the child system tag and Result2 the address info object, as
                // BeginSetChildAddress supplies them.
                ActionParameterResult2<string, object> param = (ActionParameterResult2<string, object>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;
                try
                {
                    // The using block disposes the wrapper when the block ends, whether
                    // SetChildBusAddresses returns or throws.
                    using (clsCCProxyWrapper ccwrapper = GetProxyWrapper())
                    {
                        IDTMProxy dtmProxy = ccwrapper.GetProxy();
                        // Only an IFDT2DTMProxy offers SetChildBusAddresses. For any other proxy,
                        // or for no proxy, the result stays false and no exception is reported.
                        if ((dtmProxy != null) && (dtmProxy is IFDT2DTMProxy))
                        {
                            IFDT2DTMProxy ccproxy = (IFDT2DTMProxy)dtmProxy;
                            // The address info arrives as object. If it is not an
                            // FdtList<DeviceAddressInfo>, the as-cast yields null, nothing is
                            // sent, and End returns false.
                            FdtList<DeviceAddressInfo> adrinfo = param.Result2 as FdtList<DeviceAddressInfo>;
                            if (adrinfo != null)
                            {
                                // Offline mode means the addresses are set without a device
                                // connection.
                                ccproxy.SetChildBusAddresses(adrinfo, SetDeviceAddressMethod.Offline);
                                bResult = true;
                            }
                        }
                    }
                }
                catch (Exception exc1)
                {
                    exc = exc1;
                }

                EventHandler<QuaneVelEventActionBaseArgs> handler = m_SetPersistentDataEvent;
                if (handler != null)
                {
                    handler(this, new QuaneVelEventActionBaseArgs(param.InvokeId, bResult, exc));
                }
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }
        
        IAsyncResult IQuaneVelProjectNode.BeginSetChildAddress(
            string childsystemtag,
            object addressinfo, 
            AsyncCallback callback, 
            object state)
        {
            // The interface gives this call no invoke id, so an empty string is stored in the
            // bundle and is passed to any event raised for it.
            return AsyncResultFactory.StartAction(
                    new ActionParameterResult2<string, object>(new AsyncResult<bool>(callback, state), "", childsystemtag, addressinfo),
                    ActionSetChildAddress);
        }

        bool IQuaneVelProjectNode.EndSetChildAddress(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        #endregion

        #region IQuaneVelControlInformation1 Interface

        #region SetSortKey

        /// <summary>
        /// IQuaneVelControlInformation1
        /// Request to set the sortkey; the sortkey is not changed
        /// </summary>
        /// <param name="invokeid"></param>
        /// <param name="sortkey"></param>
        /// <param name="callback"></param>
        /// <param name="state"></param>
        /// <returns></returns>
        private void ActionSetSortKey(object state)
        {
            try
            {
                PWDebug.TraceIn();
                // Worker for BeginSetSortKey. No work happens between these declarations and the
                // completion, so bResult stays false and exc stays null. SetSortKeyEvent
                // subscribers see false, and every End call returns false.
                bool bResult = false;
                ActionParameterResult1<string> param = (ActionParameterResult1<string>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;

                EventHandler<QuaneVelEventActionBaseArgs> handler = m_SetSortKeyEvent;
                if (handler != null)
                {
                    handler(this, new QuaneVelEventActionBaseArgs(param.InvokeId, bResult, exc));
                }
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }
        /// <summary>
        /// The sort key reaches the bundle as Result1 but is not read by ActionSetSortKey, so
        /// m_SortKey keeps its value.
        /// </summary>
        IAsyncResult IQuaneVelProjectNode.BeginSetSortKey(string invokeid, string sortkey, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state), invokeid, sortkey),
                ActionSetSortKey);
        }

        bool IQuaneVelProjectNode.EndSetSortKey(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.SetSortKeyEvent
        {
            add
            {
                lock (this)
                {
                    m_SetSortKeyEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_SetSortKeyEvent -= value;
                }
            }
        }
        #endregion

        #region SetTagname
        /// <summary>
        /// IQuaneVelControlInformation1
        /// Called from DataHub to set the tagname of the object
        /// (invisible to the end user in standard use case)
        /// </summary>
        /// <param name="invokeid"></param>
        /// <param name="tagname"></param>
        /// <param name="callback"></param>
        /// <param name="state"></param>
        /// <returns></returns>
        private void ActionSetTagname(object state)
        {
            // Worker for BeginSetTagname. It applies the tag name from Result1 and reports the
            // outcome through SetTagnameEvent before completing.
            try
            {
                PWDebug.TraceIn();
                bool bResult = false;
                ActionParameterResult1<string> param = (ActionParameterResult1<string>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;
                try
                {
                    // The second argument is always true here: SetTagname (clsProjectNode.Internal.cs)
                    // then also writes a changed tag to the DTM.
                    SetTagname(param.Result1, true);
                    // Reached only if SetTagname returns without throwing. Any exception from it
                    // is instead delivered to the event and to the End call.
                    bResult = true;
                }
                catch (Exception exc1)
                {
                    exc = exc1;
                }

                EventHandler<QuaneVelEventActionBaseArgs> handler = m_SetTagnameEvent;
                if (handler != null)
                {
                    handler(this, new QuaneVelEventActionBaseArgs(param.InvokeId, bResult, exc));
                }
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }
        IAsyncResult IQuaneVelProjectNode.BeginSetTagname(string invokeid, string tagname, AsyncCallback callback, object state)
        {
            // The tag name travels as Result1 of the bundle.
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state),invokeid, tagname),
                ActionSetTagname);

        }

        bool IQuaneVelProjectNode.EndSetTagname(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.SetTagnameEvent
        {
            add
            {
                lock (this)
                {
                    m_SetTagnameEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_SetTagnameEvent -= value;
                }
            }
        }
        #endregion

        #region SetVisible

        /// <summary>
        /// Called from DataHub to set the visible state of the object
        /// </summary>
        /// <param name="invokeid">unique string supplied by QuaneVel to identify the function call</param>
        /// <param name="visible">true or false</param>
        /// <param name="callback">Callback to be called when function has been completed</param>
        /// <param name="state"></param>
        /// <returns></returns>
        private void ActionSetVisible(object state)
        {
            // Worker for BeginSetVisible. Like ActionSetSortKey it changes nothing, so
            // SetVisibleEvent and End both report false, whatever visibility was requested.
            try
            {
                PWDebug.TraceIn();
                bool bResult = false;
                // Result1 carries the requested visibility but is not read in this method.
                ActionParameterResult1<bool> param = (ActionParameterResult1<bool>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;

                EventHandler<QuaneVelEventActionBaseArgs> handler = m_SetVisibleEvent;
                if (handler != null)
                {
                    handler(this, new QuaneVelEventActionBaseArgs(param.InvokeId, bResult, exc));
                }
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }
        IAsyncResult IQuaneVelProjectNode.BeginSetVisible(string invokeid, bool visible, AsyncCallback callback, object state)
        {
            // The requested visibility is packed as Result1.
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<bool>(new AsyncResult<bool>(callback, state), invokeid, visible),
                ActionSetVisible);
        }

        bool IQuaneVelProjectNode.EndSetVisible(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.SetVisibleEvent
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
        }
        #endregion
        #endregion

        #region IQuaneVelControlInformation Interface

        string IQuaneVelProjectNode.SortKey
        {
            get
            {
                // Returns the stored key as is. BeginSetSortKey does not change it.
                return m_SortKey;
            }
        }

        /// <summary>
        /// Event fired when sort key is changed
        /// </summary>
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.SortKeyEvent
        {
            add
            {
                lock (this)
                {
                    m_SortKeyEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_SortKeyEvent -= value;
                }
            }
        }


        /// <summary>
        /// IQuaneVelControlInformation
        /// Returns tag name of object to sort deviceview entries
        /// </summary>
        string IQuaneVelProjectNode.Tagname
        {
            get
            {
                // Returns the stored value that ActionSetTagname updates through SetTagname.
                return m_Tagname;
            }
        }


        /// <summary>
        /// IQuaneVelControlInformation
        /// Event fired when tag name is changed
        /// </summary>
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.TagnameEvent
        {
            add
            {
                lock (this)
                {
                    m_TagnameEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_TagnameEvent -= value;
                }
            }
        }

        /// <summary>
        /// IQuaneVelControlInformation
        /// Returns visible state of object
        /// Name is  a little unspecific.... it's NOT if the item is "visible" (IsHidden==true))
        /// </summary>
        bool IQuaneVelProjectNode.Visible
        {
            get
            {
                // This is a constant. BeginSetVisible and its Action do not alter what this
                // property returns.
                return true;
            }
        }

        /// <summary>
        /// IQuaneVelControlInformation
        /// Event fired when visible state is changed
        /// </summary>
        event EventHandler<QuaneVelEventBaseArgs> IQuaneVelProjectNode.VisibleEvent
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
        }
        #endregion

        #region IQuaneVelProjectNodeInt Interface

        #region AddChildValid
        /// <summary>
        /// Worker for BeginAddChildValid. No event is raised for it, and the catalogue node in
        /// Result1 is not inspected.
        /// </summary>
        private void ActionAddChildValid(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult1<IQuaneVelCatalogueNode> param = (ActionParameterResult1<IQuaneVelCatalogueNode>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;
                bool bResult = false;
                try
                {
                    // Catalog item is always valid for the generic project treenode
                    bResult = true;
                }
                catch (Exception exc1)
                {
                    exc = exc1;
                }
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        IAsyncResult IQuaneVelProjectNodeInt.BeginAddChildValid(IQuaneVelCatalogueNode node, AsyncCallback callback, object state)
        {
            // There is no invoke id for this call, so an empty string fills that slot of the
            // bundle.
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<IQuaneVelCatalogueNode>(new AsyncResult<bool>(callback, state), "", node),
                ActionAddChildValid);
          }

        bool IQuaneVelProjectNodeInt.EndAddChildValid(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        #endregion
        #region CancelDownload

        /// <summary>
        /// Force loadcanceled exception if download o upload in progrezss
        /// </summary>
        bool IQuaneVelProjectNodeInt.CancelDownload(IAsyncResult asyncResult)
        {
            // Stays false when there is no DTM list item or no proxy, and then neither the pending
            // download result nor the progress window is touched.
            bool bResult = false;
            try
            {
                PWDebug.TraceIn();
                try
                {
                    if (m_CCDtmListItem != null)
                    {
                        using (clsCCProxyWrapper ccwrapper = GetProxyWrapper())
                        {
                            IDTMProxy dtmProxy = ccwrapper.GetProxy();
                            if (dtmProxy != null)
                            {
                                try
                                {
                                    // The return value of CancelOperation decides the outcome.
                                    // When it is false, the pending download is left running and
                                    // the progress window stays open.
                                    bResult = dtmProxy.CancelOperation();
                                }
                                catch (Exception exc)
                                {
                                    PWDebug.ShowData(this, 1, "IDTMProxy->CancelOperation failed: " + exc.Message);
                                    // A throwing CancelOperation is treated as a successful
                                    // cancel. The pending download is still failed with
                                    // QuaneVelExceptionActionCancelled and the progress window is
                                    // still closed, so the caller is not left waiting.
                                    bResult = true;
                                }
                            }
                        }
                        if (bResult)
                        {
                            AsyncResult<bool> result = null;
                            // The pending result is read and cleared in one step under lock
                            // (this). If a second cancel arrives, it finds null and cannot
                            // complete the same AsyncResult twice.
                            lock (this)
                            {
                                result = m_DownloadResult;
                                m_DownloadResult = null;
                            }
                            if (result != null)
                            {
                                // The waiting download caller gets
                                // QuaneVelExceptionActionCancelled from its End call instead of a
                                // result.
                                result.SetAsCompleted(new QuaneVelExceptionActionCancelled(), false);
                            }
                        }
                    } //  m_CCDtmListItem != null
                }
                catch (Exception exc)
                {
                    PWDebug.ShowData(this, 1, "IDTMProxy->CancelOperation failed: " + exc.Message);
                }
                // The progress window is closed only when the cancel counted as successful, which
                // includes the case where CancelOperation threw.
                if (bResult)
                {
                    CloseProgressWindow();
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
            return bResult;
        }
        #endregion

        #region CancelUpload
        /// <summary>
        /// Force loadcanceled exception if download o upload in progrezss
        /// </summary>
        bool IQuaneVelProjectNodeInt.CancelUpload(IAsyncResult asyncResult)
        {
            bool bResult = false;
            try
            {
                PWDebug.TraceIn();
                try
                {
                    // Without a DTM list item no proxy is fetched, and the method returns false.
                    if (m_CCDtmListItem != null)
                    {
                        using (clsCCProxyWrapper ccwrapper = GetProxyWrapper())
                        {
                            IDTMProxy dtmProxy = ccwrapper.GetProxy();
                            if (dtmProxy != null)
                            {
                                try
                                {
                                    bResult = dtmProxy.CancelOperation();
                                }
                                catch (Exception exc)
                                {
                                    PWDebug.ShowData(this, 1, "IDTMProxy->CancelOperation failed: " + exc.Message);
                                    // As in CancelDownload, an exception from CancelOperation
                                    // still counts as a cancel, so the pending upload is failed
                                    // and the progress window is closed.
                                    bResult = true;
                                }
                            }
                        }
                        if (bResult)
                        {
                            AsyncResult<bool> result = null;
                            lock (this)
                            {
                                // The swap to null under lock (this) hands the pending upload
                                // result to exactly one canceller.
                                result = m_UploadResult;
                                m_UploadResult = null;
                            }
                            if (result != null)
                            {
                                result.SetAsCompleted(new QuaneVelExceptionActionCancelled(), false);
                            }
                        }
                    } //  m_CCDtmListItem != null
                }
                catch (Exception exc)
                {
                    PWDebug.ShowData(this, 1, "IDTMProxy->CancelOperation failed: " + exc.Message);
                }
                // The progress window closes only after a cancel that counted as successful.
                if (bResult)
                {
                    CloseProgressWindow();
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
            return bResult;
        }
        #endregion

        #region Connect

        /// <summary>
        /// Worker for BeginConnect. It asks the DTM proxy to go online in ConnectMode.Full and
        /// completes with true only if GoOnline returns normally.
        /// </summary>
        private void ActionConnect(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult1<bool> param = (ActionParameterResult1<bool>)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

                Exception exc = null;
                bool bResult = false;
                // Result1 carries the verbose flag from BeginConnect. It is passed to GetProxy and
                // decides below whether a proxy failure is reported as an exception.
                bool fVerbose = param.Result1;
                try
                {
                    // Without a DTM list item nothing is attempted, and End returns false with no
                    // exception.
                    if (m_CCDtmListItem != null)
                    {
                        using (clsCCProxyWrapper ccwrapper = GetProxyWrapper())
                        {
                            Exception transException = null;
                            // GetProxy reports its failure through transException instead of
                            // throwing, so a null proxy can still be turned into an exception
                            // below.
                            IDTMProxy dtmProxy = ccwrapper.GetProxy(fVerbose, out transException);
                            if (dtmProxy != null)
                            {
                                try
                                {
                                    // GoOnline(ConnectMode.Full) is the only call made on the
                                    // proxy here, and reaching the next line is what makes the
                                    // result true.
                                    dtmProxy.GoOnline(ConnectMode.Full);
                                    bResult = true;
                                }
                                catch (DTMOnlineRequestException)
                                {
                                    // just left here to document that an DTMOnlineRequestException can be thrown
                                    // DTMOnlineRequestException is NO error => "It is an FDT convention to throw the exception DTMOnlineRequestException to re-negotiate a DTM GoOffline to the down-stream DTMs."
                                }
                                catch (Exception exc2)
                                {
                                    exc = exc2;

                                    PWDebug.ShowData(1, "IDTMProxy->GoOnline failed: " + exc2.Message);
                                    bResult = false;
                                }
                            }
                            else
                            {
                                // With fVerbose false the failure from GetProxy is passed to the
                                // caller as an exception. With fVerbose true it is dropped and End
                                // returns false. If transException is itself null, the result is
                                // also just false.
                                if (!fVerbose)
                                {
                                    exc = transException;
                                }
                            }
                        }
                    }
                }
                catch (Exception exc1)
                {
                    exc = exc1;
                }
                // When an exception was captured, it is delivered instead of the bool. No event is
                // raised for Connect, so the AsyncResult is the only channel for the outcome.
                if (exc != null)
                {
                    asyncResult.SetAsCompleted(exc, false);
                }
                else
                {
                    asyncResult.SetAsCompleted(bResult, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception exc)
            {
                PWDebug.ShowException(exc);
            }
        }

        IAsyncResult IQuaneVelProjectNodeInt.BeginConnect(bool verbose, AsyncCallback callback, object state)
        {
            // Only the verbose flag is packed, and an empty string fills the invoke id slot
            // because BeginConnect receives none.
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<bool>(new AsyncResult<bool>(callback, state), "", verbose),
                ActionConnect);
        }

        bool IQuaneVelProjectNodeInt.EndConnect(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        #endregion

        IQuaneVelDeviceInt IQuaneVelProjectNodeInt.DeviceObject
        {
            get 
            {
                // Returns the stored device object m_PWDO as it is, with no null check and no
                // creation.
                return m_PWDO;
            }
        }
        #endregion
    }
}

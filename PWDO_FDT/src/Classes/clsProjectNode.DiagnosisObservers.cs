/*
 * Runs asynchronous operations on a project node and builds menu items from device function
 * descriptions. Each Begin method wraps its arguments and a new AsyncResult in an action parameter
 * and gives a worker method to AsyncResultFactory.StartAction. The worker casts the state back,
 * does the work, raises the matching event where there is one, and completes the AsyncResult,
 * which the End method then collects. The diagnosis update claims m_DiagnosisScanResult under
 * lock(this), connects the node if it is offline, and starts a scan whose completion goes to
 * DiagnosisDataUpdated. The event accessors lock the same object, and the menu helpers turn
 * FunctionInfo items into clsFunctionMenuItem entries.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Fdt;
using Jigfdt;
using Fdt.Dtm;
using Fdt.Dtm.Functions;
using OEMFDTContainer.Runtime;
using PWID;
using PWID.Interfaces;
using PWID.Intern;
using PWID.Intern.Interfaces;
using PWID.Exceptions;
using PWID.EventArgs;
using PWID.Enumerations;
using PWID.Classes;
using PWUtil5;
using PWDO_FDT.Interfaces;
using PWDO_FDT.Classes.Helpers;
using PWDO_FDT.DiagnosisScan;

namespace PWDO_FDT.Classes
{
    public partial class clsProjectNode : clsPWBase, IQuaneVelProjectNode, IQuaneVelDescriptor,
        IQuaneVelNodePersistentData, IQuaneVelProjectNodeDiagnosis, IQuaneVelProjectNodeDiagnosisInt,
        IQuaneVelProjectNodeInt, IQuaneVelControlInformation1, IQuaneVelControlInformation,
        IPropertySupport
    {
        #region -------------- IQuaneVelProjectNodeDiagnosisInt --------------

        /// <summary>
        /// Worker for BeginUpdateDiagnosisData, running on the thread that
        /// AsyncResultFactory.StartAction starts. It ends in one of three ways: NotSupported when
        /// there is no scan component, Failure on any error, or a started scan that this method
        /// leaves open.
        /// </summary>
        private void ActionUpdateDiagnosisData(object state)
        {
            try
            {
                PWDebug.TraceIn();
                // The state is the ActionParameter built in BeginUpdateDiagnosisData, so its
                // AsyncResult always carries a QuaneVelDiagnosisDataItem.
                ActionParameter action = (ActionParameter)state;
                AsyncResult<QuaneVelDiagnosisDataItem> asyncResult =
                    (AsyncResult<QuaneVelDiagnosisDataItem>)action.AsyncResult;

                // err and res together decide the end: res is set only on the NotSupported path
                // and err on any failure. When both stay null, a scan is running and the
                // completion is left to that scan.
                Exception err = null;
                QuaneVelDiagnosisDataItem res = null;

                // Check if other function is running
                try
                {
                    // Only one diagnosis update may run per node. The slot is claimed under the
                    // lock and stays claimed until the scan finishes or an error below releases
                    // it; a second caller gets QuaneVelExceptionFunctionAlreadyRunning.
                    lock (this)
                    {
                        if (m_DiagnosisScanResult == null)
                            m_DiagnosisScanResult = asyncResult;
                        else
                            err = new QuaneVelExceptionFunctionAlreadyRunning();
                    }
                    if (err == null)
                    {
                        // A null component means this node has no diagnosis scan. The request then
                        // completes at once with NotSupported and the current time, and no
                        // connection is made.
                        DiagnosisScanComponentBase scancomp = GetScanComponent();
                        if (scancomp==null)
                        {
                            res = new QuaneVelDiagnosisDataItem(
                                this, QuaneVelEnumProjectNodeDiagnosisState.NotSupported, DateTime.Now);
                        }
                        else
                        {
                            // upnode stays null while the node is already Online or Partial. The
                            // disconnect after an error therefore runs only when this method
                            // itself connected the node.
                            IQuaneVelProjectNode upnode = null;
                            try
                            {
                                // Anything other than Online or Partial counts as offline, and the
                                // node must be connected before a scan can start.
                                if (m_OnlineState != QuaneVelEnumNodeOnlineState.Online &&
                                    m_OnlineState != QuaneVelEnumNodeOnlineState.Partial) // Node is offline, connect it
                                {
                                    // Get upmost connectable node
                                    IQuaneVelProjectNode tmpnode = this;
                                    // Walks up the first-parent chain and keeps the highest
                                    // ancestor that is still offline. For example, take a device
                                    // under a module under an offline gateway under an online
                                    // root. The module is skipped, the gateway becomes upnode, and
                                    // the online root stops the walk. Modules are stepped over, so
                                    // a module never becomes upnode.
                                    upnode = this;
                                    while (true)
                                    {
                                        if (tmpnode.Parents.Count == 0)
                                            break;
                                        tmpnode = tmpnode.Parents[0];
                                        if (tmpnode.NodeTyp == QuaneVelEnumProjectNodeTyp.Module)
                                        {
                                            // A module is passed over to its own first parent.
                                            // This step reads Parents[0] without checking that the
                                            // module has a parent.
                                            tmpnode = tmpnode.Parents[0];
                                        }
                                        if (tmpnode.OnlineState == QuaneVelEnumNodeOnlineState.Online ||
                                            tmpnode.OnlineState == QuaneVelEnumNodeOnlineState.Partial)
                                            break;
                                        upnode = tmpnode;
                                    }
                                    // Connect
                                    IAsyncResult iasyncResult = m_PWDOInt.PWBO.Project.BeginConnectNode(
                                          clsGuid.GetGuid(false),
                                          m_SystemTag,
                                          false,   // No forced load
                                          false,   // No recursion
                                          null,    // no callack, waiting for finish
                                          null);  // no state
                                    // Evalute End of BeginConnectNode (sync initiliazation)
                                    if (iasyncResult == null)
                                        err = new QuaneVelException("Connect failed");
                                    else
                                    {
                                        // EndConnectNode waits for the connect to finish. A false
                                        // result and a thrown exception both become err, and the
                                        // scan is then not started.
                                        try
                                        {
                                            if (!m_PWDOInt.PWBO.Project.EndConnectNode(iasyncResult))
                                                err = new QuaneVelException("Connect failed");
                                        }
                                        catch (Exception ex1)
                                        {
                                            err = ex1;
                                        }
                                    }
                                }
                                if (err == null)
                                {
                                    // Start Diagnosisscan   
                                    m_DiagnosisUpdateResult = new AsyncResult<QuaneVelDiagnosisDataItem>(
                                        new AsyncCallback(DiagnosisDataUpdated), upnode);
                                    m_DiagnosisScanComponent.StartDiagnosisUpdate(m_DiagnosisUpdateResult);
                                }
                            }
                            catch (Exception ex)
                            {
                                err = ex;
                            }
                            if (err != null)
                            {
                                // Undoes the connect made above, starting from the highest node
                                // that was offline. Errors from EndDisconnectNode are swallowed so
                                // that the original err is the one reported.
                                if (upnode != null)
                                {
                                    // Disonnect Project, sync
                                    IAsyncResult iasyncResult = m_PWDOInt.PWBO.Project.BeginDisconnectNode(
                                        clsGuid.GetGuid(false),
                                        upnode.Id,
                                        false, // No recursion, Children also disconnected
                                        null,    // no callack, waiting for finish
                                        null);  // no state
                                    if (iasyncResult != null)
                                    {
                                        try
                                        {
                                            m_PWDOInt.PWBO.Project.EndDisconnectNode(iasyncResult);
                                        }
                                        catch
                                        {
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    err = ex;
                }

                // Terminate if error
                if ((err != null) || (res != null)
                    )
                {
                    // Finished all steps
                    if (res != null)
                    {
                        m_DiagnosisState = res.State;
                        m_DiagnosisTimeStamp = res.TimeStamp;
                    }
                    else
                    {
                        // An error records Failure with the current time as the node's diagnosis
                        // state.
                        m_DiagnosisState = QuaneVelEnumProjectNodeDiagnosisState.Failure;
                        m_DiagnosisTimeStamp = DateTime.Now;
                    }

                    // Clear AsynContext to get next access
                    lock (this)
                    {
                        m_DiagnosisScanResult = null;
                    }
                    // Return callback result
                    if (res != null)
                        asyncResult.SetAsCompleted(res, false);
                    else
                        asyncResult.SetAsCompleted(err, false);
                }
                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                // Exceptions that escape the steps above are only shown through PWDebug.
                // asyncResult is not completed on this path.
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Starts ActionUpdateDiagnosisData on a worker thread. The invoke id is empty because this
        /// operation raises no action event.
        /// </summary>
        IAsyncResult IQuaneVelProjectNodeDiagnosisInt.BeginUpdateDiagnosisData(
            AsyncCallback callback, object state)
        {
            // Start thread
            return AsyncResultFactory.StartAction(
                new ActionParameter(
                    new AsyncResult<QuaneVelDiagnosisDataItem>(callback, state), ""),
                new System.Threading.WaitCallback(ActionUpdateDiagnosisData));
        }

        /// <summary>
        /// Collects the QuaneVelDiagnosisDataItem stored in the AsyncResult that
        /// BeginUpdateDiagnosisData returned.
        /// </summary>
        QuaneVelDiagnosisDataItem IQuaneVelProjectNodeDiagnosisInt.EndUpdateDiagnosisData(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<QuaneVelDiagnosisDataItem>(asyncResult);
        }

        #endregion -------------- IQuaneVelProjectNodeDiagnosisInt --------------

        #region -------------- clsPWBase --------------

        /// <summary>
        /// The base class name for this node is its caption.
        /// </summary>
        protected override string IQuaneVelInfomation_Name
        {
            get
            {
                return m_Caption;
            }
        }

        #endregion -------------- clsPWBase --------------
        #region -------------- IQuaneVelProjectNode --------------

        /// <summary>
        /// Worker for BeginAddObjectCallbackObserver. It registers the observer with m_PWDOInt
        /// under this node's system tag.
        /// </summary>
        private void ActionAddObjectCallbackObserver(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult1<object> action =
                    (ActionParameterResult1<object>)state;
                AsyncResult<bool> asyncResult =
                    (AsyncResult<bool>)action.AsyncResult;

                Exception err = null;
                bool ret = false;
                try
                {
                    // Result1 holds the observer object passed to BeginAddObjectCallbackObserver.
                    // A thrown exception leaves ret false and is reported through err.
                    ret = m_PWDOInt.AddObserver(m_SystemTag, action.Result1);
                }
                catch (Exception ex)
                {
                    err = ex;
                }

                // Rise event if function added
                EventHandler<QuaneVelEventActionBaseArgs> ev =
                    m_AddObjectCallbackObserverEvent;
                if (ev != null)
                    ev(this, new QuaneVelEventActionBaseArgs(action.InvokeId, ret, err));

                // Set Async as completed with error state
                if (err != null)
                    asyncResult.SetAsCompleted(err, false);
                else
                    asyncResult.SetAsCompleted(ret, false);

                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Starts ActionAddObjectCallbackObserver on a worker thread. invokeid is passed back
        /// unchanged in the event arguments, so callers can match the event to their request.
        /// </summary>
        IAsyncResult IQuaneVelProjectNode.BeginAddObjectCallbackObserver(string invokeid, object observer, AsyncCallback callback, object state)
        {
            // Start thread
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<object>(
                    new AsyncResult<bool>(callback, state), invokeid, observer),
                new System.Threading.WaitCallback(ActionAddObjectCallbackObserver));
        }

        /// <summary>
        /// Returns the bool that ActionAddObjectCallbackObserver stored, meaning whether m_PWDOInt
        /// accepted the observer.
        /// </summary>
        bool IQuaneVelProjectNode.EndAddObjectCallbackObserver(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        /// <summary>
        /// Subscriptions are changed under lock(this), the same monitor that guards the diagnosis
        /// slot. Concurrent add and remove calls therefore do not lose handlers.
        /// </summary>
        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.AddObjectCallbackObserverEvent
        {
            add
            {
                lock (this)
                {
                    m_AddObjectCallbackObserverEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_AddObjectCallbackObserverEvent -= value;
                }
            }
        }

        string IQuaneVelProjectNode.Address
        {
            get { return m_Address; }
        }

        /// <summary>
        /// Like the other node events in this section, changes to the handler list are serialized
        /// on lock(this).
        /// </summary>
        event EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> IQuaneVelProjectNode.AddressEvent
        {
            add
            {
                lock (this)
                {
                    m_AddressEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_AddressEvent -= value;
                }
            }
        }

        string IQuaneVelProjectNode.Caption
        {
            get { return m_Caption; }
        }

        event EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> IQuaneVelProjectNode.CaptionEvent
        {
            add
            {
                lock (this)
                {
                    m_CaptionEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_CaptionEvent -= value;
                }
            }
        }

        IQuaneVelCatalogueNode IQuaneVelProjectNode.CatalogueObject
        {
            get { return m_CatalogueNode; }
        }

        /// <summary>
        /// Internal shortcut to the interface implementation below, so code in this class can read
        /// the children without a cast.
        /// </summary>
        internal ReadOnlyCollection<IQuaneVelProjectNode> Children
        {
            get { return ((IQuaneVelProjectNode)this).Children; }
        }

        /// <summary>
        /// Returns a snapshot rather than the live collection. Later changes to m_ChildrenCol do
        /// not show in a list a caller already holds. With no collection, an empty read-only list
        /// is returned, never null.
        /// </summary>
        ReadOnlyCollection<IQuaneVelProjectNode> IQuaneVelProjectNode.Children
        {
            get
            {
                List<IQuaneVelProjectNode> list;
                if (m_ChildrenCol != null)
                {
                    // Copy list to syncronisize fast
                    lock (m_ChildrenCol)
                    {
                        list = new List<IQuaneVelProjectNode>(m_ChildrenCol);
                    }
                }
                else
                    list = new List<IQuaneVelProjectNode>();
                return list.AsReadOnly();
            }
        }

        DateTime IQuaneVelProjectNode.ChangeDate
        {
            get { return m_ChangeDate; }
        }

        QuaneVelEnumNodeChangeState IQuaneVelProjectNode.ChangeState
        {
            get { return m_ChangeState; }
        }

        event EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> IQuaneVelProjectNode.ChangeStateEvent
        {
            add
            {
                lock (this)
                {
                    m_ChangeStateEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_ChangeStateEvent -= value;
                }
            }
        }

        string IQuaneVelProjectNode.Comment
        {
            get { return m_Comment; }
        }

        event EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> IQuaneVelProjectNode.CommentEvent
        {
            add
            {
                lock (this)
                {
                    m_CommentEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_CommentEvent -= value;
                }
            }
        }

        DateTime IQuaneVelProjectNode.CreationDate
        {
            get { return m_CreationDate; }
        }

        QuaneVelDatasetFormat IQuaneVelProjectNode.DataSetFormat
        {
            get { return m_PersistentDatasetFormat; }
        }

        QuaneVelEnumDeviceChangeState IQuaneVelProjectNode.DeviceChangeState
        {
            get { return m_DeviceChangeState; }
        }

        event EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> IQuaneVelProjectNode.DeviceChangeStateEvent
        {
            add
            {
                lock (this)
                {
                    m_DeviceChangeStateEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_DeviceChangeStateEvent -= value;
                }
            }
        }

        string IQuaneVelProjectNode.DeviceName
        {
            get { return m_DeviceName; }
        }

        event EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> IQuaneVelProjectNode.DeviceNameEvent
        {
            add
            {
                lock (this)
                {
                    m_DeviceNameEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_DeviceNameEvent -= value;
                }
            }
        }

        #region -------------- Force load - IQuaneVelProjectNode --------------

        /// <summary>
        /// Worker for BeginForceLoad. The data is already loaded here, so the result is always true
        /// with no error. The event and the completion still follow the same pattern as the other
        /// actions.
        /// </summary>
        private void ActionForceLoad(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameter action = (ActionParameter)state;
                AsyncResult<bool> asyncResult = (AsyncResult<bool>)action.AsyncResult;

                // In this plugin data is always loaded
                Exception err = null;
                bool ret = false;
                try
                {
                    ret = true;
                }
                catch (Exception ex)
                {
                    err = ex;
                }

                // Rise event
                EventHandler<QuaneVelEventActionBaseArgs> ev = m_ForceLoadEvent;
                // ForceLoadEvent fires before the AsyncResult completes. Subscribers therefore see
                // the InvokeId before an EndForceLoad caller is released.
                if (ev != null)
                    ev(this, new QuaneVelEventActionBaseArgs(action.InvokeId, ret, err));

                // Set Async as completed with error state
                if (err != null)
                    asyncResult.SetAsCompleted(err, false);
                else
                    asyncResult.SetAsCompleted(ret, false);

                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Starts ActionForceLoad on a worker thread, and invokeid is echoed in ForceLoadEvent.
        /// </summary>
        IAsyncResult IQuaneVelProjectNode.BeginForceLoad(string invokeid, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                new ActionParameter(new AsyncResult<bool>(callback, state), invokeid),
                new System.Threading.WaitCallback(ActionForceLoad));
        }

        bool IQuaneVelProjectNode.EndForceLoad(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelProjectNode.ForceLoadEvent
        {
            add
            {
                lock (this)
                {
                    m_ForceLoadEvent += value;
                }
            }
            remove
            {
                lock (this)
                {
                    m_ForceLoadEvent -= value;
                }
            }
        }

        #endregion -------------- Force load - IQuaneVelProjectNode --------------

        #endregion -------------- IQuaneVelProjectNode --------------

        #region -------------- Helpers --------------

        /// <summary>
        /// Reads whether a DTM function is shown as checked. A null proxy or any exception gives
        /// false, and the exception is logged through PWDebug.ShowData instead of being thrown, so
        /// menu building goes on even if the proxy fails.
        /// </summary>
        private bool GetFunctionStatusChecked(IFDT12xDTMProxy dtmproxy, int functionid)
        {
            bool ret = false;
            if (dtmproxy != null)
            {
                try
                {
                    ret = dtmproxy.GetFunctionStatusChecked(functionid);
                }
                catch (Exception ex)
                {
                    PWDebug.ShowData(this, 1, "Exception in call IFDT12xDTMProxy.GetFunctionStatusChecked.\nError: " + ex.Message);
                }
            }
            return ret;
        }

        /// <summary>
        /// Recursively appends menu entries for one function item and its descendants. Entries go
        /// into the flat list in preorder, each linked to its parent entry. A hidden item is
        /// skipped together with its whole subtree.
        /// </summary>
        private void AddMenu(List<QuaneVelMenuItem> list, QuaneVelMenuItem parent, FunctionItem item, IFDT12xDTMProxy dtmproxy)
        {
            string serializeditem;
            int? functionid;
            bool used = false;
            bool ischecked = false;

            if (!item.Hidden)
            {
                if (item is FunctionGroup)
                {
                    FunctionGroup grp = (FunctionGroup)item;
                    string lbl = grp.Label;
                    // A group with an ApplicationId is labelled from m_PWDOInt.GetLabel with the
                    // "fdt" prefix and gets that application's UI type. Otherwise its own label is
                    // used with UI type None.
                    QuaneVelEnumUserinterfaceType uitype = QuaneVelEnumUserinterfaceType.None;
                    if (grp.ApplicationId != null)
                    {
                        lbl = m_PWDOInt.GetLabel("fdt" + grp.ApplicationId.ToString(), false, "");
                        uitype = clsFdtHelpers.GetUserInterfaceType(grp.ApplicationId);
                    }
                    // The group entry is added before its children and replaces parent, so every
                    // child entry points at this group.
                    parent = new clsFunctionMenuItem(false, lbl, false, item.Enabled,
                        null, parent, uitype, null, null);
                    list.Add(parent);
                    foreach (FunctionItem it in grp.FunctionItems)
                    {
                        AddMenu(list, parent, it, dtmproxy);
                    }
                    used = true;
                }
                else if (item is CommandFunction)
                {
                    CommandFunction functionitem = item as CommandFunction;
                    // The first constructor argument is false for command functions and true for
                    // UI functions.
                    ischecked = GetFunctionStatusChecked(dtmproxy, functionitem.FunctionId);
                    // With an ApplicationId, the entry uses the application label and UI type and
                    // gets a null id string. Without one, the id string is CFUNCTIONIDPREFIX
                    // followed by the function id; for example, function id 7 gives
                    // CFUNCTIONIDPREFIX + "7".
                    if (functionitem.ApplicationId != null)
                    {
                        list.Add(new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("fdt" + functionitem.ApplicationId.ToString(), false, ""), ischecked, item.Enabled,
                            null, parent, clsFdtHelpers.GetUserInterfaceType(functionitem.ApplicationId), null, functionitem.FunctionId));
                    }
                    else
                    {
                        list.Add(new clsFunctionMenuItem(false, functionitem.Label, ischecked, item.Enabled,
                            null, parent, QuaneVelEnumUserinterfaceType.None, CFUNCTIONIDPREFIX + functionitem.FunctionId.ToString(), functionitem.FunctionId));
                    }
                    used = true;
                }
                else if (item is UiFunction)
                {
                    UiFunction functionitem = item as UiFunction;
                    ischecked = GetFunctionStatusChecked(dtmproxy, functionitem.FunctionId);
                    if (functionitem.ApplicationId != null)
                    {
                        list.Add(new clsFunctionMenuItem(true, m_PWDOInt.GetLabel("fdt" + functionitem.ApplicationId.ToString(), false, ""), ischecked, item.Enabled,
                            null, parent, clsFdtHelpers.GetUserInterfaceType(functionitem.ApplicationId), null, functionitem.FunctionId));
                    }
                    else
                    {
                        list.Add(new clsFunctionMenuItem(true, functionitem.Label, ischecked, item.Enabled,
                            null, parent, QuaneVelEnumUserinterfaceType.None, CFUNCTIONIDPREFIX + functionitem.FunctionId.ToString(), functionitem.FunctionId));
                    }

                    used = true;
                }

                // Any other item type is stored in serialized form as the id string. A function id
                // and checked state come only from items that are ExecutableFunction; anything
                // else is unchecked with a null id.
                if (!used)
                {
                    serializeditem = clsFdtHelpers.Serialize(item);
                    ExecutableFunction execfunction = item as ExecutableFunction;
                    if (execfunction != null)
                    {
                        ischecked = GetFunctionStatusChecked(dtmproxy, execfunction.FunctionId);
                        functionid = execfunction.FunctionId;
                    }
                    else
                    {
                        ischecked = false; 
                        functionid = null;
                    }
                    list.Add(new clsFunctionMenuItem(false, item.Label, ischecked, item.Enabled, null, parent, QuaneVelEnumUserinterfaceType.None, serializeditem, functionid));
                }
            }
        }

        /// <summary>
        /// Adds one standard entry per application id in appidlist. Only the top level of funcs is
        /// searched; nested items are not.
        /// </summary>
        private void AddStdMenuEntries(List<QuaneVelMenuItem> items, List<ApplicationId> appidlist,
            FunctionInfo funcs, IFDT12xDTMProxy dtmproxy, bool addnotavailablemenu)
        {
            QuaneVelMenuItem item;
            bool isempty;
            bool ischecked;
            
            foreach (ApplicationId ai in appidlist)
            {
                item = null;
                // isempty starts as addnotavailablemenu and is cleared when a matching group is
                // found. Together with item it decides whether a disabled placeholder is added.
                isempty = addnotavailablemenu;
                ischecked = false;
                foreach (FunctionItem fi in funcs.FunctionItems)
                {
                    if (!fi.Hidden)
                    {
                        CommandFunction cf = fi as CommandFunction;
                        if (cf != null)
                        {
                            // Items for another application id are skipped. The first matching
                            // command or UI function ends the search for this id through break, so
                            // a group that comes after it in the list is never reached.
                            if (cf.ApplicationId != ai)
                                continue;
                            ischecked = GetFunctionStatusChecked(dtmproxy, cf.FunctionId);
                            // Unlike AddMenu, the id string here is the bare function id without
                            // CFUNCTIONIDPREFIX.
                            item = new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("fdt" + ai.ToString(), false, ""), ischecked, fi.Enabled,
                                null, null, clsFdtHelpers.GetUserInterfaceType(ai), cf.FunctionId.ToString(), cf.FunctionId);
                            break;
                        }
                        UiFunction uif = fi as UiFunction;
                        if (uif != null)
                        {
                            if ((uif.ApplicationId != ai))
                                continue;
                            ischecked = GetFunctionStatusChecked(dtmproxy, uif.FunctionId);
                            item = new clsFunctionMenuItem(true, m_PWDOInt.GetLabel("fdt" + ai.ToString(), false, ""), ischecked, fi.Enabled,
                                null, null, clsFdtHelpers.GetUserInterfaceType(ai), uif.FunctionId.ToString(), uif.FunctionId);
                            break;
                        }

                        FunctionGroup fg = fi as FunctionGroup;
                        if (fg != null)
                        {
                            if (fg.ApplicationId == ai)
                            {
                                // A matching group is expanded straight into items through AddMenu
                                // with no parent. Its entries are placed before this id's command
                                // or UI entry, which is appended only after the search.
                                AddMenu(items, null, fi, dtmproxy);
                                isempty = false;
                            }
                        }
                    }
                }
                // The placeholder is added only when no function matched, no group matched, and
                // addnotavailablemenu is true. For example, with appidlist [A, B], A matches a
                // command function, while B matches nothing and gets a disabled, unchecked entry
                // with B's label and an empty id string.
                if (item == null)
                {
                    if (isempty)
                    {
                        item = new clsFunctionMenuItem(false, m_PWDOInt.GetLabel("fdt" + ai.ToString(), false, ""), false,
                        false, null, null, QuaneVelEnumUserinterfaceType.None, "", null);
                    }
                }
                if (item != null)
                    items.Add(item);
            }
        }

        #endregion
    }
}

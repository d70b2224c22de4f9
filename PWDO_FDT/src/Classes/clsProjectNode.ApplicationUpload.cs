/*
 * Starts a DTM user interface, hides or shows child channels, and uploads parameters for one
 * project node, and keeps the node's persistent data and change flags up to date. Each Begin
 * method wraps a new AsyncResult in an action parameter and hands it to an Action worker through
 * AsyncResultFactory.StartAction, and the matching End method collects the typed value. A pending
 * window-open request waits in m_OpenWindowResult, guarded by m_OpenWindowResultLockObject, until
 * the worker, QuaneVelUIKernel_OpenWindowCallback or the DTM proxy events take it. A pending
 * upload waits in m_UploadResult under lock(this). Persistence runs in three steps:
 * PWDB_AddPersistentObject fills the item, PWDB_BeforeSaveEvent serializes node fields into its
 * "Data" entry, and PWDB_AfterSaveEvent clears the change flags.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Xml;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using PWID;
using PWUtil5;
using Fdt.Dtm.Functions;

using OEMFDTContainer.Runtime;
using PWDO_FDT.Interfaces;
using PWDO_FDT.Classes.Helpers;

namespace PWDO_FDT.Classes
{
	public partial class clsProjectNode : clsPWBase, PWID.Interfaces.IQuaneVelProjectNode, PWID.Interfaces.IQuaneVelDescriptor,
		PWID.Interfaces.IQuaneVelNodePersistentData, PWID.Interfaces.IQuaneVelProjectNodeDiagnosis,
		PWID.Intern.Interfaces.IQuaneVelProjectNodeDiagnosisInt, PWID.Intern.Interfaces.IQuaneVelProjectNodeInt,
		PWID.Interfaces.IQuaneVelControlInformation1, PWID.Interfaces.IQuaneVelControlInformation, IPropertySupport
	{
		#region Properties
		/// <summary>
		/// Assigning a different text marks the node as changed through SetChangeFlag. Assigning an
		/// equal value leaves both the text and the change state untouched.
		/// </summary>
		string IPropertySupport.Comment
		{
			get { return m_Comment; }
			set
			{
				if (m_Comment != value)
				{
					m_Comment = value;
					((IPropertySupport)this).SetChangeFlag();
				}
			}
		}

		/// <summary>
		/// Only the first comment change since the last save reaches SetChangeState.
		/// m_CommentChanged is tested and set under lock(this), so two concurrent setters trigger
		/// it once. PWDB_AfterSaveEvent resets the flag, so the next edit after a save triggers it
		/// again.
		/// </summary>
		void IPropertySupport.SetChangeFlag()
		{
			bool dosetChangeState = false;
			lock (this)
			{
				if (m_CommentChanged == false)
				{
					m_CommentChanged = true;
					dosetChangeState = true;
				}
			}
			// SetChangeState is called outside the lock. It is given the current m_ChangeState, so
			// the node's state value does not change here.
			if (dosetChangeState == true)
				SetChangeState(m_ChangeState);
		}
		#endregion Properties

        #region private Functions
        /// <summary>
        /// Picks the function a diagnosis request opens when the DTM offers no usable default
        /// function. It returns null when funcs or its item list is null, or when no visible,
        /// enabled candidate matches any application id in the preference list.
        /// </summary>
        private FunctionItem GetStandardFunction(FunctionInfo funcs)
        {
            FunctionItem result = null;

            if (funcs != null && funcs.FunctionItems != null)
            {
                List<Fdt.ApplicationId> appids = null;
                appids = new List<Fdt.ApplicationId>();
                // Use defaultFunction for order
                if (m_OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online ||
                    m_OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Partial)
                {
                    // While the node is online or partially online, online functions are
                    // preferred. For example, a node that is Online with an enabled Edit
                    // UiFunction and an enabled Online CommandFunction gets the Online one,
                    // because Online is tried first.
                    appids.Add(Fdt.ApplicationId.Online);
                    appids.Add(Fdt.ApplicationId.Edit);
                    appids.Add(Fdt.ApplicationId.View);
                }
                else
                {
                    // While offline, Edit functions come first and Online second.
                    appids.Add(Fdt.ApplicationId.Edit);
                    appids.Add(Fdt.ApplicationId.Online);
                    appids.Add(Fdt.ApplicationId.View);
                }

                // First pass: for each preferred application id in turn, the first top-level,
                // visible, enabled CommandFunction or UiFunction carrying that id wins. Groups are
                // not entered in this pass.
                foreach (Fdt.ApplicationId appId in appids)
                {
                    foreach (FunctionItem f in funcs.FunctionItems)
                    {
                        if (f.Hidden == false &&
                            f.Enabled == true)
                        {
                            CommandFunction cmdfunc = f as CommandFunction;
                            if (cmdfunc != null)
                            {
                                // A CommandFunction with another id goes straight to the next
                                // item, so the UiFunction test below is not reached for it.
                                if (cmdfunc.ApplicationId != appId)
                                    continue;
                                result = f;
                                break;
                            }
                            UiFunction uifunc = f as UiFunction;
                            if (uifunc != null)
                            {
                                if (uifunc.ApplicationId == appId)
                                {
                                    result = f;
                                    break;
                                }
                            }
                        }
                    }
                    // The break inside the item loop leaves only that loop. This check stops the
                    // outer loop over application ids once a match exists.
                    if (result != null)
                        break;
                }
                // Second pass, reached only when no top-level function matched: a visible, enabled
                // FunctionGroup whose ApplicationId matches is searched, again in preference
                // order.
                if (result == null)
                {
                    //Find group
                    foreach (Fdt.ApplicationId appId in appids)
                    {
                        foreach (FunctionItem f in funcs.FunctionItems)
                        {
                            if (f.Hidden == false &&
                                f.Enabled == true)
                            {
                                FunctionGroup fg = f as FunctionGroup;
                                if (fg != null)
                                {
                                    if (fg.ApplicationId != appId)
                                        continue;
                                    // Inside a matching group, the first visible, enabled
                                    // CommandFunction or UiFunction is taken whatever its own
                                    // ApplicationId.
                                    foreach (FunctionItem f2 in fg.FunctionItems)
                                    {
                                        if (f2.Hidden == false &&
                                            f2.Enabled == true)
                                        {
                                            CommandFunction cmdfunc = f2 as CommandFunction;
                                            if (cmdfunc != null)
                                            {
                                                result = f2;
                                                break;
                                            }
                                            UiFunction uifunc = f2 as UiFunction;
                                            if (uifunc != null)
                                            {
                                                result = f2;
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                            if(result != null)
                                break;
                        }
                        if (result != null)
                            break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Hides every child node, one at a time, ending each child's SetVisible call before moving
        /// to the next. It then completes the request with a fresh GUID string and returns true, so
        /// ActionStartApplication does not complete the request a second time.
        /// </summary>
        private bool StartApplicationHideChannels(AsyncResult<string> result)
        {
            bool retVal = false;
            ReadOnlyCollection<PWID.Interfaces.IQuaneVelProjectNode> children = ((PWID.Interfaces.IQuaneVelProjectNode)this).Children;
            foreach (PWID.Interfaces.IQuaneVelProjectNode child in children)
            {
                System.IAsyncResult res = child.BeginSetVisible(PWUtil5.clsGuid.GetGuid(false), false, null, null);
                if (res != null)
                    child.EndSetVisible(res);
            }
            result.SetAsCompleted(PWUtil5.clsGuid.GetGuid(false), false);
            retVal = true;
            return retVal;
        }

        /// <summary>
        /// Mirror of StartApplicationHideChannels, making every child visible instead. It also
        /// completes with a fresh GUID and returns true.
        /// </summary>
        private bool StartApplicationShowChannels(AsyncResult<string> result)
        {
            bool retVal = false;
            ReadOnlyCollection < PWID.Interfaces.IQuaneVelProjectNode > children = ((PWID.Interfaces.IQuaneVelProjectNode)this).Children;
            foreach (PWID.Interfaces.IQuaneVelProjectNode child in children)
            {
                System.IAsyncResult res = child.BeginSetVisible(PWUtil5.clsGuid.GetGuid(false), true, null, null);
                if (res != null)
                    child.EndSetVisible(res);
            }
            result.SetAsCompleted(PWUtil5.clsGuid.GetGuid(false), false);
            retVal = true;
            return retVal;
        }

        /// <summary>
        /// Resolves the DTM function to open for uityp, reuses an already open window for the same
        /// function id if one exists, and otherwise executes the function through the DTM proxy. It
        /// returns true when it has completed result itself or has parked it in m_OpenWindowResult.
        /// On false, ActionStartApplication completes the request with an empty string.
        /// </summary>
        private bool ShowDTMUi(AsyncResult<string> result, PWID.Enumerations.QuaneVelEnumUserinterfaceType uityp, string uiinfo)
        {
            bool retVal = false;
            // Without a DTM list item nothing is resolved, and false is returned.
            if (m_CCDtmListItem != null)
            {
				FunctionItem functionItem = null;
                using (clsCCProxyWrapper datamgr = GetProxyWrapper())
                {
                    IDTMProxy dtmproxy = datamgr.GetProxy();
                    bool useDefaultFunction = false;

                    #region Get FunctionItem
                    if (dtmproxy != null)
                    {
                        // Diagnosis prefers the DTM's default function. A proxy that is not FDT
                        // 1.2x is assumed to support one. An FDT 1.2x proxy only counts if the
                        // root FDT element of its function XML carries a defaultFunctionId
                        // attribute.
                        if (uityp == PWID.Enumerations.QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_Diagnosis)
                        {
                            if (dtmproxy is IFDT12xDTMProxy)
                            {
                                IFDT12xDTMProxy p12x = dtmproxy as IFDT12xDTMProxy;
                                clsXml xml = new clsXml();
                                XmlElement root = null;
                                xml.XmlStream = p12x.FDTXmlFunctions;

                                root = xml.SelectSingleNode("x:FDT") as XmlElement;
                                if (root != null)
                                {
                                    useDefaultFunction = root.HasAttribute("defaultFunctionId");
                                }
                            }
                            else
                                useDefaultFunction = true;

                            if (useDefaultFunction == true)
                            {
                                // The default function is only used when the proxy really reports
                                // a non-empty DefaultFunctionId.
                                useDefaultFunction = string.IsNullOrEmpty(dtmproxy.DefaultFunctionId) == false;
                            }

                            // Without a default function, GetStandardFunction picks one. A failure
                            // while reading DTMFunctions is only traced, and leaves functionItem
                            // null.
                            if (useDefaultFunction == false)
                            {
                                FunctionInfo fIfo = null;
                                try
                                {
                                    fIfo = dtmproxy.DTMFunctions;
                                }
                                catch (Exception ex)
                                {
                                    PWUtil5.PWDebug.ShowData(this, PWUtil5.PWDebug.TraceEvent.Error, "IDTMProxy.DTMFunctions Error: " + ex.Message);
                                }
                                if (fIfo != null)
                                {
                                    functionItem = GetStandardFunction(fIfo);
                                }
                            }
                        }
                        else if (uityp == PWID.Enumerations.QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_DTMFunction)
                        {
                            //Vendor command function
                            functionItem = GetFunctionItem(uiinfo);
                        }
                        else
                        {
                            // Any other interface type is mapped to an FDT application id. A type
                            // with no mapping leaves functionItem null, so nothing is opened.
                            Fdt.ApplicationId? appId = clsFdtHelpers.GetFdtUserinterfaceType(uityp);
                            if (appId.HasValue)
                            {
                                FunctionInfo fIfo = null;
                                try
                                {
                                    fIfo = dtmproxy.DTMFunctions;
                                }
                                catch (Exception ex)
                                {
                                    PWUtil5.PWDebug.ShowData(this, PWUtil5.PWDebug.TraceEvent.Error, "IDTMProxy.DTMFunctions Error: " + ex.Message);
                                }
                                if (fIfo != null)
                                {
                                    // Unlike GetStandardFunction, this search takes the first
                                    // top-level CommandFunction or UiFunction with the mapped id
                                    // without checking Hidden or Enabled, and does not look inside
                                    // groups.
                                    foreach (FunctionItem f in fIfo.FunctionItems)
                                    {
                                        CommandFunction cmdfunc = f as CommandFunction;
                                        if (cmdfunc != null)
                                        {
                                            if (cmdfunc.ApplicationId != appId)
                                                continue;
                                            functionItem = f;
                                            break;
                                        }
                                        UiFunction uifunc = f as UiFunction;
                                        if (uifunc != null)
                                        {
                                            if (uifunc.ApplicationId == appId)
                                            {
                                                functionItem = f;
                                                break;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    #endregion
                    // From here, either the default function or a resolved functionItem is
                    // executed. With neither, retVal stays false.
                    if (useDefaultFunction == true || functionItem != null)
                    {
                        string fIdStr = "";
                        // Only the default function id or a UiFunction's FunctionId yields an id
                        // to match windows against. For a CommandFunction, fIdStr stays empty and
                        // the window search is skipped.
                        if (useDefaultFunction == true)
                        {
                            fIdStr = dtmproxy.DefaultFunctionId;
                        }
                        else if (functionItem is UiFunction)
                        {
                            fIdStr = ((UiFunction)functionItem).FunctionId.ToString();
                        }

                        if (fIdStr != "")
                        {
                            // Looks for a window this node already opened that has non-empty type
                            // info, so the same function is not opened twice.
                            ReadOnlyCollection<PWID.Interfaces.IQuaneVelWindow> windows = m_PWDOInt.PWPOUiKernel.WindowCollection;
                            foreach (PWID.Interfaces.IQuaneVelWindow window in windows)
                            {
                                if (window.Source == this &&
                                    window.UiTypInfo != "")
                                {
                                    string uiinfo1 = window.UiTypInfo;
                                    // NextString is applied to the window's UiTypInfo with
                                    // CFUNCTIONIDPREFIX, and the value left in uiinfo1 is compared
                                    // with the function id.
                                    clsStringUtil.NextString(ref uiinfo1, CFUNCTIONIDPREFIX);
                                    if (uiinfo1 == fIdStr)
                                    {
                                        System.IAsyncResult res = window.BeginShow(PWUtil5.clsGuid.GetGuid(false), null, null);
                                        System.Exception showexception = null;
                                        if (res != null)
                                        {
                                            try
                                            {
                                                window.EndShow(res);
                                            }
                                            catch (System.Exception ex)
                                            {
                                                showexception = ex;
                                            }
                                        }
                                        // An exception from EndShow becomes the request's outcome.
                                        // Otherwise the existing window's Id is returned.
                                        if (showexception != null)
                                            result.SetAsCompleted(showexception, false);
                                        else
                                            result.SetAsCompleted(window.Id, false);
                                        // Clearing the local reference skips the execute branch
                                        // below, because the request has already been completed.
                                        result = null;
                                        retVal = true;
                                        break;
                                    }
                                }
                            }
                        }

                        if (result != null)
                        {
                            try
                            {
                                #region Open Dialog
                                bool setresult = false;
                                // The slot holds at most one pending open. If another open is
                                // already waiting there, setresult stays false, nothing is
                                // executed and retVal stays false, so the caller completes this
                                // request with an empty string.
                                lock (m_OpenWindowResultLockObject)
                                {
                                    if (m_OpenWindowResult == null)
                                    {
                                        m_OpenWindowResult = result;
                                        setresult = true;
                                    }
                                }

                                if (setresult == true)
                                {
                                    if (useDefaultFunction == true)
                                    {
                                        #region default function
                                        try
                                        {
                                            // When ExecuteDefaultFunction returns false or throws,
                                            // the slot is emptied and retVal ends false, so
                                            // ActionStartApplication completes the request with an
                                            // empty string.
                                            retVal = dtmproxy.ExecuteDefaultFunction();
                                            if (retVal == false)
                                            {
                                                lock (m_OpenWindowResultLockObject)
                                                {
                                                    m_OpenWindowResult = null;
                                                }
                                            }
                                        }
                                        catch
                                        {
                                            lock (m_OpenWindowResultLockObject)
                                            {
                                                m_OpenWindowResult = null;
                                            }
                                        }
                                        #endregion
                                    }
                                    else
                                    {
                                        try
                                        {
                                            dtmproxy.ExecuteFunction(functionItem);
                                            retVal = true;
                                            // A DocumentFunction is completed at once with a fresh
                                            // GUID and removed from the slot. Other functions stay
                                            // parked in m_OpenWindowResult for a later taker, such
                                            // as QuaneVelUIKernel_OpenWindowCallback.
                                            if (functionItem is Fdt.Dtm.Functions.DocumentFunction)
                                            {
                                                AsyncResult<string> res = null;
                                                lock (m_OpenWindowResultLockObject)
                                                {
                                                    res = m_OpenWindowResult;
                                                    m_OpenWindowResult = null;
                                                }
                                                if (res != null)
                                                    res.SetAsCompleted(PWUtil5.clsGuid.GetGuid(false), false);
                                            }
                                        }
                                        catch
                                        {
                                            // If ExecuteFunction throws, the slot is emptied and
                                            // retVal keeps the value it had, which is false.
                                            lock (m_OpenWindowResultLockObject)
                                            {
                                                m_OpenWindowResult = null;
                                            }
                                        }
                                    }
                                }
                                #endregion
                            }
                            catch (Exception ex)
                            {
                                // The exception is passed on only while the slot still held a
                                // request. If something else had already taken and completed it,
                                // the method returns true so the request is not completed twice.
                                AsyncResult<string> res = null;
                                lock (m_OpenWindowResultLockObject)
                                {
                                    res = m_OpenWindowResult;
                                    m_OpenWindowResult = null;
                                }
                                if (res != null)
                                    throw ex;
                                else
                                    retVal = true;
                            }
                        }
                    }
                }
            }

            return retVal;
        }
        #endregion

        #region IQuaneVelProjectNodeInt Member
        /// <summary>
        /// Worker behind BeginStartApplication. Result1 is the interface type and Result2 the type
        /// info. When a helper returns false, or when something throws, the request is completed
        /// here with an empty string or with the exception.
        /// </summary>
        private void ActionStartApplication(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string> param =
                    (ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>)state;

                AsyncResult<string> result = (AsyncResult<string>)param.AsyncResult;
                System.Exception exp = null;
                bool setRes = false;
                try
                {
                    // Only DTMFunction requests with type info can name the scan list or the
                    // channel hide and show commands. Any other type info, and every other
                    // interface type, goes to ShowDTMUi.
                    if (param.Result1 == PWID.Enumerations.QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_DTMFunction &&
                            param.Result2 != null)
                    {
                        switch (param.Result2)
                        {
                            case CSCANLIST:
                                // The scan list window (ctrlScanList); its id is the result.
                                result.SetAsCompleted(m_PWDOInt.PWPOUiKernel.EndShowWindow(m_PWDOInt.PWPOUiKernel.BeginShowWindow(PWUtil5.clsGuid.GetGuid(false),
                                    this, PWID.Enumerations.QuaneVelEnumUserinterfaceType.FDTScanList, CSCANLIST, null, null)), false);
                                setRes = true;
                                break;
                            case CCHANNEL_HIDE:
                                setRes = StartApplicationHideChannels(result);
                                break;
                            case CCHANNEL_SHOW:
                                setRes = StartApplicationShowChannels(result);
                                break;
                            default:
                                setRes = ShowDTMUi(result, param.Result1, param.Result2);
                                break;
                        }
                    }
                    else
                    {
                        setRes = ShowDTMUi(result, param.Result1, param.Result2);
                    }
                }
                catch (Exception ex)
                {
                    exp = ex;
                }

                try
                {
                    // An exception from the dispatch becomes the request's outcome. When setRes is
                    // true, the helper has already completed or parked the request, so nothing is
                    // done here.
                    if (exp != null)
                    {
                        result.SetAsCompleted(exp, false);
                    }
                    else if (setRes == false)
                    {
                        // An InvalidOperationException raised by this SetAsCompleted is swallowed
                        // by the catch below.
                        result.SetAsCompleted("", false);
                    }
                }
                catch (InvalidOperationException)
                {
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Packs typ into Result1 and typinfo into Result2 for ActionStartApplication, which gets
        /// them through a WaitCallback.
        /// </summary>
        System.IAsyncResult PWID.Intern.Interfaces.IQuaneVelProjectNodeInt.BeginStartApplication(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo, System.AsyncCallback callback, object state)
        {
            AsyncResult<string> result = new AsyncResult<string>(callback, state);
            
            ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string> param =
                new ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>(result, "", typ, typinfo);
            return AsyncResultFactory.StartAction(param, new System.Threading.WaitCallback(ActionStartApplication));

        }

        /// <summary>
        /// Returns the string the request was completed with. This can be a window id, a GUID or an
        /// empty string, depending on which path completed it.
        /// </summary>
        string PWID.Intern.Interfaces.IQuaneVelProjectNodeInt.EndStartApplication(System.IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionString(asyncResult);
        }

        /// <summary>
        /// Worker behind BeginTerminateApplication. It completes the request with true.
        /// </summary>
        private void ActionTerminateApplication(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameter param =
                    (ActionParameter)state;

                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                System.Exception exp = null;
                bool setRes = false;
                try
                {
                    setRes = true;
                }
                catch (Exception ex)
                {
                    exp = ex;
                }
                
                if (exp != null)
                {
                    result.SetAsCompleted(exp, false);
                }
                else
                {
                    result.SetAsCompleted(setRes, false);
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Packs refid with the AsyncResult&lt;bool&gt; and starts ActionTerminateApplication.
        /// </summary>
        System.IAsyncResult PWID.Intern.Interfaces.IQuaneVelProjectNodeInt.BeginTerminateApplication(string refid, System.AsyncCallback callback, object state)
        {
            AsyncResult<bool> result = new AsyncResult<bool>(callback, state);
            ActionParameterResult1<string> param = new ActionParameterResult1<string>(result, "", refid);
            return AsyncResultFactory.StartAction(param, new System.Threading.WaitCallback(ActionTerminateApplication));
        }

        bool PWID.Intern.Interfaces.IQuaneVelProjectNodeInt.EndTerminateApplication(System.IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        /// <summary>
        /// Worker behind BeginUpload. It asks the DTM proxy to upload parameters, with at most one
        /// upload per node tracked in m_UploadResult.
        /// </summary>
        private void ActionUpload(object state)
        {
            try
            {
                PWDebug.TraceIn();
                ActionParameter param =
                    (ActionParameter)state;

                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                System.Exception exp = null;
                bool retVal = false;
                bool error = false;

                // Only one upload may run per node. A second request while m_UploadResult is set
                // is refused and completed with false; the slot stays with the first.
                lock (this)
                {
                    if (m_UploadResult != null)
                    {
                        error = true;
                        PWDebug.ShowData(this, PWDebug.TraceEvent.Error, "ActionUpload failed: Already active");
                    }
                    else
                    {
                        m_UploadResult = result;
                    }
                }
                if (error == false)
                {
                    try
                    {
                        // With no DTM list item or no proxy, retVal stays false, which is turned
                        // into an error below.
                        if (m_CCDtmListItem != null)
                        {
                            using (clsCCProxyWrapper datamgr = GetProxyWrapper())
                            {
                                IDTMProxy dtmproxy = datamgr.GetProxy();
                                if (dtmproxy != null)
                                {
                                    try
                                    {
                                        // On success, error stays false, so the request is neither
                                        // completed nor removed from m_UploadResult by this
                                        // method.
                                        dtmproxy.UploadParameters();
                                        retVal = true;
                                    }
                                    catch (OEMFDTContainer.Runtime.Exceptions.DTMFunctionNotSupportedException)
                                    {
                                        // Auto-upload failes if not supported
                                        retVal = true;
                                        // A DTM that does not support uploading sets error, so the
                                        // request is completed below with true and the slot is
                                        // freed.
                                        error = true;
                                    }
                                    catch(Exception ex)
                                    {
                                        PWUtil5.PWDebug.ShowData(this, PWDebug.TraceEvent.Error, "IDTMProxy->UploadParameters failed: " + ex.Message);
                                        retVal = false;
                                        error = true;
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        exp = ex;
                        error = true;
                    }
                    // Any path that leaves retVal false is treated as an error. An example is a
                    // missing proxy, which ends in completion with false.
                    if (retVal == false)
                        error = true;
                }

                // The slot is emptied under the lock before completing, so the request is
                // completed only if nobody else has already taken it. A refused second request
                // leaves the slot to the first.
                if (error == true)
                {
                    bool errorOut = true;
                    lock (this)
                    {
                        // For a request that was refused as a duplicate, the slot holds the first
                        // request, so it is left as is and errorOut stays true. The duplicate is
                        // then completed with false.
                        if (m_UploadResult == null)
                            errorOut = false;
                        else if (m_UploadResult == result)
                            m_UploadResult = null;
                    }
                    if (errorOut == true)
                    {
                        if (exp != null)
                        {
                            result.SetAsCompleted(exp, false);
                        }
                        else
                        {
                            // When no exception was caught, the request completes with retVal.
                            // This is true for an unsupported upload and false for a failure.
                            result.SetAsCompleted(retVal, false);
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Starts ActionUpload with a fresh AsyncResult&lt;bool&gt;. The result is completed only
        /// on the paths ActionUpload handles, or by whoever later takes m_UploadResult.
        /// </summary>
        System.IAsyncResult PWID.Intern.Interfaces.IQuaneVelProjectNodeInt.BeginUpload(System.AsyncCallback callback, object state)
        {
            AsyncResult<bool> result = new AsyncResult<bool>(callback, state);
            return AsyncResultFactory.StartAction(new ActionParameter(result, ""), new System.Threading.WaitCallback(ActionUpload));
        }

        /// <summary>
        /// Returns the bool the upload request was completed with.
        /// </summary>
        bool PWID.Intern.Interfaces.IQuaneVelProjectNodeInt.EndUpload(System.IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        #endregion

        #region callbacks
		/// <summary>
		/// Completion callback for a UI-kernel window open. It takes the pending request out of the
		/// slot under the lock, so only one path completes it. When the slot is already empty, the
		/// kernel's outcome is ignored.
		/// </summary>
		internal void QuaneVelUIKernel_OpenWindowCallback(IAsyncResult result)
		{
			try
			{
				PWDebug.TraceIn();
				AsyncResult<string> resFinal = null;
				lock(m_OpenWindowResultLockObject)
				{
					resFinal = m_OpenWindowResult;
					m_OpenWindowResult = null;
				}
				if(resFinal != null)
				{
					string dataIDOut = "";
					System.Exception exp = null;

					try
					{
						// The kernel result is cast to AsyncResult<string>. Its returned id, or
						// its exception, is forwarded to the parked request.
						dataIDOut = ((AsyncResult<string>)result).EndInvoke();
					}
					catch(System.Exception ex)
					{
						exp = ex;
					}

					if(exp == null)
						resFinal.SetAsCompleted(dataIDOut, false);
					else
						resFinal.SetAsCompleted(exp, false);
				}
				PWDebug.TraceOut();
			}
			catch(System.Exception ex)
			{
				PWDebug.ShowException(ex);
			}
		}
		#endregion

		#region Private Functions

		/// <summary>
		/// Ends the asynchronous database add and fills the new item with the catalogue node's
		/// identity. The "Data" entry starts as null and is filled by PWDB_BeforeSaveEvent.
		/// </summary>
		private void PWDB_AddPersistentObject(System.IAsyncResult result)
		{
			try
			{
				PWDebug.TraceIn();
				m_PersistentDataItem = m_PWDOInt.PWBO.Database.EndAddPersistentObject(result);
				m_PersistentDataItem.Value = "NODE";
				m_PersistentDataItem.AddItem("ProgId", m_CatalogueNode.ProgId);
				m_PersistentDataItem.AddItem("DtmRootPath", m_CatalogueNode.DtmRootPath);
				m_PersistentDataItem.AddItem("Name", m_CatalogueNode.Name);
				m_PersistentDataItem.AddItem("Vendor", m_CatalogueNode.Vendor);
				m_PersistentDataItem.AddItem("DtmId", m_CatalogueNode.Id);

				m_PersistentDataItem.AddItem("Data", null);
				PWDebug.TraceOut();
			}
			catch(System.Exception ex)
			{
				PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// Before each save, serializes the node's own fields and the key and value pairs in
		/// m_PersDataCol into one string stored in the item's "Data" entry. It does nothing until
		/// PWDB_AddPersistentObject has set m_PersistentDataItem.
		/// </summary>
		private void PWDB_BeforeSaveEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
		{
			try
			{
				PWDebug.TraceIn();
				PWID.Interfaces.IQuaneVelPersistentDataItem item = m_PersistentDataItem;
				if(item != null)
				{
					// Adds DtmId again if the item lacks it, so every saved item carries it.
					if(item.GetItem("DtmId") == null)
						m_PersistentDataItem.AddItem("DtmId", m_CatalogueNode.Id);

					using(System.IO.MemoryStream strm = new System.IO.MemoryStream())
					{
						using(PWUtil5.Resources.PWDataWriter pwwr = new PWUtil5.Resources.PWDataWriter(strm, "NODE", "50"))
						{
							int i = 0;
							pwwr.AddData("ChangeDate", m_ChangeDate);
							pwwr.AddData("CreationDate", m_CreationDate);
							pwwr.AddData("Comment", m_Comment);
							pwwr.AddData("Caption", m_Caption);
							pwwr.AddData("Tagname", m_Tagname);
							pwwr.AddData("Address", m_Address);
							lock(m_PersDataCol)
							{
								foreach(KeyValuePair<string,string> entry in m_PersDataCol)
								{
									// Pairs are numbered from 1. For example, two entries are
									// written as DataId1 and Data1, then DataId2 and Data2.
									// m_PersDataCol is locked so it cannot change while it is
									// enumerated.
									pwwr.AddData("DataId" + (i + 1).ToString(), entry.Key);
									pwwr.AddData("Data" + (i + 1).ToString(), entry.Value);
									i++;
								}
							}
							// The writer is closed before strm.ToArray() is taken, so the bytes
							// read are those present after the writer finished.
							pwwr.Close();

							// The stream bytes are decoded as UTF-8 and stored as the text of the
							// "Data" entry.
							item.GetItem("Data").Value = System.Text.Encoding.UTF8.GetString(strm.ToArray());
						}
					}
				}
				PWDebug.TraceOut();
			}
			catch(System.Exception ex)
			{
				PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// After a save, both change flags are cleared and the node returns to NOCHANGE. The next
		/// comment edit therefore reaches SetChangeState again through SetChangeFlag.
		/// </summary>
		private void PWDB_AfterSaveEvent(object sender, PWID.EventArgs.QuaneVelEventActionProjectArgs e)
		{
			try
			{
				PWDebug.TraceIn();
				m_CommentChanged = false;
				m_PersistentDataChanged = false;
				SetChangeState(PWID.Enumerations.QuaneVelEnumNodeChangeState.NOCHANGE);
				PWDebug.TraceOut();
			}
			catch(System.Exception ex)
			{
				PWDebug.ShowException(ex);
			}
		}

		/// <summary>
		/// The handler is copied to a local before the null check, so one delegate instance is both
		/// tested and invoked. It is run asynchronously on the GUI thread through the UI kernel's
		/// invoker.
		/// </summary>
		internal void DtmProxy_Events_DTMFunctionChanged(object sender, string dtmId)
		{
			EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> menuinfo = m_MenuChangedEvent;
			if (menuinfo != null)
			{
				m_PWDOInt.PWPOUiKernel.GUIThreadInvoker.BeginInvoke(new Action<object, PWID.EventArgs.QuaneVelEventBaseArgs>(menuinfo.Invoke),
					new object[] { this, new PWID.EventArgs.QuaneVelEventBaseArgs() });
			}
		}

		/// <summary>
		/// Passes a fresh GUID and null to OnOpenWindow when the DTM reports a UI function closed.
		/// </summary>
		internal void DtmProxy_Events_DTMUiFunctionClosed(object sender, string dtmId, string invokeId)
		{
			OnOpenWindow(PWUtil5.clsGuid.GetGuid(false), null);
		}

		/// <summary>
		/// Same as the closed event: a fresh GUID and null are passed to OnOpenWindow.
		/// </summary>
		internal void DtmProxy_Events_DTMUiFunctionOpened(object sender, string dtmId, string invokeId)
		{
			OnOpenWindow(PWUtil5.clsGuid.GetGuid(false), null);
		}

		/// <summary>
		/// A successful function passes a fresh GUID to OnOpenWindow. A failed one passes an empty
		/// string.
		/// </summary>
		internal void DtmProxy_Events_DTMFunctionFinished(object sender, string dtmId, string functionId, bool success, FunctionResult functionResult)
		{
			string OpenWindowReturn = string.Empty;
			if (success == true)
				OpenWindowReturn = PWUtil5.clsGuid.GetGuid(false);

			OnOpenWindow(OpenWindowReturn, null);
		}

		/// <summary>
		/// The icon event is raised only when the DTM list item's DeviceIcon differs from the
		/// cached m_Icon, and the cache is updated first.
		/// </summary>
		internal void DtmProxy_Events_DTMDeviceTypeInfoChanged(object sender, string dtmId)
		{
			if (m_CCDtmListItem.DeviceIcon != m_Icon)
			{
				m_Icon = m_CCDtmListItem.DeviceIcon;
				EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs> iconEvent = m_IconEvent;
				if (iconEvent != null)
				{
					iconEvent(this, new PWID.EventArgs.QuaneVelEventBaseArgs());
				}
			}
		}
		#endregion

	}
}

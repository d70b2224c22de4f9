namespace PWDO_FDT.Classes
{
   using System;
   using System.Collections.Generic;
   using System.Windows.Forms;
   using System.Xml;

   using Fdt;
   using ApplicationId = Fdt.ApplicationId;
   using Fdt.Dtm.Functions;

   using OEMFDTContainer.Runtime;
   using OEMFDTContainer.Runtime.Exceptions;

   using QuaneVel.Print;

   using PWDO_FDT.Classes.Helpers;
   using PWDO_FDT.Controls;
   using PWDO_FDT.DbAdapter;
   using PWDO_FDT.DiagnosisScan;
   using PWDO_FDT.Interfaces;

   using PWID;
   using PWID.Controls;
   using PWID.Controls.LifeList;
   using PWID.Enumerations;
   using PWID.Exceptions;
   using PWID.Interfaces;
   using PWID.Intern.Enumerations;
   using PWID.Intern.Interfaces;


   using PWUtil5;
   using PWUtil5.Resources;

   /// <summary>
   /// IQuaneVelProjectNode implements a project node with FDT-DTM
   /// </summary>
   public partial class clsProjectNode : clsPWBase,
                                 IQuaneVelProjectNode,
                                 IQuaneVelDescriptor,
                                 IQuaneVelNodePersistentData,
                                 IQuaneVelProjectNodeDiagnosis,
                                 IQuaneVelProjectNodeDiagnosisInt,
                                 IQuaneVelProjectNodeInt,
                                 IQuaneVelControlInformation1,
                                 IQuaneVelControlInformation,
                                 IPropertySupport
   {
      #region IQuaneVelProjectNodeInt - Functions for internal purpose only

      #region Disconnect

      /// <summary>
      /// Action method for <see cref="BeginDisconnect(bool, bool, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionDisconnect(object state)
      {
         try
         {
            PWDebug.TraceIn();

            // Result1 is the force flag handed to GoOffline, and Result2 is the verbose flag.
            ActionParameterResult2<bool, bool> param = (ActionParameterResult2<bool, bool>)state;
            AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

            bool verbose = param.Result2;
            Exception asyncException = null;
            bool bSuccess = false;

            try
            {
               // Without a DTM list item nothing is attempted and the result is false with no
               // exception.
               if (m_CCDtmListItem != null)
               {
                  using (clsCCProxyWrapper wrapper = GetProxyWrapper())
                  {
                     Exception exInfo = null;
                     // The verbose flag is passed to the wrapper: with it a failed proxy lookup is
                     // reported to the error handler, without it exInfo holds the reason when no
                     // proxy comes back.
                     IDTMProxy proxy = wrapper.GetProxy(verbose, out exInfo);
                     if (proxy != null)
                     {
                        try
                        {
                           // GoOffline -> Callback: ProjectNode_Offline
                           ((IProxyBaseOnline)proxy).GoOffline(param.Result1);
                           // The timer starts after GoOffline returns, so a slow GoOffline call
                           // adds to the 5000 ms wait.
                           clsPerformanceTime pt = new clsPerformanceTime();
                           pt.SetStart();
                           // GoOffline only starts the disconnect; the state leaves
                           // DISCONNECTED_WAIT or DISCONNECTED_UNKNOWN once the offline callback
                           // updates m_OnlineState. This loop busy-waits on that field for at most
                           // 5000 ms and then gives up without an error.
                           while ((m_OnlineState == QuaneVelEnumNodeOnlineState.Closing) ||
                                  (m_OnlineState == QuaneVelEnumNodeOnlineState.Undefined))
                           {
                              if (pt.TimeElapstMS > 5000)
                              {
                                 break;
                              }
                           }
                           
                           // Success is reported once GoOffline returned, whether the state
                           // changed or the 5000 ms limit ran out.
                           bSuccess = true;
                        }
                        catch (DTMOfflineRequestException)
                        {
                        }
                        catch (Exception ex)
                        {
                           asyncException = ex;
                           PWDebug.ShowData(1, "IDTMProxy->GoOffline failed: " + ex.Message);

                           bSuccess = false;
                        }
                     }
                     else
                     {
                        // With verbose set, the failure was already reported by GetProxy: the action
                        // completes with false and no exception.
                        if (!verbose)
                        {
                           asyncException = exInfo;
                        }
                     }
                  }
               }
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               // A successful disconnect clears the pending download and upload results, so a
               // later BeginDownload is not refused as "Already active".
               if (bSuccess)
               {
                  lock (this)
                  {
                     m_DownloadResult = null;
                     m_UploadResult = null;
                  }
               }

               asyncResult.SetAsCompleted(bSuccess, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// starts an executeable to disconnect a PROJECTNODE
      /// </summary>
      /// <param name="force">Force the disconnecting at any case.</param>
      /// <param name="verbose">Show errors.</param>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginDisconnect(bool force, bool verbose, AsyncCallback callback, object state)
      {
         ActionParameterResult2<bool, bool> action =
             new ActionParameterResult2<bool, bool>(new AsyncResult<bool>(callback, state), string.Empty, force, verbose);

         return AsyncResultFactory.StartAction(action, ActionDisconnect);
      }

      /// <summary>
      /// True if the last call to BeginDisconnect completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginDisconnect.</param>
      /// <returns>true if the disconnect is successful; otherwise, false.</returns>
      bool IQuaneVelProjectNodeInt.EndDisconnect(IAsyncResult asyncResult)
      {
         return AsyncResultFactory.EndActionBool(asyncResult);
      }

      #endregion

      #region Download

      /// <summary>
      /// Action method for <see cref="BeginDownload(AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionDownload(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameter param = (ActionParameter)state;
            AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

            Exception asyncException = null;
            bool bSuccess = false;
            bool bAbort = false;

            try
            {
               lock (this)
               {
                  // Only one download may run at a time per node. The result is parked in
                  // m_DownloadResult under the lock, and a second call while it is set is aborted.
                  if (m_DownloadResult != null)
                  {
                     bAbort = true;
                     PWDebug.ShowData(this, 1, "ActionDownload failed: Already active");
                  }
                  else
                  {
                     // From here on, completion is left to the download-finished callback, which
                     // is expected to take m_DownloadResult. On the normal path this method does
                     // not complete asyncResult itself.
                     m_DownloadResult = asyncResult;
                  }
               }

               // When there is no DTM list item or no proxy, the action is aborted, so
               // m_DownloadResult is cleared and asyncResult completes here with false.
               if (!bAbort)
               {
                  if (m_CCDtmListItem != null)
                  {
                     using (clsCCProxyWrapper wrapper = GetProxyWrapper())
                     {
                        IDTMProxy proxy = wrapper.GetProxy();
                        if (proxy != null)
                        {
                           // DownloadParameters -> Callback: ProjectNode_DownloadParaFinished
                           try
                           {
                              ((IProxyBaseOnline)proxy).DownloadParameters();
                              bSuccess = true;
                           }
                           catch (DTMFunctionNotSupportedException)
                           {
                              // A DTM without download support counts as success, but the action
                              // is aborted so it completes at once instead of waiting for a
                              // callback that will not come.
                              bSuccess = true;
                              bAbort = true;
                           }
                           catch (Exception ex)
                           {
                              PWDebug.ShowData(this, 1, "IDTMProxy->DownloadParameters failed: " + ex.Message);
                              bSuccess = false;
                              bAbort = true;
                           }
                        }
                        else
                        {
                           bAbort = true;
                        }
                     }
                  }
                  else
                  {
                     bAbort = true;
                  }
               }
            }
            catch (Exception ex)
            {
               asyncException = ex;
               bAbort = true;
            }

            // On abort the slot is cleared only if it still holds this result; a refused second
            // call leaves it to the first. If it is already null, the callback has completed the
            // operation, so completing again here is skipped.
            if (bAbort)
            {
               lock (this)
               {
                  if (m_DownloadResult == null)
                  {
                     bAbort = false;
                  }
                  else if (m_DownloadResult == asyncResult)
                  {
                     m_DownloadResult = null;
                  }
               }
            }

            // Completion happens here only when this method aborted. When it did not abort, the
            // callback completes asyncResult.
            if (bAbort)
            {
               if (asyncException != null)
               {
                  asyncResult.SetAsCompleted(asyncException, false);
               }
               else
               {
                  asyncResult.SetAsCompleted(bSuccess, false);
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
      /// starts an executeable to download online configuration to a DTM
      /// </summary>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution, poll IAsyncResult.IsCompleted</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginDownload(AsyncCallback callback, object state)
      {
         ActionParameter action =
             new ActionParameter(new AsyncResult<bool>(callback, state), string.Empty);

         return AsyncResultFactory.StartAction(action, ActionDownload);
      }

      /// <summary>
      /// True if the last call to BeginDownload completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginDownload.</param>
      /// <returns>true if the download is successful; otherwise, false.</returns>
      bool IQuaneVelProjectNodeInt.EndDownload(IAsyncResult asyncResult)
      {
         return AsyncResultFactory.EndActionBool(asyncResult);
      }

      #endregion

      /// <summary>
      /// Returns availability of a function
      /// </summary>
      /// <param name="typ">functionno</param>
      /// <returns>true if function is available</returns>
      bool IQuaneVelProjectNodeInt.FunctionAvailable(QuaneVelEnumNodeFunction typ)
      {
         bool ret = false;
         try
         {
            PWDebug.TraceIn();

            switch (typ)
            {
               // Only download and hardware ordering are reported as available; every other
               // function value returns false.
               case QuaneVelEnumNodeFunction.DOWNLOAD:
               case QuaneVelEnumNodeFunction.HARDWARE_ORDERING:
                  ret = true;
                  break;
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }

         return ret;
      }

      #region GetPersistentData

      /// <summary>
      /// Action method for <see cref="BeginGetPersistentData(AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionGetPersistentDataInt(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameterResult1<bool> param = (ActionParameterResult1<bool>)state;
            AsyncResult<IQuaneVelPersistentDataItem> asyncResult =
                (AsyncResult<IQuaneVelPersistentDataItem>)param.AsyncResult;

            Exception asyncException = null;
            IQuaneVelPersistentDataItem item = null;

            try
            {
               // Reset changed
               if (param.Result1)
               {
                  m_CommentChanged = false;
                  m_PersistentDataChanged = false;
                  m_ChangeState = QuaneVelEnumNodeChangeState.NOCHANGE;
               }

               // The frame project is saved first so the DTM table read below reflects the current
               // state.
               m_PWDOInt.SaveFrameProject();

               // A clone is returned so the caller cannot change the node's own persistent data
               // item.
               item = m_PersistentDataItem.Clone();
               IQuaneVelPersistentDataItem itemBaseTable = m_PWDOInt.PWPersistentData.GetItem("DTMTable");
               if (itemBaseTable != null)
               {
                  // The DTM entry is keyed "DTM_" plus the system tag, for example "DTM_T1" for
                  // tag "T1". If the table or the entry is missing, the clone is returned without
                  // it.
                  IQuaneVelPersistentDataItem itemDTM = itemBaseTable.GetItem("DTM_" + this.m_SystemTag);
                  if (itemDTM != null)
                  {
                     AddPersistentItem(item, itemDTM);
                  }
               }
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(item, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Call Getpersistentdata and resolves all referenced data not part of the projectnode
      /// </summary>
      /// <param name="resetchangedflag">Reset all changed flags</param>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginGetPersistentData(bool resetchangedflag, AsyncCallback callback, object state)
      {
         ActionParameterResult1<bool> action = new ActionParameterResult1<bool>(
             new AsyncResult<IQuaneVelPersistentDataItem>(callback, state),
             string.Empty,
             resetchangedflag);

         return AsyncResultFactory.StartAction(action, ActionGetPersistentDataInt);
      }

      /// <summary>
      /// True if the last call to BeginGetPersistentData completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginGetPersistentData.</param>
      /// <returns>Potential modified data if connection string was changed</returns>
      IQuaneVelPersistentDataItem IQuaneVelProjectNodeInt.EndGetPersistentData(IAsyncResult asyncResult)
      {
         return AsyncResultFactory.EndAction<IQuaneVelPersistentDataItem>(asyncResult);
      }

      #endregion

      #region GetWindowControl

      /// <summary>
      /// Action method for <see cref="BeginGetWindowControl(QuaneVelEnumUserinterfaceType, string, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionGetDtmControl(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameterResult1<FunctionItem> param =
                        (ActionParameterResult1<FunctionItem>)state;

            AsyncResultNoResult asyncResult = (AsyncResultNoResult)param.AsyncResult;

            Exception asyncException = null;
            FunctionItem functionItem = param.Result1;

            // This runs on the GUI thread through GUIThreadInvoker. The control it creates arrives
            // later through a callback into m_ControlItemUserControl, not through this result.
            using (clsCCProxyWrapper wrapper = GetProxyWrapper())
            {
               IDTMProxy proxy = wrapper.GetProxy();
               // With no proxy the action still completes without an error, and the waiting loop
               // in ActionGetWindowControl then depends on the callback alone.
               if (proxy != null)
               {
                  try
                  {
                     // A null function item means the DTM's default function is run instead of a
                     // specific one.
                     if (functionItem == null)
                     {
                        ((IProxyBaseFunctions)proxy).ExecuteDefaultFunction();
                     }
                     else
                     {
                        ((IProxyBaseFunctions)proxy).ExecuteFunction(functionItem);
                     }
                  }
                  catch (Exception ex)
                  {
                     asyncException = ex;
                  }
               }
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(null, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Action method for <see cref="BeginGetWindowControl(QuaneVelEnumUserinterfaceType, string, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionGetPropertyControl(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameter param = (ActionParameter)state;

            AsyncResult<IQuaneVelControl> asyncResult = (AsyncResult<IQuaneVelControl>)param.AsyncResult;

            Exception asyncException = null;
            IQuaneVelControl control = null;

            try
            {
               // The property control is built here, and the caller starts this action on the GUI
               // thread through GUIThreadInvoker.
               control = new ctrlProperties();
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(control, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Action method for <see cref="BeginGetWindowControl(QuaneVelEnumUserinterfaceType, string, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionGetWindowControl(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> param =
                        (ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>)state;

            AsyncResult<IQuaneVelControl> asyncResult = (AsyncResult<IQuaneVelControl>)param.AsyncResult;

            Exception asyncException = null;
            IQuaneVelControl control = null;

            try
            {
               QuaneVelEnumUserinterfaceType uitype = param.Result1;
               string typinfo = param.Result2;

               // The scan list is served locally for the CUSTOM type with the CSCANLIST id and
               // needs no DTM.
               if (uitype == QuaneVelEnumUserinterfaceType.Custom &&
                   typinfo == CSCANLIST)
               {
                  control = new ctrlScanList();
               }
               else if (m_CCDtmListItem != null)
               {
                  FunctionItem functionToStart = null;

                  using (clsCCProxyWrapper wrapper = GetProxyWrapper())
                  {
                     IDTMProxy proxy = wrapper.GetProxy();
                     if (proxy != null)
                     {
                        bool bStartDefault = false;
                        if (uitype == QuaneVelEnumUserinterfaceType.OPERATE)
                        {
                           // For a 1.2.x proxy, the default function is used only when the FDT
                           // function XML declares a defaultFunctionId attribute on its root FDT
                           // element.
                           if (proxy is IFDT12xDTMProxy)
                           {
                              IFDT12xDTMProxy fdt12xProxy = proxy as IFDT12xDTMProxy;
                              clsXml xml = new clsXml();
                              XmlElement noderFDT = null;
                              xml.XmlStream = fdt12xProxy.FDTXmlFunctions;
                              noderFDT = xml.SelectSingleNode("x:FDT") as XmlElement;
                              if (noderFDT != null)
                              {
                                 bStartDefault = noderFDT.HasAttribute("defaultFunctionId");
                              }
                           }
                           else
                           {
                              // always FDT12 DTM-Proxy interface for Standardfunction
                              bStartDefault = true;
                           }

                           if (bStartDefault)
                           {
                              // Even when it is declared, an empty DefaultFunctionId from the
                              // proxy falls back to searching the standard function.
                              bStartDefault = !string.IsNullOrEmpty(((IProxyBaseFunctions)proxy).DefaultFunctionId);
                           }
                           if (!bStartDefault)
                           {
                              FunctionInfo availableFunctions = null;
                              try
                              {
                                 // A failure reading DTMFunctions is only logged; it leaves
                                 // functionToStart null, which leads to the generic property view.
                                 availableFunctions = ((IProxyBaseFunctions)proxy).DTMFunctions;
                              }
                              catch (Exception ex)
                              {
                                 PWDebug.ShowData(this, 1, "IDTMProxy.DTMFunctions Error: " + ex.Message);
                              }

                              if (availableFunctions != null)
                              {
                                 functionToStart = GetStandardFunction(availableFunctions);
                              }
                           }
                        }
                        else if (uitype == QuaneVelEnumUserinterfaceType.Custom)
                        {
                           functionToStart = GetFunctionItem(typinfo);
                        }
                        else
                        {
                           // Standardfunctions
                           ApplicationId? fdtUsertype = clsFdtHelpers.GetFdtUserinterfaceType(uitype);
                           if (fdtUsertype != null)
                           {
                              FunctionInfo availableFunctions = null;
                              try
                              {
                                 availableFunctions = ((IProxyBaseFunctions)proxy).DTMFunctions;
                              }
                              catch (Exception ex)
                              {
                                 PWDebug.ShowData(this, 1, "IDTMProxy.DTMFunctions Error: " + ex.Message);
                              }

                              if (availableFunctions != null)
                              {
                                 // The first command or UI function whose ApplicationId matches
                                 // the mapped type is taken. Later matches are ignored.
                                 foreach (FunctionItem item in availableFunctions.FunctionItems)
                                 {
                                    if (item is CommandFunction)
                                    {
                                       CommandFunction cmdFunction = item as CommandFunction;
                                       if (cmdFunction.ApplicationId == fdtUsertype)
                                       {
                                          functionToStart = item;
                                          break;
                                       }
                                    }
                                    else if (item is UiFunction)
                                    {
                                       UiFunction uiFunction = item as UiFunction;
                                       if (uiFunction.ApplicationId == fdtUsertype)
                                       {
                                          functionToStart = item;
                                          break;
                                       }
                                    }
                                 }
                              }
                           }
                        }

                        // Command functions are dropped because they produce no window, so only UI
                        // functions can supply a control.
                        if (functionToStart is CommandFunction)
                        {
                           // no command functions
                           functionToStart = null;
                        }

                        // Only OPERATE falls back to the generic property view. Other types with
                        // no usable function complete with a null control and no exception.
                        if (!bStartDefault &&
                            functionToStart == null &&
                            uitype == QuaneVelEnumUserinterfaceType.OPERATE)
                        {
                           // use standard properties
                           IAsyncResult asyncPropertyControl =
                           AsyncResultFactory.StartAction(
                              new ActionParameter(new AsyncResult<IQuaneVelControl>(null, null), string.Empty),
                              ActionGetPropertyControl, m_PWDOInt.PWPOUiKernel.GUIThreadInvoker);

                           try
                           {
                              // EndAction blocks until the GUI thread has built the control, and
                              // this call itself runs off the GUI thread.
                              control = AsyncResultFactory.EndAction<IQuaneVelControl>(asyncPropertyControl);
                           }
                           catch (Exception subException)
                           {
                              asyncException = subException;
                           }
                        }
                        else if (bStartDefault || (functionToStart != null))
                        {
                           // Only one control request may run per node. A second request fails
                           // with QuaneVelExceptionFunctionAlreadyRunning instead of queueing.
                           lock (m_ControlItemLock)
                           {
                              if (m_ExecuteFunctionMode != enumExecuteFunctionMode.None)
                              {
                                 asyncException = new QuaneVelExceptionFunctionAlreadyRunning();
                              }
                              else
                              {
                                 m_ExecuteFunctionMode = enumExecuteFunctionMode.GetControl;
                                 // The requested function and default flag are stored so that the
                                 // callback which delivers the control can match it to this
                                 // request.
                                 m_ControlItem = functionToStart;
                                 m_ControlStartDefaultFunction = bStartDefault;
                              }
                           }

                           if (asyncException == null)
                           {
                              IAsyncResult dtmControl = AsyncResultFactory.StartAction(
                                 new ActionParameterResult1<FunctionItem>(new AsyncResultNoResult(null, null), string.Empty, functionToStart),
                                 ActionGetDtmControl, m_PWDOInt.PWPOUiKernel.GUIThreadInvoker);

                              try
                              {
                                 AsyncResultFactory.EndAction(dtmControl);
                              }
                              catch (Exception ex)
                              {
                                 asyncException = ex;
                              }
                           }

                           if (asyncException == null)
                           {
                              // This waits with no timeout until the callback sets
                              // m_ControlItemUserControl. Sleep(0) only yields the time slice, so
                              // the thread spins until a control arrives.
                              while (true)
                              {
                                 lock (m_ControlItemLock)
                                 {
                                    if (m_ControlItemUserControl != null)
                                    {
                                       // Start executing for this control is complete
                                       m_ExecuteFunctionMode = enumExecuteFunctionMode.None;
                                       m_ControlItem = null;
                                       control = m_ControlItemUserControl;
                                       m_ControlItemUserControl = null;
                                    }
                                 }
                                 if (control != null) break;
                                 System.Threading.Thread.Sleep(0);
                              }
                           }
                           else
                           {
                              // On failure the request state is reset so later requests are not
                              // refused as already running.
                              lock (m_ControlItemLock)
                              {
                                 m_ExecuteFunctionMode = enumExecuteFunctionMode.None;
                                 m_ControlItemUserControl = null;
                                 m_ControlItem = null;
                              }
                           }
                        }
                     }
                  }
               }
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(control, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Returns the UI control for a specified uitype, return CRET_DTM_UINOTSUPP if the DTM
      /// doesn't support the control
      /// </summary>
      /// <param name="uityp">UI Type to use</param>
      /// <param name="typinfo">Additional Info. (is DTM type for external)</param>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginGetWindowControl(
              QuaneVelEnumUserinterfaceType uityp, string typinfo,
              AsyncCallback callback, object state)
      {
         ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> action =
            new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(
              new AsyncResult<IQuaneVelControl>(callback, state),
              string.Empty, uityp, typinfo);

         return AsyncResultFactory.StartAction(action, ActionGetWindowControl);
      }

      /// <summary>
      /// True if the last call to BeginGetWindowControl completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginGetWindowControl, true on success</param>
      /// <returns>iQuaneVelControl</returns>
      IQuaneVelControl IQuaneVelProjectNodeInt.EndGetWindowControl(IAsyncResult asyncResult)
      {
         return AsyncResultFactory.EndAction<IQuaneVelControl>(asyncResult);
      }

      #endregion

      #region OnAddChild

      /// <summary>
      /// Action method for <see cref="BeginOnAddChild(IQuaneVelProjectNode, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionOnAddChild(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameterResult1<IQuaneVelProjectNode> param =
                        (ActionParameterResult1<IQuaneVelProjectNode>)state;

            AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

            IQuaneVelProjectNode node = param.Result1;
            Exception asyncException = null;
            bool bRes = false;

            try
            {
               // A disposed node accepts no children and reports false without an exception.
               if (!this.IsDisposed)
               {
                  // The children collection is also used as the lock object, so every access to it
                  // must lock the same instance.
                  lock (m_ChildrenCol)
                  {
                     // A null node adds nothing but still marks the child list as filled, which
                     // lets a caller record an empty child list.
                     if (node != null)
                     {
                        m_ChildrenCol.Add(node);
                     }

                     m_ChildrenFilled = true;
                  }

                  bRes = true;
               }
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(bRes, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Is called from PWDO if the PWBase-instance was added to the collection
      /// </summary>
      /// <param name="node">added child</param>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginOnAddChild(IQuaneVelProjectNode node,
          AsyncCallback callback, object state)
      {
         ActionParameterResult1<IQuaneVelProjectNode> action =
             new ActionParameterResult1<IQuaneVelProjectNode>(
                 new AsyncResult<bool>(callback, state),
                 string.Empty, node);

         return AsyncResultFactory.StartAction(action, ActionOnAddChild);
      }

      /// <summary>
      /// True if the last call to BeginOnAddChild completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginOnAddChild</param>
      void IQuaneVelProjectNodeInt.EndOnAddChild(IAsyncResult asyncResult)
      {
         AsyncResultFactory.EndActionBool(asyncResult);
      }

      #endregion

      #region OnRemoveChild

      /// <summary>
      /// Action method for <see cref="BeginOnRemoveChild(IQuaneVelProjectNode, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionOnRemoveChild(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameterResult1<IQuaneVelProjectNode> param =
                        (ActionParameterResult1<IQuaneVelProjectNode>)state;

            AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

            Exception asyncException = null;
            bool bRes = false;

            try
            {
               if (!this.IsDisposed)
               {
                  lock (m_ChildrenCol)
                  {
                     // Removing a node that is not in the list changes nothing and still reports
                     // true.
                     m_ChildrenCol.Remove(param.Result1);
                  }

                  bRes = true;
               }
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(bRes, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Is called from PWDO if the PWBase-instance was removed from the collection
      /// </summary>
      /// <param name="node">removed child</param>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginOnRemoveChild(IQuaneVelProjectNode node,
          AsyncCallback callback, object state)
      {
         ActionParameterResult1<IQuaneVelProjectNode> action =
             new ActionParameterResult1<IQuaneVelProjectNode>(
                 new AsyncResult<bool>(callback, state),
                 string.Empty, node);

         return AsyncResultFactory.StartAction(action, ActionOnRemoveChild);
      }

      /// <summary>
      /// True if the last call to BeginOnRemoveChild completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginOnRemoveChild</param>
      void IQuaneVelProjectNodeInt.EndOnRemoveChild(IAsyncResult asyncResult)
      {
         AsyncResultFactory.EndActionBool(asyncResult);
      }

      #endregion

      #region RemoveChildValid

      /// <summary>
      /// Action method for <see cref="BeginRemoveChildValid(IQuaneVelProjectNode, AsyncCallback, object)"/>
      /// </summary>
      /// <param name="state">Parameter</param>
      private void ActionRemoveChildValid(object state)
      {
         try
         {
            PWDebug.TraceIn();

            ActionParameterResult1<IQuaneVelProjectNode> param =
                        (ActionParameterResult1<IQuaneVelProjectNode>)state;

            AsyncResult<bool> asyncResult = (AsyncResult<bool>)param.AsyncResult;

            Exception asyncException = null;
            bool valid = false;

            try
            {
               // Removing a child is always allowed; this method never reports false.
               valid = true;
            }
            catch (Exception ex)
            {
               asyncException = ex;
            }

            if (asyncException != null)
            {
               asyncResult.SetAsCompleted(asyncException, false);
            }
            else
            {
               asyncResult.SetAsCompleted(valid, false);
            }

            PWDebug.TraceOut();
         }
         catch (Exception ex)
         {
            PWDebug.ShowException(ex);
         }
      }

      /// <summary>
      /// Can PWDO call RemoveChild at this time (should be called at active state)
      /// </summary>
      /// <param name="node">node to test</param>
      /// <param name="callback">Callback target</param>
      /// <param name="state">user defined parameter which is added to callback methode</param>
      /// <returns>Status of the execution</returns>
      IAsyncResult IQuaneVelProjectNodeInt.BeginRemoveChildValid(IQuaneVelProjectNode node,
          AsyncCallback callback, object state)
      {
         ActionParameterResult1<IQuaneVelProjectNode> action =
             new ActionParameterResult1<IQuaneVelProjectNode>(
                 new AsyncResult<bool>(callback, state),
                 string.Empty, node);

         return AsyncResultFactory.StartAction(action, ActionRemoveChildValid);
      }

      /// <summary>
      /// True if the last call to BeginRemoveChildValid completes successfully.
      /// </summary>
      /// <param name="asyncResult">Return value from a call to BeginRemoveChildValid</param>
      /// <returns>true if the remove is allowed; otherwise, false.</returns>
      bool IQuaneVelProjectNodeInt.EndRemoveChildValid(IAsyncResult asyncResult)
      {
         return AsyncResultFactory.EndActionBool(asyncResult);
      }

      #endregion

      #endregion
   }
}

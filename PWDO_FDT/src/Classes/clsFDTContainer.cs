/*
 * Sits between FDT components and a host container. Each incoming FDT callback looks up the
 * matching project node for tracing, writes an entry trace, forwards the call to the wrapped
 * IFdtContainer and writes an exit trace. The event callbacks also fan out to observers that were
 * registered per system tag. IFdtTopology.GetParentNodes is the one request that is not forwarded:
 * it builds its XML answer from the project tree. Observers live in a locked list that AddObserver
 * and DeleteObserver change. CallObserverCallback copies that list, filters it by tag and hands
 * each match to CallObserverFunction, which casts the observer and unboxes the arguments. Each
 * callback catches its own exceptions and returns a default value, and Dispose drops every
 * reference so that later calls end in those catch blocks.
 */
using System;
using System.Collections.Generic;

using PWID.Datatypes;
using PWID.Base;


using Jigfdt.Fdt100;

using PWDO_FDT.Classes.Helpers;

using PWUtil5;

namespace PWDO_FDT.Classes
{
  /// <summary>
  /// All fourteen FDT interfaces are implemented explicitly, so their members can only be reached
  /// through an interface reference and never through a clsFDTContainer variable. This is also why
  /// IFdtTopology and IFdtBtmTopology can each have their own CreateChild, DeleteChild and similar
  /// methods with the same signatures.
  /// </summary>
  public class clsFDTContainer :  clsBase,
                           IFdtContainer,
                      IDtmAuditTrailEvents,
                      IDtmEvents,
                      IDtmEvents2,                     
                      IDtmRedundancyEvents,
                      IDtmScanEvents,                                                                 
                      IDtmSingleDeviceDataAccessEvents,
                      IDtmSingleInstanceDataAccessEvents,
                      IFdtActiveX,
                      IFdtActiveX2,
                      IFdtDialog,
                      IFdtTopology,
                      IFdtBulkData,
  IFdtBtmTopology
  {     
    
    #region Enums
      /// <summary>
      /// Enumeration start für callback interfaces
      /// </summary>
    enum EnumObserverCallback : int
    {
      /// <summary>
      /// The values only select the method inside CallObserverFunction. Each must stay paired with
      /// its interface member in EnumObserverCallbackInterface, and the numbers themselves are not
      /// used elsewhere in this class.
      /// </summary>
      IDtmEvents_OnProgress = 0,
      IDtmEvents_OnApplicationClosed = 1,
      IDtmEvents_OnChannelFunctionChanged = 2,
      IDtmEvents_OnDownloadFinished = 3,
      IDtmEvents_OnErrorMessage = 4,
      IDtmEvents_OnFunctionChanged = 5,
      IDtmEvents_OnInvokedFunctionFinished = 6,
      IDtmEvents_OnNavigation = 7,
      IDtmEvents_OnOnlineStateChanged = 8,
      IDtmEvents_OnParameterChanged = 9,
      IDtmEvents_OnPreparedToRelease = 10,
      IDtmEvents_OnPreparedToReleaseCommunication = 11,
      IDtmEvents_OnPrint = 12,
      IDtmEvents_OnScanResponse = 13,
      IDtmEvents_OnUploadFinished = 14,
      /// <summary>
      /// From this value on the callbacks belong to the other interfaces. IDtmEvents_OnScanResponse
      /// and IDtmScanEvents_OnScanResponse stay separate values, so the same method name on two
      /// interfaces is dispatched separately.
      /// </summary>
      IDtmEvents2_OnStateChanged = 15,
      IDtmScanEvents_OnScanHardwareResponse = 16,
      IDtmScanEvents_OnScanResponse = 17,
      IDtmAuditTrailEvents_OnAuditTrailEvent = 18,
      IDtmAuditTrailEvents_OnEndTransaction = 19,
      IDtmAuditTrailEvents_OnStartTransaction = 20,
      IDtmRedundancyEvents_OnRemovedRedundantChild = 21,
      IDtmRedundancyEvents_OnAddedRedundantChild = 22,
      IDtmSingleDeviceDataAccessEvents_OnDeviceItemListChanged = 23,
      IDtmSingleDeviceDataAccessEvents_OnItemListResponse = 24,
      IDtmSingleDeviceDataAccessEvents_OnReadResponse = 25,
      IDtmSingleDeviceDataAccessEvents_OnWriteResponse = 26,
      IDtmSingleInstanceDataAccessEvents_OnInstanceItemListChanged = 27
    }
    /// <summary>
    /// Enumeration der Callback Interfaces
    /// </summary>
    enum EnumObserverCallbackInterface : int
    {
      /// <summary>
      /// Selects which FDT interface an observer is cast to before it is called.
      /// </summary>
      IDtmEvents = 0,
      /// <summary>
      /// Each value has its own outer case in CallObserverFunction. A value added without such a
      /// case would reach the empty default branch and be dropped without any trace line.
      /// </summary>
      IDtmEvents2 = 1,
      IDtmScanEvents = 2,
      IDtmAuditTrailEvents = 3,
      IDtmRedundancyEvents = 4,
      IDtmSingleDeviceDataAccessEvents = 5,
      IDtmSingleInstanceDataAccessEvents = 6
    }
    #endregion

    #region Globale Variablen
    /// <summary>
    /// The real host container that all calls are forwarded to. It is null after Dispose.
    /// </summary>
    private IFdtContainer m_FDTContainer;
      /// <summary>
      /// PWDO_FDT
      /// </summary>
    private clsPWDO m_PWDO;
      /// <summary>
      /// Liste aller State-Observer
      /// </summary>
    private List<clsObserver> m_ObserverList;
    #endregion

    #region Konstruktor/Destruktor/Dispose

    /// <summary>
    /// fdtcontainer is the real host container that every interface method forwards to. It is cast
    /// to each FDT interface on each call, so it must implement all of them, or the cast throws and
    /// is caught as a traced exception.
    /// </summary>
    public clsFDTContainer(clsPWDO pwdo, IFdtContainer fdtcontainer)
    {
      // Neither argument is checked here. GetParentNodes works from m_PWDO alone, while every
      // other request fails into its catch block if fdtcontainer is null.
      m_PWDO = pwdo;
      m_FDTContainer = fdtcontainer;
      // The list is created only here and set to null only in Dispose. AddObserver, DeleteObserver
      // and CallObserverCallback all test it for null before they lock it.
      m_ObserverList = new List<clsObserver>();
    }
    /// <summary>
    /// Nulls the references so that later FDT callbacks throw into their own catch blocks, and
    /// observer calls and adds stop because the list is null. Nothing is released on the wrapped
    /// container.
    /// </summary>
    protected override bool Dispose(bool disposing)
    {
      // After this line GetProjectNodeBySystemtag returns null for every tag, and GetParentNodes
      // falls back to the self-closed FDT root.
      m_PWDO = null;
      m_FDTContainer = null;

      m_ObserverList = null;
      // The return value comes from the base class. This override only drops references before it
      // delegates.
      return base.Dispose(disposing);
    }
    #endregion

    #region Hilfsroutinen

    /// <summary>
    /// Null-tolerant ToString for trace text: null becomes "". Being static, it takes an object and
    /// does not hide object.ToString().
    /// </summary>
    private static string ToString(object value)
    {
      // Example: ToString(null) gives "" and ToString("A") gives "A". It is used only for the
      // parameter text of the IFdtTopology GetChildNodes and GetDtmForSystemTag traces.
      return (value??string.Empty).ToString();
    }
          
    /// <summary>
    /// Returns the project node for systemtag, or null if m_PWDO or the project is missing, if the
    /// node is not a clsProjectNode, or if the lookup throws. A null result only affects tracing
    /// here, except in GetParentNodes.
    /// </summary>
    private clsProjectNode GetProjectNodeBySystemtag(string systemtag)
    {
      clsProjectNode pn = null;
      try
      {
        // m_PWDO.PWBO is not tested for null. If it is null, the access throws into the catch
        // below and the method returns null.
        if ((m_PWDO != null) && (m_PWDO.PWBO.Project != null))
        {
          PWID.Interfaces.IQuaneVelProjectNode p = m_PWDO.PWBO.Project.GetProjectNode(systemtag);
          // The is test is also false for a null p, so an unknown tag ends in a null result
          // without an exception.
          if (p is clsProjectNode)
          {
            pn = (clsProjectNode)p;
          }
        }
      }
      catch (Exception ex)
      {
        // Lookup errors are traced and not rethrown, so a callback still forwards its call when
        // its trace node cannot be found.
        PWDebug.ShowException(ex);
      }
      return pn;
    }

    /// <summary>
    /// Trace pair written around every forwarded callback. "+FDT-&gt;" marks entry and "-FDT-&gt;"
    /// marks return, and parameter is appended only to the entry line.
    /// </summary>
    public void TraceCallbackFDTIn(string text, PWID.Interfaces.IQuaneVelDescriptor src = null, string parameter = "")
    {
      // Example: TraceCallbackFDTIn("IFdtTopology->GetChildNodes", pn, " (A, B)") writes
      // "+FDT->IFdtTopology->GetChildNodes (A, B)" and attaches pn and m_PWDO to the trace record.
      PWDebug.ShowData(src, m_PWDO, 2, "+FDT->" + text + parameter);
    }

    /// <summary>
    /// Takes no parameter text, so the exit line carries only the name, for example
    /// "-FDT-&gt;IFdtTopology-&gt;GetChildNodes", and can be paired with its entry line by that
    /// name.
    /// </summary>
    public void TraceCallbackFDTOut(string text, PWID.Interfaces.IQuaneVelDescriptor src = null)
    {
      PWDebug.ShowData(src, m_PWDO, 2, "-FDT->" + text);
    }
   
    /// <summary>
    /// Observer-Callbacks aufrufen
    /// </summary>
    /// <param name="callbacktype">Art des FDT-Callbacks</param>
    private void CallObserverCallback(EnumObserverCallbackInterface interfacetype,
                                      EnumObserverCallback callbacktype,
                                      string systemtag,
                                      object arg1 = null,
                                      object arg2 = null,
                                      object arg3 = null,
                                      object arg4 = null)
    {
      // The list is null only after Dispose, and then no observer is called for this event.
      if (m_ObserverList != null)
      {
        List<clsObserver> lst = null;

        // The list is copied while the lock is held and walked without it. An observer can
        // therefore call AddObserver or DeleteObserver from inside its callback without changing
        // the list being walked. An observer removed during the walk may still get this one call.
        lock (m_ObserverList)
        {
          lst = new List<clsObserver>(m_ObserverList);
        }
        if (lst != null)
        {
          // Observers are called one after another in the order they were registered, directly
          // from this method. A slow observer therefore delays the return to the FDT caller.
          foreach (clsObserver o in lst)
          {
            // The non-short-circuit | evaluates both sides. This is harmless here because neither
            // side has side effects.
            if ((String.IsNullOrEmpty(systemtag)) | (systemtag == o.Id))
            {
              // Example: an event for tag "A" reaches only entries whose Id is "A". An event with
              // an empty or null tag reaches every entry, so an observer registered under both "A"
              // and "B" gets that event twice.
              CallObserverFunction(interfacetype, callbacktype, o.Observer, arg1, arg2, arg3, arg4);
            }
          }
        }
      }
    }

    /// <summary>
    /// Casts the untyped arguments back to the FDT signature of callbacktype and calls the
    /// observer. An observer that does not implement the interface is skipped silently. Pairing
    /// interfacetype with a callbacktype from another interface reaches the default branch and is
    /// only traced. The Convert calls turn a null arg into "" for strings, 0 for short and false
    /// for bool, so missing arguments never throw.
    /// </summary>
    private void CallObserverFunction(EnumObserverCallbackInterface interfacetype,
                                 EnumObserverCallback callbacktype,
                                 object Observer,
                                 object arg1,
                                 object arg2,
                                 object arg3,
                                 object arg4)
    {
      // The outer switch picks the interface to cast to and the inner switch picks the method. The
      // callers in this class pass matching pairs.
      switch (interfacetype)
      {
        case EnumObserverCallbackInterface.IDtmEvents:
          {
            // If the registered object lacks IDtmEvents, this event does nothing for it. The same
            // object may still receive events of the other interfaces it does implement.
            if (Observer is IDtmEvents)
            {
              IDtmEvents ptr = (IDtmEvents)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmEvents_OnProgress:
                    // OnProgress is the only callback that uses four arguments. arg3 carries the
                    // short percent and arg4 the show flag, and the order must match how the
                    // caller fills arg1 to arg4.
                    ptr.OnProgress(Convert.ToString(arg1), Convert.ToString(arg2), Convert.ToInt16(arg3), Convert.ToBoolean(arg4));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnApplicationClosed:
                    // Calls that carry one argument pass invokeId or systemTag in arg1 and leave
                    // the other arguments null. Those nulls are never read here.
                    ptr.OnApplicationClosed(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnChannelFunctionChanged:
                    ptr.OnChannelFunctionChanged(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnDownloadFinished:
                    // success travels boxed in arg2, and Convert.ToBoolean restores it unchanged,
                    // so true stays true.
                    ptr.OnDownloadFinished(Convert.ToString(arg1), Convert.ToBoolean(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnErrorMessage:
                    ptr.OnErrorMessage(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnFunctionChanged:
                    ptr.OnFunctionChanged(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnInvokedFunctionFinished:
                    ptr.OnInvokedFunctionFinished(Convert.ToString(arg1), Convert.ToBoolean(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnNavigation:
                    ptr.OnNavigation(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnOnlineStateChanged:
                    ptr.OnOnlineStateChanged(Convert.ToString(arg1), Convert.ToBoolean(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnParameterChanged:
                    ptr.OnParameterChanged(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnPreparedToRelease:
                    ptr.OnPreparedToRelease(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnPreparedToReleaseCommunication:
                    ptr.OnPreparedToReleaseCommunication(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnPrint:
                    ptr.OnPrint(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnScanResponse:
                    // This is the IDtmEvents version of OnScanResponse. An observer that
                    // implements only IDtmScanEvents never sees it.
                    ptr.OnScanResponse(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmEvents_OnUploadFinished:
                    ptr.OnUploadFinished(Convert.ToString(arg1), Convert.ToBoolean(arg2));
                    break;
                  default:
                    // Example: pairing IDtmEvents with IDtmEvents2_OnStateChanged ends here. The
                    // observer is not called and only the callback name is traced.
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                // An exception thrown by the observer is swallowed here, and only the callback
                // name is traced, not the exception. One failing observer therefore does not stop
                // the loop in CallObserverCallback or the exit trace of the FDT method.
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }
        case EnumObserverCallbackInterface.IDtmEvents2:
          {
            if (Observer is IDtmEvents2)
            {
              IDtmEvents2 ptr = (IDtmEvents2)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmEvents2_OnStateChanged:
                    // arg2 carries the xmldoc text from the OnStateChanged event as it was
                    // received.
                    ptr.OnStateChanged(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  default:
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }
        case EnumObserverCallbackInterface.IDtmScanEvents:
          {
            if (Observer is IDtmScanEvents)
            {
              IDtmScanEvents ptr = (IDtmScanEvents)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmScanEvents_OnScanHardwareResponse:
                    ptr.OnScanHardwareResponse(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmScanEvents_OnScanResponse:
                    // This is reached only from IDtmScanEvents.OnScanResponse. An observer that
                    // implements both scan interfaces gets only the call that matches the
                    // interface the FDT event arrived on.
                    ptr.OnScanResponse(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  default:
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }
        case EnumObserverCallbackInterface.IDtmAuditTrailEvents:
          {
            if (Observer is IDtmAuditTrailEvents)
            {
              IDtmAuditTrailEvents ptr = (IDtmAuditTrailEvents)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmAuditTrailEvents_OnAuditTrailEvent:
                    ptr.OnAuditTrailEvent(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmAuditTrailEvents_OnEndTransaction:
                    // OnEndTransaction and OnStartTransaction return a bool, and that value is
                    // discarded here. An observer cannot affect the result the transaction
                    // callbacks return.
                    ptr.OnEndTransaction(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmAuditTrailEvents_OnStartTransaction:
                    ptr.OnStartTransaction(Convert.ToString(arg1));
                    break;
                  default:
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }
        case EnumObserverCallbackInterface.IDtmRedundancyEvents:
          {
            if (Observer is IDtmRedundancyEvents)
            {
              IDtmRedundancyEvents ptr = (IDtmRedundancyEvents)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmRedundancyEvents_OnAddedRedundantChild:
                    // The bool the observer returns is dropped. The redundancy callbacks return
                    // only the wrapped container's answer.
                    ptr.OnAddedRedundantChild(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmRedundancyEvents_OnRemovedRedundantChild:
                    ptr.OnRemovedRedundantChild(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  default:
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }
        case EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents:
          {
            if (Observer is IDtmSingleDeviceDataAccessEvents)
            {
              IDtmSingleDeviceDataAccessEvents ptr = (IDtmSingleDeviceDataAccessEvents)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnDeviceItemListChanged:
                    // Only arg1 is used, so the observer receives the system tag it was matched
                    // on.
                    ptr.OnDeviceItemListChanged(Convert.ToString(arg1));
                    break;
                  case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnItemListResponse:
                    ptr.OnItemListResponse(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnReadResponse:
                    ptr.OnReadResponse(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  case EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnWriteResponse:
                    ptr.OnWriteResponse(Convert.ToString(arg1), Convert.ToString(arg2));
                    break;
                  default:
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }
        case EnumObserverCallbackInterface.IDtmSingleInstanceDataAccessEvents:
          {
            if (Observer is IDtmSingleInstanceDataAccessEvents)
            {
              IDtmSingleInstanceDataAccessEvents ptr = (IDtmSingleInstanceDataAccessEvents)Observer;
              try
              {
                switch (callbacktype)
                {
                  case EnumObserverCallback.IDtmSingleInstanceDataAccessEvents_OnInstanceItemListChanged:
                    // Like OnDeviceItemListChanged, this carries only the system tag in arg1.
                    ptr.OnInstanceItemListChanged(Convert.ToString(arg1));
                    break;
                  default:
                    PWDebug.ShowData(1, "Error invoke ObserverObject! Unsupported Function:" + callbacktype.ToString());
                    break;
                }
              }
              catch
              {
                PWDebug.ShowData(1, "Error invoke ObserverObject! Function:" + callbacktype.ToString());
              }
            }
            break;
          }

        // An unknown interface value does nothing and writes no trace. An unknown method inside a
        // known interface is at least traced.
        default:
          break;
      }
    }
    #endregion

    #region Public functions

    /// <summary>
    /// Replaces the forwarding target. Callbacks already in progress may still use the previous
    /// one.
    /// </summary>
    internal void SetFdtContainer(IFdtContainer container)
    {
      // There is no lock and no null check. Observers stay registered across the swap, and passing
      // null makes every later forwarded call fail into its catch block.
      m_FDTContainer = container;
    }

    #region State-Observerrelevante Methoden
    /// <summary>
    /// Registers observer for nodeid and returns false if the exact same pair, compared by string
    /// value and by object reference, is already present. The same observer may be registered under
    /// several tags. An empty nodeid registers an observer without a tag. It then only gets
    /// callbacks sent with an empty systemtag, such as those keyed by invokeId, because a callback
    /// that carries a tag is matched against o.Id. The method returns false after Dispose because
    /// the list is null then.
    /// </summary>
    internal bool AddObserver(string nodeid, object observer)
    {
      bool OK = false;
      try
      {
        // TraceIn and TraceOut should pair up, but an exception skips TraceOut and goes to
        // ShowException.
        PWDebug.TraceIn();
        PWDebug.ShowData(0, "SYSTEMTAG=" + nodeid);

        if (m_ObserverList != null)
        {
          // This lock on m_ObserverList is the same one CallObserverCallback takes while it copies
          // the list. The check for a duplicate and the Add must stay inside it together.
          lock (m_ObserverList)
          {
            OK = true;
            foreach (clsObserver o in m_ObserverList)
            {
              // Example: AddObserver("A", x) twice returns true and then false. AddObserver("B",
              // x) afterwards returns true, because the pair differs.
              if ((o.Id == nodeid) && (o.Observer == observer))
              {
                OK = false;
                break;
              }
            }
            if (OK)
            {
              // New entries go to the end of the list, so callbacks reach observers in the order
              // they were added.
              m_ObserverList.Add(new clsObserver(nodeid, observer));
            }
          }
        }
        PWDebug.TraceOut();
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }

      return (OK);
    }

    /// <summary>
    /// Removes the first entry matching both nodeid and the observer reference, and returns false
    /// if none matches.
    /// </summary>
    internal bool DeleteObserver(string nodeid, object observer)
    {
      bool OK = false;
      try
      {
        PWDebug.TraceIn();
        PWDebug.ShowData(0, "SYSTEMTAG=" + nodeid);

        if (m_ObserverList != null)
        {
          // This is the same lock as in AddObserver and in the copy made by CallObserverCallback,
          // so a removal never runs during a copy.
          lock (m_ObserverList)
          {
            foreach (clsObserver o in m_ObserverList)
            {
              // Example: after AddObserver("A", x), DeleteObserver("", x) returns false. The tag
              // must match exactly, an empty one included, and the same object under "B" is not
              // touched.
              if ((o.Id == nodeid) && (o.Observer == observer))
              {
                // Removing during the foreach is only valid because of the break that follows at
                // once. Without it the enumerator would throw on its next step.
                m_ObserverList.Remove(o);
                OK = true;
                break;
              }
            }
          }
        }
        // Skipped when an exception occurs, like the TraceOut in AddObserver.
        PWDebug.TraceOut();
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }

      return (OK);
    }
    #endregion
    #endregion

    #region Interface Implementation 
    #region IFdtContainer
    /// <summary>
    /// Each interface method follows the same order: look up the node for the trace, trace entry,
    /// forward to m_FDTContainer, pass the event to observers where applicable, then trace return.
    /// Any exception is traced and the default result is returned: "", false or null.
    /// </summary>
    string IFdtContainer.GetXmlSchemaPath()
    {
      string result = "";
      try
      {
        // This request carries no system tag, so the trace has no node.
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtContainer->GetXmlSchemaPath", pn);
        result = m_FDTContainer.GetXmlSchemaPath();
        TraceCallbackFDTOut("IFdtContainer->GetXmlSchemaPath", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    /// <summary>
    /// No lock state is kept in this class. The decision and its result come only from the wrapped
    /// container.
    /// </summary>
    bool IFdtContainer.LockDataSet(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        // The node is looked up before the entry trace. If the project is missing, the trace
        // simply has no node, and the forwarded call still runs.
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtContainer->LockDataSet", pn);
        result = m_FDTContainer.LockDataSet(systemTag);
        TraceCallbackFDTOut("IFdtContainer->LockDataSet", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    /// <summary>
    /// A false result means either that the container refused or that forwarding threw. The caller
    /// cannot tell the two apart.
    /// </summary>
    bool IFdtContainer.SaveRequest(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtContainer->SaveRequest", pn);
        result = m_FDTContainer.SaveRequest(systemTag);
        TraceCallbackFDTOut("IFdtContainer->SaveRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    /// <summary>
    /// This is the counterpart of LockDataSet. It is passed through with the same node lookup and
    /// without any check that the data set was locked here.
    /// </summary>
    bool IFdtContainer.UnlockDataSet(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtContainer->UnlockDataSet", pn);
        result = m_FDTContainer.UnlockDataSet(systemTag);
        TraceCallbackFDTOut("IFdtContainer->UnlockDataSet", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    #endregion
    #region IDtmEvents
    /// <summary>
    /// In all event callbacks the host container is told first and observers second. An exception
    /// while forwarding therefore skips every observer for that event.
    /// </summary>
    void IDtmEvents.OnApplicationClosed(string invokeId)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmEvents->OnApplicationClosed", pn);
        ((IDtmEvents)m_FDTContainer).OnApplicationClosed(invokeId);
        // Notification keyed by invokeId, so it is passed with an empty systemtag and reaches
        // every observer regardless of its tag.
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnApplicationClosed,
                             "",
                             invokeId,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnApplicationClosed", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// The tag is passed twice: once as the filter and once as arg1. Observers therefore receive
    /// the tag they were matched on as the first argument.
    /// </summary>
    void IDtmEvents.OnChannelFunctionChanged(string systemTag, string channelPath)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnChannelFunctionChanged", pn);
        ((IDtmEvents)m_FDTContainer).OnChannelFunctionChanged(systemTag, channelPath);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnChannelFunctionChanged,
                             systemTag,
                             systemTag,
                             channelPath,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnChannelFunctionChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Keyed by invokeId, so this reaches every observer. success is boxed into arg2 and unboxed in
    /// CallObserverFunction.
    /// </summary>
    void IDtmEvents.OnDownloadFinished(string invokeId, bool success)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmEvents->OnDownloadFinished", pn);
        ((IDtmEvents)m_FDTContainer).OnDownloadFinished(invokeId, success);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnDownloadFinished,
                             "",
                             invokeId,
                             success,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnDownloadFinished", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// errorMessage goes to observers of this tag unchanged, after the host has received it.
    /// </summary>
    void IDtmEvents.OnErrorMessage(string systemTag, string errorMessage)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnErrorMessage", pn);
        ((IDtmEvents)m_FDTContainer).OnErrorMessage(systemTag, errorMessage);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnErrorMessage,
                             systemTag,
                             systemTag,
                             errorMessage,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnErrorMessage", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Only observers registered under systemTag, or called with an empty tag, are reached. A node
    /// lookup failure does not change which observers are reached.
    /// </summary>
    void IDtmEvents.OnFunctionChanged(string systemTag)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnFunctionChanged", pn);
        ((IDtmEvents)m_FDTContainer).OnFunctionChanged(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnFunctionChanged,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnFunctionChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Like OnDownloadFinished, this goes to all observers because it carries no system tag.
    /// </summary>
    void IDtmEvents.OnInvokedFunctionFinished(string invokeId, bool success)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmEvents->OnInvokedFunctionFinished", pn);
        ((IDtmEvents)m_FDTContainer).OnInvokedFunctionFinished(invokeId, success);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnInvokedFunctionFinished,
                             "",
                             invokeId,
                             success,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnInvokedFunctionFinished", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// This is the same flow as OnFunctionChanged, with the tag as the only argument.
    /// </summary>
    void IDtmEvents.OnNavigation(string systemTag)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnNavigation", pn);
        ((IDtmEvents)m_FDTContainer).OnNavigation(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnNavigation,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnNavigation", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// onlineState travels boxed in arg2 and is restored by Convert.ToBoolean before the observer
    /// is called.
    /// </summary>
    void IDtmEvents.OnOnlineStateChanged(string systemTag, bool onlineState)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnOnlineStateChanged", pn);
        ((IDtmEvents)m_FDTContainer).OnOnlineStateChanged(systemTag, onlineState);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnOnlineStateChanged,
                             systemTag,
                             systemTag,
                             onlineState,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnOnlineStateChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// The parameter text is passed on as it stands. Observers of other tags never see it.
    /// </summary>
    void IDtmEvents.OnParameterChanged(string systemTag, string parameter)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnParameterChanged", pn);
        ((IDtmEvents)m_FDTContainer).OnParameterChanged(systemTag, parameter);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnParameterChanged,
                             systemTag,
                             systemTag,
                             parameter,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnParameterChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Observers hear about the release only after the wrapped container has handled it.
    /// </summary>
    void IDtmEvents.OnPreparedToRelease(string systemTag)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnPreparedToRelease", pn);
        ((IDtmEvents)m_FDTContainer).OnPreparedToRelease(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnPreparedToRelease,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnPreparedToRelease", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// This has the same single-tag shape as OnPreparedToRelease, with its own enum value.
    /// </summary>
    void IDtmEvents.OnPreparedToReleaseCommunication(string systemTag)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnPreparedToReleaseCommunication", pn);
        ((IDtmEvents)m_FDTContainer).OnPreparedToReleaseCommunication(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnPreparedToReleaseCommunication,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnPreparedToReleaseCommunication", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// functionCall travels in arg2 to the observer's OnPrint.
    /// </summary>
    void IDtmEvents.OnPrint(string systemTag, string functionCall)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnPrint", pn);
        ((IDtmEvents)m_FDTContainer).OnPrint(systemTag, functionCall);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnPrint,
                             systemTag,
                             systemTag,
                             functionCall,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnPrint", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Example: OnProgress("A", "Load", 40, true) reaches only observers under "A", as
    /// OnProgress("A", "Load", 40, true). percent is boxed as a short, so Convert.ToInt16 returns
    /// 40 unchanged.
    /// </summary>
    void IDtmEvents.OnProgress(string systemTag, string title, short percent, bool show)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents->OnProgress", pn);
        ((IDtmEvents)m_FDTContainer).OnProgress(systemTag, title, percent, show);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnProgress,
                             systemTag,
                             systemTag,
                             title,
                             percent,
                             show);
        TraceCallbackFDTOut("IDtmEvents->OnProgress", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Keyed by invokeId, so every observer that implements IDtmEvents is called, whatever its tag.
    /// </summary>
    void IDtmEvents.OnScanResponse(string invokeId, string response)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmEvents->OnScanResponse", pn);
        ((IDtmEvents)m_FDTContainer).OnScanResponse(invokeId, response);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnScanResponse,
                             "",
                             invokeId,
                             response,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnScanResponse", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// This has the same fan-out as OnDownloadFinished but uses its own enum value.
    /// </summary>
    void IDtmEvents.OnUploadFinished(string invokeId, bool success)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmEvents->OnUploadFinished", pn);
        ((IDtmEvents)m_FDTContainer).OnUploadFinished(invokeId, success);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents,
                             EnumObserverCallback.IDtmEvents_OnUploadFinished,
                             "",
                             invokeId,
                             success,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents->OnUploadFinished", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    #endregion
    #region IDtmEvents2
    /// <summary>
    /// xmldoc is passed through unparsed. Only observers that implement IDtmEvents2 receive it.
    /// </summary>
    void IDtmEvents2.OnStateChanged(string systemTag, string xmldoc)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmEvents2->OnStateChanged", pn);
        ((IDtmEvents2)m_FDTContainer).OnStateChanged(systemTag, xmldoc);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmEvents2,
                             EnumObserverCallback.IDtmEvents2_OnStateChanged,
                             systemTag,
                             systemTag,
                             xmldoc,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmEvents2->OnStateChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    #endregion
    #region IDtmRedundancyEvents
    bool IDtmRedundancyEvents.OnAddedRedundantChild(string systemTag, string channelPath)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmRedundancyEvents->OnAddedRedundantChild", pn);
        // The container's answer is returned to the caller. Observers are informed but cannot
        // change the result.
        bresult = ((IDtmRedundancyEvents)m_FDTContainer).OnAddedRedundantChild(systemTag, channelPath);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmRedundancyEvents,
                             EnumObserverCallback.IDtmRedundancyEvents_OnAddedRedundantChild,
                             systemTag,
                             systemTag,
                             channelPath,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmRedundancyEvents->OnAddedRedundantChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    /// <summary>
    /// The observer's own bool answer is dropped in CallObserverFunction, so only the container's
    /// answer comes back from here.
    /// </summary>
    bool IDtmRedundancyEvents.OnRemovedRedundantChild(string systemTag, string channelPath)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmRedundancyEvents->OnRemovedRedundantChild", pn);
        bresult = ((IDtmRedundancyEvents)m_FDTContainer).OnRemovedRedundantChild(systemTag, channelPath);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmRedundancyEvents,
                             EnumObserverCallback.IDtmRedundancyEvents_OnRemovedRedundantChild,
                             systemTag,
                             systemTag,
                             channelPath,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmRedundancyEvents->OnRemovedRedundantChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    #endregion
    #region IDtmScanEvents
    /// <summary>
    /// Keyed by invokeId, so this reaches every observer that implements IDtmScanEvents.
    /// </summary>
    void IDtmScanEvents.OnScanHardwareResponse(string invokeId, string response)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmScanEvents->OnScanHardwareResponse", pn);
        ((IDtmScanEvents)m_FDTContainer).OnScanHardwareResponse(invokeId, response);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmScanEvents,
                             EnumObserverCallback.IDtmScanEvents_OnScanHardwareResponse,
                             "",
                             invokeId,
                             response,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmScanEvents->OnScanHardwareResponse", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// This uses IDtmScanEvents_OnScanResponse, so it is kept apart from the IDtmEvents callback of
    /// the same name.
    /// </summary>
    void IDtmScanEvents.OnScanResponse(string invokeId, string response)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmScanEvents->OnScanResponse", pn);
        ((IDtmScanEvents)m_FDTContainer).OnScanResponse(invokeId, response);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmScanEvents,
                             EnumObserverCallback.IDtmScanEvents_OnScanResponse,
                             "",
                             invokeId,
                             response,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmScanEvents->OnScanResponse", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    #endregion
    #region IDtmSingleDeviceDataAccessEvents
    /// <summary>
    /// The node is not looked up here, although the argument is a system tag. The trace therefore
    /// has no node, but observers are still filtered by systemTag.
    /// </summary>
    void IDtmSingleDeviceDataAccessEvents.OnDeviceItemListChanged(string systemTag)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnDeviceItemListChanged", pn);
        ((IDtmSingleDeviceDataAccessEvents)m_FDTContainer).OnDeviceItemListChanged(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents,
                             EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnDeviceItemListChanged,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnDeviceItemListChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    void IDtmSingleDeviceDataAccessEvents.OnItemListResponse(string invokeId, string response)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnItemListResponse", pn);
        // This callback also traces the raw invokeId and response, so large item lists end up in
        // full in the debug output.
        PWDebug.ShowData(0, "INVOKEID=" + invokeId);
        // The response is traced before forwarding, so it stays in the debug output even if the
        // container or an observer throws afterwards.
        PWDebug.ShowData(0, "RESPONSE=" + response);
        ((IDtmSingleDeviceDataAccessEvents)m_FDTContainer).OnItemListResponse(invokeId, response);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents,
                             EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnItemListResponse,
                             "",
                             invokeId,
                             response,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnItemListResponse", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// Keyed by invokeId, so every observer that implements IDtmSingleDeviceDataAccessEvents gets
    /// the read response.
    /// </summary>
    void IDtmSingleDeviceDataAccessEvents.OnReadResponse(string invokeId, string response)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnReadResponse", pn);
        ((IDtmSingleDeviceDataAccessEvents)m_FDTContainer).OnReadResponse(invokeId, response);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents,
                             EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnReadResponse,
                             "",
                             invokeId,
                             response,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnReadResponse", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    /// <summary>
    /// This has the same fan-out as OnReadResponse, with its own enum value.
    /// </summary>
    void IDtmSingleDeviceDataAccessEvents.OnWriteResponse(string invokeId, string response)
    {
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IDtmSingleDeviceDataAccessEvents->OnWriteResponse", pn);
        ((IDtmSingleDeviceDataAccessEvents)m_FDTContainer).OnWriteResponse(invokeId, response);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleDeviceDataAccessEvents,
                             EnumObserverCallback.IDtmSingleDeviceDataAccessEvents_OnWriteResponse,
                             "",
                             invokeId,
                             response,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmSingleDeviceDataAccessEvents->OnWriteResponse", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    #endregion
    #region IDtmSingleInstanceDataAccessEvents
    /// <summary>
    /// Unlike the device variant, this one looks up the node, so its trace carries the project
    /// node.
    /// </summary>
    void IDtmSingleInstanceDataAccessEvents.OnInstanceItemListChanged(string systemTag)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmSingleInstanceDataAccessEvents->OnInstanceItemListChanged", pn);
        ((IDtmSingleInstanceDataAccessEvents)m_FDTContainer).OnInstanceItemListChanged(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmSingleInstanceDataAccessEvents,
                             EnumObserverCallback.IDtmSingleInstanceDataAccessEvents_OnInstanceItemListChanged,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmSingleInstanceDataAccessEvents->OnInstanceItemListChanged", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    #endregion
    #region IFdtActiveX
    /// <summary>
    /// The ActiveX, dialog, topology and bulk-data requests are only forwarded. No observer is told
    /// about them.
    /// </summary>
    bool IFdtActiveX.CloseActiveXControlRequest(string invokeId)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtActiveX->CloseActiveXControlRequest", pn);
        // Keyed by invokeId, so no node is looked up.
        bresult = ((IFdtActiveX)m_FDTContainer).CloseActiveXControlRequest(invokeId);
        TraceCallbackFDTOut("IFdtActiveX->CloseActiveXControlRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    /// <summary>
    /// The container alone decides whether the control opens. This class only adds the traces.
    /// </summary>
    bool IFdtActiveX.OpenActiveXControlRequest(string systemTag, string functionCall)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtActiveX->OpenActiveXControlRequest", pn);
        bresult = ((IFdtActiveX)m_FDTContainer).OpenActiveXControlRequest(systemTag, functionCall);
        TraceCallbackFDTOut("IFdtActiveX->OpenActiveXControlRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    #endregion
    #region IFdtActiveX2
    bool IFdtActiveX2.CloseChannelActiveXControlRequest(string invokeId)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtActiveX2->CloseChannelActiveXControlRequest", pn);
        bresult = ((IFdtActiveX2)m_FDTContainer).CloseChannelActiveXControlRequest(invokeId);
        TraceCallbackFDTOut("IFdtActiveX2->CloseChannelActiveXControlRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    /// <summary>
    /// channelPath is not a system tag, so no node is looked up and the trace has none.
    /// </summary>
    bool IFdtActiveX2.OpenChannelActiveXControlRequest(string channelPath, string functionCall)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtActiveX2->OpenChannelActiveXControlRequest", pn);
        bresult = ((IFdtActiveX2)m_FDTContainer).OpenChannelActiveXControlRequest(channelPath, functionCall);
        TraceCallbackFDTOut("IFdtActiveX2->OpenChannelActiveXControlRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    /// <summary>
    /// This one has a system tag, so the trace carries its node.
    /// </summary>
    bool IFdtActiveX2.OpenDialogActiveXControlRequest(string systemTag, string functionCall)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtActiveX2->OpenDialogActiveXControlRequest", pn);
        bresult = ((IFdtActiveX2)m_FDTContainer).OpenDialogActiveXControlRequest(systemTag, functionCall);
        TraceCallbackFDTOut("IFdtActiveX2->OpenDialogActiveXControlRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    /// <summary>
    /// Like OpenChannelActiveXControlRequest, this is keyed by channel path and traced without a
    /// node.
    /// </summary>
    bool IFdtActiveX2.OpenDialogChannelActiveXControlRequest(string channelPath, string functionCall)
    {
      bool bresult = false;
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtActiveX2->OpenDialogChannelActiveXControlRequest", pn);
        bresult = ((IFdtActiveX2)m_FDTContainer).OpenDialogChannelActiveXControlRequest(channelPath, functionCall);
        TraceCallbackFDTOut("IFdtActiveX2->OpenDialogChannelActiveXControlRequest", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return bresult;
    }
    #endregion
    #region IFdtDialog
    /// <summary>
    /// The container's answer passes back unchanged, and an exception gives "" as the answer.
    /// </summary>
    string IFdtDialog.UserDialog(string systemTag, string userMessage)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtDialog->UserDialog", pn);
        result = ((IFdtDialog)m_FDTContainer).UserDialog(systemTag, userMessage);
        TraceCallbackFDTOut("IFdtDialog->UserDialog", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    #endregion
    #region IFdtTopology
    /// <summary>
    /// No system tag exists yet for the child, so the trace has no node. The child is not added to
    /// the project tree or to the observer list here.
    /// </summary>
    string IFdtTopology.CreateChild(string deviceType, string channelPath)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtTopology->CreateChild", pn);
        result = ((IFdtTopology)m_FDTContainer).CreateChild(deviceType, channelPath);
        TraceCallbackFDTOut("IFdtTopology->CreateChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    /// <summary>
    /// The project node is looked up before the delete is forwarded, so the trace still shows the
    /// node being deleted.
    /// </summary>
    bool IFdtTopology.DeleteChild(string systemTag, string channelPath)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtTopology->DeleteChild", pn);
        result = ((IFdtTopology)m_FDTContainer).DeleteChild(systemTag, channelPath);
        TraceCallbackFDTOut("IFdtTopology->DeleteChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    string IFdtTopology.GetChildNodes(string systemTag, string channelPath)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        // This is the one trace in this region that shows its arguments. For example, tag "A" and
        // a null channel give " (A, )".
        TraceCallbackFDTIn("IFdtTopology->GetChildNodes", pn, " (" + ToString(systemTag) + ", " + ToString(channelPath) + ")");
        result = ((IFdtTopology)m_FDTContainer).GetChildNodes(systemTag, channelPath);
        TraceCallbackFDTOut("IFdtTopology->GetChildNodes", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    IDtm IFdtTopology.GetDtmForSystemTag(string systemTag)
    {
      IDtm result = null;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtTopology->GetDtmForSystemTag", pn, " (" + ToString(systemTag) + ")");
        // On an exception the caller gets null, the same as when the container returns no DTM.
        result = ((IFdtTopology)m_FDTContainer).GetDtmForSystemTag(systemTag);
        TraceCallbackFDTOut("IFdtTopology->GetDtmForSystemTag", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    string IFdtTopology.GetDtmInfoList()
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        // This has no argument, so the trace has no node.
        TraceCallbackFDTIn("IFdtTopology->GetDtmInfoList", pn);
        result = ((IFdtTopology)m_FDTContainer).GetDtmInfoList();
        TraceCallbackFDTOut("IFdtTopology->GetDtmInfoList", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    /// <summary>
    /// Answers parent-node queries from the project tree instead of the wrapped container. A known
    /// node yields its grandparent's Id as the primary parent, i.e. parents[0].Parents[0]. An
    /// unknown tag falls back to m_PWDO.CurrentCreationParent. The project lookup runs outside the
    /// try block, but GetProjectNodeBySystemtag catches its own exceptions and returns null on
    /// failure.
    /// </summary>
    string IFdtTopology.GetParentNodes(string systemTag)
    {
      string result = "";

      clsProjectNode pn = null;
      pn = GetProjectNodeBySystemtag(systemTag);
      try
      {        
        // The lookup already ran above, outside this try block.
        TraceCallbackFDTIn("IFdtTopology->GetParentNodes", pn);
        string ptag = null;
        // A tag not found in the project tree goes to the parent that m_PWDO currently names for
        // creation. ptag stays null if m_PWDO is null or CurrentCreationParent is null.
        if (pn==null)
        {
          // m_PWDO is null after Dispose, so the answer is then always the self-closed root.
          if (m_PWDO!=null)
          {
            ptag = m_PWDO.CurrentCreationParent;
          }
        }
        else
        {
          // Parents is read through the interface type. Only the first entry is used at each of
          // the two levels.
          PWID.Interfaces.IQuaneVelProjectNode p = pn;
          System.Collections.ObjectModel.ReadOnlyCollection<PWID.Interfaces.IQuaneVelProjectNode> parents =
                                                                                              p.Parents;
          // For a known node, ptag starts as "" rather than null. Without a grandparent the method
          // still returns a full DtmParentList, only an empty one, and never the bare root
          // element.
          ptag = "";
          if ((parents!=null) && (parents.Count>0))
          {
            // The tree skips one level here: the tag comes from the first parent of the first
            // parent, not from the direct parent. Only index 0 is used at each level, so further
            // parents are ignored.
            System.Collections.ObjectModel.ReadOnlyCollection<PWID.Interfaces.IQuaneVelProjectNode> tp = parents[0].Parents;
            if ((tp != null) && (tp.Count > 0))
            {
              // Example: for node C whose first parent is B, and whose grandparent through B is A,
              // ptag becomes A's Id.
              ptag = tp[0].Id;
            }
          }
        }
        // A null ptag means no parent could be found at all. The answer is then a self-closed FDT
        // root with no DtmParentList and no XML declaration.
        if (ptag==null)
        {
          // This answer has no XML declaration, unlike the full list below.
          result = "<FDT xmlns=\"x-schema:DTMSystemTagListSchema.xml\"/>";
        }
        else
        {
          // The answer is built by string concatenation, so ptag goes into the systemTag attribute
          // as it stands, with no escaping. Example with ptag "A": the list holds one
          // DtmPrimaryParentSystemTag systemTag = "A".
          result = "<?xml version=\"1.0\"?>\n" +
                   "<FDT xmlns=\"x-schema:DTMSystemTagListSchema.xml\">\n" +
                   "  <DtmParentList>\n";
          // An empty ptag gives an empty DtmParentList with no child element.
          if (ptag!="")
          {
            result +=
                "    <DtmPrimaryParentSystemTag systemTag = \"$(SYSTEMTAG)\"/>\n".Replace("$(SYSTEMTAG)", ptag);
          }
          // The closing tags are added both when the list is empty and when it holds one element,
          // so the XML is always well formed in its structure.
          result +=
              "  </DtmParentList>\n" +
              "</FDT>";
        }
        // The closing trace is only written when no exception occurred. On an exception the result
        // stays "" or holds whatever was built so far.
        TraceCallbackFDTOut("IFdtTopology->GetParentNodes", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    bool IFdtTopology.MoveChild(string systemTag, string destinationchannelPath)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtTopology->MoveChild", pn);
        // The move is forwarded unchanged, and the project tree is not updated here.
        result = ((IFdtTopology)m_FDTContainer).MoveChild(systemTag, destinationchannelPath);
        TraceCallbackFDTOut("IFdtTopology->MoveChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    bool IFdtTopology.ReleaseDtmForSystemTag(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtTopology->ReleaseDtmForSystemTag", pn);
        // This is forwarded like the other requests. No observer is told that the DTM was
        // released.
        result = ((IFdtTopology)m_FDTContainer).ReleaseDtmForSystemTag(systemTag);
        TraceCallbackFDTOut("IFdtTopology->ReleaseDtmForSystemTag", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    #endregion
    #region IFdtBtmTopology
    string IFdtBtmTopology.CreateChild(string deviceType, string channelPath)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        TraceCallbackFDTIn("IFdtBtmTopology->CreateChild", pn);
        // This is the BTM form of IFdtTopology.CreateChild. It forwards through the
        // IFdtBtmTopology cast, so the container must implement that interface.
        result = ((IFdtBtmTopology)m_FDTContainer).CreateChild(deviceType, channelPath);
        TraceCallbackFDTOut("IFdtBtmTopology->CreateChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    bool IFdtBtmTopology.DeleteChild(string systemTag, string channelPath)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtBtmTopology->DeleteChild", pn);
        // This forwards to IFdtBtmTopology.DeleteChild, which is kept separate from the DTM
        // version by the explicit implementation.
        result = ((IFdtBtmTopology)m_FDTContainer).DeleteChild(systemTag, channelPath);
        TraceCallbackFDTOut("IFdtBtmTopology->DeleteChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    string IFdtBtmTopology.GetChildNodes(string systemTag, string channelPath)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        // Unlike the DTM variant, this trace carries no parameter text.
        TraceCallbackFDTIn("IFdtBtmTopology->GetChildNodes", pn);
        result = ((IFdtBtmTopology)m_FDTContainer).GetChildNodes(systemTag, channelPath);
        TraceCallbackFDTOut("IFdtBtmTopology->GetChildNodes", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    IBtm IFdtBtmTopology.GetBtmForSystemTag(string systemTag)
    {
      IBtm result = null;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        // The trace text names the Dtm method although the call is GetBtmForSystemTag. Searches in
        // the trace output need to use that text.
        TraceCallbackFDTIn("IFdtBtmTopology->GetDtmForSystemTag", pn);
        result = ((IFdtBtmTopology)m_FDTContainer).GetBtmForSystemTag(systemTag);
        TraceCallbackFDTOut("IFdtBtmTopology->GetDtmForSystemTag", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    string IFdtBtmTopology.GetBtmInfoList()
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        // As with GetBtmForSystemTag, the trace names GetDtmInfoList although the call is
        // GetBtmInfoList.
        TraceCallbackFDTIn("IFdtBtmTopology->GetDtmInfoList", pn);
        result = ((IFdtBtmTopology)m_FDTContainer).GetBtmInfoList();
        TraceCallbackFDTOut("IFdtBtmTopology->GetDtmInfoList", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    /// <summary>
    /// Unlike IFdtTopology.GetParentNodes, the BTM variant forwards to the wrapped container and
    /// does not use the project tree.
    /// </summary>
    string IFdtBtmTopology.GetParentNodes(string systemTag)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtBtmTopology->GetParentNodes", pn);
        result = ((IFdtBtmTopology)m_FDTContainer).GetParentNodes(systemTag);        
        TraceCallbackFDTOut("IFdtBtmTopology->GetParentNodes", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    bool IFdtBtmTopology.MoveChild(string systemTag, string destinationchannelPath)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtBtmTopology->MoveChild", pn);
        // This forwards through IFdtBtmTopology, so moving a BTM child does not go through
        // IFdtTopology.MoveChild.
        result = ((IFdtBtmTopology)m_FDTContainer).MoveChild(systemTag, destinationchannelPath);
        TraceCallbackFDTOut("IFdtBtmTopology->MoveChild", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    bool IFdtBtmTopology.ReleaseBtmForSystemTag(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        // The trace names ReleaseDtmForSystemTag although the call forwarded is
        // ReleaseBtmForSystemTag.
        TraceCallbackFDTIn("IFdtBtmTopology->ReleaseDtmForSystemTag", pn);
        result = ((IFdtBtmTopology)m_FDTContainer).ReleaseBtmForSystemTag(systemTag);
        TraceCallbackFDTOut("IFdtBtmTopology->ReleaseDtmForSystemTag", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    #endregion
    #region IDtmAuditTrailEvents
    void IDtmAuditTrailEvents.OnAuditTrailEvent(string systemTag, string logEntry)
    {
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmAuditTrailEvents->OnAuditTrailEvent", pn);
        ((IDtmAuditTrailEvents)m_FDTContainer).OnAuditTrailEvent(systemTag, logEntry);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmAuditTrailEvents,
                             EnumObserverCallback.IDtmAuditTrailEvents_OnAuditTrailEvent,
                             systemTag,
                             systemTag,
                             logEntry,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmAuditTrailEvents->OnAuditTrailEvent", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }
    bool IDtmAuditTrailEvents.OnEndTransaction(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmAuditTrailEvents->OnEndTransaction", pn);
        result = ((IDtmAuditTrailEvents)m_FDTContainer).OnEndTransaction(systemTag);
        // Observers are called after the container has decided. They are told about the
        // transaction end even when result is false.
        CallObserverCallback(EnumObserverCallbackInterface.IDtmAuditTrailEvents,
                             EnumObserverCallback.IDtmAuditTrailEvents_OnEndTransaction,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmAuditTrailEvents->OnEndTransaction", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    bool IDtmAuditTrailEvents.OnStartTransaction(string systemTag)
    {
      bool result = false;
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IDtmAuditTrailEvents->OnStartTransaction", pn);
        // The container's result is returned alone. Observers are told about the start whether
        // that result is true or false.
        result = ((IDtmAuditTrailEvents)m_FDTContainer).OnStartTransaction(systemTag);
        CallObserverCallback(EnumObserverCallbackInterface.IDtmAuditTrailEvents,
                             EnumObserverCallback.IDtmAuditTrailEvents_OnStartTransaction,
                             systemTag,
                             systemTag,
                             null,
                             null,
                             null);
        TraceCallbackFDTOut("IDtmAuditTrailEvents->OnStartTransaction", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    #endregion
    #region IFdtBulkData
    string IFdtBulkData.GetInstanceRelatedPath(string systemTag)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtBulkData->GetInstanceRelatedPath", pn);
        // The path string comes from the container unchanged, and an exception gives "".
        result = ((IFdtBulkData)m_FDTContainer).GetInstanceRelatedPath(systemTag);        
        TraceCallbackFDTOut("IFdtBulkData->GetInstanceRelatedPath", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    string IFdtBulkData.GetProjectRelatedPath(string systemTag)
    {
      string result = "";
      try
      {
        clsProjectNode pn = null;
        pn = GetProjectNodeBySystemtag(systemTag);
        TraceCallbackFDTIn("IFdtBulkData->GetProjectRelatedPath", pn);
        // This follows the same flow as GetInstanceRelatedPath and traces the node of the tag it
        // was asked about.
        result = ((IFdtBulkData)m_FDTContainer).GetProjectRelatedPath(systemTag);        
        TraceCallbackFDTOut("IFdtBulkData->GetProjectRelatedPath", pn);
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return result;
    }
    #endregion
    #endregion
  }
}

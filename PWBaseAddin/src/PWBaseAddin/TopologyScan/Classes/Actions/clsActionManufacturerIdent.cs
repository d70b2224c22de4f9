/*
 * Identifies a device by trying catalogue candidates one at a time. For each candidate it adds the
 * head entry as a device under the topology node, connects it, obtains its FDT object, runs a
 * hardware scan, then disconnects and removes the device again. The scan uses either an
 * IDtmHardwareIdentification request, whose XML answer arrives in OnScanHardwareResponse and is
 * converted with an XSL file, or the IDtm HardwareInformation asynchronous scan. Either result
 * fills the ident node's semantic id list, match values are recalculated, and the cycle repeats
 * while candidates remain and no error occurred. Each step's completion handler starts the next,
 * and m_Cancel, m_RefId and m_Result are shared with CancelAction under m_LockObject.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;

using Fdt.Dtm;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.ActionClasses;
using PWExceptions = PWID.Exceptions;
using PWInterfaces = PWID.Interfaces;
using PWUtil5;

namespace PWBaseAddin.TopologyScan.Classes.Actions
{
  /// <summary>
  /// Runs as one action whose final state is set only after the last added device has been removed,
  /// or directly when adding fails; it implements IDtmScanEvents so it can be registered as the
  /// callback observer that receives scan responses.
  /// </summary>
  public class clsActionManufacturerIdent : clsBaseAction, Jigfdt.Fdt100.IDtmScanEvents
  {
    private clsHardwareIdentNode m_IdentNode                        = null;
    /// <summary>
    /// Candidates still to try; the head entry is the one AddDevice instantiates, and
    /// RemoveDevice_StateChanged shortens or clears the list after each scan.
    /// </summary>
    private List<clsCatalogueMatch> m_MatchList                     = null;
    /// <summary>
    /// The device node created by the current add step; it stays null until an add succeeds, and
    /// CancelAction uses that to decide whether a disconnect is needed.
    /// </summary>
    private PWInterfaces.IQuaneVelProjectNode m_Node                = null;
    /// <summary>
    /// Pending IDtm hardware scan; whichever of the scan callback or CancelAction takes it under
    /// the lock first sets it to null, so only one of them ends or cancels the scan.
    /// </summary>
    private IAsyncResult m_Result                                   = null;
    /// <summary>
    /// Sticky failure flag: once set, no further candidate is tried and the action ends in
    /// DONEERROR; the disconnect and remove handlers check it so the first exception recorded is
    /// the one kept.
    /// </summary>
    private bool m_ErrorOccured                                     = false;
    /// <summary>
    /// Upper-case invoke id of the pending ScanHardwareRequest, or empty when none is outstanding;
    /// a non-empty value also means this object is still registered as callback observer.
    /// </summary>
    private string m_RefId                                          = "";
    private bool m_Cancel                                           = false;
    private object m_FdtObject                                      = null;
    /// <summary>
    /// Passed to new Guid in ManufacturerIdentDevice, so it has to be GUID text for the IDtm path.
    /// </summary>
    private string m_ProtocolId                                     = "";
    private Object m_LockObject                                     = new Object();
    private string m_XslFile                                        = "";

    /// <summary>
    /// Copies the catalogue matches into a private list so that removing tried candidates does not
    /// change the ident node's own CatalogMatchList.
    /// </summary>
    public clsActionManufacturerIdent(clsPWBaseAddin addin, clsHardwareIdentNode identnode, string xslfile, string protocolid) : base(addin)
    {
      m_MatchList                 = new List<clsCatalogueMatch>();
      foreach (clsCatalogueMatch catalogmatch in identnode.CatalogMatchList)
      {
        m_MatchList.Add(catalogmatch);
      }
      m_ProtocolId                = protocolid;
      m_IdentNode                 = identnode;
      m_XslFile                   = xslfile;
    }

    /// <summary>
    /// Undoes what may still be outstanding when the action is disposed mid-flight: the observer
    /// registration while a request id is pending, and the object pointer while one is held.
    /// </summary>
    protected override bool Dispose(bool disposing)
    {
      if (disposing)
      {
        if (m_Node != null)
        {
          if (m_RefId != "")
          {
            m_Node.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
          }
          if (m_FdtObject != null)
          {
            m_Node.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
          }
        }
      }
      m_Node                      = null;
      m_FdtObject                 = null;

      // Call base class Dispose
      return base.Dispose(disposing);
    }

    protected override void DoStartAction()
    {
      AddDevice();
    }

    /// <summary>
    /// Sets m_Cancel and takes the pending request id and scan result under the lock, so a callback
    /// running at the same time sees the cancel or finds nothing left to handle. It then cancels
    /// whichever scan was outstanding and ends through the disconnect and remove chain when a
    /// device node exists. The return value is false on every path.
    /// </summary>
    public override bool CancelAction()
    {
      bool retValue               = false;
      IAsyncResult HardIdentResult = null;
      string RefId                = "";

      lock (m_LockObject)
      {
        m_Cancel = true;
        RefId = m_RefId;
        m_RefId = "";
        HardIdentResult = m_Result;
        m_Result = null;
      }

      // A pending request id means the FDT request is still outstanding, so the observer is
      // removed and the request is cancelled before the pointer is released.
      if (RefId != "")
      {
        m_Node.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
        if (m_FdtObject != null)
        {
          Jigfdt.Fdt100.IDtmHardwareIdentification fdtHardIdentObj = m_FdtObject as Jigfdt.Fdt100.IDtmHardwareIdentification;

          if (fdtHardIdentObj != null)
          {
            modFdtCall.CancelAction(m_Node, fdtHardIdentObj, RefId);
          }
          m_Node.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
          m_FdtObject = null;
        }
      }
      if(HardIdentResult != null)
      {
        try
        {
          ((IDtm)m_FdtObject).HardwareInformation.CancelHardwareScan(HardIdentResult);
        }
        catch (Exception exception)
        {
          PWDebug.ShowData(1, "CancelHardwareScan Exception: " + exception.Message);
        }

        m_Node.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
        m_FdtObject                 = null;

      }
      // With no device node there is nothing to disconnect or remove, so the action can end at
      // once; otherwise the final state comes from the remove handler.
      if (m_Node == null)
      {
        SetState(enumActionState.DONECANCEL);
      }
      else
      {
        DisconnectDevice();
      }
      return retValue;
    }
    /// <summary>
    /// After a cancel, every state reported by this action, success or error, is turned into
    /// DONECANCEL.
    /// </summary>
    protected override void SetState(enumActionState state)
    {
      if (m_Cancel)
      {
        state                     = enumActionState.DONECANCEL;
      }
      base.SetState(state);
    }
    /// <summary>
    /// Returns the transformed text with exception null on success. An empty xslfile, a load or
    /// transform failure, or an empty output all set exception, and callers treat an empty return
    /// as the failure signal.
    /// </summary>
    private string TransformXml(string xslfile, string srcxml, out Exception exception)
    {
      string retValue             = "";
      
      exception                   = null;
      if (xslfile != "")
      {
        try
        {
          XslCompiledTransform xslt   = new XslCompiledTransform();
          TextReader textReader       = new StringReader(srcxml);
          XmlReaderSettings readerSettings = new XmlReaderSettings();
          // DTDs are ignored and no resolver is set, so reading the device response does not fetch
          // external resources.
          readerSettings.DtdProcessing = DtdProcessing.Ignore;
          readerSettings.XmlResolver  = null;
          XPathDocument document      = new XPathDocument(XmlReader.Create(textReader, readerSettings));
          StringBuilder builder       = new StringBuilder();

          TextWriter textWriter       = new StringWriter(builder);

          xslt.Load(xslfile);
          xslt.Transform(document, null, textWriter);

          retValue                    = builder.ToString();

          if (retValue == "")
          {
            exception                 = new PWExceptions.QuaneVelExceptionInternalError("Emty transformation result.");
          }
          PWDebug.ShowData(0, " HARDIDENT Transformed Response <" + retValue + ">");
        }
        catch (Exception exc)
        {
          exception                 = exc;
        }

      }
      else
      {
        exception                   = new PWExceptions.QuaneVelExceptionInternalError("No xsl transformation available.");
      }
      return retValue;
    }  
    
    /// <summary>
    /// Starts one add, connect, scan, disconnect and remove cycle for m_MatchList[0];
    /// RemoveDevice_StateChanged calls it again for the next candidate. The caller must ensure the
    /// list is non-empty.
    /// </summary>
    private void AddDevice()
    {
      bool cancel                 = false;

      lock (m_LockObject)
      {
        cancel                    = m_Cancel;
      }
      if (!cancel)
      {
        clsActionAddDeviceWithParameter AddDeviceWithParameter        = null;
        clsTopologyNode topNode     = m_IdentNode.TopologyNode;


        AddDeviceWithParameter      = new clsActionAddDeviceWithParameter(Addin, topNode,
            topNode.ProjectNode, m_MatchList[0].CatalogueNode, m_IdentNode.SemanticIdList, true);
        AddDeviceWithParameter.StateChanged += new clsBaseAction.DelgateStateChangedEvent(AddDeviceWithParameter_StateChanged);

        AddDeviceWithParameter.StartAction();
      }
      else
      {
        SetState(enumActionState.DONECANCEL);
      }
    }

    private void ConnectDevice()
    {
      clsActionConnectNode connectnode                              = new clsActionConnectNode(this.Addin, m_Node, false);
      connectnode.StateChanged                                      += new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
      connectnode.StartAction();
    }
    private void DisconnectDevice()
    {
      clsActionDisconnectNode disconnectnode                        = new clsActionDisconnectNode(this.Addin, m_Node, false);
      disconnectnode.StateChanged                                   += new clsBaseAction.DelgateStateChangedEvent(Disconnect_StateChanged);
      disconnectnode.StartAction();
    }

    /// <summary>
    /// A null return from the Begin call means no callback will ever arrive, so the failure path
    /// runs here instead of in Node_GetObjectPointer.
    /// </summary>
    private void InitializeObjectPointer()
    {
      if (m_Node.BeginGetObjectPointer(PWUtil5.clsGuid.GetGuid(false), new AsyncCallback(Node_GetObjectPointer), null) == null)
      {
        m_ErrorOccured            = true;
        SetException(new PWExceptions.QuaneVelExceptionInternalError("GetObjectPointer failed: Begin function returned null"));
        DisconnectDevice();
      }
    }

    /// <summary>
    /// Chooses the scan path from the interfaces the FDT object implements.
    /// IDtmHardwareIdentification is checked first, then IDtm; an object implementing neither ends
    /// the cycle with an error and a disconnect.
    /// </summary>
    private void ManufacturerIdentDevice()
    {
      if (m_FdtObject is Jigfdt.Fdt100.IDtmHardwareIdentification)
      {
        Jigfdt.Fdt100.IDtmHardwareIdentification fdtObj = m_FdtObject as Jigfdt.Fdt100.IDtmHardwareIdentification;

        lock(m_LockObject)
        {
          // The id is a fresh GUID without braces, upper-cased so OnScanHardwareResponse can
          // compare it with an upper-cased invokeId.
          m_RefId                   = clsStringUtil.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
        }
        if (!modFdtCall.ScanHardwareRequest(m_Node, fdtObj, m_RefId, "<FDT/>"))
        {
          m_RefId                   = "";
          m_Node.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
          m_ErrorOccured            = true;
          // Keeps any exception already recorded instead of replacing it with the generic message.
          if (Exception == null)
          {
            SetException(new PWExceptions.QuaneVelExceptionInternalError("Manufacturer Ident: IDtmHardwareIdentification.ScanHardwareRequest returned false!"));
          }
          DisconnectDevice();
        }
        // The pointer is released on both outcomes because the answer arrives through this
        // object's observer callback, not through the FDT object.
        m_Node.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
        m_FdtObject                 = null;
      }
      else if(m_FdtObject is IDtm){
        IDtm idtmFdtObj             = m_FdtObject as IDtm;

        if (idtmFdtObj.HardwareInformation == null)
        {
          m_ErrorOccured = true;
          SetException(new PWExceptions.QuaneVelExceptionInternalError("Manufacturer Ident: IHardwareInformation not supported!"));
          DisconnectDevice();
        }
        else
        {
          // The callback needs m_FdtObject to call EndHardwareScan, so on success the pointer is
          // kept and released in HardwareInformation_HardwareScanCallback.
          m_Result = idtmFdtObj.HardwareInformation.BeginHardwareScan(new Guid(m_ProtocolId), null,
                            new AsyncCallback(HardwareInformation_HardwareScanCallback), null);
          if (m_Result == null)
          {
            m_ErrorOccured = true;
                  SetException(new PWExceptions.QuaneVelExceptionInternalError("Manufacturer Ident: BeginHardwareScan returned null!"));
            DisconnectDevice();
          }

        }
        // The pointer is released here only on failure; on success it stays held for the scan
        // callback.
        if (m_ErrorOccured)
        {
          m_Node.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
          m_FdtObject             = null;
        }
      }
      else{
        m_ErrorOccured           = true;
        SetException(new PWExceptions.QuaneVelExceptionInternalError("Manufacturer Ident: IDtmHardwareIdentification not supported!"));
        DisconnectDevice();
        
      }

    }
    private void RemoveDevice()
    {
      clsActionRemoveDevices removeDevices        = new clsActionRemoveDevices(Addin, new string[] { m_Node.Id });
      removeDevices.StateChanged                  += new clsBaseAction.DelgateStateChangedEvent(RemoveDevice_StateChanged);
      removeDevices.StartAction();
    }
    /// <summary>
    /// Converts the scan response with the XSL file and fills the semantic id list from the first
    /// ScanIdentification element under FDT/ScanIdentifications, skipping non-element children. It
    /// disconnects on every outcome, so the remove step and the next candidate decision always
    /// follow.
    /// </summary>
    private void ConvertScanResponse(string response)
    {
      Exception exception;
      response                                  = TransformXml(m_XslFile, response, out exception);
      if (response == "")
      {
        SetException(exception);
        m_ErrorOccured                          = true;
      }
      else
      {

        clsXml XmlData                          = new clsXml();
        System.Xml.XmlElement xmlScanIdentElem  = null;

        // The DevScanId prefix is bound to the scan ident schema, which lets the path in the next
        // lines resolve the prefixed element names.
        XmlData = new clsXml("DevScanId", "x-schema:DTMScanIdentSchema.xml");
        XmlData.XmlStream = response;
        xmlScanIdentElem = XmlData.GetFirstElement("DevScanId:FDT/DevScanId:ScanIdentifications", null);
        if (xmlScanIdentElem != null)
        {
          System.Xml.XmlElement xmlIdentScanElem = null;
          for (int i = 0; i < xmlScanIdentElem.ChildNodes.Count; i++)
          {
            xmlIdentScanElem  = xmlScanIdentElem.ChildNodes[i] as System.Xml.XmlElement;
            if (xmlIdentScanElem != null)
            {
              if (xmlIdentScanElem.LocalName == "ScanIdentification")
              {
                m_IdentNode.SemanticIdList.FillByScanIdentification(xmlIdentScanElem, false);
                break;
              }
            }
          }
        }
      }
      DisconnectDevice();
    }
    /// <summary>
    /// A cancelled connect is treated like a failed one: the error flag is set and the cycle still
    /// goes through disconnect and remove, so the added device is deleted.
    /// </summary>
    private void Connect_StateChanged(object sender, enumActionState newstate)
    {
      clsActionConnectNode connectNode                          = sender as clsActionConnectNode;
      bool cancel                                               = false;

      lock (m_LockObject)
      {
        cancel                                                  = m_Cancel;
      }

      switch (newstate)
      {
        case enumActionState.DONESUCCESS:
          connectNode.StateChanged                              -= new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
          connectNode.Dispose();

          if (!cancel)
          {
            InitializeObjectPointer();
          }
          else
          {
            DisconnectDevice();
          }
          break;
        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          m_ErrorOccured                                        = true;
          SetException(connectNode.Exception);
          connectNode.StateChanged                               -= new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
          connectNode.Dispose();
          DisconnectDevice();
          break;
        default:
          break;
      }
    }
    /// <summary>
    /// Both success and failure of the disconnect continue to RemoveDevice, so the device added for
    /// this candidate is removed whatever happened earlier. A disconnect error is recorded only if
    /// no earlier error exists.
    /// </summary>
    private void Disconnect_StateChanged(object sender, enumActionState newstate)
    {
      clsActionDisconnectNode disconnectnode                    = sender as clsActionDisconnectNode;

      switch (newstate)
      {
        case enumActionState.DONESUCCESS:
          disconnectnode.StateChanged                           -= new clsBaseAction.DelgateStateChangedEvent(Disconnect_StateChanged);
          disconnectnode.Dispose();
          RemoveDevice();
          break;
        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          if (!m_ErrorOccured)
          {
            m_ErrorOccured                                      = true;
            SetException(disconnectnode.Exception);
          }
          disconnectnode.StateChanged                           -= new clsBaseAction.DelgateStateChangedEvent(Disconnect_StateChanged);
          disconnectnode.Dispose();
          RemoveDevice();
          break;
        default:
          break;
      }
    }

    /// <summary>
    /// On success m_Node is taken from the new device before the child action is disposed. If the
    /// add failed or was cancelled, there is no device to disconnect or remove, so the final state
    /// is set directly.
    /// </summary>
    private void AddDeviceWithParameter_StateChanged(object sender, enumActionState newstate)
    {
      clsActionAddDeviceWithParameter addDeviceWithParameter            = sender as clsActionAddDeviceWithParameter;
      bool cancel                                                       = false;

      lock (m_LockObject)
      {
        cancel                                                          = m_Cancel;
      }

      switch (newstate)
      {
        case enumActionState.DONESUCCESS:
          m_Node                                                        = addDeviceWithParameter.NewDevice;

          addDeviceWithParameter.StateChanged                           -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceWithParameter_StateChanged);
          addDeviceWithParameter.Dispose();

          if (!cancel)
          {
            ConnectDevice();
          }
          else
          {
            // When a cancel arrived during the add, the fresh device is removed without
            // connecting; the remove handler then reports DONECANCEL.
            RemoveDevice();
          }
          break;
        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          SetException(addDeviceWithParameter.Exception);

          addDeviceWithParameter.StateChanged                           -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceWithParameter_StateChanged);
          addDeviceWithParameter.Dispose();

          SetState(cancel ? enumActionState.DONECANCEL : newstate);
          break;
        default:
          break;
      }
    }
    /// <summary>
    /// After the device is removed, recalculates every entry of the ident node's full list against
    /// the updated semantic ids and counts entries scoring 100 or more. The count is taken over
    /// FullList, not m_MatchList. For example, with three candidates scoring 100, 60 and 40, the
    /// count is 1 and the list is cleared, so the action ends in DONESUCCESS. Scores of 100, 80 and
    /// 100 give a count of 2, so only the head is dropped and AddDevice tries the next candidate.
    /// </summary>
    private void RemoveDevice_StateChanged(object sender, enumActionState newstate)
    {
      clsBaseAction baseAction                                      = sender as clsBaseAction;
      bool cancel                                                   = false;

      lock (m_LockObject)
      {
        cancel                                                      = m_Cancel;
      }

      switch (newstate)
      {
        case enumActionState.DONESUCCESS:
          int fullmatchcount                                        = 0;
          baseAction.StateChanged                                   -= new clsBaseAction.DelgateStateChangedEvent(RemoveDevice_StateChanged);
          baseAction.Dispose();

          foreach (clsCatalogueMatch catalogmatch in m_IdentNode.FullList)
          {
            catalogmatch.CalculateMatchValue(m_IdentNode.SemanticIdList);
            if (catalogmatch.MatchValue >= 100)
            {
              fullmatchcount++;
            }
          }
          
          // if there is only one item with 100% matchval, we can clear the list, otherwise remove the head of the list
          if (fullmatchcount == 1)
          {
            m_MatchList.Clear();
          }
          else if (m_MatchList.Count > 0)
          {
            m_MatchList.RemoveAt(0);
          }
          // An error stops the loop even when candidates remain, and a cancel overrides both
          // outcomes.
          if (!m_ErrorOccured)
          {
            if (m_MatchList.Count != 0)
            {
              AddDevice();
            }
            else
            {
              SetState(cancel ? enumActionState.DONECANCEL : enumActionState.DONESUCCESS);
            }
          }
          else
          {
            SetState(cancel ? enumActionState.DONECANCEL : enumActionState.DONEERROR);
          }
          break;

        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          // A remove failure does not replace an exception recorded earlier in the cycle.
          if (!m_ErrorOccured)
          {
            SetException(baseAction.Exception);
          }
          baseAction.StateChanged                                   -= new clsBaseAction.DelgateStateChangedEvent(RemoveDevice_StateChanged);
          baseAction.Dispose();
          SetState(cancel ? enumActionState.DONECANCEL : newstate);
          break;
        default:
          break;
      }
    }

    /// <summary>
    /// If a cancel arrived, EndGetObjectPointer is not called and the cycle goes straight to
    /// disconnect. Otherwise an object supporting IDtmHardwareIdentification first needs this
    /// action registered as callback observer, and the scan starts in
    /// Node_AddObjectCallbackObserver; other objects are scanned immediately.
    /// </summary>
    private void Node_GetObjectPointer(IAsyncResult result)
    {
      bool prevSuccess                                      = false; 
      bool cancel                                           = false;

      lock (m_LockObject)
      {
        cancel                                              = m_Cancel;
      }
      if (!cancel)
      {
        try
        {
          m_FdtObject                                       = m_Node.EndGetObjectPointer(result);
          if (m_FdtObject == null)
          {
            SetException(new PWExceptions.QuaneVelExceptionInternalError("GetObjectPointer failed"));
          }
          else
          {
            prevSuccess                                     = true;
          }
        }
        catch (Exception exception)
        {
          SetException(exception);
        }
        if (prevSuccess)
        {
        
          if (m_FdtObject is Jigfdt.Fdt100.IDtmHardwareIdentification)
          {
            if (m_Node.BeginAddObjectCallbackObserver(clsGuid.GetGuid(false),this, new AsyncCallback(Node_AddObjectCallbackObserver), null) == null)
            {
              prevSuccess                                   = false;
              SetException(new PWExceptions.QuaneVelExceptionInternalError("AddObjectCallbackObserver failed"));
            }
          }
          else
          {
            ManufacturerIdentDevice();
          }
        }
        // This covers a null pointer, an exception from EndGetObjectPointer, and a failed observer
        // registration alike.
        if (!prevSuccess)
        {
          m_ErrorOccured                                    = true;
          DisconnectDevice();
        }
      }
      else
      {
        DisconnectDevice();
      }
    }

    /// <summary>
    /// The observer must be in place before ScanHardwareRequest is sent, because the response is
    /// delivered only through OnScanHardwareResponse.
    /// </summary>
    private void Node_AddObjectCallbackObserver(IAsyncResult result)
    {
      bool prevSuccess = false;

      try
      {
        prevSuccess = m_Node.EndAddObjectCallbackObserver(result);
        if (!prevSuccess)
        {
          SetException(new PWExceptions.QuaneVelExceptionInternalError("AddObjectCallbackObserver failed"));
        }
      }
      catch (Exception exception)
      {
        SetException(exception);
      }
      if (prevSuccess)
      {
        ManufacturerIdentDevice();
      }
      else
      {
        m_ErrorOccured                                      = true;
        DisconnectDevice();
      }

    }
    /// <summary>
    /// Under the lock, the callback processes the result only if it is not cancelled and m_Result
    /// is still set. Clearing m_Result there keeps CancelAction from also cancelling a scan that is
    /// already being ended. A null DeviceScanInfo still counts as success but leaves the semantic
    /// ids unchanged, and every path ends with a disconnect.
    /// </summary>
    private void HardwareInformation_HardwareScanCallback(IAsyncResult result)
    {
      bool prevSuccess                                      = false;
      bool cancel                                           = false;

      lock (m_LockObject)
      {
        cancel                                              = m_Cancel;
        if (!cancel)
        {
          if (m_Result != null)
          {
            m_Result = null;

            prevSuccess = true;
          }
        }
      }
      if (!cancel)
      {
        if (prevSuccess)
        {
          prevSuccess                                       = false;
          try
          {
            DeviceScanInfo devInfo                           = ((Fdt.Dtm.IDtm)m_FdtObject).HardwareInformation.EndHardwareScan(result);
            prevSuccess                                     = true;
            if (devInfo != null)
              {
                m_IdentNode.SemanticIdList.FillByScanIdentification(devInfo);
              }
          }
          catch (Exception exception)
          {
            SetException(exception);
          }
          if (!prevSuccess)
          {
            m_ErrorOccured                                  = true;
          }
          m_Node.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
          m_FdtObject                                       = null;
        }

      }
      DisconnectDevice();

    }

    #region IDtmScanEvents Members
    /// <summary>
    /// Ignores responses whose upper-cased invokeId differs from the pending m_RefId. A match
    /// clears m_RefId under the lock so a repeated response or a later cancel does not handle the
    /// same request twice; the observer is then removed and the response converted.
    /// </summary>
    void Jigfdt.Fdt100.IDtmScanEvents.OnScanHardwareResponse(string invokeId, string response)
    {
      PWDebug.ShowData(0, "IDtmScanEvents->OnScanHardwareResponse: " + invokeId + " <" + response + ">");

      bool cancel                                               = false;

      lock (m_LockObject)
      {
        cancel                                                  = m_Cancel;
      }

      if (!cancel)
      {
        bool match                                              = false;

        lock (m_LockObject)
        {
          if (invokeId.ToUpper() == m_RefId)
          {
            match                                               = true;
            m_RefId                                             = "";
          }
        }
        if (match)
        {
          m_Node.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
          ConvertScanResponse(response);
        }
      }
      else
      {
        DisconnectDevice();
      }
    }

    void Jigfdt.Fdt100.IDtmScanEvents.OnScanResponse(string invokeId, string response)
    {
    }

    #endregion


  }
}

namespace PWDO_FDT.DiagnosisScan
{
  using System;
  using System.Linq;
  using System.Text;
  using System.Xml;
  using System.Globalization;

  using Jigfdt.Fdt100;
  using PWID.Exceptions;
  using PWID.Classes;
  using PWID;
  using PWID.Enumerations;
  using PWDO_FDT.DiagnosisScan.Util;

  using PWUtil5;

  /// <summary>
  /// DiagnosisScanComponentFdt is base class for all FDT DiagnosisScan components.
  /// </summary>
  public class DiagnosisScanComponentFdt : DiagnosisScanComponentBase, IDtmSingleDeviceDataAccessEvents
  {
    // Variables
    private bool m_Initialized = false;
    private object m_LockObj = new object(); // lock object for threadsave access to variable 'm_InvokeId'
    private string m_InvokeId = "";

    /// <summary>
    /// Constructor of DiagnosisScanComponentFdt.
    /// </summary>
    /// <param name="node">The QuaneVel node for which a scan component is created.</param>
    public DiagnosisScanComponentFdt(PWID.Interfaces.IQuaneVelProjectNode node) : base(node)
    {
      try
      {
        PWDebug.TraceIn();
        // Initialize the the DtmSingleDeviceDataAccessEvents callback observer for the DTM
        IAsyncResult ar = ProjectNode.BeginAddObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
        if (ar != null)
        {
          try
          {
            m_Initialized = ProjectNode.EndAddObjectCallbackObserver(ar);
          }
          catch (Exception ex1)
          {
            m_Initialized = false;
            PWDebug.ShowData(this, 1, "Init Exception: " + ex1.Message);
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
    /// Releases the unmanaged Win32 resources that are used by the FdtProtocolComponent and optionally releases the managed resources.
    /// </summary>
    /// <param name="disposing">"true" to release both managed and unmanaged resources; "false" to release only unmanaged resources.</param>
    /// <returns>"true" if resources released successfully; otherwise "false".</returns>
    protected override bool Dispose(bool disposing)
    {
      bool ret = false;

      try
      {
        PWDebug.TraceIn();
        if (disposing)
          if (ProjectNode != null)
          {
            ProjectNode.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
          }
        m_Initialized = false;

        ret = base.Dispose(disposing);
        PWDebug.TraceOut();
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
      return ret;
    }

    #region IDtmSingleDeviceDataAccessEvents Member (Callback)

    /// <summary>
    /// Event which is raised when the physical device configuration changes.
    /// <para>Property conditions: </para>
    /// <para>In: Triggered by transmission complete and/or offline complete</para>
    /// <para>Pre: -</para>
    /// <para>Post: -</para>
    /// <para>Ex: -</para>
    /// </summary>
    /// <param name="systemTag">Device tag from host system.</param>
    void IDtmSingleDeviceDataAccessEvents.OnDeviceItemListChanged(string systemTag)
    {
    }

    /// <summary>
    /// Callback function for IDtmSingleDeviceDataAccessEvents1.ItemListRequest method. This method is triggered by a FDT instance for which
    /// the DTM executed the method DtmSingleDeviceDataAccess.ItemList.
    /// <para>Property conditions: </para>
    /// <para>In: When DtmSingleDeviceDataAccess.ItemList is executed</para>
    /// <para>Pre: -</para>
    /// <para>Post: -</para>
    /// <para>Ex: -</para>
    /// </summary>
    /// <param name="invokeId">InvokeID of the generating operation.</param>
    /// <param name="response">Information on the available DTM items.</param>
    void IDtmSingleDeviceDataAccessEvents.OnItemListResponse(string invokeId, string response)
    {
      bool invokeIdIsValid = false;

      try
      {
        PWDebug.TraceIn();
        PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "INVOKEID=" + invokeId);
        PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "RESPONSE=" + response);
        // Check for correct invoke Id
        lock (m_LockObj)
        {
          // A response counts only if its id equals the one pending request; clearing it here
          // means a repeated or late callback with the same id is ignored.
          if (m_InvokeId == invokeId)
          {
            invokeIdIsValid = true;
            // Clearing the id also stops DoCancelDiagnosisUpdate from cancelling a request whose
            // answer has already arrived.
            m_InvokeId = ""; // No request pending
          }
        }
        if (!invokeIdIsValid)
        {
          // m_InvokeId is read here outside the lock, so the logged id may already have changed on
          // another thread.
          PWDebug.ShowData(PWEnumDebugFlags.ERROR, string.Format("Error in {0}.{1} of DTM '{2}'. Response invoke id does not equal to current request id({3})!",
            "IDtmSingleDeviceDataAccessEvents", "OnItemListResponse", ProjectNode.Caption, m_InvokeId));
        }
        else if (Cancel)
        {
          PWDebug.ShowData(PWEnumDebugFlags.ERROR, string.Format("Error in {0}.{1} of DTM '{2}'. Action already cancelled)!",
            "IDtmSingleDeviceDataAccessEvents", "OnItemListResponse", ProjectNode.Caption));
        }
        else
        {
          // Stays false on every path that does not send the Read request, so the update is
          // finished with no data below.
          bool diagnosisDataRequestOk = false;
          Exception ex = null;

          clsXml quanevelXmlDoc = new clsXml();
          object objectPointer = null;

          try
          {
            bool semanticIdEqualsDeviceState = false;
            bool applicationDomainEqualsQuanevel = false;
            XmlNode dtmItemInfoNode = null;

            // Create QuaneVel xml document from response xml of DTM
            quanevelXmlDoc.XmlStream = response;

            // Read the DeviceState dtm item info from DTM
            dtmItemInfoNode = GetDiagnosisDtmItemInfoNode(quanevelXmlDoc, ref semanticIdEqualsDeviceState, ref applicationDomainEqualsQuanevel);

            //optional: Check the DeviceState is available
            if (semanticIdEqualsDeviceState && applicationDomainEqualsQuanevel && dtmItemInfoNode != null)
            {
              // Create read request xml for getting the DeviceState from the DTM
              string requestXml = CreateReadRequestXml(dtmItemInfoNode);

              if (requestXml != null)
              {
                // The new id must be in place before ReadRequest is sent, because OnReadResponse
                // may arrive on another thread before the call returns.
                lock (m_LockObj)
                {
                  // Ids are upper-case GUIDs without braces, and responses are matched by exact
                  // string compare, so both send paths must format them the same way.
                  m_InvokeId = clsGuid.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
                }

                //Get current DTM object pointer and execute DtmSingleDeviceDataAccess.Read method
                try
                {
                  IAsyncResult ar = ProjectNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
                  if (ar != null)
                  {
                    objectPointer = ProjectNode.EndGetObjectPointer(ar);
                  }

                  if (objectPointer != null)
                  {
                    try
                    {
                      IDtmSingleDeviceDataAccess singleDeviceDataaccessIF = objectPointer as IDtmSingleDeviceDataAccess;
                      if (singleDeviceDataaccessIF != null)
                      {
                        // Execute method 'Read'
                        diagnosisDataRequestOk = clsFdtCall.ReadRequest(ProjectNode, singleDeviceDataaccessIF, m_InvokeId, requestXml);
                        // A failed send leaves no request pending, so a stray OnReadResponse for
                        // this id is rejected.
                        if (!diagnosisDataRequestOk)
                        {
                          lock (m_LockObj)
                          {
                            m_InvokeId = "";
                          }
                        }
                      }
                    }
                    catch (Exception e)
                    {
                      ex = e;
                    }
                  }
                }
                catch (Exception e)
                {
                  ex = e;
                }
              }
            }//if
            else
            {
              PWDebug.ShowData(PWEnumDebugFlags.ERROR, string.Format("Error in {0}.{1}. Could not create {2} for DTM '{3}'!",
                "IDtmSingleDeviceDataAccessEvents", "OnItemListResponse", "ItemSelectionListXml", ProjectNode.Caption));
            }
          }
          catch (Exception e)
          {
            ex = e;
          }

          // The pointer is released only if one was obtained, and a failing release is logged
          // only, so it cannot hide the real outcome in ex.
          if (objectPointer != null)
          {
            try
            {
              ProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
            }
            catch (Exception e)
            {
              PWDebug.ShowData(this, 1, "ReleaseObjectPointer Error: " + e.Message);
            }
          }

          // The update is finished here only on failure; on success it is finished later by
          // OnReadResponse. Without this call a failed step would leave the scan waiting for ever.
          if (!diagnosisDataRequestOk || ex != null)
          {

            // Null data with an exception, or with none when the item was not found, ends the scan
            // for this node.
            FinishDiagnosisUpdate(null, ex);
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
    /// Callback function for the IDtmSingleDeviceDataAccessEvents1.ReadRequest method. This method is triggered by a FDT instance after the DTM completes
    /// reading a value.
    /// <para>Property conditions: </para>
    /// <para>In: When DtmSingleDeviceDataAccess.Read is executed.</para>
    /// <para>Pre: -</para>
    /// <para>Post: -</para>
    /// <para>Ex: -</para>
    /// </summary>
    /// <param name="invokeId">InvokeID of the generating operation.</param>
    /// <param name="response">The read response including the field device the property was read from.</param>
    void IDtmSingleDeviceDataAccessEvents.OnReadResponse(string invokeId, string response)
    {
      bool invokeIdIsValid = false;

      QuaneVelDiagnosisDataItem newDiagnosisData = null;
      Exception exceptionInReadResponse = null;

      try
      {
        PWDebug.TraceIn();
        PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "INVOKEID=" + invokeId);
        PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "RESPONSE=" + response);
        // Check for correct invoke Id
        lock (m_LockObj)
        {
          if (m_InvokeId == invokeId)
          {
            invokeIdIsValid = true;
            m_InvokeId = ""; // No request pending
          }
        }
        if (!invokeIdIsValid)
        {
          PWDebug.ShowData(PWEnumDebugFlags.ERROR, string.Format("Error in {0}.{1} of DTM '{2}'. Response invoke id does not equal to current request id({3})!",
            "IDtmSingleDeviceDataAccessEvents", "OnReadResponse", ProjectNode.Caption, m_InvokeId));
        }
        else if (Cancel)
        {
          PWDebug.ShowData(PWEnumDebugFlags.ERROR, string.Format("Error in {0}.{1} of DTM '{2}'. Action already cancelled)!",
            "IDtmSingleDeviceDataAccessEvents", "OnReadResponse", ProjectNode.Caption));
        }
        else
        {
          // do not trust a 3. party component to behave well
          // therefore arrange for exceptions to be handled here
          // THIS piece of code is invoked by an external thread
          try
          {
            clsXml quanevelXmlDoc = new clsXml();

            // Create QuaneVel xml document from response xml of DTM
            quanevelXmlDoc.XmlStream = response;

            // Get dtm item node from xml
            XmlNode dtmItemNode = quanevelXmlDoc.SelectSingleNode("x:FDT/x:DtmItemList/x:DtmItem");

            // With no DtmItem, newDiagnosisData stays null and the update is finished with no data
            // and no exception.
            if (dtmItemNode != null)
            {
              // find current diagnosis state
              string communicationErrorText = "";
              QuaneVelEnumProjectNodeDiagnosisState diagnosisState = GetDiagnosisState(dtmItemNode, quanevelXmlDoc.NamespaceManager, out communicationErrorText);
              // A communication error wins over the state, so a device that cannot be reached
              // yields an exception and no diagnosis item.
              if (communicationErrorText != "")
                exceptionInReadResponse = new QuaneVelException("COMMUNICATION ERROR: " + communicationErrorText);
              else
              {
                // find time stamp of current result
                DateTime updateTimeStamp = GetUpdateTimeStamp(dtmItemNode, quanevelXmlDoc.NamespaceManager);

                newDiagnosisData = new QuaneVelDiagnosisDataItem(ProjectNode, diagnosisState, updateTimeStamp);
              }
            }
            // else: 
            // we don't regard this as an issue upto this point
            // later on no DiagnosisData means: not supported
          }
          catch (Exception e)
          {
            exceptionInReadResponse = e;
          }

          // Called once for every accepted response, on success and failure alike, to end the
          // pending update.
          FinishDiagnosisUpdate(newDiagnosisData, exceptionInReadResponse);
        }
        PWDebug.TraceOut();
      }
      catch (Exception ex)
      {
        PWDebug.ShowException(ex);
      }
    }

    /// <summary>
    /// Callback function for the write response of the DTM. Not used by the diagnosis scan.
    /// </summary>
    /// <param name="invokeId">InvokeID of the generating operation.</param>
    /// <param name="response">The write response.</param>
    void IDtmSingleDeviceDataAccessEvents.OnWriteResponse(string invokeId, string response)
    {
    }

    /// <summary>
    /// Creates the read request xml for the diagnosis data item marked in the DtmItemInfo node.
    /// </summary>
    /// <param name="infonode">The xml node(DtmItemInfoList) from read response in which the diagnosis data is marked.</param>
    /// <returns>The complete read request xml document.</returns>
    private string CreateReadRequestXml(XmlNode infonode)
    {
      StringBuilder sb = new StringBuilder();
      // With no fdt:id on the node, the selection is built with an empty id and sent as it stands.
      string idDiagnosisElement = clsXml.GetAttributeValue(infonode as XmlElement, "fdt:id", "");

      // tags independent
      sb.Append("<?xml version=\"1.0\"?>");
      // The namespaces of the request must match the schemas used by the DTM response, or the DTM
      // cannot resolve the elements.
      sb.Append("<FDT xmlns=\"x-schema:DTMItemListSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
      sb.Append("<DtmItemSelectionList>");
      // The id is put in as it stands, with no XML escaping.
      sb.Append(string.Format("<DtmItemSelection fdt:id=\"{0}\"/>", idDiagnosisElement));
      sb.Append("</DtmItemSelectionList>");
      sb.Append("</FDT>");

      return sb.ToString();
    }


    /// <summary>
    /// Searches the node "DtmItemInfoList/DtmItemInfo" in the diagnosis read response.
    /// </summary>
    /// <param name="quanevelXmlDoc">The response document of the read diagnositics request of the DTM.</param>
    /// <param name="semanticIdEqualsDeviceState">Contains returnvalue of function, true if the found node DtmItemInfo has the attribute semanticId="DeviceState" (which is mandatory for a selectable response as specified in the FDT standard).</param>
    /// <param name="applicationDomainEqualsQuanevel">Contains returnvalue of function, true if the found node has the attribute applicationDomain="QuaneVel".</param>
    /// <returns>The DtmItemInfo node (returns "null" if no valid DtmItemInfo node was found).</returns>
    private XmlNode GetDiagnosisDtmItemInfoNode(clsXml quanevelXmlDoc, ref bool semanticIdEqualsDeviceState, ref bool applicationDomainEqualsQuanevel)
    {
      XmlNode ret = null;
      // Only direct children of DtmItemInfoList are searched; the first DeviceState item in the
      // QuaneVel domain wins.
      XmlNode node = quanevelXmlDoc.SelectSingleNode("x:FDT/x:DtmItemInfoList");

      if (node != null)
      {
        XmlNodeList nodeList = node.ChildNodes;
        foreach (XmlNode subnode in nodeList)
        {
          XmlElement semanticInfoElement = subnode.SelectSingleNode("fdt:SemanticInformation", quanevelXmlDoc.NamespaceManager) as XmlElement;
          string semanticId = clsXml.GetAttributeValue(semanticInfoElement, "semanticId", "");
          // The semantic flag can turn true for an item whose domain does not match, so the caller
          // must check both flags and the returned node.
          if (semanticId == "DeviceState")
          {
            // semanticId is ok, does applicationDomain contain "QuaneVel"?
            semanticIdEqualsDeviceState = true;
            string applicationDomain = clsXml.GetAttributeValue(semanticInfoElement, "applicationDomain", "");
            // Exact, case-sensitive compare.
            if (null != applicationDomain && applicationDomain == "QuaneVel")
            {
              applicationDomainEqualsQuanevel = true;
              ret = subnode;
              break;
            }
          }
        }
      }
      else
      {
        semanticIdEqualsDeviceState = false;
        applicationDomainEqualsQuanevel = false;
      }

      return ret;
    }

    /// <summary>
    /// Finds diagnosis state in a assumed response to accordingly a read request of a diagnosis data item
    /// </summary>
    /// <param name="dtmItemNode">The node "DtmItemList/DtmItem" in the response xml (topmost node of the interesting part in the xml)</param>
    /// <param name="namespaceManager">Use this namespacemanager to find xpath-specified nodes</param>
    /// <param name="communicationErrorText">text is returned here in case of a communication error</param>
    /// <returns>new diagnosis state ( Wait if communication error )</returns>
    /// <exception cref="PWID.Exceptions.QuaneVelException">The exception is thrown if the value for the diagnsosis state is not valid.</exception>
    private QuaneVelEnumProjectNodeDiagnosisState GetDiagnosisState(XmlNode dtmItemNode, XmlNamespaceManager namespaceManager, out string communicationErrorText)
    {
      QuaneVelEnumProjectNodeDiagnosisState state = QuaneVelEnumProjectNodeDiagnosisState.Wait;
      // error texts are returned in function argument
      communicationErrorText = "";

      XmlElement itemResultElement = dtmItemNode.SelectSingleNode("fdt:Variant/fdt:NumberData", namespaceManager) as XmlElement;
      if (itemResultElement != null)
      {
        // Get value for diagnosis state
        int value = clsXml.GetAttributeValue(itemResultElement, "number", 0);
        // The raw device-state numbers are mapped one by one; any other value throws, for example
        // 2 or 5.
        switch (value)
        {
          case (int)QuaneVelEnumProjectNodeDiagnosisState.OK: state = QuaneVelEnumProjectNodeDiagnosisState.OK; break;
          case (int)QuaneVelEnumProjectNodeDiagnosisState.NotSupported: state = QuaneVelEnumProjectNodeDiagnosisState.NotSupported; break;
          case (int)QuaneVelEnumProjectNodeDiagnosisState.Wait: state = QuaneVelEnumProjectNodeDiagnosisState.Wait; break;
          case (int)QuaneVelEnumProjectNodeDiagnosisState.OutOfService: state = QuaneVelEnumProjectNodeDiagnosisState.OutOfService; break;
          case (int)QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck: state = QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck; break;
          case (int)QuaneVelEnumProjectNodeDiagnosisState.Failure: state = QuaneVelEnumProjectNodeDiagnosisState.Failure; break;
          case (int)QuaneVelEnumProjectNodeDiagnosisState.Unknown: state = QuaneVelEnumProjectNodeDiagnosisState.Unknown; break;
          default:
            {
              // Invalid diagnosis state
              string message = string.Format("Response error in diagnosis read response of DTM '{0}': Received diagnosis state '{1}'is not valid!", ProjectNode.Caption, value.ToString());
              throw new QuaneVelException(message);
            }
        }
      }
      else
      {
        // check for itemError
        string defaultErrorMessage = string.Format("Error in response xml of {0} of DTM '{1}'.",
        "OnReadResponse", ProjectNode.Caption);

        // With no NumberData, only an ItemError holding a CommunicationError gives a soft result:
        // Wait plus the error text. Every other case throws.
        XmlNode itemError = dtmItemNode.SelectSingleNode("x:ItemError", namespaceManager);
        if (itemError != null)
        {
          XmlElement communicationErrorElement = itemError.SelectSingleNode("fdt:CommunicationError", namespaceManager) as XmlElement;
          if (communicationErrorElement != null)
          {
            communicationErrorText = defaultErrorMessage + " Communication error occurred: " +
              PWUtil5.clsXml.GetAttributeValue(communicationErrorElement, "communicationError", "");
          }
        }

        // state is always interesting, return WAIT
        state = QuaneVelEnumProjectNodeDiagnosisState.Wait;

        // throw exception if no communication error
        if (String.IsNullOrEmpty(communicationErrorText))
          throw new QuaneVelException(defaultErrorMessage);
      }

      // Return new diagnosis state
      return state;
    }

    /// <summary>
    /// Finds update time stamp of current result
    /// </summary>
    /// <param name="dtmItemNode">The node "DtmItemList/DtmItem" in the response xml (topmost node of the interesting part in the xml)</param>
    /// <param name="xmlNamespaceManager">Use this namespacemanager to find xpath-specified nodes</param>
    /// <returns>update time stamp</returns>
    private DateTime GetUpdateTimeStamp(XmlNode dtmItemNode, XmlNamespaceManager xmlNamespaceManager)
    {
      DateTime timeStamp = DateTime.MinValue;
      // A missing TimeStamp is an error, so a read with no time never yields a diagnosis item.
      XmlElement timeStampElement = dtmItemNode.SelectSingleNode("x:TimeStamp", xmlNamespaceManager) as XmlElement;
      if (timeStampElement != null)
      {
        string dateString = clsXml.GetAttributeValue(timeStampElement, "fdt:time", "");

        // Parsed with the current culture's format, so a time written in another format can throw
        // FormatException, which OnReadResponse catches.
        timeStamp = DateTime.Parse(dateString, DateTimeFormatInfo.CurrentInfo);
      }
      else
      {
        string message = String.Format("Node 'TimeStamp' not found in {0} xml of '{1}' of DTM '{2}'",
          "OnReadResponse", GetType().FullName, ProjectNode.Caption);
        throw new QuaneVelException(message);
      }

      return timeStamp;
    }
    #endregion

    #region Members
    /// <summary>
    /// Starts a scan by sending ItemList; the answer comes in OnItemListResponse, which goes on to
    /// send Read. Only one request is pending at a time, since each new id overwrites the last.
    /// </summary>
    protected override void DoStartDiagnosisUpdate()
    {
      Exception ex = null;

      bool diagnosisDataRequestOk = false;

      try
      {
        PWDebug.TraceIn();
        object objectPointer = null;

        //Get current DTM object pointer and execute DtmSingleDeviceDataAccess.ItemList method
        try
        {
          IAsyncResult ar = ProjectNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
          if (ar != null)
          {
            objectPointer = ProjectNode.EndGetObjectPointer(ar);
          }

          if (objectPointer != null)
          {
            try
            {
              IDtmSingleDeviceDataAccess singleDeviceDataaccessIF = objectPointer as IDtmSingleDeviceDataAccess;
              if (singleDeviceDataaccessIF != null)
              {
                // The id is set before the call so a quick response on another thread already
                // finds it.
                lock (m_LockObj)
                {
                  m_InvokeId = clsGuid.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
                }

                // execute the 'ItemList' method of DTM
                diagnosisDataRequestOk = clsFdtCall.ItemListRequest(ProjectNode, singleDeviceDataaccessIF, m_InvokeId);
                if (!diagnosisDataRequestOk)
                {
                  lock (m_LockObj)
                  {
                    m_InvokeId = "";
                  }
                }
              }
            }
            catch (Exception e)
            {
              ex = e;
            }
          }
        }
        catch (Exception e)
        {
          ex = e;
        }

        if (objectPointer != null)
        {
          try
          {
            ProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
          }
          catch (Exception e)
          {
            PWDebug.ShowData(this, 1, "ReleaseObjectPointer Error: " + e.Message);
          }
        }

        // On success the update stays open until the DTM answers.
        if (ex != null || !diagnosisDataRequestOk)
        {

          FinishDiagnosisUpdate(null, ex);
        }
        PWDebug.TraceOut();
      }
      catch (Exception ex1)
      {
        PWDebug.ShowException(ex1);
      }
    }

    /// <summary>
    /// Cancels the diagnosis status update
    /// </summary>
    protected override void DoCancelDiagnosisUpdate()
    {
      string currentInvokeId = "";

      try
      {
        PWDebug.TraceIn();
        // The id is taken and cleared in one locked step, so a response that arrives after this is
        // rejected as not matching.
        lock (m_LockObj)
        {
          currentInvokeId = m_InvokeId;
          m_InvokeId = ""; // No request pending
        }
        // With no pending request there is nothing to cancel at the DTM, and no object pointer is
        // fetched.
        if (currentInvokeId != "")
        {
          object objectPointer = null; //PACT object on which the request is made
          IAsyncResult ar = ProjectNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
          if (ar != null)
          {
            objectPointer = ProjectNode.EndGetObjectPointer(ar);
          }

          try
          {
            if (objectPointer != null)
            {
              try
              {
                IDtmSingleDeviceDataAccess singleDeviceDataaccessIF = objectPointer as IDtmSingleDeviceDataAccess;
                // Errors from the cancel call itself are swallowed; cancelling is done on a
                // best-effort basis.
                if (singleDeviceDataaccessIF != null)
                {
                  // Cancel the current diagnosis request
                  clsFdtCall.CancelDiagnosisRequest(ProjectNode, singleDeviceDataaccessIF, currentInvokeId);
                }
              }
              catch
              {
              }
            }
          }
          catch (Exception e)
          {
            throw e;
          }
          finally
          {
            // The pointer is released in finally so it is given back even if the cancel fails.
            if (objectPointer != null)
            {
              try
              {
                ProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
              }
              catch (Exception e)
              {
                PWDebug.ShowData(this, 1, "ReleaseObjectPointer Error: " + e.Message);
              }
            }
          }//finally
        }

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

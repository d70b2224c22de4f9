/*
 * Sends each FDT driver and channel request through one logging and error-capturing path. Each
 * request method hands its call to Call, which clears LastError, logs the method with its invoke
 * id and any request XML, runs the call and logs the return value. If the call throws, Call stores
 * the message in the per-thread LastError and returns the default value, so callers get false, or
 * "" from GetParameters. Log writes to the debug trace and, when IsLogEnabled is set, also appends
 * a timestamped line to the log file.
 */
namespace PWDO_FDT.DiagnosisScan.Util
{
  using System;
  using System.IO;
  using Jigfdt.Fdt100;
  using PWID.Enumerations;
  using PWID.Interfaces;
  using PWUtil5;

  /// <summary>
  /// Every FDT call the scan components make: sends the request, logs it (and, with IsLogEnabled, into
  /// the ScanComponents.log) and keeps the message of a failed call in LastError.
  /// </summary>
  public static class clsFdtCall
  {
    /// <summary>
    /// Starts as null on every thread, which is why the LastError getter maps null to "".
    /// </summary>
    [ThreadStatic]
    private static string m_LastError;

    /// <summary>Error message of the last failed call on this thread; "" after a call that did not throw.</summary>
    public static string LastError
    {
      get { return m_LastError ?? ""; }
    }

    private static T Call<T>(IQuaneVelProjectNode node, string method, string invokeId, string xml, Func<T> call)
    {
      // Cleared before each call, so a success after a failure on the same thread does not report
      // the old message.
      m_LastError = "";
      Log(node, method + " INVOKEID=" + invokeId + (xml == null ? "" : " REQUEST=" + xml));
      try
      {
        T ret = call();
        Log(node, method + " returned " + ret);
        return ret;
      }
      catch (Exception ex)
      {
        m_LastError = ex.Message;
        Log(node, method + " failed: " + ex.Message);
        // default(T) is false for the bool requests and null for GetParameters, which turns null
        // into "".
        return default(T);
      }
    }

    private static void Log(IQuaneVelProjectNode node, string text)
    {
      string caption = "";
      // If reading Caption throws, the empty caption is kept so the call is still logged.
      try { caption = node == null ? "" : node.Caption; }
      catch { }
      PWDebug.ShowData(node, PWEnumDebugFlags.NORMAL, caption + ": " + text);
      if (GlobalConstants.IsLogEnabled)
      {
        try
        {
          // The log path placeholder is replaced with the folder of the running assembly; any
          // write error is swallowed so logging never fails the request.
          string file = GlobalConstants.CLOGGING_FILE.Replace(GlobalConstants.CQUANEVEL_PATH_PLACEHOLDER,
            Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location));
          File.AppendAllText(file, DateTime.Now.ToString("o") + " " + caption + ": " + text + Environment.NewLine);
        }
        catch { }
      }
    }

    public static bool ItemListRequest(IQuaneVelProjectNode node, IDtmSingleDeviceDataAccess dtm, string invokeId)
    {
      return Call(node, "ItemListRequest", invokeId, null, () => dtm.ItemListRequest(invokeId));
    }

    public static bool ReadRequest(IQuaneVelProjectNode node, IDtmSingleDeviceDataAccess dtm, string invokeId, string itemSelectionList)
    {
      return Call(node, "ReadRequest", invokeId, itemSelectionList, () => dtm.ReadRequest(invokeId, itemSelectionList));
    }

    public static bool CancelDiagnosisRequest(IQuaneVelProjectNode node, IDtmSingleDeviceDataAccess dtm, string invokeId)
    {
      return Call(node, "CancelRequest", invokeId, null, () => dtm.CancelRequest(invokeId));
    }

    public static string GetParameters(IQuaneVelProjectNode node, IDtmParameter dtm, string parameterPath)
    {
      // The parameter path is logged in the INVOKEID slot.
      return Call(node, "GetParameters", parameterPath, null, () => dtm.GetParameters(parameterPath)) ?? "";
    }

    public static bool ConnectRequest(IQuaneVelProjectNode node, IFdtCommunication channel, IFdtCommunicationEvents callBack, string invokeId, string protocolId, string xmlDocument)
    {
      return Call(node, "ConnectRequest", invokeId, xmlDocument, () => channel.ConnectRequest(callBack, invokeId, protocolId, xmlDocument));
    }

    public static bool TransactionRequest(IQuaneVelProjectNode node, IFdtCommunication channel, string invokeId, string xmlDocument)
    {
      return Call(node, "TransactionRequest", invokeId, xmlDocument, () => channel.TransactionRequest(invokeId, xmlDocument));
    }

    public static bool DisconnectRequest(IQuaneVelProjectNode node, IFdtCommunication channel, string invokeId, string xmlDocument)
    {
      return Call(node, "DisconnectRequest", invokeId, xmlDocument, () => channel.DisconnectRequest(invokeId, xmlDocument));
    }

    public static void Abort(IQuaneVelProjectNode node, IFdtCommunication channel, string communicationReference)
    {
      // Abort returns nothing, so the lambda returns true only to fit Call<T>; the communication
      // reference is logged as the REQUEST part with an empty invoke id.
      Call(node, "Abort", "", communicationReference, () => { channel.Abort(communicationReference); return true; });
    }
  }
}

using System;
using System.Threading;

namespace PWBaseAddin.HelperClasses
{
  /// <summary>
  /// Async Result ohne Rückgabewert: Abschluss, Warten und Exception kommen von PWUtil5.AsyncResultNoResult.
  /// </summary>
  public class clsAsyncResultNoResult : PWUtil5.AsyncResultNoResult
  {
    /// <summary>
    /// GUI-Thread, gesetzt vom ersten AddIn (clsPWBaseAddin).
    /// </summary>
    public static Thread GUIThread;

    public clsAsyncResultNoResult(AsyncCallback asyncCallback, object state)
      : base(asyncCallback, state)
    { }
  }
}

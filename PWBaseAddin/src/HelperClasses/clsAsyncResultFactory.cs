using System;
using System.Threading;
using PWID.Interfaces;

namespace PWBaseAddin.HelperClasses
{
  /// <summary>
  /// Beinhaltet Funktionen für die Behandlung von asynchronen Funktionsaufrufen
  /// (zBsp Anlegen von Objekten, für den Ablauf innerhalb eines Threads, Eventverarbeitung,
  /// Startendlosthreads, ...)
  /// </summary>
  internal static class clsAsyncResultFactory
  {
    /// <summary>
    /// Startet eine asynchrone Funktion (ohne Rückgabewerte)
    /// </summary>
    /// <param name="par">Parameterobjekt (mit Result)</param>
    /// <param name="threadcallback">Function des ThreadCall</param>
    /// <returns></returns>
    public static IAsyncResult StartAction(clsActionParameter par, WaitCallback threadcallback)
    {
      // Without an invoker, the work always runs on the thread pool.
      return StartAction(par, threadcallback, null);
    }

    /// <summary>
    /// Startet eine asynchrone Funktion (ohne Rückgabewerte)
    /// </summary>
    /// <param name="par">Parameterobjekt (mit Result)</param>
    /// <param name="guithreadinvoker">Delegate object for calling a delegate in another thread</param>
    /// <param name="threadcallback">Function des ThreadCall</param>
    /// <returns></returns>
    public static IAsyncResult StartAction(clsActionParameter par, WaitCallback threadcallback, IQuaneVelGUIThreadInvoker guithreadinvoker)
    {
      // Returns the async result carried by par, which is the object the queued work later
      // completes. The caller gets it before that work has run.
      IAsyncResult asyncresult = null;
      //
      try
      {
        asyncresult = par.AsyncResult;
        //
        if (guithreadinvoker == null)
        {
          ThreadPool.QueueUserWorkItem(threadcallback, par);
        }
        else
        {
          // par is wrapped in an array because it is the single argument of the WaitCallback.
          guithreadinvoker.BeginInvoke(threadcallback, new object[] { par });
        }
      }
      catch (Exception e)
      {
        throw (e);
      }
      return asyncresult;
    }

    /// <summary>
    /// Beendet die Verarbeitung des ThreadCalls (ohne weitere Aktion)
    /// </summary>
    /// <param name="result">IAsyncResult des AsyncCallbacks</param>
    public static void EndAction(IAsyncResult result)
    {
      clsAsyncResultNoResult asyncresult = null;
      //
      try
      {
        // Only the clsAsyncResultNoResult created by StartAction is accepted. Any other type turns
        // into null here and EndInvoke then throws.
        asyncresult = result as clsAsyncResultNoResult;
        asyncresult.EndInvoke();
      }
      catch (Exception e)
      {
        throw (e);
      }
    }

    /// <summary>
    /// Beendet den Funktionsablauf (Generelle Restfunktionen)
    /// </summary>
    /// <typeparam name="T">Zurückgegebenes Objekt (von T an Basisklasse "class" ableitbar)</typeparam>
    /// <param name="result">IAsyncResult des AsyncCallbacks</param>
    /// <returns>Zurückgegebenes Objekt</returns>
    public static T EndAction<T>(IAsyncResult result) where T : class
    {
      T retobj = null;
      clsAsyncResult<T> asyncresult = null;
      //
      try
      {
        // T must match the type of the async result exactly, or the cast yields null.
        asyncresult = result as clsAsyncResult<T>;
        retobj = asyncresult.EndInvoke();
      }
      catch (Exception e)
      {
        throw (e);
      }
      //
      return (retobj);
    }

    /// <summary>
    /// Beendet den Funktionsablauf mit Rückgabewert boolean
    /// </summary>
    /// <param name="result">IAsyncResult des AsyncCallbacks</param>
    /// <returns>Zurückgegebenes Objekt</returns>
    public static bool EndActionBool(IAsyncResult result)
    {
      bool retobj = false;
      clsAsyncResult<bool> asyncresult = null;
      //
      try
      {
        // Works only for Begin calls that created a clsAsyncResult<bool>, such as Initialise,
        // SetLanguage and Unload, but not Show.
        asyncresult = result as clsAsyncResult<bool>;
        retobj = asyncresult.EndInvoke();
      }
      catch (Exception e)
      {
        throw (e);
      }
      //
      return (retobj);
    }

    /// <summary>
    /// Beendet den Funktionsablauf mit Rückgabewert string
    /// </summary>
    /// <param name="result">IAsyncResult des AsyncCallbacks</param>
    /// <returns>Zurückgegebenes Objekt</returns>
    public static string EndActionString(IAsyncResult result)
    {
      string retobj = "";
      clsAsyncResult<string> asyncresult = null;
      //
      try
      {
        // Works only for results created as clsAsyncResult<string>.
        asyncresult = result as clsAsyncResult<string>;
        retobj = asyncresult.EndInvoke();
      }
      catch (Exception e)
      {
        throw (e);
      }
      //
      return (retobj);
    }
  }
}

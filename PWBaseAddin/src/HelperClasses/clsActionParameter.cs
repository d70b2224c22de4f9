/*
 * Carries the arguments of an asynchronous Begin call to its worker routine and returns the typed
 * result. Each Begin method wraps a clsAsyncResult, an id and up to two values in a parameter
 * object. The worker casts that object back to its exact generic type and reads Result1/Result2.
 * It then completes the result through SetAsCompleted, and EndInvoke hands the stored value back.
 */
using System;

namespace PWBaseAddin.HelperClasses
{
  /// <summary>
  /// Collection für Async Action Parameter.
  /// </summary>
  class clsActionParameter
  {
    /// <summary>
    /// Asynchron instance
    /// </summary>
    private System.IAsyncResult m_AsyncResult;
    /// <summary>
    /// Asynchron instance
    /// </summary>
    public System.IAsyncResult AsyncResult { get { return m_AsyncResult; } }

    /// <summary>
    /// ID
    /// </summary>
    private string m_InvokeId = "";
    /// <summary> 
    /// ID 
    /// </summary>
    public string InvokeId { get { return m_InvokeId; } }

    public clsActionParameter(System.IAsyncResult asyncresult, string invokeid)
    {
      this.m_AsyncResult = asyncresult;
      this.m_InvokeId = invokeid;
    }
  }

  /// <summary>
  /// Result1 is readonly and fixed at construction.
  /// </summary>
  class clsActionParameterResult1<TResult1> : clsActionParameter
  {
    public readonly TResult1 Result1;

    public clsActionParameterResult1(System.IAsyncResult asyncresult, string invokeid,
      TResult1 result1)
      : base(asyncresult, invokeid)
    {
      this.Result1 = result1;
    }
  }

  class clsActionParameterResult2<TResult1, TResult2> : clsActionParameter
  {
    public readonly TResult1 Result1;
    public readonly TResult2 Result2;

    public clsActionParameterResult2(System.IAsyncResult asyncresult, string invokeid, TResult1 result1, TResult2 result2)
      : base(asyncresult, invokeid)
    {
      this.Result1 = result1;
      this.Result2 = result2;
    }
  }

  public class clsAsyncResult<TResult> : PWBaseAddin.HelperClasses.clsAsyncResultNoResult
  {
    private TResult m_result = default(TResult);

    internal clsAsyncResult(System.AsyncCallback asyncCallback, Object state)
      : base(asyncCallback, state)
    { }

    /// <summary>
    /// Stores the value before signalling base completion, passing null as the exception.
    /// </summary>
    public void SetAsCompleted(TResult result, bool completedSynchronously)
    {
      this.m_result = result;

      base.SetAsCompleted(null, completedSynchronously);
    }

    /// <summary>
    /// Runs base EndInvoke before returning the value. If completion went through the base overload
    /// with an exception, m_result is still default(TResult).
    /// </summary>
    public TResult EndInvoke()
    {
      base.EndInvoke();
      return m_result;
    }

  }
}

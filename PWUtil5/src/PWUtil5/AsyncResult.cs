/*
 * Implements the IAsyncResult pattern. The worker reports the outcome once through SetAsCompleted,
 * which wakes any waiter and then runs the callback on the completing thread. Callers finish with
 * EndInvoke, which blocks until completion and rethrows a reported exception. AsyncResult<TResult>
 * adds a return value. The ActionParameter classes bundle the IAsyncResult and an invoke id with
 * extra values for the work callback, and AsyncResultFactory queues that callback and later casts
 * the IAsyncResult back to end it.
 */
using System;
using System.ComponentModel;
using System.Threading;

namespace PWUtil5
{
   /// <summary>
   /// IAsyncResult ohne Rückgabewert: die Aktion meldet sich mit SetAsCompleted, EndInvoke wartet
   /// darauf und wirft eine dort übergebene Exception weiter.
   /// </summary>
   public class AsyncResultNoResult : IAsyncResult
   {
      private readonly AsyncCallback m_AsyncCallback;
      private readonly object m_AsyncState;
      /// <summary>
      /// The state changes only from 0 to 1 or 2, and it changes atomically through
      /// Interlocked.Exchange.
      /// </summary>
      private int m_CompletedState; // 0 = pending, 1 = synchron, 2 = asynchron
      /// <summary>
      /// The event is created lazily by AsyncWaitHandle, so a result nobody waits on never
      /// allocates one.
      /// </summary>
      private ManualResetEvent m_AsyncWaitHandle;
      private Exception m_Exception;

      public AsyncResultNoResult(AsyncCallback asyncCallback, object state)
      {
         m_AsyncCallback = asyncCallback;
         m_AsyncState = state;
      }

      public void SetAsCompleted(Exception exception, bool completedSynchronously)
      {
         // The exception is stored before the state changes, so a thread that sees completion also
         // finds it.
         m_Exception = exception;
         if (Interlocked.Exchange(ref m_CompletedState, completedSynchronously ? 1 : 2) != 0)
            throw new InvalidOperationException("You can set a result only once");
         // Only an existing handle is set here; a handle created after completion sets itself in
         // the AsyncWaitHandle getter.
         if (m_AsyncWaitHandle != null) m_AsyncWaitHandle.Set();
         // The callback runs on the completing thread, after waiters have been released.
         if (m_AsyncCallback != null) m_AsyncCallback(this);
      }

      /// <summary>
      /// An already completed result returns at once without creating a handle; otherwise it waits,
      /// then closes and drops the event.
      /// </summary>
      public void EndInvoke()
      {
         if (!IsCompleted)
         {
            AsyncWaitHandle.WaitOne();
            AsyncWaitHandle.Close();
            m_AsyncWaitHandle = null;
         }
         // An exception passed to SetAsCompleted on the worker surfaces here, on the caller's
         // thread.
         if (m_Exception != null) throw m_Exception;
      }

      public object AsyncState { get { return m_AsyncState; } }
      public bool CompletedSynchronously { get { return Thread.VolatileRead(ref m_CompletedState) == 1; } }
      public bool IsCompleted { get { return Thread.VolatileRead(ref m_CompletedState) != 0; } }

      public WaitHandle AsyncWaitHandle
      {
         get
         {
            if (m_AsyncWaitHandle == null)
            {
               ManualResetEvent mre = new ManualResetEvent(false);
               // When two threads create an event at once, only one is stored and the loser closes
               // its own. If completion happened before the store, the stored event is set so
               // later waiters do not block forever.
               if (Interlocked.CompareExchange(ref m_AsyncWaitHandle, mre, null) != null) mre.Close();
               else if (IsCompleted) m_AsyncWaitHandle.Set();
            }
            return m_AsyncWaitHandle;
         }
      }
   }

   /// <summary>
   /// IAsyncResult mit Rückgabewert vom Typ TResult.
   /// </summary>
   public class AsyncResult<TResult> : AsyncResultNoResult
   {
      private TResult m_Result = default(TResult);

      public AsyncResult(AsyncCallback asyncCallback, object state) : base(asyncCallback, state) { }

      public void SetAsCompleted(TResult result, bool completedSynchronously)
      {
         // Wert zuerst setzen, damit Callback und EndInvoke ihn sehen.
         m_Result = result;
         base.SetAsCompleted(null, completedSynchronously);
      }

      /// <summary>
      /// `new` hides the base method, so a call through an AsyncResultNoResult reference returns
      /// nothing; EndAction&lt;T&gt; casts to AsyncResult&lt;T&gt; to reach this version.
      /// </summary>
      public new TResult EndInvoke()
      {
         base.EndInvoke();
         return m_Result;
      }
   }

   /// <summary>
   /// Parameterobjekt für asynchrone Aktionen: das IAsyncResult und die InvokeId.
   /// </summary>
   public class ActionParameter
   {
      private readonly IAsyncResult m_AsyncResult;
      private readonly string m_InvokeId;

      public ActionParameter(IAsyncResult asyncresult, string invokeid)
      {
         m_AsyncResult = asyncresult;
         m_InvokeId = invokeid;
      }

      public IAsyncResult AsyncResult { get { return m_AsyncResult; } }
      public string InvokeId { get { return m_InvokeId; } }
   }

   public class ActionParameterResult1<T1> : ActionParameter
   {
      public readonly T1 Result1;
      public ActionParameterResult1(IAsyncResult asyncresult, string invokeid, T1 result1) : base(asyncresult, invokeid)
      { Result1 = result1; }
   }

   public class ActionParameterResult2<T1, T2> : ActionParameterResult1<T1>
   {
      public readonly T2 Result2;
      public ActionParameterResult2(IAsyncResult asyncresult, string invokeid, T1 result1, T2 result2) : base(asyncresult, invokeid, result1)
      { Result2 = result2; }
   }

   public class ActionParameterResult3<T1, T2, T3> : ActionParameterResult2<T1, T2>
   {
      public readonly T3 Result3;
      public ActionParameterResult3(IAsyncResult asyncresult, string invokeid, T1 result1, T2 result2, T3 result3) : base(asyncresult, invokeid, result1, result2)
      { Result3 = result3; }
   }

   public class ActionParameterResult4<T1, T2, T3, T4> : ActionParameterResult3<T1, T2, T3>
   {
      public readonly T4 Result4;
      public ActionParameterResult4(IAsyncResult asyncresult, string invokeid, T1 result1, T2 result2, T3 result3, T4 result4) : base(asyncresult, invokeid, result1, result2, result3)
      { Result4 = result4; }
   }

   public class ActionParameterResult5<T1, T2, T3, T4, T5> : ActionParameterResult4<T1, T2, T3, T4>
   {
      public readonly T5 Result5;
      public ActionParameterResult5(IAsyncResult asyncresult, string invokeid, T1 result1, T2 result2, T3 result3, T4 result4, T5 result5) : base(asyncresult, invokeid, result1, result2, result3, result4)
      { Result5 = result5; }
   }

   /// <summary>
   /// Each level of the chain adds readonly fields and passes the rest to its base; this class adds
   /// two, Result6 and Result7.
   /// </summary>
   public class ActionParameterResult7<T1, T2, T3, T4, T5, T6, T7> : ActionParameterResult5<T1, T2, T3, T4, T5>
   {
      public readonly T6 Result6;
      public readonly T7 Result7;
      public ActionParameterResult7(IAsyncResult asyncresult, string invokeid, T1 result1, T2 result2, T3 result3, T4 result4, T5 result5, T6 result6, T7 result7) : base(asyncresult, invokeid, result1, result2, result3, result4, result5)
      { Result6 = result6; Result7 = result7; }
   }

   /// <summary>
   /// Startet asynchrone Aktionen (ThreadPool oder GUI-Thread) und beendet sie über das IAsyncResult.
   /// </summary>
   public static class AsyncResultFactory
   {
      private static object m_Kernel;

      /// <summary>Merkt sich den Kernel, bevor die erste Aktion startet.</summary>
      public static void Initialize(object kernel) { m_Kernel = kernel; }

      public static void Terminate() { m_Kernel = null; }

      public static IAsyncResult StartAction(ActionParameter par, WaitCallback threadcallback)
      {
         return StartAction(par, threadcallback, null);
      }

      /// <summary>Startet eine Aktion ohne Parameter und Ergebnis im ThreadPool.</summary>
      public static void StartAction(WaitCallback threadcallback)
      {
         ThreadPool.QueueUserWorkItem(threadcallback);
      }

      /// <summary>
      /// Ohne Invoker läuft die Aktion im ThreadPool, sonst im GUI-Thread des Invokers.
      /// </summary>
      public static IAsyncResult StartAction(ActionParameter par, WaitCallback threadcallback, PWID.Interfaces.IQuaneVelGUIThreadInvoker guithreadinvoker)
      {
         // On the thread pool, par becomes the callback's state object. Through the invoker it is
         // wrapped as the single argument for BeginInvoke. A null par returns null.
         if (guithreadinvoker == null) ThreadPool.QueueUserWorkItem(threadcallback, par);
         else guithreadinvoker.BeginInvoke(threadcallback, new object[] { par });
         return par?.AsyncResult;
      }

      /// <summary>
      /// The cast requires an AsyncResultNoResult or a subclass; any other IAsyncResult throws
      /// InvalidCastException.
      /// </summary>
      public static void EndAction(IAsyncResult result)
      {
         ((AsyncResultNoResult)result).EndInvoke();
      }

      public static T EndAction<T>(IAsyncResult result)
      {
         // T must match exactly: a result created as AsyncResult<int> fails the cast to
         // AsyncResult<bool>.
         return ((AsyncResult<T>)result).EndInvoke();
      }

      public static bool EndActionBool(IAsyncResult result) { return EndAction<bool>(result); }

      public static string EndActionString(IAsyncResult result) { return EndAction<string>(result); }
   }
}

using System;

namespace PWBaseAddin.BaseClasses {
  /// <summary>
  /// base class for actions on a clsPWBaseAddin component with assync processing and event feedback
  /// </summary>
  public abstract class clsBaseAction : clsPWBaseClass {
    #region delegates and events

    /// <summary>
    /// implements the StateChanged event parameter
    /// </summary>
    /// <param name="sender">the sender of the event</param>
    /// <param name="newstate">enumeration of Action state</param>
    public delegate void DelgateStateChangedEvent(object sender, enumActionState newstate);

    /// <summary>
    /// called at every action state change
    /// </summary>
    public event DelgateStateChangedEvent StateChanged;

    /// <summary>
    /// This is a parameterless delegate, so DoStartAction can be queued onto the GUI thread
    /// invoker.
    /// </summary>
    private delegate void InvokeDelegate();

    #endregion
    private enumActionState m_State;
    private Exception m_Exception;
    private object m_LockObject = new object();
    private clsPWBaseAddin m_Addin;

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    public clsBaseAction(clsPWBaseAddin addin) {
      // No null check is done here; StartAction dereferences this addin, so a null addin throws
      // there.
      m_Addin = addin;
    }

    /// <summary>
    /// Dispose of the internal components
    /// </summary>
    /// <param name="disposing">Set to True if called by within the Dispose method, False if called by the destructor.</param>
    /// <returns>True if successful, False if an error was condition occurred.</returns>
    protected override bool Dispose(bool disposing) {
      // Disposal forces the state to DONECANCEL without raising StateChanged, so subscribers get
      // no final notification.
      m_State = enumActionState.DONECANCEL;
      m_Addin = null;
      this.StateChanged = null;
      return base.Dispose(disposing);
    }

    /// <summary>
    /// starts the execution of the action
    /// </summary>
    /// <returns>true on success or false if action is already running</returns>
    public bool StartAction() {
      bool bres = false;
      // Only an action still in INIT can start, so a second call returns false. Queuing sets the
      // state to ACTIVE (without an event); DoStartAction moves it on.
      if (m_State == enumActionState.INITIALIZED) {
        PWID.Interfaces.IQuaneVelGUIThreadInvoker gt = this.m_Addin.UIKernel as PWID.Interfaces.IQuaneVelGUIThreadInvoker;
        if (gt != null) {
          bres = true;
          m_State = enumActionState.ACTIVE;
          // DoStartAction runs later on the GUI thread, so true means it was queued, not that it
          // finished.
          gt.BeginInvoke(new InvokeDelegate(DoStartAction));
        }
        else {
          // When no invoker is available, the exception is recorded but the state stays INIT and
          // no event fires.
          SetException(new PWID.Exceptions.QuaneVelExceptionInternalError("IQuaneVelGUIThreadInvoker not available!"));
        }
      }
      return bres;
    }

    /// <summary>
    /// start the async cancelation of a running action
    /// </summary>
    /// <returns>true on success or false if action is already done or a cancelation of this action clas is not possible</returns>
    public virtual bool CancelAction() {
      return false;
    }

    #region Properties

    /// <summary>
    /// gets the state of this action
    /// </summary>
    public enumActionState State {
      get { return m_State; }
    }

    /// <summary>
    /// gets the error description of this action (if State = DONEERROR)
    /// </summary>
    [Obsolete("Property ErrorText is deprecated, please use Property Exception instead.")]
    public String ErrorText {
      get {
        String res = "";
        if (m_Exception != null) {
          res = m_Exception.Message;
        }
        return res;
      }
    }

    /// <summary>
    /// gets the internal set exception of this action (if set)
    /// </summary>
    public Exception Exception {
      get {
        return m_Exception;
      }
    }

    /// <summary>
    /// gets the associated addin object
    /// </summary>
    public clsPWBaseAddin Addin {
      get { return m_Addin; }
    }
    #endregion

    #region protected functions

    /// <summary>
    /// sets the state of this action (must be called by subclasses)
    /// </summary>
    /// <param name="state"></param>
    protected virtual void SetState(enumActionState state) {
      // The lock covers only the write; the event is raised outside it, so handlers may run after
      // another state change.
      lock (m_LockObject) {
        m_State = state;
      }
      if (StateChanged != null) {
        // The current field is passed, not the argument, so a change made between the lock and
        // this call is what handlers see.
        StateChanged(this, m_State);
      }
    }

    /// <summary>
    /// sets the error description of this action (must be called by subclasses)
    /// </summary>
    /// <param name="errorstr"></param>
    [Obsolete("Function SetErrorText is deprecated, please use SetException instead.")]
    protected virtual void SetErrorText(string errorstr) {
      m_Exception = new Exception("ERROR: " + errorstr);
    }

    /// <summary>
    /// sets the internal Exception of this class
    /// </summary>
    /// <param name="exception">the exception thrown</param>
    protected virtual void SetException(Exception exception) {
      if (exception != null) {
        // Only the innermost exception is kept; the outer wrapper exceptions and their messages
        // are discarded.
        while (exception.InnerException != null) {
          exception = exception.InnerException;
        }
      }
      m_Exception = exception;
    }

    /// <summary>
    /// must be overridden by all subclasses (see comment in action class of interest for details)
    /// </summary>
    protected abstract void DoStartAction();
    #endregion
  }
}

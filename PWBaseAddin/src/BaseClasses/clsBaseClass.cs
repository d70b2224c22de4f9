using System;

namespace PWBaseAddin.BaseClasses {

  /// <summary>
  /// baseclass
  /// </summary>
  public abstract class clsBaseClass : System.IDisposable {

    #region Disposing of the class

    /// <summary>
    /// Destructor called by the garbage collector
    /// </summary>
    ~clsBaseClass() {
      // The finalizer goes straight to Dispose(false) without setting the disposed flag, so
      // IsDisposed stays false on this path.
      Dispose(false);
    }

    /// <summary>
    /// Called by the user code to specifically dispose of this class.
    /// </summary>
    public void Dispose() {
      // The atomic swap lets only the first caller run Dispose(true); later or concurrent calls do
      // nothing.
      if (System.Threading.Interlocked.Exchange(ref m_Disposed, 1) == 0) {
        // Finalization is suppressed only when the override reports success, so a failed dispose
        // still leaves the finalizer to run.
        if (Dispose(true)) {
          GC.SuppressFinalize(this);
        }
      }
    }

    /// <summary>
    /// Dispose of the internal components
    /// </summary>
    /// <param name="disposing">Set to True if called by within the Dispose method, False if called by the destructor.</param>
    /// <returns>True if successful, False if an error was condition occurred.</returns>
    protected virtual bool Dispose(bool disposing) {
      bool bres = false;
      bres = true;
      return bres;
    }

    /// <summary>
    /// Flag indicating if this class has been disposed.
    /// </summary>
    public bool IsDisposed {
      get { return m_Disposed != 0; }
    }
    private int m_Disposed = 0;
    #endregion
  }
}

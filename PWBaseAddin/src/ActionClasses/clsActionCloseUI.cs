using System;
using PWID.Interfaces;
using PWBaseAddin.HelperClasses;
using PWID.Exceptions;

namespace PWBaseAddin.ActionClasses
{
  /// <summary>
  /// Schließt Instanz von IQuaneVelWindow. Wird normalerweise bei Ressourcen die ausschließlich
  /// im UI geladen werden, also wenn eine http oder ftp Ressource ein Windows-Fenster benötigt.
  /// </summary>
  public class clsActionCloseUI:BaseClasses.clsBaseAction
  {
    /// <summary>
    /// Hält die Instanz des Window Klasse.
    /// </summary>
    private IQuaneVelWindow m_Window;

    /// <summary>
    /// Hält die instanz des Control, falls ein IQuaneVelWindow als plug-in funktionieren muss.
    /// </summary>
    private IQuaneVelControl m_Ctrl;

    /// <summary>
    /// Verbose Ausgaben
    /// </summary>
    private bool m_Verbose = true;

    /// <summary>
    /// Instanziiert
    /// </summary>
    /// <param name="addin">Die aktive Instanz des Addin.</param>
    /// <param name="window">Das anzuzeigende IQuaneVelWindow.</param>
    /// <param name="verbose">Gibt an, ob auf ggf. auftretende Ausnahmen eine Fehlermeldung angezeigt werden soll.</param>
    public clsActionCloseUI(BaseClasses.clsPWBaseAddin addin, PWID.Interfaces.IQuaneVelWindow window, bool verbose)
      : base(addin)
    {
      // Each constructor sets only its own target field, so an instance holds either a window or a
      // control and the other field stays null.
      this.m_Window = window;
      this.m_Verbose = verbose;
    }
    /// <summary>
    /// Instanziiert
    /// </summary>
    /// <param name="addin">Die aktive Instanz des Addin.</param>
    /// <param name="ctrl">Das anzuzeigende IQuaneVelControl.</param>
    /// <param name="verbose">Gibt an, ob auf ggf. auftretende Ausnahmen eine Fehlermeldung angezeigt werden soll.</param>
    public clsActionCloseUI(BaseClasses.clsPWBaseAddin addin, PWID.Interfaces.IQuaneVelControl ctrl, bool verbose)
      : base(addin)
    {
      this.m_Ctrl = ctrl;
      this.m_Verbose = verbose;
    }

    /// <summary>
    /// Gibt die Ressourcen frei.
    /// </summary>
    /// <param name="disposing">Wenn <c>true</c>, then managed Ressourcen als auch unmanaged Ressourcen freigeben. Wenn <c>false</c>, dann nur unmanged.</param>
    /// <returns></returns>
    protected override bool Dispose(bool disposing)
    {
      this.m_Window = null;

      return base.Dispose(disposing);
    }

    /// <summary>
    /// IQuaneVelWindow kann während der Ausführung des Action null werden.
    /// </summary>
    public PWID.Interfaces.IQuaneVelWindow Window { get { return this.m_Window; } }

    /// <summary>
    /// Methode zum initiieren der Ausführung der Action.
    /// </summary>
    protected override void DoStartAction()
    {
      bool bexit = false;
      // With neither target set, the action ends at once in DONEERROR and the host is never
      // called.
      if (this.m_Window == null && this.m_Ctrl == null)
      {
        this.SetException(
          new QuaneVelExceptionInternalError("No widnow defined"));
        this.SetState(BaseClasses.enumActionState.DONEERROR);
        bexit = true;
      }
      if (!bexit)
      {
        IAsyncResult result = null;

        if (this.m_Window != null)
        {
          // Only windows implementing IQuaneVelWindow1 receive the verbose flag. Plain windows
          // unload through the older overload and never see it.
          if (this.m_Window is PWID.Interfaces.IQuaneVelWindow1)
          {
            // Each unload gets a fresh invoke id: a new GUID in upper case inside braces, e.g.
            // {3F2504E0-4F89-11D3-9A0C-0305E82C3301}.
            result = ((PWID.Interfaces.IQuaneVelWindow1)this.m_Window).BeginUnload("{" + Guid.NewGuid().ToString().ToUpper() + "}",
                       this.m_Verbose, new AsyncCallback(this.Window_Unload), null);
          }
          else
          {
            result = this.m_Window.BeginUnload(
                       "{" + Guid.NewGuid().ToString().ToUpper() + "}",
                       new AsyncCallback(this.Window_Unload), null);
          }
        }
        else if (this.m_Ctrl != null)
        {
          result = this.m_Ctrl.BeginUnload(
                       new AsyncCallback(this.Window_Unload), null);
        }
        // With no async result there is nothing to end, so the action is closed with an error
        // here.
        if (result == null)
        {
          this.SetException(
            new QuaneVelExceptionInternalError("BeginUnload returned null"));
          this.SetState(BaseClasses.enumActionState.DONEERROR);
          bexit = true;
        }

      }
    }

    /// <summary>
    /// Callback von IQuaneVelWindow.BeginUnload
    /// </summary>
    /// <param name="result">IAsyncResult</param>
    private void Window_Unload(IAsyncResult result)
    {
      bool success = false;
      try
      {
        // If Dispose has cleared m_Window before this callback runs and no control is set, success
        // stays false and the action ends as a user cancel.
        if (this.m_Window != null)
        {
          success = this.m_Window.EndUnload(result);
        }
        else if (this.m_Ctrl != null)
        {
          success = this.m_Ctrl.EndUnload(result);
        }
        if (!success)
        {
          // An exception recorded earlier is kept. The generic cancel only fills an empty slot.
          if (this.Exception == null)
          {
            this.SetException(
              new QuaneVelExceptionUserCancel("Unload returned false"));
          }
        }
      }
      catch (Exception ex)
      {
        this.SetException(ex);
      }
      // The final state is set after any exception is recorded, so the exception is already
      // present when the state becomes DONEERROR.
      if (success)
      {
        this.SetState(BaseClasses.enumActionState.DONESUCCESS);
      }
      else
      {
        this.SetState(BaseClasses.enumActionState.DONEERROR);
      }
    }


  }
}

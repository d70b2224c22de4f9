using System;
using System.Threading;
using PWDC.Interfaces;
using PWID;

namespace PWDC.Classes.States
{
  /// <summary>
  /// Class clsStateRefreshDeviceCatalogue
  /// </summary>
  internal class clsStateRefreshDeviceCatalogue : clsStateWaitDialog, IDCState
  {
    /// <summary>
    /// Wait dialog for a device catalogue rescan. Cancelling asks for confirmation, then signals
    /// the token passed to the scan.
    /// </summary>
    private CancellationTokenSource m_CancelTokenSource;

    public clsStateRefreshDeviceCatalogue(clsStateMachine statemachine)
      : base(enumState.RefreshDeviceCatalogue, statemachine)
    {
      Title = Addin.GetText(enumTextItem.ScanDeviceCatalogue);
      StateText2 = Addin.GetText(enumTextItem.OneMoment);
    }

    public override enumInitializeSuccess InitializeState()
    {
      enumInitializeSuccess success;
      success = enumInitializeSuccess.Success;

      m_CancelTokenSource = new CancellationTokenSource();
      
      // A null async result means the scan did not start, so the state fails.
      if (Addin.UIKernel.QuaneVelKernel.Action.BeginScanDeviceCatalogue(PWUtil5.clsGuid.GetGuid(false), m_CancelTokenSource.Token, ScanDeviceCatalogue_Finished, null) == null)
      {
        success = enumInitializeSuccess.Failed;
      }

      return success;
    }

    protected override void OnCancel()
    {
      Action action_yes = () =>
      {
        m_CancelTokenSource.Cancel(false);
      };

      StateMachine.MainUi.MessageBox(Addin.GetText(enumTextItem.CancelScanDtms), enumMsgBoxButtons.YesNo, new Action[] { action_yes } );
    }


    public String StateText
    {
      get { return StateText1; }
      set { StateText1 = value; }
    }

    /// <summary>
    /// Runs when the scan ends, including after a cancel. The scan is ended and the catalogue lists
    /// are reloaded before returning to Settings; a failed scan is shown as an error.
    /// </summary>
    private void ScanDeviceCatalogue_Finished(object state)
    {
      Exception error = null;
      try
      {
        Addin.UIKernel.QuaneVelKernel.Action.EndScanDeviceCatalogue((IAsyncResult)state);
      }
      catch (Exception ex)
      {
        error = ex;
      }

      //Reload catalogue lists
      Model.RefreshCatalogLists();

      StateMachine.SetState(enumState.Settings);
      if (error != null)
      {
        StateMachine.SetStateError(false, Title, error.Message);
      }
    }
  }
}

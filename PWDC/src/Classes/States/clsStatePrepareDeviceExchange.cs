/*
 * A modal, stacked confirmation that readies a device for exchange. On Yes it runs one model
 * action that uploads the selected device, disconnects the communication project and copies the
 * device node to the clipboard. When that succeeds and a clipboard node exists, the node is kept
 * in the model and the user chooses between going on to Search and discarding it. Any other
 * outcome, or No, removes this state.
 */
using System;
using System.Collections.Generic;
using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;
using PWDC.Classes.ViewModel;
using PWDC.Controls.States;

namespace PWDC.Classes.States
{
  internal class clsStatePrepareDeviceExchange : clsState
  {
    private clsCommand m_YesCommand;
    private clsCommand m_NoCommand;

    public clsStatePrepareDeviceExchange(clsStateMachine statemachine)
      : base(enumState.PrepareDeviceExchange, statemachine)
    {
      //Error issue needs acknowledge
      StackState = true;

      Modal = true;

      //Create command object
      m_YesCommand = new clsCommand(YesButton_Click);
      m_NoCommand = new clsCommand(NoButton_Click);
    }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfPrepareExchangeDevice); }
    }

    public System.Windows.Input.ICommand NoCommand
    {
      get { return m_NoCommand; }
    }

    public System.Windows.Input.ICommand YesCommand
    {
      get { return m_YesCommand; }
    }

    private void YesButton_Click()
    {
      clsActionCopyToClipboard actionActiveNodeToClipboard;
      List<clsBaseAction> pwActionList;

      // The copy action is kept in its own variable because its NewClipboardNode is read after
      // StartAction.
      actionActiveNodeToClipboard = new clsActionCopyToClipboard(StateMachine.Addin, StateMachine.Model.SelectedDeviceNode);
      
      // The list order is the order passed to StartAction: upload, then disconnect, then the
      // clipboard copy.
      pwActionList = new List<clsBaseAction>() 
      { 
        new clsActionUploadNode(Addin, StateMachine.Model.SelectedDeviceNode, false),
        new clsActionDisconnectNode(Addin, StateMachine.Model.CommunicationProjectNode),
        actionActiveNodeToClipboard
      };

      try
      {
        //Start upload and copy to clipboard
        if (StateMachine.Model.StartAction(Addin.GetText(enumTextItem.PrepareDeviceExchange), pwActionList) && actionActiveNodeToClipboard.NewClipboardNode != null)
        {
          Action Yes = () =>
          {
            //Keep clipboard project as needed
            StateMachine.SetState(enumState.Search);
          };

          // Choosing Cancel clears the clipboard node that is set below and then removes the
          // state.
          Action No = () =>
          {
            //Remove clipboard node
            Model.ClipboardNode = null;

            //Remove this state
            StateMachine.RemoveState(this, false, true);
          };

          //Keep node in clipboard for next step
          Model.ClipboardNode = actionActiveNodeToClipboard.NewClipboardNode;

          //Now go to search state
          StateMachine.MainUi.MessageBox(Addin.GetText(enumTextItem.MsgExchangeReady), PWDC.Interfaces.enumMsgBoxButtons.OkCancel, new Action[] { Yes, No } );
        }
        else
        {
          StateMachine.RemoveState(this, false, true);
        }
      }
      catch (Exception ex)
      {
        StateMachine.SetStateError(true, "Prepare data exchange", ex.Message);
      }
      finally
      {

        //Release clipboard project
        foreach (clsBaseAction in_Item in pwActionList)
        {
          in_Item.Dispose();
        }
      }
    }

    private void NoButton_Click()
    {
      //Go back
      StateMachine.RemoveState(this, false, true);
    }
  }
}

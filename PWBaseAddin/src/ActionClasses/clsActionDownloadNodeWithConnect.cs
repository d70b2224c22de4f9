/*
 * Downloads a project node, connecting it first and disconnecting it afterwards only if it was
 * neither connected nor connecting at start. DoStartAction picks the first step, StateMachine
 * creates and starts one child action for the current step, and each child's StateChanged handler
 * disposes that child, chooses the next step and calls StateMachine again. The fields m_State,
 * m_InitialConnected and m_MainActionSuccess carry the progress between these handlers. A failed
 * connect ends in DONEERROR without a download, while a failed download is still followed by a
 * disconnect when this action made the connection.
 */
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;

namespace PWBaseAddin.ActionClasses {
  /// <summary>
  /// PWBaseAddin action class:  download a device with connect before and disconnect after (asynchronous with event feedback)
  /// </summary>
  public class clsActionDownloadNodeWithConnect : clsBaseAction {

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="prjnode">the project node to operate with</param>
    public clsActionDownloadNodeWithConnect(clsPWBaseAddin addin, IQuaneVelProjectNode prjnode)
      : base(addin) {
        m_ProjectNode = prjnode;
    }

    /// <summary>
    /// Dispose of the internal components
    /// </summary>
    /// <param name="disposing">Set to True if called by within the Dispose method, False if called by the destructor.</param>
    /// <returns>True if successful, False if an error was condition occurred.</returns>
    protected override bool Dispose(bool disposing) {
      //release the external module
      m_ProjectNode = null;
      return base.Dispose(disposing);
    }

    #region private and protected functions

    /// <summary>
    /// must be overridden by all subclasses (see comment in action class of interest for details)
    /// </summary>
    protected override void DoStartAction() {
      // A Connecting node counts as connected, so neither the connect step nor the closing
      // disconnect runs, and the node is left in the state it was found in.
      if (this.m_ProjectNode.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Connected || this.m_ProjectNode.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Connecting) {
        m_State = enumState.Download;
        m_InitialConnected = true;
      }
      else {
        m_State = enumState.Connect;
      }
      // Starts false so that a disconnect following a failed or cancelled download reports
      // DONEERROR.
      m_MainActionSuccess = false;
      StateMachine();
    }

    /// <summary>
    /// The handler is attached before StartAction, and the child's DoStartAction runs later through
    /// the GUI thread invoker, so even a child that finishes at once reports back to this action.
    /// </summary>
    void StateMachine() {
      switch (m_State) {
        case enumState.Connect: {
            clsActionConnectNode act = new clsActionConnectNode(this.Addin, m_ProjectNode);
            act.StateChanged += new DelgateStateChangedEvent(ConnectNode_StateChanged);
            act.StartAction();
            break;
          }
        case enumState.Download: {
            clsActionDownloadNode act = new clsActionDownloadNode(this.Addin, m_ProjectNode);
            act.StateChanged += new DelgateStateChangedEvent(DownloadNode_StateChanged);
            act.StartAction();
            break;
          }
        case enumState.Disconnect: {
            clsActionDisconnectNode act = new clsActionDisconnectNode(this.Addin, m_ProjectNode);
            act.StateChanged += new DelgateStateChangedEvent(DisconnectNode_StateChanged);
            act.StartAction();
            break;
          }
      }
    }

    /// <summary>
    /// Only terminal states are acted on, and other states are ignored. The child is unsubscribed
    /// and disposed before the next step starts, so each step owns exactly one live child.
    /// </summary>
    void ConnectNode_StateChanged(object sender, enumActionState newstate) {
      clsActionConnectNode act = sender as clsActionConnectNode;
      switch (newstate) {
        case enumActionState.DONESUCCESS:
          act.StateChanged -= ConnectNode_StateChanged;
          act.Dispose();
          m_State = enumState.Download;
          StateMachine();
          break;
        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          act.StateChanged -= ConnectNode_StateChanged;
          act.Dispose();
          this.SetState(enumActionState.DONEERROR);
          break;
      }
    }

    /// <summary>
    /// Example: a node that is Offline at start goes Connect, then Download; if the download fails,
    /// Disconnect still runs and the action ends with DONEERROR.
    /// </summary>
    void DownloadNode_StateChanged(object sender, enumActionState newstate) {
      clsActionDownloadNode act = sender as clsActionDownloadNode;
      switch (newstate) {
        case enumActionState.DONESUCCESS:
          act.StateChanged -= DownloadNode_StateChanged;
          act.Dispose();
          m_MainActionSuccess = true;
          if (m_InitialConnected == false) {
            m_State = enumState.Disconnect;
            StateMachine();
          }
          else {
            SetState(enumActionState.DONESUCCESS);
          }
          break;
        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          act.StateChanged -= DownloadNode_StateChanged;
          act.Dispose();
          if (m_InitialConnected == false) {
            m_State = enumState.Disconnect;
            StateMachine();
          }
          else {
            SetState(enumActionState.DONEERROR);
          }
          break;
      }
    }

    /// <summary>
    /// The disconnect outcome never changes the result, so a successful download followed by a
    /// failed disconnect still ends in DONESUCCESS.
    /// </summary>
    void DisconnectNode_StateChanged(object sender, enumActionState newstate) {
      clsActionDisconnectNode act = sender as clsActionDisconnectNode;
      switch (newstate) {
        case enumActionState.DONESUCCESS:
          act.StateChanged -= DisconnectNode_StateChanged;
          act.Dispose();
          SetState(m_MainActionSuccess ? enumActionState.DONESUCCESS : enumActionState.DONEERROR);
          break;
        case enumActionState.DONECANCEL:
        case enumActionState.DONEERROR:
          act.StateChanged -= DisconnectNode_StateChanged;
          act.Dispose();
          this.SetState(m_MainActionSuccess ? enumActionState.DONESUCCESS : enumActionState.DONEERROR);
          break;
      }
    }
    #endregion

    #region private members
    private enum enumState { Connect, Download, Disconnect, Done }
    private enumState m_State;
    private IQuaneVelProjectNode m_ProjectNode;
    /// <summary>
    /// False means this action opened the connection itself and must close it after the download.
    /// </summary>
    private bool m_InitialConnected;
    private bool m_MainActionSuccess;

    #endregion
  }
}

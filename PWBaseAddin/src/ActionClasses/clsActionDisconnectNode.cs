using System;
using PWID.Interfaces;
using PWBaseAddin.BaseClasses;
using PWID.Exceptions;


namespace PWBaseAddin.ActionClasses {

  /// <summary>
  /// PWBaseAddin Action Class: disconnect a device (asynchronous with event feedback)
  /// </summary>
  public class clsActionDisconnectNode : clsBaseAction {

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="node">the project node to operate with</param>
    /// <param name="verbose">true to active GUI messages or false to deactivate</param>
    public clsActionDisconnectNode(clsPWBaseAddin addin, IQuaneVelProjectNode node, bool verbose)
      : base(addin) {
      m_Node = node;
      m_Verbose = verbose;
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="node">the project node to operate with</param>
    public clsActionDisconnectNode(clsPWBaseAddin addin, IQuaneVelProjectNode node)
      : this(addin, node, true) {
    }

    /// <summary>
    /// Dispose of the internal components
    /// </summary>
    /// <param name="disposing">Set to True if called by within the Dispose method, False if called by the destructor.</param>
    /// <returns>True if successful, False if an error was condition occurred.</returns>
    protected override bool Dispose(bool disposing) {
      //release the external module
      m_Project = null;
      m_Node = null;
      return base.Dispose(disposing);
    }

    #region public functions
    /// <summary>
    /// gets the project node (device) used by this class
    /// </summary>
    public IQuaneVelProjectNode ProjectNode {
      get {
        return m_Node;
      }
    }
    #endregion

    #region private and protected methods

    /// <summary>
    /// must be overridden by all subclasses (see comment in action class of interest for details)
    /// </summary>
    protected override void DoStartAction() {
      bool bres = false;
      bres = true;
      // Unlike the connect action, the node itself is checked, and its Id is read at call time.
      if (m_Node == null) {
        SetException(new QuaneVelExceptionInternalError("No project node defined"));
        SetState(enumActionState.DONEERROR);
        bres = false;
      }
      if (bres) {
        //check preconditions
        if (m_Node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Offline || m_Node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.NotConnectable) {
          //disconnect not nessesary
          SetState(enumActionState.DONESUCCESS);
          bres = false;
        }
      }
      if (bres) {
        //collect all needed informations
        if (Addin.UIKernel != null && Addin.UIKernel.QuaneVelKernel != null) {
          m_Project = Addin.UIKernel.QuaneVelKernel.Project;
        }
        if (m_Project == null) {
          SetException(new QuaneVelExceptionInternalError("QuaneVel Project collection not found"));
          SetState(enumActionState.DONEERROR);
          bres = false;
        }
      }
      if (bres) {
        //do the work
        if (m_Project.BeginDisconnectNode(Guid.NewGuid().ToString(), m_Node.Id, m_Verbose, Project_DisconnectNode, null) == null) {
          m_Project = null;
          //the async call was unsuccessafull
          if (State != enumActionState.DONEERROR) {//DisconnectNode was not triggert for us, so we do
            SetException(new QuaneVelExceptionInternalError("DisconnectNode returned false"));
            SetState(enumActionState.DONEERROR);
          }
          bres = false;
        }
      }
    }
    void Project_DisconnectNode(IAsyncResult result) {
      bool success = false;
      //get the result
      try {
        // There is no null check here, so a callback after dispose throws inside the try. That is
        // caught, and DONEERROR is still raised.
        success = m_Project.EndDisconnectNode(result);
        // Exception may already be set by the callback's catch or earlier, so it is not
        // overwritten here.
        if ((success == false) && (Exception == null)) {
          SetException(new QuaneVelExceptionUserCancel("DisconnectNode returned false"));
        }
      }
      catch (Exception excep) {
        SetException(excep);
      }
      if (success) {
        SetState(enumActionState.DONESUCCESS);
      }
      else {
        SetState(enumActionState.DONEERROR);
      }
      m_Project = null;
    }
    #endregion

    #region private members
    private IQuaneVelProjectNode m_Node = null;
    private IQuaneVelProject m_Project = null;
    private bool m_Verbose = true;

    #endregion
  }
}

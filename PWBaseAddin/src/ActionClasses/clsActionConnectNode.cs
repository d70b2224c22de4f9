using System;
using PWID.Interfaces;
using PWBaseAddin.BaseClasses;
using PWID.Exceptions;

namespace PWBaseAddin.ActionClasses {

  /// <summary>
  /// PWBaseAddin Action Class: connect a device (asynchronous with event feedback)
  /// </summary>
  public class clsActionConnectNode : clsBaseAction {

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="node">the project node to operate with</param>
    /// <param name="verbose">true to active GUI messages or false to deactivate</param>
    public clsActionConnectNode(clsPWBaseAddin addin, IQuaneVelProjectNode node, bool verbose)
      : base(addin) {
      m_Node = node;
      if (node != null) {
        m_NodeId = node.Id;
      }
      m_Verbose = verbose;
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="node">the project node to operate with</param>
    public clsActionConnectNode(clsPWBaseAddin addin, IQuaneVelProjectNode node)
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
      // The id is only captured when the node was non-null at construction, so an empty id also
      // guards the m_Node dereference below.
      if (m_NodeId == "") {
        SetException(new QuaneVelExceptionInternalError("No project node defined"));
        SetState(enumActionState.DONEERROR);
        bres = false;
      }
      if (bres) {
        //check preconditions
        if (m_Node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Connected || m_Node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Connecting) {
          //connect not nessesary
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
        if (m_Project.BeginConnectNode("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_NodeId, false, m_Verbose, Project_ConnectNode, null) == null) {
          m_Project = null;
          //the async call was unsuccessafull
          if (State != enumActionState.DONEERROR) {//ConnectNode was not triggert for us, so we do
            if (Exception == null) {//in this case the async call returns false without Exception being set --> we will now do it
              SetException(new QuaneVelExceptionInternalError("ConnectNode returned false"));
            }
            SetState(enumActionState.DONEERROR);
          }
          bres = false;
        }
      }
    }

    void Project_ConnectNode(IAsyncResult result) {
      // The project is null when the callback runs after dispose; in that case no state event is
      // raised at all.
      IQuaneVelProject pwproject = m_Project;
      if (pwproject != null) {
        //get the result
        try {
          bool success = pwproject.EndConnectNode(result);
          if (success) {
            SetState(enumActionState.DONESUCCESS);
          }
          else {
            // A false result with no exception set is reported as a user cancel.
            if (Exception == null) {//in this case the async call returns false without Exception being set --> we will now do it
              SetException(new PWID.Exceptions.QuaneVelExceptionUserCancel("OnConnectNode returned false"));
            }
            SetState(enumActionState.DONEERROR);
          }
        }
        catch (Exception excep) {
          SetException(excep);
          SetState(enumActionState.DONEERROR);
        }
      }
      m_Project = null;
    }
    #endregion

    #region private members
    private IQuaneVelProjectNode m_Node = null;
    private IQuaneVelProject m_Project = null;

    private string m_NodeId = "";
    private bool m_Verbose = true;
    #endregion
  }
}

using System;
using PWID.Interfaces;
using PWBaseAddin.BaseClasses;
using PWID.Exceptions;

namespace PWBaseAddin.ActionClasses {

  /// <summary>
  /// PWBaseAddin Action Class: download a device (asynchronous with event feedback)
  /// </summary>
  public class clsActionDownloadNode : clsBaseAction {

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="node">the project node to operate with</param>
    public clsActionDownloadNode(clsPWBaseAddin addin, IQuaneVelProjectNode node)
      : base(addin) {
      // This constructor leaves m_Verbose at its default of true.
      m_Node = node;
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="node">the project node to operate with</param>
    /// <param name="verbose">true to active GUI messages or false to deactivate</param>
    public clsActionDownloadNode(clsPWBaseAddin addin, IQuaneVelProjectNode node, bool verbose)
      : base(addin) {
      m_Node = node;
      m_Verbose = verbose;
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
      if (m_Node == null) {
        SetException(new QuaneVelExceptionInternalError("No project node defined"));
        SetState(enumActionState.DONEERROR);
        bres = false;
      }
      if (bres) {
        //check preconditions
        if (m_Node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Offline || m_Node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.NotConnectable) {
          //download not possible as nodes object is disconnected
          SetException(new QuaneVelExceptionUserMessage("Download not possible: No Connection"));
          SetState(enumActionState.DONEERROR);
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
        if (m_Project.BeginDownloadNode(Guid.NewGuid().ToString(), m_Node.Id, false, m_Verbose, Project_DownloadNode, null) == null) {
          //the async call was unsuccessafull
          if (Exception == null) {//in this case the async call returns false without Exception being set --> we will now do it
            SetException(new QuaneVelExceptionUserCancel("DownloadNode returned false"));
          }
          SetState(enumActionState.DONEERROR);
          bres = false;
        }
      }
    }

    void Project_DownloadNode(IAsyncResult result) {
      bool success = false;
      //get the result
      try {
        // As in disconnect, a null m_Project after dispose throws here; it is caught and reported
        // as DONEERROR.
        success = m_Project.EndDownloadNode(result);
        if ((!success) && (Exception == null)) {//in this case the async call returns false without Exception being set --> we will now do it
          SetException(new PWID.Exceptions.QuaneVelExceptionUserCancel("DownloadNode returned false"));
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

using System;
using System.Linq;
using PWID.Interfaces;
using PWBaseAddin.BaseClasses;
using PWID.Exceptions;
using System.Runtime.Remoting.Messaging;

namespace PWBaseAddin.ActionClasses {
  /// <summary>
  /// PWBaseAddin Action Class: add a device to the QuaneVel project (asynchronous with event feedback)
  /// </summary>
  public class clsActionAddDevice : clsBaseAction {

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="parent">the parent node where the device must be inserted</param>
    /// <param name="cataloguenode">the catalogue node which must be used for device creation</param>
    /// <param name="triggersetdeviceaddress">true: QuaneVel triggers the set device address function (if supported by communication component of device), false: no trigger is done</param>
    /// <param name="verbose">true to active GUI messages or false to deactivate</param>
    public clsActionAddDevice(clsPWBaseAddin addin, IQuaneVelProjectNode parent, IQuaneVelCatalogueNode cataloguenode, bool triggersetdeviceaddress, bool verbose)
      : base(addin) {
      m_Triggersetdeviceaddress = triggersetdeviceaddress;
      if (parent != null) {
        m_ParentId = parent.Id;
      }
      m_CatalogueNode = cataloguenode;
      if (cataloguenode != null) {
        m_CatalogueNodeId = cataloguenode.Id;
      }
      m_Verbose = verbose;
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="parent">the parent node where the device must be inserted</param>
    /// <param name="clipboardnode">the clipboard node which must be used for device creation</param>
    /// <param name="verbose">true to active GUI messages or false to deactivate</param>
    public clsActionAddDevice(clsPWBaseAddin addin, IQuaneVelProjectNode parent, IQuaneVelClipboardNode clipboardnode, bool verbose)
      : base(addin) {
      if (parent != null) {
        m_ParentId = parent.Id;
      }
      m_ClipboardNode = clipboardnode;
      m_Verbose = verbose;
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="parent">the parent node where the device must be inserted</param>
    /// <param name="cataloguenode">the catalogue node which must be used for device creation</param>
    /// <param name="triggersetdeviceaddress">true: QuaneVel triggers the set device address function (if supported by communication component of device), false: no trigger is done</param>
    public clsActionAddDevice(clsPWBaseAddin addin, IQuaneVelProjectNode parent, IQuaneVelCatalogueNode cataloguenode, bool triggersetdeviceaddress)
      : this(addin, parent, cataloguenode, triggersetdeviceaddress, true) {
    }

    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="addin">addin object </param>
    /// <param name="parent">the parent node where the device must be inserted</param>
    /// <param name="cataloguenode">the catalogue node which must be used for device creation</param>
    public clsActionAddDevice(clsPWBaseAddin addin, IQuaneVelProjectNode parent, IQuaneVelCatalogueNode cataloguenode)
      : this(addin, parent, cataloguenode, true, true) {
    }

    /// <summary>
    /// Dispose of the internal components
    /// </summary>
    /// <param name="disposing">Set to True if called by within the Dispose method, False if called by the destructor.</param>
    /// <returns>True if successful, False if an error was condition occurred.</returns>
    protected override bool Dispose(bool disposing) {
      //release the external module
      m_Project = null;
      m_NewDevice = null;
      return base.Dispose(disposing);
    }

    #region public functions
    /// <summary>
    /// gets the new device node
    /// </summary>
    public IQuaneVelProjectNode NewDevice {
      get {
        return m_NewDevice;
      }
    }

    /// <summary>
    /// gets the used catalogue node
    /// </summary>
    public IQuaneVelCatalogueNode CatalogueNode {
      get {
        return m_CatalogueNode;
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
      // The clipboard constructor never sets the catalogue id, so the clipboard node alone decides
      // which of the two paths runs.
      if (m_CatalogueNodeId == "" && m_ClipboardNode == null) {
        SetException(new QuaneVelExceptionInternalError("Nothing todo"));
        SetState(enumActionState.DONEERROR);
        bres = false;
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
        if (m_ClipboardNode != null) {
          // A fresh braced, upper-case GUID is made for each request. The clipboard node takes
          // priority when both sources were set.
          if (m_Project.BeginAddProjectNodeFromClipboard("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_ParentId, m_ClipboardNode.Id, Project_AddProjectNodeFromClipboard, null) == null) {
            //the async call was unsuccessafull
            if (State == enumActionState.ACTIVE) {//OnAddProjectNodeFromClipboard was not triggert for us, so we do
              SetException(new QuaneVelExceptionInternalError("No async result returned from BeginAddProjectNodeFromClipboard"));
              SetState(enumActionState.DONEERROR);
            }
          }
        }
        else {
          if (m_Project.BeginAddProjectNodeFromCatalogue("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_ParentId, m_CatalogueNodeId, m_Triggersetdeviceaddress, m_Verbose, Project_AddProjectNodeFromCatalogue, null) == null) {
            //the async call was unsuccessafull
            if (State == enumActionState.ACTIVE) {//OnAddProjectNodeFromCatalogue was not triggert for us, so we do
              SetException(new QuaneVelExceptionInternalError("No async result returned from BeginAddProjectNodeFromCatalogue"));
              SetState(enumActionState.DONEERROR);
            }
          }
        }
      }
    }

    void Project_AddProjectNodeFromCatalogue(IAsyncResult result) {
      // A local copy is used because m_Project is cleared at the end of the callback and also on
      // dispose.
      IQuaneVelProject pwproject = m_Project;
      if (pwproject != null) {
        //get the result
        string newnodeid = "";
        try {
          newnodeid = pwproject.EndAddProjectNodeFromCatalogue(result);
          // An empty id with no recorded exception is treated as a user cancel, so Exception is
          // always set when the state becomes DONEERROR.
          if ((newnodeid == "") && (Exception == null)) {//User Cancel or error was set amatiacly by QuaneVel Kernel
            SetException(new PWID.Exceptions.QuaneVelExceptionUserCancel("Add device not possible"));
          }
        }
        catch (Exception excep) {
          SetException(excep);
        }
        if (newnodeid != "") {
          // The node is looked up by its new id; a lookup that returns null is still reported as
          // an error even though the add itself succeeded.
          m_NewDevice = pwproject.GetProjectNode(newnodeid);
          if (m_NewDevice == null) {
            SetException(new QuaneVelExceptionInternalError("New device not found"));
            SetState(enumActionState.DONEERROR);
          }
          else {
            SetState(enumActionState.DONESUCCESS);
          }
        }
        else {
          SetState(enumActionState.DONEERROR);
        }
      }
      // The project reference is released on every path, including when the callback ran after
      // dispose.
      m_Project = null;
    }

    void Project_AddProjectNodeFromClipboard(IAsyncResult result) {
      IQuaneVelProject pwproject = m_Project;
      if (pwproject != null) {
        //get the result
        string newnodeid = "";
        try {
          newnodeid = pwproject.EndAddProjectNodeFromClipboard(result);
          // This matches the catalogue callback: an empty id is turned into a user-cancel
          // exception.
          if ((newnodeid == "") && (Exception == null)) {//User Cancel or error was set amatiacly by QuaneVel Kernel
            SetException(new PWID.Exceptions.QuaneVelExceptionUserCancel("Add device not possible"));
          }
        }
        catch (Exception excep) {
          SetException(excep);
        }
        if (newnodeid != "") {
          m_NewDevice = pwproject.GetProjectNode(newnodeid);
          if (m_NewDevice == null) {
            SetException(new QuaneVelExceptionInternalError("New device not found"));
            SetState(enumActionState.DONEERROR);
          }
          else {
            SetState(enumActionState.DONESUCCESS);
          }
        }
        else {
          SetState(enumActionState.DONEERROR);
        }
      }
      m_Project = null;
    }
    #endregion

    #region private members
    private IQuaneVelCatalogueNode m_CatalogueNode = null;
    private IQuaneVelProjectNode m_NewDevice = null;
    private IQuaneVelProject m_Project = null;
    private bool m_Triggersetdeviceaddress = false;
    private IQuaneVelClipboardNode m_ClipboardNode = null;

    private string m_ParentId = "";
    private string m_CatalogueNodeId = "";
    private bool m_Verbose = true;

    #endregion
  }
}

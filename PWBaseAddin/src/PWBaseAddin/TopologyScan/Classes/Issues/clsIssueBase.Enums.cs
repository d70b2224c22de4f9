using PWBaseAddin.TopologyScan.Interfaces;
using System.Collections.Generic;

using PW = PWBaseAddin;

using PWBaseAddin.TopologyScan.Classes;

using System.Windows.Forms;
using Jigfdt.Fdt100;
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
  /// <summary>
  /// describes the type of issue
  /// </summary>
  public enum enumIssueType
  {
    /// <summary>
    /// issue of no relevance, used for testing purposes only
    /// </summary>
    NoIssue,

    /// <summary>
    /// Issue that holds a list of further entries.
    /// </summary>
    List,

    /// <summary>
    /// indicates that the node is currently scanned, this issue is automatically created by 
    /// sCan routine and automatically removed when scan finished
    /// Internal use only
    /// </summary>
    ScanActive,
    /// <summary>
    /// indicates that scan is not supported by the DTM
    /// </summary>
    ScanNotSupported,

    /// <summary>
    /// problem with DTM configuration
    /// </summary>
    DTMConfiguration,

    /// <summary>
    /// show DTM Configuration Dialog
    /// </summary>
    ShowDtmUi,

    /// <summary>
    /// shows communication problems with device (set address of device)
    /// </summary>
    DeviceMatch,

    /// <summary>
    /// problem with setting device address
    /// </summary>
    SetAddress,

    /// <summary>
    /// Issue shown to the user as a message box.
    /// </summary>
    MessageBox,

    MasterConfiguration
  }

  /// <summary>
  /// current action state of the issue
  /// </summary>
  public enum enumIssueState
  {
    /// <summary>
    /// issue is open
    /// </summary>
    Open,
    /// <summary>
    /// Set once the issue has been acted upon, so it is no longer open.
    /// </summary>
    Changed
  }
}

/*
 * Enumerations for topology nodes, covering scan state, node type, semantic identifier, semantic
 * match result and support level; each member takes an implicit value counting from zero in
 * declaration order, so reordering members changes their numeric values.
 */
using PW = PWBaseAddin;

using PWBaseAddin.TopologyScan.Classes.Issues;

namespace PWBaseAddin.TopologyScan.Classes
{
  public enum enumTopologyNodeScanState
  {
    Scanned,
    Issue,
    Changed,
    NotScanned,
    ScanActive
  }
  public enum enumTopologyNodeType
  {
    HostPc,
    ProjectGateway,
    ProjectDevice,
    ProjectChannel,
    ScanPlaceholder
  }

  public enum enumSemanticId
  {
    Undefined,
    Protocol,
    IdAddress,
    IdDeviceTag,
    IdSerialNumber,
    DTMName,
    DTMVendor,
    DTMDescription,
    DTMVersion,
    IDENTIFICATION,
    PERSISTENT,
    ADDITIONALINFO
  }

  public enum enumSemanticMatch
  {
    Info,

    NoMatch,
    Match,
    NotApplicable,
    NotAvailable
  }

  public enum enumSupportLevel
  {
    UserAdded,
    Ident,
    Specific,
    BlockSpecificProfile,
    Profile,
    Generic
  }
}

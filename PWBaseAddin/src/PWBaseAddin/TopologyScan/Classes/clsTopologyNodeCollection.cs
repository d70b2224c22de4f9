/*
 * Delegate signatures for topology events: node property changes, action activity toggles, issue
 * handling, scan progress carrying a node and message, scan start and finish, and per-node
 * actions.
 */
using PWBaseAddin.TopologyScan.Interfaces;
using Jigfdt.Fdt100;
namespace PWBaseAddin.TopologyScan.Classes
{
  public delegate void DelegateOnTopologyNodePropertyChange( object source );
  public delegate void DelegateOnActionActiveChange(object source, bool activeflag);
  public delegate void DelegateOnDoIssue(object source, PWBaseAddin.TopologyScan.Classes.Issues.clsIssueBase issue);
  public delegate void DelegateScanProgress( object source, clsTopologyNode node, int progress, string msg);
  public delegate void DelegateOnScanStarted(object source);
  public delegate void DelegateOnScanFinished(object source);
  public delegate void DelegateOnNodeAction(object source, clsTopologyNode node);
}

/*
 * Error log categories with explicit values, so their numbers stay fixed if members are reordered.
 */
using System.Windows.Forms;

using PW = PWBaseAddin;

using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using Jigfdt.Fdt100;

namespace PWBaseAddin.TopologyScan
{
  public enum enumErrorLogClass
  {
    ErrorLog = 0,
    UserMessage = 1,
    ScanError = 2
  }
}

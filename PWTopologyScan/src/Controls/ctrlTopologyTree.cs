/*
 * Declares the callback type raised with the tree node that was selected.
 */
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Interfaces;

namespace PWTopologyScan.Controls
{
    public delegate void DelegateOnNodeSelected(object source, clsTopologyNode node);
}

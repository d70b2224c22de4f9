using System;
using PWID.Enumerations;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;

namespace QuaneVelFrame
{
    /// <summary>
    /// IQuaneVelUIKernelAction: user actions on project, catalogue and clipboard nodes. The short forms
    /// start the kernel's action and give its invoke id ("" when nothing started); they do not wait, as
    /// the add-ins call them on the GUI thread. No parent (the host PC row selected) is the project root.
    /// </summary>
    public partial class frmMain
    {
        public IQuaneVelUIKernelAction Action => this;

        public string ProjectAddCatalogueNode(string invokeid, IQuaneVelProjectNode parent, IQuaneVelCatalogueNode node)
        {
            if (node == null) return "";
            m_PWBO.Project.BeginAddProjectNodeFromCatalogue(invokeid, parent == null ? "" : parent.Id, node.Id, ProjectDone, null);
            return invokeid;
        }

        public string ProjectAddClipboardNode(string invokeid, IQuaneVelProjectNode parent, IQuaneVelClipboardNode node)
        {
            if (node == null) return "";
            m_PWBO.Project.BeginAddProjectNodeFromClipboard(invokeid, parent == null ? "" : parent.Id, node.Id, ProjectDone, null);
            return invokeid;
        }

        public string ClipboardAddProjectNode(string invokeid, IQuaneVelProjectNode node)
        {
            if (node == null) return "";
            m_PWBO.Clipboard.BeginAddProjectNode(invokeid, node, ProjectDone, null);
            return invokeid;
        }

        /// <summary>
        /// Exchanges the node for the catalogue node selected in the kernel; the result is the new node.
        /// </summary>
        public IAsyncResult BeginExchangeProjectNode(string invokeid, IQuaneVelProjectNode node, AsyncCallback callback, object state)
        {
            return Run<IQuaneVelProjectNode>(callback, state, () =>
            {
                IQuaneVelCatalogueNode cat = m_PWBO.SelectedCatalogueNode;
                if (node == null || cat == null) return null;
                string id = m_PWBO.Project.EndExchangeProjectNode(m_PWBO.Project.BeginExchangeProjectNode(invokeid, node.Id, cat.Id, null, null));
                return m_PWBO.Project.GetProjectNode(id);
            });
        }
        public IQuaneVelProjectNode EndExchangeProjectNode(IAsyncResult asyncResult) => AsyncResultFactory.EndAction<IQuaneVelProjectNode>(asyncResult);

        public string DoProjectNodeAction(string invokeid, IQuaneVelProjectNode node, QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            if (node == null) return "";
            BeginDoProjectNodeAction(invokeid, node, typ, typinfo, true, null, null);
            return invokeid;
        }

        /// <summary>
        /// Shows the node's window for the type; a node without one starts the function itself. The
        /// result is the window id (or the node's reference id).
        /// </summary>
        public IAsyncResult BeginDoProjectNodeAction(string invokeid, IQuaneVelProjectNode node, QuaneVelEnumUserinterfaceType typ, string typinfo, bool verbose, AsyncCallback callback, object state)
        {
            return Run(callback, state, () =>
            {
                string id = ShowWindow(invokeid, node, typ, typinfo, null, null, false, false);
                // a device menu entry without a UI type but with an info is one of the device's functions (hide/show channels, a DTM function)
                if (typ == QuaneVelEnumUserinterfaceType.None && !string.IsNullOrEmpty(typinfo)) typ = QuaneVelEnumUserinterfaceType.QuaneVelEnumUserinterfaceType_DTMFunction;
                if (id == "" && node is IQuaneVelProjectNodeInt n) id = n.EndStartApplication(n.BeginStartApplication(typ, typinfo, null, null));
                return id;
            });
        }
    }
}

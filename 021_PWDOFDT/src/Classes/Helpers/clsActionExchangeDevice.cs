using System;
using System.Threading;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// Action to exchange a device incl. progress bar: a node of the new catalogue entry is created
    /// under the old node's parent and takes its tag, then the kernel removes the old node.
    /// </summary>
    internal class clsActionExchangeDevice : clsProgressAction
    {
        private clsPWDO m_PWDO;
        private IQuaneVelProjectNode m_OldNode;
        private IQuaneVelCatalogueNode m_CatalogueNode;
        private AsyncResult<IQuaneVelProjectNode> m_Result;

        public clsActionExchangeDevice(IQuaneVelUIKernel uikernel, clsPWDO pwdo, IQuaneVelProjectNode oldnode,
            IQuaneVelCatalogueNode cataloguenode, AsyncResult<IQuaneVelProjectNode> result)
            : base(uikernel, cataloguenode.Name)
        {
            m_PWDO = pwdo;
            m_OldNode = oldnode;
            m_CatalogueNode = cataloguenode;
            m_Result = result;
        }

        protected override void RunAction()
        {
            // The node creation may need the GUI thread, so it runs on a pool thread.
            ThreadPool.QueueUserWorkItem(Exchange);
        }

        private void Exchange(object state)
        {
            IQuaneVelProjectNode newnode = null;
            Exception exception = null;
            try
            {
                IQuaneVelDeviceInt pwdo = m_PWDO;
                IQuaneVelProjectNode parent = m_OldNode.Parents.Count > 0 ? m_OldNode.Parents[0] : null;
                SetProgress(0.5f, m_OldNode.Caption);
                newnode = pwdo.EndCreateNode(pwdo.BeginCreateNode(parent, m_CatalogueNode, false, null, null));
                if (newnode != null)
                {
                    newnode.EndSetTagname(newnode.BeginSetTagname(clsGuid.GetGuid(false), m_OldNode.Tagname, null, null));
                    m_PWDO.PWBO.Project.BeginRemoveProjectNode(clsGuid.GetGuid(false), m_OldNode.Id, null, null);
                }
            }
            catch (Exception ex)
            {
                exception = ex;
            }
            if (exception != null)
                m_Result.SetAsCompleted(exception, false);
            else
                m_Result.SetAsCompleted(newnode, false);
            Dispose();
        }

        protected override bool Dispose(bool disposing)
        {
            m_PWDO = null;
            m_OldNode = null;
            m_CatalogueNode = null;
            return base.Dispose(disposing);
        }
    }
}

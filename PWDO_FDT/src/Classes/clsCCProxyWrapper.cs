using System;
using OEMFDTContainer.Runtime;
using PWUtil5;

namespace PWDO_FDT.Classes
{
    /// <summary>
    /// Holds the container proxy of one project node: opened on first use, kept until
    /// DestroyProxy; a failed open is remembered in ErrorOccured.
    /// </summary>
    internal class clsCCProxyWrapper : IDisposable
    {
        private clsProjectNode m_ProjectNode;
        private IDTMProxy m_Proxy;

        internal clsCCProxyWrapper(clsProjectNode projectnode)
        {
            m_ProjectNode = projectnode;
        }

        internal bool ErrorOccured { get; private set; }

        internal IDTMProxy GetProxy()
        {
            Exception ex;
            return GetProxy(true, out ex);
        }

        /// <summary>With verbose a failure is reported to the error handler, else returned in exception.</summary>
        internal IDTMProxy GetProxy(bool verbose, out Exception exception)
        {
            exception = null;
            if (m_Proxy == null && m_ProjectNode != null && m_ProjectNode.DTMListItem != null)
            {
                try
                {
                    m_Proxy = m_ProjectNode.DTMListItem.OpenDTM();
                    ErrorOccured = false;
                }
                catch (Exception ex)
                {
                    ErrorOccured = true;
                    if (verbose)
                        m_ProjectNode.PWDO.PWBO.ErrorHandler.BeginAdd(clsGuid.GetGuid(false), m_ProjectNode, ex.Message, null, null);
                    else
                        exception = ex;
                }
            }
            return m_Proxy;
        }

        internal void DestroyProxy()
        {
            if (m_Proxy != null)
                m_Proxy.Dispose();
            m_Proxy = null;
        }

        internal void DestroyClass()
        {
            DestroyProxy();
            m_ProjectNode = null;
        }

        /// <summary>Ends one use; the proxy stays open for the node.</summary>
        public void Dispose()
        {
        }
    }
}

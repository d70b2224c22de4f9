using System;
using System.Threading;
using Fdt;
using Fdt.Communication;
using Fdt.Dtm.Network;
using Jigfdt.Fdt100;
using PWID.Enumerations;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// Action to exchange a device incl. progress bar: a node of the new catalogue entry is created
    /// under the old node's parent and takes its tag, the kernel removes the old node (waited for),
    /// then the new node takes the old node's bus address.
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
                    // The old node goes first, so its bus address is free for the new node.
                    string address = m_OldNode.Address;
                    IQuaneVelProject project = m_PWDO.PWBO.Project;
                    project.EndRemoveProjectNode(project.BeginRemoveProjectNode(clsGuid.GetGuid(false), m_OldNode.Id, null, null));
                    if (parent != null && address != "")
                        SetAddress(parent, newnode, address);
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

        /// <summary>
        /// Sets the address as the topology scan sets a found device's address: through the DTM
        /// above the channel (an FDT 2 parent takes it), else in the new DTM's parameters (under an
        /// FDT 1.2 channel). Where neither takes it, the node keeps what its parent gave it.
        /// </summary>
        private static void SetAddress(IQuaneVelProjectNode parent, IQuaneVelProjectNode newnode, string address)
        {
            if (parent.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel && parent.Parents.Count > 0)
                parent = parent.Parents[0];
            DeviceAddressInfo info = new DeviceAddressInfo(new Guid(newnode.Id));
            info.Address = new DeviceAddress { Address = address };
            if (newnode.CatalogueObject.RequiredProtocols.Count > 0)
                info.ProtocolId = new Guid(newnode.CatalogueObject.RequiredProtocols[0].Id);
            FdtList<DeviceAddressInfo> list = new FdtList<DeviceAddressInfo>();
            list.Add(info);
            IAsyncResult result = parent.BeginSetChildAddress(newnode.Id, list, null, null);
            if (result != null && parent.EndSetChildAddress(result))
                return;
            IDtmParameter parameter = newnode.EndGetObjectPointer(newnode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null)) as IDtmParameter;
            string pars = parameter != null ? parameter.GetParameters("FDT") : "";
            if (pars != "")
            {
                clsXml xml = new clsXml();
                xml.XmlStream = pars;
                // MasterSlaveBus busAddress first, then SlaveAddress slaveAddress.
                string name = "busAddress";
                System.Xml.XmlElement element = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus", null);
                if (element == null || !element.HasAttribute(name))
                {
                    name = "slaveAddress";
                    element = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress", null);
                }
                if (element != null && element.HasAttribute(name))
                {
                    element.Attributes[name].Value = address;
                    parameter.SetParameters("FDT", xml.OuterXml);
                }
            }
            newnode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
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

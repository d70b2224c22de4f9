// Stand-in DTMs: the FDT 1.2 diagnosis paths. The gateway's channel carries HART command 0 (the device status
// byte) for the frame (IFdtCommunication); the FDT 1.2.1 device offers its NE 107 state as the DeviceState item
// (IDtmSingleDeviceDataAccess). Answers come on a pool thread, as from a real DTM.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Threading;
using System.Xml.Linq;
using Fdt.Dtm;
using Jigfdt.Fdt100;

namespace StandInDtms
{
    public class FdtChannels : List<IFdtChannel>, IFdtChannelCollection
    {
        IFdtChannel IFdtChannelCollection.this[object index] { get { return this[Convert.ToInt32(index) - 1]; } }   // 1-based, as FDT collections
    }

    /// <summary>The FDT 1.2 gateway's channel: connects to the device at a short address and carries its commands.</summary>
    public class HartFdtChannel : IFdtChannel, IFdtCommunication, IFdtChannelScan
    {
        private const string Fdt = "<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">";
        private readonly HartGatewayBase m_Gateway;
        private readonly Dictionary<string, Tuple<string, IFdtCommunicationEvents>> m_Connections = new Dictionary<string, Tuple<string, IFdtCommunicationEvents>>();
        internal HartFdtChannel(HartGatewayBase gateway) { m_Gateway = gateway; }

        public string GetChannelPath() { return m_Gateway.DtmId + "/HART Channel 1"; }

        /// <summary>FDT 1.2.1 scan: the devices on the bus, answered to the container's IDtmScanEvents.</summary>
        public bool ScanRequest(string invokeId, string protocolId)
        {
            IDtmScanEvents events = m_Gateway.Container as IDtmScanEvents;
            if (events == null) return false;
            ThreadPool.QueueUserWorkItem(_ => events.OnScanResponse(invokeId, "<FDT xmlns=\"x-schema:FDTHARTScanIdentSchema.xml\"><ScanIdentifications>"
                + string.Concat(m_Gateway.Scan("HART Channel 1").Select(d => "<ScanIdentification shortAddress=\"" + d.Address.Address + "\" tag=\"" + SecurityElement.Escape(d.Tag.Value)
                    + "\" manufacturerId=\"" + SecurityElement.Escape(d.ManufacturerId.Value) + "\" deviceTypeId=\"" + SecurityElement.Escape(d.DeviceTypeId.Value) + "\"/>"))
                + "</ScanIdentifications></FDT>"));
            return true;
        }

        /// <summary>
        /// Only reports success: a queued scan answer is still sent, whereas an FDT channel's
        /// CancelAction stops the pending request.
        /// </summary>
        public bool CancelAction(string invokeId) { return true; }

        private static string Attribute(string xml, string name)
        {
            return XDocument.Parse(xml).Descendants().Select(e => (string)e.Attribute(name)).FirstOrDefault(v => v != null);
        }

        private Tuple<string, IFdtCommunicationEvents> Connection(string reference)
        {
            Tuple<string, IFdtCommunicationEvents> c;
            lock (m_Connections) m_Connections.TryGetValue(reference ?? "", out c);
            return c;
        }

        public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string xmlDocument)
        {
            string reference = Guid.NewGuid().ToString("N");
            lock (m_Connections) m_Connections[reference] = Tuple.Create(Attribute(xmlDocument, "shortAddress") ?? "0", callBack);
            ThreadPool.QueueUserWorkItem(_ => callBack.OnConnectResponse(invokeId, Fdt + "<ConnectResponse communicationReference=\"" + reference + "\"/></FDT>"));
            return true;
        }

        /// <summary>DataExchangeRequest commandNumber: the device's answer; command 0 gives its status byte.</summary>
        public bool TransactionRequest(string invokeId, string xmlDocument)
        {
            string reference = Attribute(xmlDocument, "communicationReference");
            Tuple<string, IFdtCommunicationEvents> c = Connection(reference);
            if (c == null) return false;
            string command = Attribute(xmlDocument, "commandNumber");
            ThreadPool.QueueUserWorkItem(_ =>
            {
                int status;
                // Any command number but 0 gets an error answer from the bus, so its response
                // carries no Status; in HART every response holds the device status, and command 0
                // returns the device's identification as well.
                string answer = m_Gateway.Transaction(null, c.Item1, "CMD" + command);
                c.Item2.OnTransactionResponse(invokeId, Fdt + "<DataExchangeResponse commandNumber=\"" + command + "\" communicationReference=\"" + reference + "\">"
                    + (int.TryParse(answer, out status) ? "<Status deviceStatus=\"" + status + "\"/>" : "") + "</DataExchangeResponse></FDT>");
            });
            return true;
        }

        public bool DisconnectRequest(string invokeId, string xmlDocument)
        {
            string reference = Attribute(xmlDocument, "communicationReference");
            Tuple<string, IFdtCommunicationEvents> c = Connection(reference);
            if (c == null) return false;
            lock (m_Connections) m_Connections.Remove(reference);
            ThreadPool.QueueUserWorkItem(_ => c.Item2.OnDisconnectResponse(invokeId, Fdt + "<DisconnectResponse communicationReference=\"" + reference + "\"/></FDT>"));
            return true;
        }

        public void Abort(string communicationReference)
        {
            lock (m_Connections) m_Connections.Remove(communicationReference.StartsWith("<") ? Attribute(communicationReference, "communicationReference") ?? "" : communicationReference);
        }
    }

    /// <summary>HART device (FDT 1.2.1): its NE 107 state, read from the device, as the item DeviceState.</summary>
    public class HartDeviceFdt121 : HartDeviceFdt12, IDtmSingleDeviceDataAccess
    {
        private const string Items = "<FDT xmlns=\"x-schema:DTMItemListSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">";
        private static readonly Dictionary<StatusFlag, int> s_DeviceState = new Dictionary<StatusFlag, int>
        {
            { StatusFlag.Ok, 7 }, { StatusFlag.FunctionCheck, 1 }, { StatusFlag.OutOfService, 3 }, { StatusFlag.Failure, 4 },
        };

        public override OEMFDTContainer.Runtime.Hosting.DtmDeviceType[] DeviceTypes { get { return new[] { Type("6F1C2A10-0005-4D4E-9A51-3C0A7E1B2001", "HART Device 1.2.1", false, "HART device with its device state (FDT 1.2.1)") }; } }

        private IDtmSingleDeviceDataAccessEvents Events { get { return Site.Container as IDtmSingleDeviceDataAccessEvents; } }

        public bool ItemListRequest(string invokeId)
        {
            IDtmSingleDeviceDataAccessEvents events = Events;
            if (events == null) return false;
            ThreadPool.QueueUserWorkItem(_ => events.OnItemListResponse(invokeId, Items + "<DtmItemInfoList><DtmItemInfo fdt:id=\"DeviceState\" name=\"DeviceState\">"
                + "<fdt:SemanticInformation semanticId=\"DeviceState\" applicationDomain=\"QuaneVel\"/></DtmItemInfo></DtmItemInfoList></FDT>"));
            return true;
        }

        public bool ReadRequest(string invokeId, string itemSelectionList)
        {
            IDtmSingleDeviceDataAccessEvents events = Events;
            if (events == null) return false;
            ThreadPool.QueueUserWorkItem(_ =>
            {
                string item;
                try { item = "<fdt:Variant><fdt:NumberData number=\"" + s_DeviceState[ReadStatus()] + "\"/></fdt:Variant><TimeStamp fdt:time=\"" + DateTime.Now.ToString(CultureInfo.CurrentCulture) + "\"/>"; }
                catch (Exception e) { item = "<ItemError><fdt:CommunicationError communicationError=\"" + SecurityElement.Escape(e.Message) + "\"/></ItemError>"; }
                events.OnReadResponse(invokeId, Items + "<DtmItemList><DtmItem fdt:id=\"DeviceState\">" + item + "</DtmItem></DtmItemList></FDT>");
            });
            return true;
        }

        public bool CancelRequest(string invokeId) { return true; }
    }
}

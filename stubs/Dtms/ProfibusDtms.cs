// Stand-in DTMs (devices), FDT 1.2: a Profibus DP-V1 gateway whose channel carries connect, read and write by slot and
// index to the simulated PA bus (ProfibusBus.cs) for the frame (IFdtCommunication), and a PA device (Profibus protocol)
// whose data set holds its DIAGNOSIS (upload reads it from the device, download writes it). Answers come on a pool thread.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using Jigfdt.Fdt100;
using OEMFDTContainer.Runtime.Hosting;

namespace StandInDtms
{
    public class ProfibusGatewayFdt12 : HartDtmBase, IDtm, IDtmChannel, IDtmDocumentation
    {
        public static readonly Guid ProfibusProtocol = new Guid("036D1499-387B-11D4-86E1-00E0987270B9");
        private ProfibusFdtChannel m_Channel;
        public override void Init(IDtmSite site, int deviceType) { base.Init(site, deviceType); if (!Values.ContainsKey("Tag")) Tag = ""; }
        public IFdtChannelCollection GetChannels() { return new FdtChannels { m_Channel ?? (m_Channel = new ProfibusFdtChannel(this)) }; }
        public override string Transaction(string channelId, string address, string request) { return ProfibusBus.Execute(address, request); }

        /// <summary>Reads the directory header (slot 1, index 0) at the address: an error answer means no device is there.</summary>
        public override void Connect(string channelId, string address)
        {
            string answer = ProfibusBus.Execute(address, "READ 1 0");
            if (answer.StartsWith("ERROR")) throw new InvalidOperationException(answer);
        }
        public override DtmDeviceType[] DeviceTypes { get { return new[] { ProfibusType("6F1C2A10-0008-4D4E-9A51-3C0A7E1B2001", "Profibus Gateway", true, "Profibus DP-V1 gateway with one PA channel (FDT 1.2)") }; } }

        internal static DtmDeviceType ProfibusType(string id, string name, bool comm, string description)
        {
            return new DtmDeviceType { Id = new Guid(id), Name = name, Vendor = "Stand-in Devices", Version = "1.0", Description = description, Protocol = ProfibusProtocol, ProtocolName = "Profibus DP/V1", IsCommunication = comm, Channels = comm ? new[] { "Profibus Channel 1" } : new string[0] };
        }
    }

    /// <summary>The gateway's channel: a connect to a bus address gives a communication reference; read and write requests go to that device.</summary>
    public class ProfibusFdtChannel : IFdtChannel, IFdtCommunication
    {
        private const string Fdt = "<FDT xmlns=\"x-schema:FDTProfibusDPV1CommunicationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">";
        private readonly ProfibusGatewayFdt12 m_Gateway;
        private readonly Dictionary<string, Tuple<string, IFdtCommunicationEvents>> m_Connections = new Dictionary<string, Tuple<string, IFdtCommunicationEvents>>();
        internal ProfibusFdtChannel(ProfibusGatewayFdt12 gateway) { m_Gateway = gateway; }

        public string GetChannelPath() { return m_Gateway.DtmId + "/Profibus Channel 1"; }

        private static XElement Request(string xml) { return XDocument.Parse(xml).Root.Elements().First(); }

        private Tuple<string, IFdtCommunicationEvents> Connection(string reference)
        {
            Tuple<string, IFdtCommunicationEvents> c;
            lock (m_Connections) m_Connections.TryGetValue(reference ?? "", out c);
            return c;
        }

        public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string xmlDocument)
        {
            string reference = Guid.NewGuid().ToString("N");
            lock (m_Connections) m_Connections[reference] = Tuple.Create((string)Request(xmlDocument).Attribute("busAddress"), callBack);
            ThreadPool.QueueUserWorkItem(_ => callBack.OnConnectResponse(invokeId, Fdt + "<ConnectResponse communicationReference=\"" + reference + "\"/></FDT>"));
            return true;
        }

        /// <summary>ReadRequest / WriteRequest slot index: the device's answer as ReadResponse (CommunicationData byteArray) or WriteResponse, an error as errorCode.</summary>
        public bool TransactionRequest(string invokeId, string xmlDocument)
        {
            XElement request = Request(xmlDocument);
            string reference = (string)request.Attribute("communicationReference");
            Tuple<string, IFdtCommunicationEvents> c = Connection(reference);
            if (c == null) return false;
            bool read = request.Name.LocalName == "ReadRequest";
            string slotIndex = (string)request.Attribute("slot") + " " + (string)request.Attribute("index");
            string command = read ? "READ " + slotIndex : "WRITE " + slotIndex + " " + (string)request.Elements().Single().Attribute("byteArray");
            ThreadPool.QueueUserWorkItem(_ =>
            {
                string answer = m_Gateway.Transaction(null, c.Item1, command);
                string name = read ? "ReadResponse" : "WriteResponse";
                string error = answer.StartsWith("ERROR") ? " errorCode=\"80b0\"" : "";
                c.Item2.OnTransactionResponse(invokeId, Fdt + "<" + name + " slot=\"" + request.Attribute("slot").Value + "\" index=\"" + request.Attribute("index").Value
                    + "\" communicationReference=\"" + reference + "\"" + error + ">" + (read && error == "" ? "<fdt:CommunicationData byteArray=\"" + answer + "\"/>" : "") + "</" + name + "></FDT>");
            });
            return true;
        }

        public bool DisconnectRequest(string invokeId, string xmlDocument)
        {
            string reference = (string)Request(xmlDocument).Attribute("communicationReference");
            Tuple<string, IFdtCommunicationEvents> c = Connection(reference);
            if (c == null) return false;
            lock (m_Connections) m_Connections.Remove(reference);
            ThreadPool.QueueUserWorkItem(_ => c.Item2.OnDisconnectResponse(invokeId, Fdt + "<DisconnectResponse communicationReference=\"" + reference + "\"/></FDT>"));
            return true;
        }

        public void Abort(string communicationReference)
        {
            lock (m_Connections) m_Connections.Remove(communicationReference.StartsWith("<") ? (string)Request(communicationReference).Attribute("communicationReference") ?? "" : communicationReference);
        }
    }

    /// <summary>PA device: tag and bus address as parameters (HartDeviceFdt12); its data set's Diagnosis is the physical block's DIAGNOSIS (hex).</summary>
    public class PaDeviceFdt12 : HartDeviceFdt12
    {
        private const string Diagnosis = "0 29";   // physical block at slot 0, index 16; DIAGNOSIS is its parameter 13

        public override void Init(IDtmSite site, int deviceType)
        {
            base.Init(site, deviceType);
            Values = new Dictionary<string, string> { { "Tag", "" }, { "Diagnosis", "00000000" } };
            Address = ProfibusBus.DeliveryAddress;
        }

        public override bool Upload() { Values["Diagnosis"] = Answer(Site.Transaction("READ " + Diagnosis)); return true; }
        public override bool Download() { Answer(Site.Transaction("WRITE " + Diagnosis + " " + Values["Diagnosis"])); return true; }

        private static string Answer(string answer)
        {
            if (answer.StartsWith("ERROR")) throw new InvalidOperationException(answer);
            return answer;
        }

        public override DtmDeviceType[] DeviceTypes { get { return new[] { ProfibusGatewayFdt12.ProfibusType("6F1C2A10-0009-4D4E-9A51-3C0A7E1B2001", "PA Device", false, "Profibus PA device, profile 3.02 (FDT 1.2)") }; } }
    }
}

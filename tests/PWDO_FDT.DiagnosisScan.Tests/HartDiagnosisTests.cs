/*
 * Tests the HART and FDT 2 diagnosis scan components with no frame running. Project nodes are Moq
 * mocks whose object pointer is a fake, and each result comes from an AsyncResult through
 * AsyncResultFactory.EndAction. For HART, the device node's parent is a channel node, and that
 * node's parent is a gateway node whose pointer is FakeChannel. The component connects, sends
 * command 0 with the connection's reference and disconnects, and the status in the fake's answer
 * decides the state. For FDT 2, FakeDtm2 reports a failed status and the mock's calls are counted.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Jigfdt.Fdt100;
using Moq;
using PWDO_FDT.DiagnosisScan;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using Xunit;

namespace PWDO_FDT.DiagnosisScan.Tests
{
    /// <summary>
    /// The HART scan component over a test double of the gateway's FDT channel: the channel answers
    /// Connect with a reference and command 0 with the device status the test gives. The FDT 2 component of a
    /// HART device over a test double of its DTM.
    /// </summary>
    public class HartDiagnosisTests
    {
        /// <summary>
        /// The namespace attribute put on the root element of every fake response.
        /// </summary>
        const string Ns = "xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\"";

        /// <summary>
        /// Is also its own channel collection of one: any index and the enumeration give back this
        /// same channel.
        /// </summary>
        class FakeChannel : IFdtChannel, IFdtCommunication, IDtmChannel, IFdtChannelCollection
        {
            /// <summary>
            /// Written in decimal into the deviceStatus attribute of each transaction response, so
            /// 0x90 becomes "144".
            /// </summary>
            public int DeviceStatus;
            /// <summary>
            /// The request XML documents in the order they came in: connect, then the transaction,
            /// then disconnect.
            /// </summary>
            public List<string> Requests = new List<string>();
            IFdtCommunicationEvents m_CallBack;

            public string GetChannelPath() { return "Gateway/Channel1"; }
            public IFdtChannelCollection GetChannels() { return this; }
            public int Count { get { return 1; } }
            public IFdtChannel this[object index] { get { return this; } }
            public IEnumerator GetEnumerator() { yield return this; }

            public bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string xmlDocument)
            {
                // TransactionRequest answers through this stored callback, so ConnectRequest has
                // to come first.
                m_CallBack = callBack;
                Requests.Add(xmlDocument);
                // Answers within the call, before it returns, with the communication reference
                // REF1.
                callBack.OnConnectResponse(invokeId, "<FDT " + Ns + "><ConnectResponse communicationReference=\"REF1\"/></FDT>");
                return true;
            }

            public bool TransactionRequest(string invokeId, string xmlDocument)
            {
                Requests.Add(xmlDocument);
                m_CallBack.OnTransactionResponse(invokeId, "<FDT " + Ns + "><DataExchangeResponse><Status deviceStatus=\"" + DeviceStatus + "\"/></DataExchangeResponse></FDT>");
                return true;
            }

            public bool DisconnectRequest(string invokeId, string xmlDocument)
            {
                Requests.Add(xmlDocument);
                // A disconnect is only recorded and gets no response callback.
                return true;
            }

            public void Abort(string communicationReference) { }
        }

        /// <summary>
        /// Builds a mocked node with a caption, a type and parents. BeginGetObjectPointer, with any
        /// id and a null callback and state, returns one shared IAsyncResult, and ending that
        /// result returns the pointer.
        /// </summary>
        static Mock<IQuaneVelProjectNode> Node(string caption, QuaneVelEnumProjectNodeTyp typ, object pointer, params IQuaneVelProjectNode[] parents)
        {
            var node = new Mock<IQuaneVelProjectNode>();
            var ar = new Mock<IAsyncResult>().Object;
            node.Setup(n => n.Caption).Returns(caption);
            node.Setup(n => n.NodeTyp).Returns(typ);
            node.Setup(n => n.Parents).Returns(new ReadOnlyCollection<IQuaneVelProjectNode>(parents));
            node.Setup(n => n.BeginGetObjectPointer(It.IsAny<string>(), null, null)).Returns(ar);
            node.Setup(n => n.EndGetObjectPointer(ar)).Returns(pointer);
            return node;
        }

        [Theory]
        [InlineData(0x00, QuaneVelEnumProjectNodeDiagnosisState.OK)]
        [InlineData(0x01, QuaneVelEnumProjectNodeDiagnosisState.OutOfService)]
        [InlineData(0x10, QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired)]
        [InlineData(0x80, QuaneVelEnumProjectNodeDiagnosisState.Failure)]
        [InlineData(0x40, QuaneVelEnumProjectNodeDiagnosisState.OK)]
        [InlineData(0x81, QuaneVelEnumProjectNodeDiagnosisState.Failure)]
        [InlineData(0x90, QuaneVelEnumProjectNodeDiagnosisState.Failure)]
        public void DeviceStatusBitsGiveTheDiagnosisState(int status, QuaneVelEnumProjectNodeDiagnosisState expected)
        {
            FakeChannel channel = new FakeChannel { DeviceStatus = status };
            // The chain is device, then Channel1 (with no pointer), then Gateway, whose pointer is
            // the fake channel.
            var gateway = Node("Gateway", QuaneVelEnumProjectNodeTyp.Device, channel);
            var comm = Node("Channel1", QuaneVelEnumProjectNodeTyp.Channel, null, gateway.Object);
            var device = Node("Device", QuaneVelEnumProjectNodeTyp.Device, new object(), comm.Object);

            DiagnosisScanComponentHart component = new DiagnosisScanComponentHart(device.Object);
            // An AsyncResult with no callback or state. The component completes it, and EndAction
            // then gives its item.
            AsyncResult<QuaneVelDiagnosisDataItem> result = new AsyncResult<QuaneVelDiagnosisDataItem>(null, null);
            // The item's time stamp must not be earlier than this.
            DateTime before = DateTime.Now;
            component.StartDiagnosisUpdate(result);
            QuaneVelDiagnosisDataItem item = AsyncResultFactory.EndAction<QuaneVelDiagnosisDataItem>(result);

            Assert.Equal(expected, item.State);
            Assert.Same(device.Object, item.Node);
            Assert.True(item.TimeStamp >= before);
            // connect, command 0 with the connection's reference, disconnect
            Assert.Equal(3, channel.Requests.Count);
            // The second request is command 0 and carries the REF1 reference from the connect
            // response.
            Assert.Contains("commandNumber=\"0\" communicationReference=\"REF1\"", channel.Requests[1]);
            Assert.Contains("DisconnectRequest", channel.Requests[2]);
        }

        /// <summary>
        /// Is its own online operations object and has neither channels nor hardware information.
        /// </summary>
        class FakeDtm2 : Fdt.Dtm.IDtm, Fdt.Dtm.IOnlineOperation
        {
            public Fdt.Dtm.Channels.IChannels Channels { get { return null; } }
            public Fdt.Dtm.IHardwareInformation HardwareInformation { get { return null; } }
            public Fdt.Dtm.IOnlineOperation OnlineOperations { get { return this; } }

            public IAsyncResult BeginReadDeviceStatus(Fdt.ProgressCallback<Fdt.Dtm.DeviceStatus> progressCallback, AsyncCallback callback, object asyncState)
            {
                // Runs the read as an asynchronous delegate call that always reports a Failure
                // status.
                Func<Fdt.Dtm.DeviceStatus> read = () => new Fdt.Dtm.DeviceStatus { StatusFlag = Fdt.Dtm.StatusFlag.Failure };
                return read.BeginInvoke(callback, asyncState);
            }

            public Fdt.Dtm.DeviceStatus EndReadDeviceStatus(IAsyncResult result)
            {
                // Takes the delegate back from the delegate's async result to end the call with
                // EndInvoke.
                return ((Func<Fdt.Dtm.DeviceStatus>)((System.Runtime.Remoting.Messaging.AsyncResult)result).AsyncDelegate).EndInvoke(result);
            }
        }

        [Fact]
        public void Fdt2ReadReleasesEachObjectPointerOnce()
        {
            // A device node with no parents, whose pointer is the fake FDT 2 DTM.
            var device = Node("Device 2", QuaneVelEnumProjectNodeTyp.Device, new FakeDtm2());
            AsyncResult<QuaneVelDiagnosisDataItem> result = new AsyncResult<QuaneVelDiagnosisDataItem>(null, null);
            new DiagnosisScanComponentFdt2(device.Object).StartDiagnosisUpdate(result);

            Assert.Equal(QuaneVelEnumProjectNodeDiagnosisState.Failure, AsyncResultFactory.EndAction<QuaneVelDiagnosisDataItem>(result).State);
            // The mock must record as many BeginReleaseObjectPointer calls as
            // BeginGetObjectPointer calls.
            Assert.Equal(device.Invocations.Count(i => i.Method.Name == "BeginGetObjectPointer"), device.Invocations.Count(i => i.Method.Name == "BeginReleaseObjectPointer"));
        }
    }
}

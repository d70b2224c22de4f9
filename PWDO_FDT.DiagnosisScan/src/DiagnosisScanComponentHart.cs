using System;
using System.Text;
using System.Xml;

using PWUtil5;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Classes;
using PWID.Exceptions;

using Jigfdt.Fdt100;


namespace PWDO_FDT.DiagnosisScan
{
    /// <remarks>
    /// Diagnosis scan component for devices connected over HART.
    /// </remarks>
    public class DiagnosisScanComponentHart : DiagnosisScanComponentProtocolBase
    {
        #region Constants

        /// <summary>
        /// The command number for the Hart diagnosis scan
        /// </summary>
        private const uint CHART_DIAGNOSIS_SCAN_COMMAND_NUMBER = 0;

        /// <summary>
        /// The status bits in the Hart telegram.
        /// </summary>
        private enum HartStatusBits : int
        {
            /// <summary>
            /// Masks on the deviceStatus attribute value: bit 0, bit 4 and bit 7.
            /// </summary>
            OutOfSpecification = 0x00000001,
            CheckFunction = 0x00000010,
            Failure = 0x00000080
        };

        #endregion Constants

        #region Constructor

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">Project manager node</param>
        public DiagnosisScanComponentHart(IQuaneVelProjectNode node)
            : base(node)
        {
        }

        #endregion Constructor

        #region DiagnosisComponentProtocolBase Members

        /// <summary>
        /// Gets the unique identifier string of the protocol.
        /// </summary>
        protected override string ProtocolId
        {
            get
            {
                // Protocol identifier passed with the connect request; it must keep this exact
                // value.
                return "036D1498-387B-11D4-86E1-00E0987270B9";
            }
        }

        /// <summary>
        /// Creates the protocol specific part of the Abort service request message.
        /// </summary>
        /// <param name="communicationReference">The communication reference returned
        ///     from the ConnectResponse message.</param>
        /// <returns>The Abort service request message.</returns>
        protected override string CreateProtocolSpecificAbort(string communicationReference)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("<?xml version=\"1.0\"?>");
            sb.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" " +
                "xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            sb.Append("<Abort");
            // Without a communication reference the Abort element is sent without the attribute.
            if (!String.IsNullOrEmpty(communicationReference))
            {
                sb.Append(" communicationReference=\"" + communicationReference + "\"/>");
            }
            else
            {
                sb.Append("/>");
            }
            sb.Append("</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Creates the protocol specific part of the Connect service request message.
        /// </summary>
        /// <param name="fdtTag">The tag attribute of the DtmDevice child element of the
        ///     FDT element of the Connect service.</param>
        /// <param name="slaveAddress">The slaveaddress in the bus > subnode of communication description.</param>
        /// <returns>The Connect service request message.</returns>
        protected override string CreateProtocolSpecificConnectRequest(string fdtTag, int slaveAddress)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("<?xml version=\"1.0\"?>");
            sb.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" " +
                "xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            // The tag and address are inserted as they are, without XML escaping.
            sb.Append("<ConnectRequest fdt:tag=\"" + fdtTag + "\">");
            sb.Append("<ShortAddress shortAddress=\"" + slaveAddress + "\"/>");
            sb.Append("</ConnectRequest>");
            sb.Append("</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Creates the protocol specific part of the Disconnect service request message.
        /// </summary>
        /// <param name="communicationReference">The communication reference returned
        ///     from the ConnectResponse message.</param>
        /// <returns>The Disconnect service request message.</returns>
        protected override string CreateProtocolSpecificDisconnectRequest(string communicationReference)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("<?xml version=\"1.0\"?>");
            sb.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" " +
                "xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            sb.Append("<DisconnectRequest communicationReference=\"" + communicationReference + "\"/>");
            sb.Append("</FDT>");

            return sb.ToString();
        }

        #endregion DiagnosisComponentProtocolBase Members

        #region Hart Specific Members

        /// <summary>
        /// Creates the Data Exchange service request message that reads the device status.
        /// </summary>
        /// <returns>Data exchange service request message.</returns>
        private string CreateDiagnosisTransactionRequest(string communicationReference)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("<?xml version=\"1.0\"?>");
            sb.Append("<FDT xmlns=\"x-schema:FDTHARTCommunicationSchema.xml\" " +
                "xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            sb.Append("<DataExchangeRequest commandNumber=\"" + CHART_DIAGNOSIS_SCAN_COMMAND_NUMBER +
                "\" communicationReference=\"" + communicationReference + "\"/>");
            sb.Append("</FDT>");

            return sb.ToString();
        }

        #endregion Hart Specific Members

        #region DiagnosisComponentProtocolBase Members

        /// <summary>
        /// Handles the response on a connect request.
        /// </summary>
        /// <param name="response">The response on the connect request.</param>
        /// <param name="communicationReference">The communication reference of the connection.</param>
        /// <returns>True if succesfull, or else false.</returns>
        protected override bool OnConnectResponse(string response, string communicationReference)
        {
            // A successful connect leads straight into the status read; a false return finishes
            // the update without data.
            return this.TransactionRequest(CreateDiagnosisTransactionRequest(communicationReference));
        }

        /// <summary>
        /// Handles the response on a transaction request.
        /// </summary>
        /// <param name="response">The response on the transaction request.</param>
        /// <returns>True if succesfull, or else false.</returns>
        override protected bool OnTransactionResponse(string response)
        {
            bool retValue = false;
            QuaneVelDiagnosisDataItem diagdata = null;
            Exception tmpEx = null;
            try
            {
                clsXml xml = new clsXml();
                XmlElement node = null;
                xml.XmlStream = response;
                // If the Status element is missing, diagdata stays null and the update finishes
                // without a diagnosis item.
                node = xml.SelectSingleNode("x:FDT/x:DataExchangeResponse/x:Status") as XmlElement;
                if (node != null)
                {
                    int deviceStatus = clsXml.GetAttributeValue(node, "deviceStatus", 0);
                    diagdata = new QuaneVelDiagnosisDataItem(
                        ProjectNode, GetDiagnosisState(deviceStatus), DateTime.Now);
                }
                // The disconnect is sent before the update is finished; a failure there is passed
                // on as the exception of the update.
                DisconnectRequest();
            }
            catch (Exception ex)
            {
                tmpEx = ex;
            }
            this.FinishDiagnosisUpdate(diagdata, tmpEx);
            // Always true because FinishDiagnosisUpdate has already been called here, so the
            // caller must not finish it again.
            retValue = true;

            return retValue;
        }

        #endregion DiagnosisComponentProtocolBase Members

        #region Private and Protected Member Functions

        /// <summary>
        /// Retrieves the diagnosis State.
        /// </summary>
        /// <param name="statusValue">Status value of response</param>
        /// <returns>DIAGNOSIS_STATE enumerator</returns>
        private QuaneVelEnumProjectNodeDiagnosisState GetDiagnosisState(int statusValue)
        {
            QuaneVelEnumProjectNodeDiagnosisState retValue = QuaneVelEnumProjectNodeDiagnosisState.Unknown;

            //Check for the "maintanance", "failure" or "out of specification"
            if (
                (statusValue & (Int32)HartStatusBits.OutOfSpecification) == 0 &&
                (statusValue & (Int32)HartStatusBits.CheckFunction) == 0 &&
                (statusValue & (Int32)HartStatusBits.Failure) == 0)
            {
                return QuaneVelEnumProjectNodeDiagnosisState.OK;
            }
            else if ((statusValue & (Int32)HartStatusBits.Failure) != 0)
            {
                return QuaneVelEnumProjectNodeDiagnosisState.Failure;
            }
            else if ((statusValue & (Int32)HartStatusBits.OutOfSpecification) != 0)
            {
                return QuaneVelEnumProjectNodeDiagnosisState.OutOfService;
            }
            else if ((statusValue & (Int32)HartStatusBits.CheckFunction) != 0)
            {
                return QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired;
            }

            // Never reached, since any value that is not OK has at least one of the three bits
            // set.
            return retValue;
        }

        #endregion Private and Protected Member Functions
    }
}

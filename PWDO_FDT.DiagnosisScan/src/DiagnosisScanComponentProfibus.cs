#region Using Directives 

using System;
using System.Linq;
using System.Text;
using System.Xml;

using PWID.Classes;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.Interfaces;

using PWUtil5;

#endregion

namespace PWDO_FDT.DiagnosisScan
{
    /// <summary>
    /// This class handles communication sequences for diagnosis scan of profibus devices.
    /// </summary>
    public class DiagnosisScanComponentProfibus : DiagnosisScanComponentProtocolBase
    {
        #region Private Constants


        /// <summary>
        /// Constant to indicate the communication API to use ( 0= Profibus DPV0 API )
        /// </summary>
        private const int CAPI = 0;


        /// <summary>
        /// The constant number of the directory object
        /// </summary>
        private const int CNUM_DIR_OBJ = 4;


        /// <summary>
        /// The constant number of the composite list directory entry
        /// </summary>
        private const int CNUM_COMP_LIST_DIR_ENTRY = 10;

        /// <summary>
        /// The slot to use to read the directory (slot 1, acyclic communication)
        /// </summary>
        private const int CDIRECTORY_SLOT = 1;

        /// <summary>
        /// The index of the first directory entry
        /// </summary>
        private const int CDIRECTORY_START_INDEX = 0;

        /// <summary>
        /// The physical block slot number
        /// </summary>
        private const int CPHYSICAL_BLOCK_SLOT = 0;

        /// <summary>
        /// The index of the first parameter in the physical block
        /// </summary>
        private const int CPHYSICAL_BLOCK_FIRST_PARAM_INDEX = 16;

        /// <summary>
        /// The relative index of the block object (object that describes the physical block)
        /// </summary>
        private const int CBLOCK_OBJECT_RELATIVE_INDEX = 0;

        /// <summary>
        /// The relative index of the diagnosis 
        /// </summary>
        private const int CDIAGNOSIS_RELATIVE_INDEX = 13;

        /// <summary>
        /// The relative index of the PA profile revision number of the device
        /// </summary>
        private const int CPROFILE_REV_NUMBER_MAIN_INDEX = 12;


        /// <summary>
        /// The XPath to the root node of a read response containing communication data.
        /// </summary>
        private const string CCOMMUNICATION_DATA_XPATH_READ_RESPONSE = @"x:FDT/x:ReadResponse/fdt:CommunicationData";

        /// <summary>
        /// The XPath to the root node of a write response containing communication data.
        /// </summary>
        private const string CWRITE_RESPONSE_NODE_XPATH = @"x:FDT/x:WriteResponse";

        /// <summary>
        /// The XPath to the root node of a read response containing communication data.
        /// </summary>
        private const string CREAD_RESPONSE_NODE_XPATH = @"x:FDT/x:ReadResponse";

        /// <summary>
        /// The name of the byte array attribute inside a node element.
        /// </summary>
        private const string CBYTE_ARRAY_ATTRIBUTE_NAME = "byteArray";

        /// <summary>
        /// The name of the error code attribute inside a node element.
        /// </summary>
        private const string CERROR_CODE_ATTRIBUTE_NAME = "errorCode";

        /// <summary>
        /// The name of the slot attribute inside a communication data node element
        /// </summary>
        private const string CSLOT_ATTRIBUTE_NAME = "slot";

        /// <summary>
        /// THe name of the index attribute inside a communication data node element
        /// </summary>
        private const string CINDEX_ATTRIBUTE_NAME = "index";

        /// <summary>
        /// The minimum profile number of a bus device we want diagonostic informations from
        /// </summary>
        private const int CMINIUMUM_PRFOFILE_NUMBER = 3;

        /// <summary>
        /// The constant value for index 255
        /// </summary>
        private const int CINDEX_255 = 255;

        /// <summary>
        /// The value of bytes per entry within the composite list directory
        /// </summary>
        private const int CBYTES_PER_COMPOSITE_LIST_DIRECTORY_ENTRY = 4;


        #endregion Private Constants

        #region Private Fields


        /// <summary>
        /// This field contains the slave address of the profibus device for which the diagnosis scan is performed.
        /// </summary>
        private int m_SlaveAddress;
 
        /// <summary>
        /// This value contains the byte array, that we want to write to index 255 in order to enable profile A informations
        /// </summary>
        private byte[] CPA_BYTES_TO_WRITE = new byte[] { 0x08, 0x00, 0xfd, 0xe8 };

        /// <summary>
        /// Contains the index of the current directory entry to get
        /// </summary>
        private int m_CurrentDirectoryIndex = CDIRECTORY_START_INDEX + 1;

        /// <summary>
        /// Contains all directory entries read response values as a hex representation
        /// </summary>
        private StringBuilder m_DirectoryEntriesResponses = new StringBuilder();

        /// <summary>
        /// Contains the last directory entry to read
        /// </summary>
        private int m_LastDirectoryEntryIndex;

        /// <summary>
        /// Contains the offset value used to calculate the relative index of the physical block
        /// </summary>
        private int m_BlockOffest;

        /// <summary>
        /// The physical block slot
        /// </summary>
        private int m_PhysicalBlockSlot = -1;

        /// <summary>
        /// The index of the first parameter in the physical block. This is the block object.
        /// </summary>
        private int m_FirstParamIndexInPhysicalBlock = -1;


        #endregion Private Fields

        #region Construction and initialization


        /// <summary>
        /// Instantiates the component using the given network project node.
        /// </summary>
        /// <param name="node">The related Profibus network project node</param>
        public DiagnosisScanComponentProfibus(IQuaneVelProjectNode node)
            :base(node)
        {
        }

        #endregion Construction and initialization

        #region Diagnosis Scan Abstract Interface


        /// <summary>
        /// Gets the unique protocol / network module id
        /// </summary>
        protected override string ProtocolId
        {
            get { return @"036D1499-387B-11D4-86E1-00E0987270B9"; }
        }


        #region Hook Overrides for protocol specific receive / send sequences

        /// <summary>
        /// Creates the protocol specific communication connect request.
        /// </summary>
        /// <param name="fdtTag">The current fdt tag to identify communication between bus master dtm and diagnosis SE</param>
        /// <param name="slaveAddress">The slave address of network device the diagnosis scan is performed for</param>
        /// <returns>The xml string containing the protocol specific connect request</returns>
        protected override string CreateProtocolSpecificConnectRequest(string fdtTag, int slaveAddress)
        {
            StringBuilder sb = new StringBuilder();
            // The address is stored because the disconnect request needs it and receives only the
            // communication reference.
            m_SlaveAddress = slaveAddress;

            sb.Append(@"<?xml version=""1.0""?>");
            sb.Append(@"<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">");
            // api 0 selects the DPV0 communication API on the bus master.
            sb.Append(@"<ConnectRequest api=""" + CAPI + @""" busAddress=""" + slaveAddress.ToString() + @"""/>");
            sb.Append(@"</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Creates the protocol specific communication disconnect request.
        /// </summary>
        /// <param name="communicationReference">The current communication reference the dtm has provided with the "connect request"</param>
        /// <returns>The xml string containing the protocol specific disconnect request</returns>
        protected override string CreateProtocolSpecificDisconnectRequest(string communicationReference)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(@"<?xml version=""1.0""?>");
            sb.Append(@"<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">");
            sb.Append(@"<DisconnectRequest api=""" + CAPI + @""" busAddress=""" + m_SlaveAddress.ToString() + @""" communicationReference=""" + communicationReference + @"""/>");
            sb.Append(@"</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Creates the protocol specific communication abort request.
        /// </summary>
        /// <param name="communicationReference">The current communication reference the dtm has provided with the "connect request"</param>
        /// <returns>The xml string containing the protocol specific abort request</returns>
        protected override string CreateProtocolSpecificAbort(string communicationReference)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(@"<?xml version=""1.0""?>");
            sb.Append(@"<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">");

            sb.Append(@"<Abort");
            // The communication reference is omitted when null or empty, so an abort can be sent
            // before a connect response has supplied one.
            if ( !String.IsNullOrEmpty(communicationReference) )
            {
                sb.Append(@" communicationReference=""" + communicationReference + @"""/>");
            }
            else
            {
                sb.Append(@"/>");
            }

            sb.Append(@"</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Called when a connect response has been received
        /// </summary>
        /// <param name="response">The connect response xml string</param>
        /// <param name="communicationReference">The related communication reference of the response</param>
        /// <returns>True, when communication has come to a normal result, false otherwise</returns>
        protected override bool OnConnectResponse(string response, string communicationReference)
        {
            // Right after connecting, the four PA bytes are written to slot 0, index 255. The scan
            // only continues once the write response arrives and the same address has been read
            // back.
            return TransactionRequest(CreateWriteRequest(CPHYSICAL_BLOCK_SLOT
                                                        ,CINDEX_255
                                                        ,communicationReference
                                                        ,CPA_BYTES_TO_WRITE));
        }


        /// <summary>
        /// Routes every transaction response in the scan chain. A read response is tried first,
        /// then a write response. The chain runs: write slot 0 index 255, read it back, read the
        /// directory header, read the directory entries one by one, read the physical block object,
        /// then read the diagnosis parameter. Each handler sends the next request. A false return
        /// means no follow-up request was sent, and any XML that is neither a read nor a write
        /// response also returns false.
        /// </summary>
        protected override bool OnTransactionResponse(string response)
        {
            bool finishedSucceeded = false;

            clsXml xml = new clsXml();
            XmlElement root = null;

            xml.XmlStream = response;

            root = xml.SelectSingleNode(CREAD_RESPONSE_NODE_XPATH) as XmlElement;
            if (root == null)
            {
                root = xml.SelectSingleNode(CWRITE_RESPONSE_NODE_XPATH) as XmlElement;
                if (root != null)
                {
                    finishedSucceeded = OnTransactionWriteResponse(xml, root);
                }
            }
            else
            {
                finishedSucceeded = OnTransactionReadResponse(xml, root);
            }

            return finishedSucceeded;
        }

        #endregion Hook Overrides for protocol specific receive / send sequences


        #region Private Helper

        /// <summary>
        /// Creates the protocol specific write request
        /// </summary>
        /// <param name="slot">The address of the slot</param>
        /// <param name="index">The address of the index</param>
        /// <param name="communicationReference">The communication reference to identify the correct communication channel for the request</param>
        /// <param name="dataToWrite">The data, that should be written</param>
        /// <returns>The protocol specific xml request string</returns>
        private string CreateWriteRequest(int slot, int index, string communicationReference, byte[] dataToWrite)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(@"<?xml version=""1.0""?>");
            sb.Append(@"<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">");
            sb.Append(@"<WriteRequest slot=""" + slot.ToString() + @""" index=""" + index.ToString() + @""" communicationReference=""" + communicationReference + @""">");

            StringBuilder binaryHexString = new StringBuilder();

            foreach (byte byteValue in dataToWrite)
            {
                // Each byte is written as two lowercase hex digits, for example 0xfd as "fd".
                binaryHexString.Append(byteValue.ToString("x2"));
            }

            sb.AppendFormat(@"<fdt:CommunicationData byteArray=""{0}""/>", binaryHexString);
            sb.Append(@"</WriteRequest>");
            sb.Append(@"</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Gets the first parameter index of the physical block
        /// </summary>
        private int GetFirstParamOfPhysicalBlock()
        {
            // Formula for calculating the index of the first parameter of a block
            int firstParamBytePos = ((CBYTES_PER_COMPOSITE_LIST_DIRECTORY_ENTRY * m_BlockOffest) + 1);

            // The relative number of the physical block
            int firstParamIndex = GetValueFromDirectoryEntries(firstParamBytePos);

            return firstParamIndex;
        }

        /// <summary>
        /// Gets the physical block slot
        /// </summary>
        private int GetPhysicalBlockSlot()
        {
            // Formula for calculating the index of the slot of the physical block
            int slotBytePos = ((CBYTES_PER_COMPOSITE_LIST_DIRECTORY_ENTRY * m_BlockOffest) + 0);

            // The relative number of the physical block
            int slot = GetValueFromDirectoryEntries(slotBytePos);

            return slot;
        }

        /// <summary>
        /// Gets a value from the internal collected directory entries
        /// </summary>
        /// <param name="byteIndex">The index of the value to retrieve in bytes</param>
        /// <returns>The byte value at the given index, or -1 if it is not available</returns>
        private int GetValueFromDirectoryEntries(int byteIndex)
        {
            int value = -1;

            // Returns -1 when no directory entry data has been collected yet.
            if (m_DirectoryEntriesResponses != null && m_DirectoryEntriesResponses.Length > 0)
            {
                string hexString = m_DirectoryEntriesResponses.ToString();

                // Each byte takes two hex characters, so byte n starts at character 2n. For
                // example, byte 9 is read from characters 18 and 19.
                int startPosHexString = (byteIndex * 2);

                // is startPosHexString + 1 still in range of the read response
                if (hexString.Length > (startPosHexString + 1))
                {
                    string subStr = hexString.Substring(startPosHexString, 2);

                    value = int.Parse(subStr, System.Globalization.NumberStyles.HexNumber);
                }
            }

            return value;
        }

        /// <summary>
        /// Called when a read response has been received
        /// </summary>
        /// <param name="xml">Contains the entire read response received as xml</param>
        /// <param name="element">The root element of the read response</param>
        /// <returns>True, when communication has come to a normal result, false otherwise</returns>
        private bool OnTransactionReadResponse(clsXml xml, XmlElement element)
        {
            bool finishedSucceeded = false;

            XmlElement communicationDataNode = xml.SelectSingleNode(CCOMMUNICATION_DATA_XPATH_READ_RESPONSE) as XmlElement;
            if (communicationDataNode != null)
            {
                // The slot and index come from the ReadResponse element, not from the
                // CommunicationData child, and default to 0 when absent. A response without a slot
                // therefore looks like slot 0.
                int slot = clsXml.GetAttributeValue(element, CSLOT_ATTRIBUTE_NAME, 0x00);
                int index = clsXml.GetAttributeValue(element, CINDEX_ATTRIBUTE_NAME, 0x00);

                // Is this the read response from the device write device's "PA_PROFIL" ?
                if (IsPaProfileAvailableReadResponse(slot, index))
                {
                    // Is the PA profile available on the network device?
                    if (IsPaProfileAvailable(communicationDataNode) == true)
                    {
                        finishedSucceeded = TransactionRequest(CreateReadRequest(CDIRECTORY_SLOT
                                                                                 ,CDIRECTORY_START_INDEX
                                                                                 ,CommunicationReference));
                    }
                    else
                    {
                        PWDebug.ShowData(ProjectNode, 1, "PA Profile not available. At least PA profile 3.02 is required.");
                    }
                }
                // Is this the read response of the directory header request?
                else if (IsDirectoryHeaderReadResponse(slot, index))
                {
                    // Get the value of the last directory entry
                    m_LastDirectoryEntryIndex = GetLastDirectoryEntry(communicationDataNode);

                    m_BlockOffest = GetBlockOffset(communicationDataNode);

                    // Read response of "Header directory entry" received
                    m_CurrentDirectoryIndex = 1;
                    // Collected entries are cleared here, so a repeated header response restarts
                    // the accumulation instead of appending to stale data.
                    m_DirectoryEntriesResponses = new StringBuilder();
                    finishedSucceeded = TransactionRequest(CreateReadRequest(CDIRECTORY_SLOT
                                                                             ,m_CurrentDirectoryIndex
                                                                             ,CommunicationReference));
                }
                // Is this a read response from any of the directory entries ?
                else if (IsDirectoryEntriesReadResponse(slot, index))
                {
                    string data = clsXml.GetAttributeValue(communicationDataNode, CBYTE_ARRAY_ATTRIBUTE_NAME, "");
                    // Entry responses are concatenated as raw hex in arrival order. Byte positions
                    // used later count from the start of entry 1, so skipping or reordering an
                    // entry would shift every later lookup.
                    m_DirectoryEntriesResponses.Append(data);

                    // Is this the last directory entry response ?
                    if (index < m_LastDirectoryEntryIndex)
                    {
                        ++m_CurrentDirectoryIndex;
                        finishedSucceeded = TransactionRequest(CreateReadRequest(CDIRECTORY_SLOT
                                                                                 , m_CurrentDirectoryIndex
                                                                                 , CommunicationReference));
                    }
                    else
                    {
                        // Both values come from the 4-byte directory record selected by the block
                        // offset. If the collected data is too short, they stay -1, and the next
                        // request then goes to slot -1.
                        m_PhysicalBlockSlot = GetPhysicalBlockSlot();
                        m_FirstParamIndexInPhysicalBlock = GetFirstParamOfPhysicalBlock();

                        // The block object is read at the first parameter index taken from the
                        // directory. The diagnosis parameter is later addressed relative to this
                        // same index.
                        finishedSucceeded = TransactionRequest(CreateReadRequest(m_PhysicalBlockSlot
                                                                                 ,m_FirstParamIndexInPhysicalBlock
                                                                                 ,CommunicationReference));
                    }
                }
                // Is this the read response of the first parameter of the physical block ?
                else if (IsPhysicalBlockFirstParamReadResponse(slot, index))
                {
                    // Get the profile number
                    string blockObjectData = clsXml.GetAttributeValue(communicationDataNode, CBYTE_ARRAY_ATTRIBUTE_NAME, "");

                    // Is the data of the PA block empty?
                    if (!String.IsNullOrEmpty(blockObjectData))
                    {
                        int profileNumber = GetProfileNumber(blockObjectData);

                        // Proceed only, when profile number of underlying bus device of the DTM is >= 3
                        if (profileNumber >= CMINIUMUM_PRFOFILE_NUMBER)
                        {
                            // The diagnosis parameter sits 13 indices after the block object. For
                            // example, a block object at index 16 means the diagnosis is read at
                            // index 29.
                            finishedSucceeded = TransactionRequest(CreateReadRequest(m_PhysicalBlockSlot
                                                                                     ,m_FirstParamIndexInPhysicalBlock + CDIAGNOSIS_RELATIVE_INDEX
                                                                                     ,CommunicationReference));
                        }
                        else
                        {
                            PWDebug.ShowData(ProjectNode, 1, String.Format(@"The profile number of the underlying profibus device is less than '{0}'. "
                                                                        + "There is no diagnosis scan possible for such devices.", CMINIUMUM_PRFOFILE_NUMBER));
                        }
                    }
                    else
                    {
                        PWDebug.ShowData(ProjectNode, 1, @"Block object data with profile number info could not be found in transaction response xml.");
                    }
                }
                // Is this the read response of the physical block diagnosis parameter ?
                else if (IsDiagnosisReadResponse(slot, index))
                {
                    // Get the data from the response and interpret it as diagnosis state
                    FinishDiagnosisUpdate(new QuaneVelDiagnosisDataItem(ProjectNode
                                                                        , GetDiagnosisState(clsXml.GetAttributeValue(communicationDataNode, CBYTE_ARRAY_ATTRIBUTE_NAME, ""))
                                                                        , DateTime.Now), null);

                    // Finished diagnosis scan succeeded
                    DisconnectRequest();

                    finishedSucceeded = true;
                }
            }

            return finishedSucceeded;
        }


        /// <summary>
        /// Gets the block offset from the given communication data node
        /// </summary>
        /// <param name="communicationDataNode">The communication data node to read the block offset from</param>
        /// <returns>The block offset</returns>
        private int GetBlockOffset(XmlElement communicationDataNode)
        {
            return GetUInt16ValueFromCommunicationDataNode(communicationDataNode, CNUM_COMP_LIST_DIR_ENTRY);
        }

        /// <summary>
        /// Gets the last directory entry from the given communication data node
        /// </summary>
        /// <param name="communicationDataNode">The communication data node to read the last entry from</param>
        /// <returns>The last directory entry</returns>
        private int GetLastDirectoryEntry(XmlElement communicationDataNode)
        {
            return GetUInt16ValueFromCommunicationDataNode(communicationDataNode, CNUM_DIR_OBJ);
        }

        /// <summary>
        /// Gets the UInt16 value from a given communication data node with the given start byte position.
        /// </summary>
        /// <param name="communicationDataNode">The communication data node to read the value from</param>
        /// <param name="startByte">Thes start byte to start interpreting the value</param>
        /// <returns>The created UInt16 value from the communication data of the given node</returns>
        private int GetUInt16ValueFromCommunicationDataNode(XmlElement communicationDataNode, int startByte)
        {
            string data = clsXml.GetAttributeValue(communicationDataNode, CBYTE_ARRAY_ATTRIBUTE_NAME, "");

            byte[] bytes = GetUInt16BytesFromHexString(data, startByte);

            UInt16 result = BitConverter.ToUInt16(bytes, 0);

            return result;
        }

        /// <summary>
        /// Gets the requested UInt16 byte values from a given hex string
        /// </summary>
        /// <param name="data">The hex string to read the bytes from</param>
        /// <param name="startByteIndex">The start postition of reading the bytes from the passed hex string</param>
        /// <returns>The byte array containing the read UInt16 values from the given hex string</returns>
        private byte[] GetUInt16BytesFromHexString(string data, int startByteIndex)
        {
            // is last byte of the requested UInt16 bytes available?
            // We devide by 2 to get the byte count in the string, because it conatins
            // two characters per single byte entry.
            int byteCountInData = data.Length / 2;
            // Requires an even number of hex characters, otherwise a QuaneVelException is thrown.
            // Two bytes are then taken from startByteIndex.
            if (data.Length % 2 == 0 && byteCountInData >= startByteIndex + 1)
            {
                int bytesToRead = 2;

                string hexString = data.Substring(startByteIndex * 2, bytesToRead * 2);
                // The two hex bytes are parsed as one number, so the first byte is the high byte.
                // GetBytes followed by ToUInt16 in the caller gives that same number back on
                // either byte order. For example, "0012" gives 18.
                byte[] bytes = BitConverter.GetBytes(UInt16.Parse(hexString, System.Globalization.NumberStyles.HexNumber));

                return bytes;
            }
            else
            {
                throw new QuaneVelException(String.Format(@"The response string '{0}' is not a valid byte array representation", data));
            }
        }

        /// <summary>
        /// Checks if the "PA Profile" is available by analyzing the given response element
        /// </summary>
        /// <param name="communicationDataNode">The communication data node to determine the availability from</param>
        /// <returns>True, if the "PA Profile" is available, false otherwise</returns>
        private bool IsPaProfileAvailable(XmlElement communicationDataNode)
        {
            bool availability = false;

            string data = clsXml.GetAttributeValue(communicationDataNode, CBYTE_ARRAY_ATTRIBUTE_NAME, "");

            // Check data
            if (!String.IsNullOrEmpty(data))
            {
                // An odd-length hex string throws here instead of returning false.
                byte[] response = GetByteArray(data);

                // Does the returned data conatain at least enough data to check the first four bytes and byte number (length) (> 56)
                if (response.Length > (56 + CPA_BYTES_TO_WRITE.Length))
                {
                    // Looking for structure of bytes = (08 00 FD E8 00 ... 00 97 08 ) 
                    availability = (   response[0] == CPA_BYTES_TO_WRITE[0]
                                    && response[1] == CPA_BYTES_TO_WRITE[1]
                                    && response[2] == CPA_BYTES_TO_WRITE[2]
                                    && response[3] == CPA_BYTES_TO_WRITE[3]
                                    && response[56 + CPA_BYTES_TO_WRITE.Length] == 0x97);
                }
            }

            return availability;
        }

        /// <summary>
        /// Converts the given hex string to a byte array.
        /// </summary>
        private byte[] GetByteArray(string data)
        {
            // An empty string yields an empty array. An odd length throws QuaneVelException.
            // Non-hex characters make Convert.ToByte throw a FormatException.
            byte[] array = new byte[0];

            if (data.Length % 2 == 0)
            {
                array = new byte[data.Length / 2];

                for (int i = 0, j = 0; i < (data.Length / 2); ++i, j += 2)
                {
                    array[i] = Convert.ToByte(data.Substring(j, 2), 16);
                }
            }
            else
            {
                // Throw exception. The array is not valid
                string errorMsg = "Invalid length in byteArray string. The length must be an even number in order to interpret it as a byte array.";
                throw new QuaneVelException(errorMsg);
            }

            return array;
        }

        /// <summary>
        /// Checks if the given slot and index number address the currently requested directory entry
        /// </summary>
        /// <param name="slot">Contains the slot of the read response command</param>
        /// <param name="index">Contains the index of the read response command</param>
        /// <returns>True, when slot and directory entry index matches the last sent response, false otherwise</returns>
        private bool IsDirectoryEntriesReadResponse(int slot, int index)
        {
            // slot 1, index = current directory index
            return slot == CDIRECTORY_SLOT && index == m_CurrentDirectoryIndex;
        }

        /// <summary>
        /// Checks if the given slot and index number address the directory header information
        /// </summary>
        /// <param name="slot">Contains the slot of the read response command</param>
        /// <param name="index">Contains the index of the read response command</param>
        /// <returns>True, when slot and index address the directory header, false otherwise</returns>
        private bool IsDirectoryHeaderReadResponse(int slot, int index)
        {
            // slot 1, index = 0
            return slot == CDIRECTORY_SLOT && index == CDIRECTORY_START_INDEX;
        }

        /// <summary>
        /// Checks if the given slot and index number address the "PA Profile" availability information
        /// </summary>
        /// <param name="slot">Contains the slot of the read response command</param>
        /// <param name="index">Contains the index of the read response command</param>
        /// <returns>True, when slot and index address the "PA Profile" availablility request, false otherwise</returns>
        private bool IsPaProfileAvailableReadResponse(int slot, int index)
        {
            // slot 0, index = 255  ( => we try to read back the PA_PROFIL (index 255), which was written before)
            return slot == CPHYSICAL_BLOCK_SLOT && index == CINDEX_255;
        }


        /// <summary>
        /// Checks if the given slot and index number address the first parameter of the physical block
        /// </summary>
        /// <param name="slot">Contains the slot of the read response command</param>
        /// <param name="index">Contains the index of the read response command</param>
        /// <returns>True, when slot and index address the first parameter of the physical block, false otherwise</returns>
        private bool IsPhysicalBlockFirstParamReadResponse(int slot, int index)
        {
            // m_PhysicalBlockSlot and m_FirstParamIndexInPhysicalBlock start at -1, so this cannot
            // match before the directory has been evaluated. It can match if the directory lookup
            // itself returned -1.
            return  (slot == m_PhysicalBlockSlot) && (index == m_FirstParamIndexInPhysicalBlock);
        }


        /// <summary>
        /// Checks if the given slot and index number address the diagnosis parameter of the physical block
        /// </summary>
        /// <param name="slot">Contains the slot of the read response command</param>
        /// <param name="index">Contains the index of the read response command</param>
        /// <returns>True, when slot and index address the diagnosis parameter of the physical block, false otherwise</returns>
        private bool IsDiagnosisReadResponse(int slot, int index)
        {
            // Must use the same +13 offset as the diagnosis read request, otherwise the diagnosis
            // response is never recognised.
            return (slot == m_PhysicalBlockSlot) && (index == (m_FirstParamIndexInPhysicalBlock + CDIAGNOSIS_RELATIVE_INDEX));
        }

        /// <summary>
        /// Called when a write response message was received.
        /// </summary>
        /// <param name="xml">The xml object of the write response message</param>
        /// <param name="element">The root xml element of the write response message</param>
        /// <returns>True, if this is a write response at PA profile request, false otherwise</returns>
        private bool OnTransactionWriteResponse(clsXml xml, XmlElement element)
        {
            bool responseAtPaProfileRequest = false;

            int slot = clsXml.GetAttributeValue(element, CSLOT_ATTRIBUTE_NAME, 0x00);
            int index = clsXml.GetAttributeValue(element, CINDEX_ATTRIBUTE_NAME, 0x00);

            // Is this the write response from the device write device's "PA_PROFIL" ?
            if (slot == CPHYSICAL_BLOCK_SLOT && index == CINDEX_255)
            {
                // Check for the error code inside the response message
                string errorCode = clsXml.GetAttributeValue(element, CERROR_CODE_ATTRIBUTE_NAME, "");

                // Is the error code response successful?
                bool errorOccurredOnPaProfileWriteRequest = IsErrorOccurredOnPaProfileWriteRequest(errorCode);

                // Only continue with read request, when write response was successful
                if(errorOccurredOnPaProfileWriteRequest == false)
                {
                    // Runs only when no error is reported. A missing or empty errorCode counts as
                    // success.
                    responseAtPaProfileRequest = TransactionRequest(CreateReadRequest(CPHYSICAL_BLOCK_SLOT, CINDEX_255, CommunicationReference));
                }
            }
            
            return responseAtPaProfileRequest;
        }

        /// <summary>
        /// Calculates if the given error code string represents an error or not.
        /// </summary>
        /// <param name="errorCode">The error code string to be processed</param>
        /// <returns>True, when there is an error code available, false otherwise</returns>
        private bool IsErrorOccurredOnPaProfileWriteRequest(string errorCode)
        {
            // Check for error code. All characters in the string must be '0', otherwise an error occured on write request
            bool errorOccurredOnPaProfileWriteRequest = false; // assume a successfull response

            // Any character other than '0' marks an error, so "0000" is success and "0001" or "E"
            // is a failure. Null or empty means success.
            if ( !String.IsNullOrEmpty(errorCode) )
            {
                char[] chars = errorCode.ToCharArray();

                foreach (char hexChar in chars)
                {
                    if (hexChar != '0')
                    {
                        errorOccurredOnPaProfileWriteRequest = true;
                        break;
                    }
                }
            }
            return errorOccurredOnPaProfileWriteRequest;
        }

        /// <summary>
        /// Creates the protocol specific read request xml string out of the given parameters
        /// </summary>
        /// <param name="slot">The slot to read from</param>
        /// <param name="index">The index to read from</param>
        /// <param name="communicationReference">The communication reference to identify the correct communication channel for the request</param>
        /// <returns>The created read request xml string</returns>
        private string CreateReadRequest(int slot, int index, string communicationReference)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(@"<?xml version=""1.0""?>");
            sb.Append(@"<FDT xmlns=""x-schema:FDTProfibusDPV1CommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">");
            sb.Append(@"<ReadRequest slot=""" + slot.ToString() + @""" index=""" + index.ToString() + @""" communicationReference=""" + communicationReference + @"""/>");
            sb.Append(@"</FDT>");

            return sb.ToString();
        }


        /// <summary>
        /// Gets the diagnosis state out of the given hex number string.
        /// </summary>
        /// <param name="binHexData">The bin hex string to interpret as diagnosis state</param>
        /// <returns>The created diagnosis state out of the given hex numbe string</returns>
        private QuaneVelEnumProjectNodeDiagnosisState GetDiagnosisState(string binHexData)
        {
            // Default assumption. This is not an error!
            QuaneVelEnumProjectNodeDiagnosisState returnValue = QuaneVelEnumProjectNodeDiagnosisState.NotSupported;
            
            // Convert the bin hex data into a byte array
            byte[] binValues = BitConverter.GetBytes(int.Parse(binHexData, System.Globalization.NumberStyles.HexNumber));
            Array.Reverse(binValues);

            // Mask for bits of diangnosis
            if (binValues.Length >= 3)
            {
                int bits1 = binValues[0];
                int bits2 = binValues[1];
                int bits3 = binValues[2];


                // OK
                if ((bits1 & 0xFF) == 0
                    && (bits2 & (1 << 0)) == 0
                    && (bits2 & (1 << 1)) == 0
                    && (bits2 & (1 << 2)) == 0
                    && (bits2 & (1 << 3)) == 0
                    && (bits2 & (1 << 4)) == 0
                    && (bits2 & (1 << 5)) == 0
                    && (bits2 & (1 << 7)) == 0
                )
                {
                    returnValue = QuaneVelEnumProjectNodeDiagnosisState.OK;
                }
                // FAULT
                else if ((bits1 & (1 << 0)) != 0
                    || (bits1 & (1 << 1)) != 0
                    || (bits1 & (1 << 4)) != 0
                    || (bits1 & (1 << 5)) != 0
                    || (bits1 & (1 << 6)) != 0
                    || (bits1 & (1 << 7)) != 0
                    || (bits2 & (1 << 0)) != 0
                    || (bits2 & (1 << 1)) != 0
                    || (bits3 & (1 << 0)) != 0
                )
                {
                    returnValue = QuaneVelEnumProjectNodeDiagnosisState.Failure;
                }
                // WARNING
                else if ((bits1 & (1 << 2)) != 0
                    || (bits1 & (1 << 3)) != 0
                    || (bits2 & (1 << 2)) != 0
                    || (bits2 & (1 << 5)) != 0
                    || (bits2 & (1 << 7)) != 0
                    || (bits3 & (1 << 1)) != 0
                )
                {
                    returnValue = QuaneVelEnumProjectNodeDiagnosisState.OutOfService;
                }
                // MAINTENACE
                else if ((bits2 & (1 << 3)) != 0
                    || (bits2 & (1 << 4)) != 0
                    || (bits3 & (1 << 2)) != 0
                )
                {
                    returnValue = QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired;
                }
                // FUNCTIONCHECK
                else if( (bits3 & ( 1<<3 )) != 0 )
                {
                    returnValue = QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck;
                }
            }
            else
            {
                PWDebug.ShowData(ProjectNode, 1, String.Format(@"The received bin hex data does not contain diagnosis state data."
                                                               + "\nReceived diagnosis data = {0}.", binHexData));
            }

            return returnValue;
        }


        /// <summary>
        /// Returns the byte at position 12 of the block object as the profile number, or
        /// int.MinValue when parsing fails. Parse errors are caught and logged instead of being
        /// rethrown.
        /// </summary>
        private int GetProfileNumber(string blockObjectData)
        {
            int profileNumber = int.MinValue;

            try
            {
                // Integer division drops a trailing odd hex character from the array size.
                byte[] bytes = new byte[blockObjectData.Length / 2];

                for (int i = 0; i < blockObjectData.Length; i += 2)
                {
                    bytes[i / 2] = byte.Parse(blockObjectData.Substring(i, 2), System.Globalization.NumberStyles.HexNumber);
                }

                if (bytes.Length >= CPROFILE_REV_NUMBER_MAIN_INDEX)
                {
                    profileNumber = bytes[CPROFILE_REV_NUMBER_MAIN_INDEX];
                }
                else
                {
                    PWDebug.ShowData(ProjectNode, 1, String.Format("Error occured while trying to read \"Profile Rev.\" parameter. PA Profile revision parameter is not included in \"Block object of the Physical Block\".\nReceived Block object data = {0}", blockObjectData));
                }
            }
            catch (Exception e)
            {
                PWDebug.ShowData(ProjectNode,1, "Data from BLOCK_OBJECT = " + blockObjectData + "Details:" + Environment.NewLine + e.Message);
            }

            return profileNumber;
        }

        #endregion Private Helper

        #endregion Diagnosis Scan Abstract Interface
    }
}

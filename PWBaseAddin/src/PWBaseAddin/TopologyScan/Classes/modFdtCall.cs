/*
 * Static wrappers around calls into the FDT COM interfaces of DTMs and channels, each with the
 * same shape. Each one traces the call on entry and invokes the interface inside a try block. On
 * success it clears the shared last-error text; on any exception it records and shows an error
 * message and returns a fallback value (false, null or an empty string) instead of throwing. Each
 * call is traced again on exit with its result, so a caller gets a plain value and never sees the
 * COM exception. The node argument goes only to the trace and error output, not to the call
 * itself.
 */
using System;

using Jigfdt.Fdt100;


using PWID.Interfaces;
using PWID.Classes;
using PWUtil5;

namespace PWBaseAddin.TopologyScan.Classes
{
    public class modFdtCall
    {
        /// <summary>
        /// Text of the most recent failure of any wrapper, cleared by each successful call; because
        /// it is static, it reflects only the last call made through this class, whichever
        /// interface that call went to.
        /// </summary>
        private static string m_LastError = "";

        #region FDT Functions

        #region IFdtChannelScan

        /// <summary>
        /// The channel arrives as object and is cast to IFdtChannelScan inside the try, so a null
        /// channel or one that does not implement the interface yields false instead of an
        /// exception. Overload resolution picks this version whenever the second argument's static
        /// type is not IDtmHardwareIdentification.
        /// </summary>
        public static bool CancelAction(PWID.Interfaces.IQuaneVelProjectNode node, object channel, string invokeid)
        {
            bool rtn = false;
            PWDebug.TraceFdtIn("IFdtChannelScan->CancelAction", node);
            try
            {
                rtn = ((IFdtChannelScan)channel).CancelAction(invokeid);
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IFdtChannelScan->CancelAction(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = false;
            }
            PWDebug.TraceFdtOut("IFdtChannelScan->CancelAction RETURN: " + rtn.ToString(), node);
            return rtn;
        }
        #endregion

        #region IDtmHardwareIdentification

        /// <summary>
        /// Channel-scan overload selected by the four-argument form: the invoke id and request are
        /// written to the debug output before the call, and a cast failure or COM error gives
        /// false; the three-argument form goes to IFdtChannelSubTopology instead.
        /// </summary>
        public static bool ScanRequest(PWID.Interfaces.IQuaneVelProjectNode node, object channel, string invokeid, string request)
        {
            bool rtn = false;
            PWDebug.TraceFdtIn("IFdtChannelScan->ScanRequest", node);
            PWDebug.ShowData(0, "ScanRequest: " + invokeid + " <" + request + ">");

            try
            {
                rtn = ((IFdtChannelScan)channel).ScanRequest(invokeid, request);
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IFdtChannelScan->ScanRequest(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = false;
            }
            PWDebug.TraceFdtOut("IFdtChannelScan->ScanRequest RETURN: " + rtn.ToString(), node);
            return rtn;
        }

        /// <summary>
        /// Same pattern, but against IDtmHardwareIdentification on the DTM object rather than a
        /// channel; the cast happens inside the try, so a DTM without hardware identification
        /// returns false.
        /// </summary>
        public static bool ScanHardwareRequest(PWID.Interfaces.IQuaneVelProjectNode node, object dtm, string invokeid, string request)
        {
            bool rtn = false;
            PWDebug.TraceFdtIn("IDtmHardwareIdentification->ScanHardwareRequest", node);
            PWDebug.ShowData(0, "ScanRequest: " + invokeid + " <" + request + ">");
            try
            {
                rtn = ((IDtmHardwareIdentification)dtm).ScanHardwareRequest(invokeid, request);
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IDtmHardwareIdentification->ScanHardwareRequest(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = false;
            }
            PWDebug.TraceFdtOut("IDtmHardwareIdentification->ScanHardwareRequest RETURN: " + rtn.ToString(), node);
            return rtn;
        }
        /// <summary>
        /// Hardware-identification counterpart of the channel CancelAction, chosen when the second
        /// argument is statically typed IDtmHardwareIdentification; no cast is needed, and a null
        /// reference is caught and returns false.
        /// </summary>
        public static bool CancelAction(PWID.Interfaces.IQuaneVelProjectNode node, IDtmHardwareIdentification hardident, string invokeid)
        {
            bool rtn = false;
            PWDebug.TraceFdtIn("IDtmHardwareIdentification->CancelAction", node);
            try
            {
                rtn = hardident.CancelAction(invokeid);
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IDtmHardwareIdentification->CancelAction(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = false;
            }
            PWDebug.TraceFdtOut("IDtmHardwareIdentification->CancelAction RETURN: " + rtn.ToString(), node);
            return rtn;
        }



        #endregion

        #region IDtmChannel

        /// <summary>
        /// Returns the DTM's channel collection, or null when the call throws; a null returned by
        /// the DTM itself also comes back as null, so only the error output tells the two apart.
        /// </summary>
        public static IFdtChannelCollection GetChannels(PWID.Interfaces.IQuaneVelProjectNode node,IDtmChannel ch)
        {
            IFdtChannelCollection rtn = null;

            PWDebug.TraceFdtIn("IDtmChannel->GetChannels", node);
            try
            {
                rtn = ch.GetChannels();
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IDtmChannel->GetChannels(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = null;
            }
            // ToString is called on the collection for the trace only when it is present, which
            // avoids a NullReferenceException on a null result.
            if(rtn!=null)
                PWDebug.TraceFdtOut("IDtmChannel->GetChannels RETURN: " + rtn.ToString(), node);
            else
                PWDebug.TraceFdtOut("IDtmChannel->GetChannels RETURN: NULL", node);
           
            return rtn;
        }

        /// <summary>
        /// Channel at index (from 1) of the collection; null on failure.
        /// </summary>
        public static IFdtChannel get_Item(PWID.Interfaces.IQuaneVelProjectNode node, IFdtChannelCollection coll, int index)
        {
            IFdtChannel rtn = null;
            PWDebug.TraceFdtIn("IFdtChannelCollection->get_Item", node);
            try
            {
                // The index is passed unchanged to the collection's indexer, and any exception
                // from it, such as a COM failure, gives null.
                rtn = coll[index];
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IFdtChannelCollection->get_Item(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = null;
            }
            PWDebug.TraceFdtOut("IFdtChannelCollection->get_Item RETURN: " + (rtn != null ? rtn.ToString() : "NULL"), node);
            return rtn;
        }

        #endregion

        #region IFdtChannel

        /// <summary>
        /// Unlike GetParameters, a null path from the channel is returned unchanged, and a failure
        /// returns null rather than the empty initial value, so callers must check for null; the
        /// trace prints NULL in both cases.
        /// </summary>
        public static string GetChannelPath(PWID.Interfaces.IQuaneVelProjectNode node,IFdtChannel chobj)
        {
            string rtn = "";
            PWDebug.TraceFdtIn("IFdtChannel->GetChannelPath", node);
            try
            {
                rtn = chobj.GetChannelPath();
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IFdtChannel->GetChannelPath(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = null;
            }
            PWDebug.TraceFdtOut("IFdtChannel->GetChannelPath RETURN: " + (rtn != null ? rtn : "NULL"), node);
            return rtn;
  
        }

        #endregion

        #region IFdtChannelSubTopology

        /// <summary>
        /// Sub-topology scan request, selected by the three-argument form; it passes only the
        /// invoke id and returns false when the call throws.
        /// </summary>
        public static bool ScanRequest(PWID.Interfaces.IQuaneVelProjectNode node, IFdtChannelSubTopology topology, string invokeid)
        {
            bool rtn = false;
            PWDebug.TraceFdtIn("IFdtChannelSubTopology->ScanRequest", node);
            try
            {
                rtn = topology.ScanRequest(invokeid);
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IFdtChannelSubTopology->ScanRequest(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = false;
            }
            PWDebug.TraceFdtOut("IFdtChannelSubTopology->ScanRequest RETURN: " + rtn.ToString(), node);
            return rtn;
        }


        /// <summary>
        /// Sends the device list to the channel and returns its answer, with the device list
        /// appended to the entry trace text. A null answer and a failure both become an empty
        /// string, so the result is never null and the exit trace can call ToString on it.
        /// </summary>
        public static string SetChildrenAddresses(PWID.Interfaces.IQuaneVelProjectNode node, IFdtChannelSubTopology2 topology, string devicelist)
        {
            string rtn = "";
            PWDebug.TraceFdtIn("IFdtChannelSubTopology2->SetChildrenAddressesDEVICELIST: " + devicelist, node);
            try
            {
                rtn = topology.SetChildrenAdresses(devicelist);
                m_LastError = "";
                if (rtn == null)
                    rtn = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IFdtChannelSubTopology2->SetChildrenAddresses(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = "";
            }
            PWDebug.TraceFdtOut("IFdtChannelSubTopology2->SetChildrenAddresses RETURN: " + rtn.ToString(), node);
            return rtn;
        }

        #endregion

        #region IDtmParameter

        /// <summary>
        /// Reads the parameters at parameterpath from the DTM as a string; a null result and any
        /// exception both yield an empty string, so callers cannot tell an empty answer from a
        /// failed call by the return value.
        /// </summary>
        public static string GetParameters(PWID.Interfaces.IQuaneVelProjectNode node,IDtmParameter pars, string parameterpath)
        {
            string rtn = "";
            PWDebug.TraceFdtIn("IDtmParameter->GetParameters", node);
            try
            {
                rtn = pars.GetParameters(parameterpath);
                m_LastError = "";
                if (rtn == null)
                    rtn = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IDtmParameter->GetParameters(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = "";
            }
            // A null from the DTM has already become an empty string, so rtn.ToString() is safe here.
            PWDebug.TraceFdtOut("IDtmParameter->GetParameters RETURN: " + rtn.ToString(), node);
            return rtn;
        }
        
        
        /// <summary>
        /// Passes the XML document text for parameterpath to the DTM unchanged and returns its
        /// success flag, or false when the call throws.
        /// </summary>
        public static bool SetParameters(PWID.Interfaces.IQuaneVelProjectNode node, IDtmParameter pars, string parameterpath, string xmldoc)
        {
            bool rtn = false;
            PWDebug.TraceFdtIn("IDtmParameter->SetParameters", node);
            try
            {
                rtn = pars.SetParameters(parameterpath, xmldoc);
                m_LastError = "";
            }
            catch (Exception e)
            {
                m_LastError = "Error in IDtmParameter->SetParameters(" + e.Message + ")";
                PWDebug.ShowData(null, node, 1, m_LastError);
                rtn = false;
            }
            PWDebug.TraceFdtOut("IDtmParameter->SetParameters RETURN: " + rtn.ToString(), node);
            return rtn;
        }

        #endregion



        #endregion
    }

}

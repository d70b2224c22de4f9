/*
 * Thin wrappers for FDT channel calls: each writes a trace line for the project node through
 * PWDebug.ShowData at level 2, naming the interface member and the invoke id or index where there
 * is one, then forwards the call and returns its result unchanged.
 */
using Jigfdt.Fdt100;
using PWID.Interfaces;
using PWUtil5;

namespace PWDO_FDT.Classes
{
    /// <summary>
    /// FDT 1.2 calls on the DTM objects of a project node, traced under the node.
    /// </summary>
    internal static class modFdtCall
    {
        internal static IFdtChannelCollection GetChannels(IQuaneVelProjectNode source, IDtmChannel dtm)
        {
            PWDebug.ShowData(source, 2, "IDtmChannel.GetChannels");
            return dtm.GetChannels();
        }

        /// <summary>Channel by its 1-based index.</summary>
        internal static IFdtChannel get_Item(IQuaneVelProjectNode source, IFdtChannelCollection channels, int index)
        {
            PWDebug.ShowData(source, 2, "IFdtChannelCollection.Item " + index);
            // The index goes to the collection indexer as given, with no shift to 0-based here.
            return channels[index];
        }

        internal static bool ScanRequest(IQuaneVelProjectNode source, IFdtChannelScan channel, string invokeid, string protocolid)
        {
            PWDebug.ShowData(source, 2, "IFdtChannelScan.ScanRequest " + invokeid);
            return channel.ScanRequest(invokeid, protocolid);
        }

        /// <summary>
        /// This sub-topology scan passes only the invoke id, while the channel-scan overload also
        /// passes a protocol id.
        /// </summary>
        internal static bool ScanRequest(IQuaneVelProjectNode source, IFdtChannelSubTopology channel, string invokeid)
        {
            PWDebug.ShowData(source, 2, "IFdtChannelSubTopology.ScanRequest " + invokeid);
            return channel.ScanRequest(invokeid);
        }
    }
}

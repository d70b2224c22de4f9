// Stands in for the FDT 2 .NET interface definitions (namespace Fdt); written from this program's callers.
using System;
using System.Collections.Generic;

namespace Fdt
{
    /// <summary>List type of the FDT 2 interfaces: a working list.</summary>
    public class FdtList<T> : List<T>
    {
        public FdtList() { }
        public FdtList(IEnumerable<T> items) : base(items) { }
    }

    public enum ApplicationId
    {
        AdjustSetValue, Adjustment, AssetManagement, AuditTrail, Calibration, Commissioning, Configuration, Connect,
        Diagnosis, DoSimulation, Edit, Force, Identification, Identify, MainOperation, Management, MeasuredValue,
        Monitoring, NetworkManagement, Observe, Offline, OfflineCompare,
        OfflineParameterize, Online, OnlineCompare, OnlineParameterize,
        Parameterization, View
    }

    public class BusCategory
    {
        public enum CategoryType { WellKnown, Proprietary }

        public BusCategory(Guid protocolId, string protocolName, CategoryType type)
        {
            ProtocolId = protocolId; ProtocolName = protocolName; Type = type;
        }

        public Guid ProtocolId { get; private set; }
        public string ProtocolName { get; private set; }
        public CategoryType Type { get; private set; }
    }

    public class ProgressInfo
    {
        public ProgressInfo(int percentComplete, string message) { PercentComplete = percentComplete; Message = message; }
        public int PercentComplete { get; private set; }
        public string Message { get; private set; }
    }

    public delegate void ProgressCallback<T>(ProgressInfo progressInfo, object asyncState);
}

using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Threading;
using PWID;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Intern.Enumerations;
using PWID.Intern.Interfaces;

namespace PWID.Interfaces
{
    /// <summary>
    /// Describes one catalogue entry and extends the descriptor and persistent data interfaces.
    /// Most members are read-only: device and DTM identification strings, an icon, a bitmap, a
    /// group, a vendor and protocol lists. The one operation that changes state is the
    /// BeginSetVisible/EndSetVisible pair, which has SetVisibleEvent and VisibleEvent beside it;
    /// Changed pairs with ChangedEvent.
    /// </summary>
    public interface IQuaneVelCatalogueNode : IQuaneVelDescriptor, IQuaneVelNodePersistentData
    {
        bool Changed { get; }
        event EventHandler<QuaneVelEventBaseArgs> ChangedEvent;
        string Description { get; }
        Bitmap DeviceBitmap { get; }
        IQuaneVelDescriptor DeviceObject { get; }
        string DeviceTypeId { get; }
        string DeviceTypeVersion { get; }
        string DeviceTypeVersionDate { get; }
        string DtmRootPath { get; }
        string DTMId { get; }
        string DTMVersion { get; }
        string DTMVersionDate { get; }
        string FDTDeviceType { get; }
        string Group { get; }
        Icon Icon { get; }
        string Name { get; }
        bool PrivateNode { get; }
        string ProgId { get; }
        /// <summary>
        /// Required and supported protocols are separate read-only lists of QuaneVelProtocol.
        /// </summary>
        ReadOnlyCollection<QuaneVelProtocol> RequiredProtocols { get; }
        string SpecVersion { get; }
        ReadOnlyCollection<QuaneVelProtocol> SupportedProtocols { get; }
        /// <summary>
        /// A query method rather than a property, so it answers for one use case at a time.
        /// </summary>
        bool UseCaseSupported(QuaneVelEnumDeviceUseCase usecase);
        string Vendor { get; }
        IAsyncResult BeginSetVisible(string invokeid, bool visible, AsyncCallback callback, object state);
        bool EndSetVisible(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> SetVisibleEvent;
        bool Visible { get; }
        event EventHandler<QuaneVelEventBaseArgs> VisibleEvent;
    }
}

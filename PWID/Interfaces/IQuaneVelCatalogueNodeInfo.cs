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
    /// Declares extra catalogue node data: classifications, dataset formats with the current one,
    /// device variants, documents and scan protocols, each list read-only. A Begin/End pair fetches
    /// identification information for a protocol id, alongside GetIdentificationInformationEvent.
    /// </summary>
    public interface IQuaneVelCatalogueNodeInfo
    {
        string ClassificationDomain { get; }
        ReadOnlyCollection<QuaneVelClassification> Classifications { get; }
        QuaneVelDatasetFormat CurrentDatasetFormat { get; }
        ReadOnlyCollection<QuaneVelDatasetFormat> DataSetFormats { get; }
        ReadOnlyCollection<QuaneVelDeviceVariant> DeviceVariants { get; }
        ReadOnlyCollection<QuaneVelDocument> Documents { get; }
        IAsyncResult BeginGetIdentificationInformation(string invokeid, string protocollid, AsyncCallback callback, object state);
        /// <summary>
        /// Returns a plain object, so callers must cast the result.
        /// </summary>
        object EndGetIdentificationInformation(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionIdentificationInformationArgs> GetIdentificationInformationEvent;
        ReadOnlyCollection<QuaneVelProtocol> SupportedScanProtocols { get; }
    }
}

// Stands in for the FDT 2 .NET interface definitions (Fdt.Dtm.Ui, Fdt.Frame.Ui, Fdt.ClrExtension);
// written from this program's callers.
using System;
using Fdt.Dtm;
using Fdt.Dtm.DataAccess;
using Fdt.Dtm.Ui;

namespace Fdt.Dtm.Ui
{
    public enum DataSource { DtmDataSet, DtmDataSetLocked, Device, DeviceLocked, Both, BothLocked }
    public enum ParametersSummaryState { Valid, Modified, Uncertain, Invalid }

    public delegate void DataSourceChangedHandler(DataSource newDataSource);
    public delegate void ParametersSummaryStateChangedHandler(ParametersSummaryState newSummaryState);
    public delegate void ServiceModeActiveChangedHandler(bool serviceModeIsActive, string descriptor);
}

namespace Fdt.Frame.Ui
{
    public delegate void CancelEventHandler();

    public interface IProgressUi
    {
        void UpdateProgress(ProgressInfo progressInfo);
    }
}

namespace Fdt.ClrExtension
{
    public interface IUiStatusFacade
    {
        bool CommunicationInProgress { get; }
        OnlineState OnlineState { get; }
        DataSource DataSource { get; }
        bool ServiceModeIsActive { get; }
        string ServiceModeDescriptor { get; }
        ModificationInDtm ModifiedInDtm { get; }
        ModificationInDevice? ModifiedInDevice { get; }
        ParametersSummaryState ParameterSummaryState { get; }

        event CommunicationInProgressChangedEventHandler CommunicationInProgressChanged;
        event DataSourceChangedHandler DataSourceChanged;
        event ModifiedInDtmChangedEventHandler ModifiedInDtmChanged;
        event ModifiedInDeviceChangedEventHandler ModifiedInDeviceChanged;
        event ParametersSummaryStateChangedHandler ParametersSummaryStateChanged;
        event OnlineStateChangedEventHandler OnlineStateChanged;
        event ServiceModeActiveChangedHandler ServiceModeActiveChanged;
    }
}

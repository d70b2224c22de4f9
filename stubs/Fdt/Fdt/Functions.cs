// Stands in for the FDT 2 .NET interface definitions (Fdt.Dtm.Functions, Fdt.Dtm.Reporting, the action
// sets of Fdt.Dtm.Ui); written from this program's callers.
using System;

namespace Fdt.Dtm.Functions
{
    public class FunctionInfo
    {
        public FdtList<FunctionItem> FunctionItems { get; set; }
    }

    public abstract class FunctionItem
    {
        public string Label { get; set; }
        public bool Hidden { get; set; }
        public bool Enabled { get; set; }
    }

    public class FunctionGroup : FunctionItem
    {
        public ApplicationId? ApplicationId { get; set; }
        public FdtList<FunctionItem> FunctionItems { get; set; }
    }

    public abstract class ExecutableFunction : FunctionItem
    {
        public int FunctionId { get; set; }
        public ApplicationId? ApplicationId { get; set; }
    }

    public class CommandFunction : ExecutableFunction { }
    public class UiFunction : ExecutableFunction { }
    public class DocumentFunction : ExecutableFunction { }

    public class FunctionResult
    {
    }
}

namespace Fdt.Dtm.Reporting
{
    public class ReportInfo
    {
        public FdtList<ReportItem> AvailableReports { get; set; }
    }

    public abstract class ReportItem
    {
        public string Label { get; set; }
    }

    public class ExecutableReport : ReportItem
    {
        public int ReportId { get; set; }
        public int? LinkedFunctionId { get; set; }
        public ApplicationId? ApplicationId { get; set; }
    }

    public class ReportGroup : ReportItem
    {
        public FdtList<ReportItem> ReportItems { get; set; }
    }
}

namespace Fdt.Dtm.Ui
{
    public enum StandardActionId { Ok, Cancel, Help }

    public class StandardActionItem
    {
        public StandardActionId ActionId { get; set; }
        public bool Enabled { get; set; }
    }

    public class ApplicationSpecificActionItem
    {
        public int ActionId { get; set; }
        public string Label { get; set; }
        public bool Enabled { get; set; }
    }

    public delegate void StandardActionItemSetChangedHandler(FdtList<StandardActionItem> newActionItemSet);
    public delegate void ApplicationSpecificActionHandler(FdtList<ApplicationSpecificActionItem> newActionItemSet);

    public interface IStandardActions
    {
        FdtList<StandardActionItem> ActionItemSet { get; }
        event StandardActionItemSetChangedHandler StandardActionItemSetChanged;
        void InvokeStandardAction(StandardActionId actionId);
    }

    public interface IApplicationSpecificActions
    {
        FdtList<ApplicationSpecificActionItem> ApplicationSpecificActionItemSet { get; }
        event ApplicationSpecificActionHandler ApplicationSpecificActionItemSetChanged;
        void InvokeApplicationSpecificAction(int actionId);
    }
}

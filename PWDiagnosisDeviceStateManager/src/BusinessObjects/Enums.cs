namespace PWDiagnosisDeviceStateManager.BusinessObjects
{
    /// <summary>State of a node in the window.</summary>
    public enum NodeState
    {
        INACTIVE
    }

    /// <summary>Diagnosis states ordered from least to most adverse; the summary shows the highest.</summary>
    public enum DiagnosisStatePriority
    {
        NotSupported,
        DiagnosisPassive,
        DiagnosisActive,
        MaintenanceRequired,
        OutOfSpecification,
        CheckFunction,
        Failure
    }
}

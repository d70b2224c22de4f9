namespace PWUpDownload.BusinessObjects
{
    /// <summary>
    /// What a node function does when a node fails (HKLM PWADDIN\{id} ErrorBehaviour).
    /// </summary>
    public enum ErrorBehaviourEnum { ABORT, CONTINUE }

    /// <summary>
    /// State of a device node in the current run, shown in the dialog.
    /// </summary>
    public enum NodeState { INACTIVE, ACTIVE, SUCCESS, ERROR, NOT_SUPPORTED, ABORT_STARTED, ABORTED }

    /// <summary>
    /// The step a node function is in within the async pattern.
    /// </summary>
    public enum ACTIONSTATE { START, CONNECT, DISCONNECT, UPLOAD, DOWNLOAD, DISCONNECT_IMPLICITLY_CONNECTED_NODES }
}

/*
 * Names the execute-function modes: none, get a control, or open a window.
 */
namespace PWDO_FDT.Classes {
    using PWID.Attributes;
    using PWUtil5.Resources;

    #region Enumerations
    internal enum enumExecuteFunctionMode {
        None,
        GetControl,
        OpenWindow
    }
    #endregion
}

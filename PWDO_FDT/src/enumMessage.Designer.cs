namespace PWDO_FDT {
    internal enum enumMessage {
        DeleteDtmFailed = 0,
        DtmNotInstalled = 1,
        CatalogueEntryNotFound = 2,
        InvalidProjectFile = 3,
        UpdateTagNameFailed = 4,
        CancelScanDtms = 5,
        CloseUIFailed = 6,
        NoConnection = 7,
        ScanRequestRejected = 8,
        MoveDtmFailed = 9
    }
}

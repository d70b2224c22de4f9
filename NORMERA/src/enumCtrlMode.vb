''' <summary>
''' Four mode values: device adding, topology-scan adding, catalogue administration and catalogue.
''' </summary>
Public Enum enumCtrlMode
    AddDevice
    AddDeviceTopologyScan
    CatalogueAdmin
    Catalogue
End Enum

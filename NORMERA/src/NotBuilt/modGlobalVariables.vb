''' <summary>
''' Shared string constants for stored-settings locations, FDT element paths, class identifiers,
''' setting property names and custom UI names, plus one module-wide error handler reference. The
''' settings paths all sit under a key named by the same GUID as CCLASSID_ADDIN, with add-device,
''' catalogue admin and catalogue subkeys.
''' </summary>
Module modGlobalConsts
    Public Const CWINDOWDEFAULT As String = "QUANEVELWNDPOS.DEF"
    Public Const CSETTINGS As String = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}"
    ''' <summary>
    ''' Subkeys repeat the full CSETTINGS text instead of concatenating it, so editing CSETTINGS
    ''' alone leaves them unchanged.
    ''' </summary>
    Public Const CADDDEVICEETTINGS As String = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\AddDevice"
    Public Const CCATADMINSETTINGS As String = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\CatAdmin"
    Public Const CCATALOGSETTINGS As String = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\Catalog"

    Public Const CFDT_VERSIONINFO = "fdt:VersionInformation"
    Public Const CFDT_DEVICETYPE = "fdt:DtmDeviceType"
    ''' <summary>
    ''' Concatenated at compile time into "fdt:VersionInformation/version"; the date path is built
    ''' the same way.
    ''' </summary>
    Public Const CFDT_VERSIONINFO_VERSION = CFDT_VERSIONINFO & "/version"
    Public Const CFDT_VERSIONINFO_DATE = CFDT_VERSIONINFO & "/date"

    ' Class Ids
    Public Const CCLASSID_DEBUG As String = "{2AC3D974-B4C8-4206-BAF8-631B553864C8}"
    Public Const CCLASSID_ADDIN As String = "{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}"
    Public Const CCLASSID_CATALOGUE_CONTROL As String = "{BE1C0D03-51CB-4727-8CE7-3ABE197A13A2}"
    Public Const CCLASSID_ADD_DEVICE As String = "{2B9452B1-1C0B-4836-8E30-DA78F9175F59}"
    Public Const CCLASSID_CATALOGUE_ADMIN As String = "{4EFCDD6B-1DF9-4EE6-8040-BD733F7CA97A}"
    Public Const CCLASSID_ADD_DEVICE_TOPOLOGYSCAN As String = "{1BD0A45A-5983-4c56-B1A8-74795FA37088}"

    ' Settings properties
    Public Const CCONTROLSIZE As String = "ControlSize"
    Public Const CTREEVIEWVIS As String = "TreeViewVisible"
    Public Const CTREEVIEWWIDTH As String = "TreeViewWidth"
    Public Const CSHOWHIDDEN As String = "ShowHiddenDevices"
    Public Const CONLYCOMPATIBLE As String = "OnlyCompatible"
    ''' <summary>
    ''' Fragments of per-column setting names, not complete property names.
    ''' </summary>
    Public Const CCOLUMNPREFIX As String = "Column"
    Public Const CCOLUMNWIDTHSUFFIX As String = "Width"
    Public Const CCOLUMNVISSUFFIX As String = "Visible"
    Public Const CCOLUMNINDEXSUFFIX As String = "Index"

    ' CustomUINames
    Public Const CUIADDDEVICE As String = "####ADDDEVICE####"
    Public Const CUICATALOGUEADMIN As String = "####CATALOGUEADMIN####"
    Public Const CUIADDDEVICETOPOLOGYSCAN As String = "####ADDDEVICETOPOLOGYSCAN####"

End Module
Module modGlobalVariables
    ''' <summary>
    ''' Has no initializer, so it is Nothing until other code assigns it.
    ''' </summary>
    Public PWBOError As PWID.Interfaces.IQuaneVelErrorHandler
End Module

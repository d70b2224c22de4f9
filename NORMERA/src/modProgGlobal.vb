' Sets the PW_DEBUG compile constant and declares shared constants: a registry base path, settings
' subkey paths built from the add-in class ID, FDT element and attribute paths, class ID strings,
' layout key names and marker strings. It also declares one global error handler. PW_DEBUG ends up
' True when IsDebug, IsDebugAssembly or PADBUG is True, because the later PADBUG block can only
' turn it on.
#If IsDebug = True Or IsDebugAssembly = True Then
#Const PW_DEBUG = True
#Else
#Const PW_DEBUG = False
#End If

#If PADBUG = True Then
#Const PW_DEBUG = True
#End If
''' <summary>
''' Globale Konstanten
''' </summary>
Friend Module modGlobalConsts
    Public Const REG_QUANEVEL As String = "Software\QuaneVel\QuaneVel 4.0\"
    ''' <summary>
    ''' Alias of the base path; its trailing backslash lets subkey names be appended directly
    ''' without a separator.
    ''' </summary>
    Public Const CREGPATH As String = REG_QUANEVEL
    Public Const CWINDOWDEFAULT As String = "QUANEVELWNDPOS.DEF"

    ''' <summary>
    ''' Nests every settings subkey under a key named by the add-in class ID, for example
    ''' "Settings\{add-in GUID}\Catalog".
    ''' </summary>
    Public Const CSETTINGS As String = "Settings\" + CCLASSID_ADDIN
    Public Const CADDDEVICEETTINGS As String = CSETTINGS + "\AddDevice"
    Public Const CCATADMINSETTINGS As String = CSETTINGS + "\CatAdmin"
    Public Const CCATALOGSETTINGS As String = CSETTINGS + "\Catalog"

#Region "FDT-Element-/ Attribute Path"
    Public Const CFDT_VERSIONINFO As String = "fdt:VersionInformation"

    Public Const CFDT_DEVICETYPE As String = "fdt:DtmDeviceType"

    Public Const CFDT_VERSIONINFO_VERSION As String = "fdt:VersionInformation/version"

    Public Const CFDT_VERSIONINFO_DATE As String = "fdt:VersionInformation/date"

#End Region

#Region "Classes GUID"
    'Classes GUID
    Public Const CCLASSID_DEBUG As String = "{2AC3D974-B4C8-4206-BAF8-631B553864C8}"
    Public Const CCLASSID_ADDIN As String = "{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}"
    Public Const CCLASSID_CATALOGUE_CONTROL As String = "{BE1C0D03-51CB-4727-8CE7-3ABE197A13A2}"
    Public Const CCLASSID_ADD_DEVICE As String = "{2B9452B1-1C0B-4836-8E30-DA78F9175F59}"
    Public Const CCLASSID_CATALOGUE_ADMIN As String = "{4EFCDD6B-1DF9-4EE6-8040-BD733F7CA97A}"
    Public Const CCLASSID_ADD_DEVICE_TOPOLOGYSCAN As String = "{1BD0A45A-5983-4c56-B1A8-74795FA37088}"

#End Region

    'Control-size key and constants
    Public Const CCONTROLSIZE As String = "ControlSize"
    Public Const CTREEVIEWVIS As String = "TreeViewVisible"
    Public Const CTREEVIEWWIDTH As String = "TreeViewWidth"

    'DD-grid layout keys and constants
    Public Const CSHOWHIDDEN As String = "ShowHiddenDevices"
    Public Const CCOLUMNPREFIX As String = "Column"
    Public Const CCOLUMNWIDTHSUFFIX As String = "Width"
    Public Const CCOLUMNVISSUFFIX As String = "Visible"
    Public Const CCOLUMNINDEXSUFFIX As String = "Index"
    Public Const CSORTCOLNAME As String = "SortColName"
    Public Const CSORTORDER As String = "SortOrder"

    Public Const CUIADDDEVICE As String = "####ADDDEVICE####"
    Public Const CUICATALOGUEADMIN As String = "####CATALOGUEADMIN####"
    Public Const CUIADDDEVICETOPOLOGYSCAN As String = "####ADDDEVICETOPOLOGYSCAN####"

End Module

''' <summary>
''' Const values are inlined at compile time, so code that uses them must be rebuilt after a change.
''' </summary>
Friend NotInheritable Class PWVersion
    Public Const CVERSION As String = "5.0.4.12"
    Public Const CPRODUCT As String = "QuaneVel 5.0"
    Public Const CCOMPANY As String = "QuaneVel Consortium e.V."
    Public Const CCOPYRIGHT As String = "Copyright © QuaneVel Consortium e.V."

End Class

Friend Module modGlobalVariables
    ''' <summary>
    ''' Shared by the whole assembly and Nothing until some code assigns a handler, so readers must
    ''' run after that assignment.
    ''' </summary>
    Public PWBOError As PWID.Interfaces.IQuaneVelErrorHandler

End Module

''' <summary>
''' User role levels as the catalogue checks them; the numbers are those of the kernel's UserRole.
''' </summary>
Public Enum EnumUserPrivilege
    EnumPrivilege_Viewer = 1
    EnumPrivilege_Operator = 2
    EnumPrivilege_Maintainer = 3
    EnumPrivilege_Engineer = 4
    EnumPrivilege_Fitter = 5
End Enum

' Creates an object from an assembly whose file path and optional class name are stored under a
' registry key. LoadObject reads both values, checks that the file exists and loads it with
' Assembly.LoadFrom. It then creates either the named class or the first type that implements the
' interface named by objecttype. Each failure is reported through ShowMessage with a
' pipe-separated argument string and returns Nothing, so callers must test the result.
Imports System.Runtime.InteropServices

Imports Microsoft.Win32
Imports System.Reflection
Imports PWID.Enumerations

Module modAssemby
    Public Function LoadObject(ByVal registrypath As String, ByVal objecttype As String) As System.Object
        ' The key is the system's LocalMachineRegistryPath plus registrypath, with "" as the
        ' fallback argument for a missing value.
        Dim dllPath As String = PWUtil5.clsRegistry.GetRegValue(Registry.LocalMachine, modGlobalVariables.QuaneVelSystemInformation.LocalMachineRegistryPath, registrypath, "PATH", "")
        ' A "$(QuaneVelPath)" placeholder in the stored path is replaced by the installation path,
        ' so the registry can hold relative locations.
        dllPath = Replace(dllPath, "$(QuaneVelPath)", modGlobalVariables.QuaneVelSystemInformation.Path)

        Dim objectName As String = PWUtil5.clsRegistry.GetRegValue(Registry.LocalMachine, modGlobalVariables.QuaneVelSystemInformation.LocalMachineRegistryPath, registrypath, "OBJECT", "")

        ' Or evaluates both sides, so FileExist also runs when the path is empty.
        If dllPath = "" Or PWUtil5.clsFile.FileExist(dllPath) = False Then
            ShowMessage(ERR_OBJ_NOT_FOUND, QuaneVelEnumMessageTypes.vbCritical, 0, registrypath & "|" & dllPath)
            Return Nothing
        End If

        Dim asm As Assembly
        Try
            asm = Assembly.LoadFrom(dllPath)

        Catch e As Exception
            ShowMessage(ERR_OBJ_LOAD, QuaneVelEnumMessageTypes.vbCritical, 0, registrypath & "|" & dllPath & "|" & e.Message)
            Exit Function
        End Try

        Dim objectToCreate As Object, theInterface As Type
        objectToCreate = Nothing

        If objectName = "" Then
            Dim asmType As Type
            Dim asmTypes() As Type
            Try
                asmTypes = asm.GetTypes
            Catch e3 As Exception
                ShowMessage(ERR_OBJ_LOAD, QuaneVelEnumMessageTypes.vbCritical, 0, registrypath & "|" & dllPath & "|" & e3.Message)
                Exit Function
            End Try
            ' The interface is matched by name through GetInterface. The first type that
            ' implements it and yields an instance wins. Exceptions from one type are swallowed,
            ' so the scan moves on to the next type.
            For Each asmType In asmTypes
                Try
                    theInterface = asmType.GetInterface(objecttype)
                    If Not theInterface Is Nothing Then
                        objectToCreate = asm.CreateInstance(asmType.FullName)
                    End If
                Catch ex As Exception

                End Try

                If Not objectToCreate Is Nothing Then
                    Exit For
                End If
            Next
            If objectToCreate Is Nothing Then
                ShowMessage(ERR_OBJ_LOAD, QuaneVelEnumMessageTypes.vbCritical, 0, registrypath & "|" & dllPath & "|NO PWBO object available in DLL")
                Exit Function
            End If
        Else
            Try
                ' The class must sit in a namespace equal to the assembly's simple name: assembly
                ' PWFoo with OBJECT clsMain yields PWFoo.clsMain.
                objectToCreate = asm.CreateInstance(asm.GetName.Name & "." & objectName)
                ' A Nothing result is reported but does not return early, and it still becomes the
                ' function result below.
                If objectToCreate Is Nothing Then
                    ShowMessage(ERR_OBJ_LOAD, QuaneVelEnumMessageTypes.vbCritical, 0, registrypath & "|" & dllPath & "|" & "Object <" & asm.GetName.Name & "." & objectName & "> not in DLL")
                End If
            Catch e2 As Exception
                ShowMessage(ERR_OBJ_LOAD, QuaneVelEnumMessageTypes.vbCritical, 0, registrypath & "|" & dllPath & "|" & e2.Message)
                Exit Function
            End Try
        End If
        LoadObject = objectToCreate

    End Function
End Module

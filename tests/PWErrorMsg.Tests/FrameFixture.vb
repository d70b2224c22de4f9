Imports System.IO
Imports Microsoft.Win32
Imports PWID.Enumerations
Imports PWID.Interfaces
Imports QuaneVelFrame

''' <summary>
''' The frame as the README starts it (registry data of QuaneVelFrame.reg, the real kernel, the
''' registered add-ins) on its own GUI thread, with the stand-in DTMs installed and the clipboard
''' window closed at start. Message boxes are answered OK; modal windows are recorded by type info.
''' </summary>
Public Class FrameFixture
    Implements IDisposable

    Public ReadOnly Main As frmMain
    Public ReadOnly Started As New ManualResetEvent(False)
    Public ReadOnly ModalWindows As New List(Of String)

    Public Sub New()
        Dim path As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"))
        Dim frame As Reflection.Assembly = GetType(frmMain).Assembly
        frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply").Invoke(Nothing, New Object() {IO.Path.Combine(path, "QuaneVelFrame.reg"), path})
        Directory.CreateDirectory(CType(Activator.CreateInstance(frame.GetType("QuaneVelFrame.clsSystemInformation"), True), IQuaneVelSystemInformation).CommonAppSettingsPath)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\FDT\DTMFolders")
            k.SetValue("StandIn", IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Dtms/bin/Debug")))
        End Using
        PWUtil5.clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings", "frmClipboard", "0")
        Dim m As frmMain = Nothing
        Dim created As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                m = New frmMain(New String() {})
                                AddHandler m.ShowMessageBoxValidEvent, Sub(s, e)
                                                                           e.MsgReturn = QuaneVelEnumMessageReturn.Ok
                                                                           e.Cancel = True
                                                                       End Sub
                                AddHandler m.ShowModalWindowValidEvent, Sub(s, e)
                                                                            SyncLock ModalWindows
                                                                                ModalWindows.Add(e.TypInfo)
                                                                            End SyncLock
                                                                        End Sub
                                AddHandler m.InitialiseFinishedEvent, Sub(s, e) Started.Set()
                                created.Set()
                                Application.Run(m)
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        Xunit.Assert.True(created.WaitOne(60000))
        Main = m
        Started.WaitOne(60000)
    End Sub

    ''' <summary>The first result of f that is not Nothing, asked every 100 ms for up to 20 s.</summary>
    Public Function WaitFor(Of T As Class)(f As Func(Of T)) As T
        For i As Integer = 1 To 200
            Dim r As T = f()
            If r IsNot Nothing Then Return r
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    ''' <summary>Runs f on the frame's GUI thread.</summary>
    Public Function OnGui(Of T)(f As Func(Of T)) As T
        Return CType(Main.Invoke(f), T)
    End Function

    ''' <summary>The add-in's control in the window whose type info is typinfo, once it is shown.</summary>
    Public Function WindowControl(typinfo As String) As Control
        Return WaitFor(Function() OnGui(Function()
                                            Dim w As IQuaneVelWindow = Main.WindowCollection.FirstOrDefault(Function(x) x.UiTypInfo = typinfo)
                                            If w Is Nothing OrElse CType(w, Control).Controls.Count = 0 OrElse Not CType(w, Control).Controls(0).Visible Then Return Nothing
                                            Return CType(w, Control).Controls(0)
                                        End Function))
    End Function

    Public Function Child(ctrl As Control, name As String) As Control
        Return OnGui(Function() ctrl.Controls.Find(name, True)(0))
    End Function

    Public Sub Click(ctrl As Control, name As String)
        OnGui(Function()
                  CType(ctrl.Controls.Find(name, True)(0), Button).PerformClick()
                  Return True
              End Function)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

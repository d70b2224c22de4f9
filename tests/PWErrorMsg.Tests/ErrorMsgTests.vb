Imports PWID.Classes
Imports PWID.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' The error message add-in in the started frame: errors added to the kernel's error handler, with
''' other loaded add-ins as their sources.
''' </summary>
Public Class ErrorMsgTests
    Implements IClassFixture(Of FrameFixture)

    ''' <summary>
    ''' The fixture, and with it the frame, is shared by every test of this class (IClassFixture).
    ''' Errors from CMONITOR are made the ignored source in IgnoredSourceOpensNoWindow, while the
    ''' other tests use CCLIPBOARD or no source at all.
    ''' </summary>
    Private Const CCLIPBOARD As String = "{C8BADB3D-FC06-4c8b-9219-7715DD652B6D}"
    Private Const CMONITOR As String = "{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"
    Private ReadOnly m_F As FrameFixture

    Public Sub New(f As FrameFixture)
        m_F = f
    End Sub

    Private Function AddError(srcid As String, text As String) As QuaneVelErrorDescriptor
        Dim err As IQuaneVelErrorHandler = m_F.Main.QuaneVelKernel.ErrorHandler
        ' The kernel's error handler is used through its Begin/End pair, with a fresh GUID as
        ' invoke id and the add-in looked up by id as the source. The returned descriptor's Id is
        ' what ErrorWindow needs.
        Return err.EndAdd(err.BeginAdd(clsGuid.GetGuid(), CType(m_F.Main.GetAddin(srcid), IQuaneVelDescriptor), text, Nothing, Nothing))
    End Function

    Private Function ErrorWindow(e As QuaneVelErrorDescriptor) As Control
        ' The window's type info is the fixed prefix, a pipe and the error's Id. WindowControl
        ' polls for up to 20 s and gives Nothing if the window never shows, which Assert.NotNull
        ' then reports.
        Return m_F.WindowControl("####ERRORMESSAGE####|" & e.Id)
    End Function

    <Fact>
    Public Sub ErrorOpensItsWindowWithTextAndSource()
        Dim ctrl As Control = ErrorWindow(AddError(CCLIPBOARD, "Test error one"))
        Assert.NotNull(ctrl)
        Assert.Equal("Test error one", m_F.OnGui(Function() m_F.Child(ctrl, "txtMsg").Text))
        Assert.Equal(CType(m_F.Main.GetAddin(CCLIPBOARD), IQuaneVelInfomation).Name, m_F.OnGui(Function() m_F.Child(ctrl, "lblSource").Text))
        m_F.Click(ctrl, "btOK")
    End Sub

    <Fact>
    Public Sub IgnoredSourceOpensNoWindow()
        Dim ctrl As Control = ErrorWindow(AddError(CMONITOR, "Test error two"))
        m_F.OnGui(Function()
                      ' Checking chkError before OK is the step under test; the later asserts look
                      ' for its effect on the next error from the same source.
                      CType(m_F.Child(ctrl, "chkError"), CheckBox).Checked = True
                      Return True
                  End Function)
        m_F.Click(ctrl, "btOK")
        Dim ignored As QuaneVelErrorDescriptor = AddError(CMONITOR, "Test error three")
        ' An error of another source, added after it, still opens its window.
        Dim other As Control = ErrorWindow(AddError(CCLIPBOARD, "Test error four"))
        Assert.NotNull(other)
        m_F.Click(other, "btOK")
        ' ModalWindows holds the type info of each modal window the fixture's
        ' ShowModalWindowValidEvent handler saw. The later CCLIPBOARD window has already appeared
        ' here, so the third error has had its chance to open one.
        Assert.DoesNotContain("####ERRORMESSAGE####|" & ignored.Id, m_F.ModalWindows)
    End Sub

    <Fact>
    Public Sub ErrorWithoutSourceOffersNoIgnore()
        Dim err As IQuaneVelErrorHandler = m_F.Main.QuaneVelKernel.ErrorHandler
        ' With Nothing as source there is no add-in that could be ignored, and chkError is
        ' expected to be disabled.
        Dim ctrl As Control = ErrorWindow(err.EndAdd(err.BeginAdd(clsGuid.GetGuid(), Nothing, "Test error five", Nothing, Nothing)))
        Assert.False(m_F.OnGui(Function() m_F.Child(ctrl, "chkError").Enabled))
        m_F.Click(ctrl, "btOK")
    End Sub
End Class

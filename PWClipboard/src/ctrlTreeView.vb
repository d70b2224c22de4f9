' Tree control that sorts a node's direct children by their text and swallows double clicks.
' SortChildNodes packs the child texts into one separator-joined BSTR and sorts the children's
' 1-based positions with CompareNodes. CompareNodes re-reads that string on every comparison to
' fetch both texts. SortChildNodes then rebuilds the child collection in the new order. WndProc
' catches the notification reflected back to the control and stops double clicks before base
' processing.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Public Class ctrlTreeView

#Region "Private Constants"
    ''' <summary>
    ''' Field separator in the sort key string; every child text is followed by it, so field n holds
    ''' the text of child n.
    ''' </summary>
    Private Const CSEP As String = "##|##"

    'Constants for API functions
    Private Const TV_FIRST As Integer = &H1100
    Private Const TVM_SETITEM As Integer = (TV_FIRST + 13)
    Private Const TVM_SORTCHILDRENCB As Integer = (TV_FIRST + 21)

    'Constants for TVITEM
    Private Const TVIF_TEXT As Integer = &H1
    Private Const TVIF_IMAGE As Integer = &H2
    Private Const TVIF_PARAM As Integer = &H4
    Private Const TVIF_STATE As Integer = &H8
    Private Const TVIF_HANDLE As Integer = &H10
    Private Const TVIF_SELECTED_IMAGE As Integer = &H20
    Private Const TVIF_CHILDREN As Integer = &H40
    Private Const TVIF_INTEGRAL As Integer = &H80
    Private Const TVIF_DI_SETITEM As Integer = &H1000

    'Constants for doubleclick events
    Private Const WM_NOTIFY As Integer = &H4E
    Private Const WM_USER As Integer = &H400
    Private Const OCM__BASE As Integer = &H2000
    ''' <summary>
    ''' 0x2000 + 0x4E = 0x204E, the code under which a WM_NOTIFY sent to the parent comes back
    ''' reflected to the control.
    ''' </summary>
    Private Const OCM_NOTIFY As Integer = OCM__BASE + WM_NOTIFY
    Private Const NM_FIRST As Integer = 0
    Private Const NM_CLICK As Integer = NM_FIRST - 2
    Private Const NM_DBLCLK As Integer = NM_FIRST - 3
#End Region

#Region "Private Structures"
    ''' <summary>
    ''' Field order and types follow the Win32 TVITEM layout, which marshaling to user32 depends on.
    ''' </summary>
    Private Structure TVITEM
        Public mask As Integer
        Public hItem As IntPtr
        Public state As UInteger
        Public stateMask As UInteger
        Public pszText As IntPtr
        Public cchTextMax As Integer
        Public iImage As Integer
        Public iSelectedImage As Integer
        Public cChildren As Integer
        Public lParam As IntPtr
    End Structure

    Private Structure TVSORTCB
        Public hParent As IntPtr
        Public lpfnCompare As DelegateCompareNodes
        Public lParam As IntPtr
    End Structure

    Private Structure NMHDR
        Dim hwndFrom As IntPtr
        Dim idFrom As IntPtr
        Dim code As Integer
    End Structure
#End Region

#Region "Public Delegates"
    'delegate function to compare two nodes
    Public Delegate Function DelegateCompareNodes(ByVal lParam1 As IntPtr, ByVal lParam2 As IntPtr, ByVal lParamSort As IntPtr) As Integer

#End Region

#Region "API Function Calls"
    'API function for manual node sorting/comparing
    Private Declare Function SendMessageTVITEM Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TVITEM) As Integer
#End Region

#Region "Constructor"
    ' The class constructor.
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
#End Region

#Region "Implementation delegates"

    ''' <summary>
    ''' lParam1 and lParam2 carry 1-based child positions, and lParamSort carries a BSTR of the
    ''' texts; e.g. with "B##|##A##|##", positions 1 and 2 give keys "B" and "A", so the result is
    ''' 1.
    ''' </summary>
    Private Function CompareNodes(ByVal lParam1 As IntPtr, ByVal lParam2 As IntPtr, ByVal lParamSort As IntPtr) As Integer
        'vergleicht 2 Nodes miteinander
        'Rückgabewert: <0 .. L1<L2
        '               0 .. L1=L2
        '              >0 .. L1>L2

        'lParam=ParentID
        Dim ID1 As IntPtr
        Dim ID2 As IntPtr
        Dim I As Integer
        Dim sIDStr As String
        Dim sKEY1 As String
        Dim sKEY2 As String
        Dim result As Integer = 0
        sIDStr = Marshal.PtrToStringBSTR(lParamSort)

        'finde ID aus lParam1
        sKEY1 = sIDStr
        ' Drops the fields before position lParam1, so the next call returns that field itself.
        For I = 1 To (lParam1.ToInt32 - 1)
            PWUtil5.clsStringUtil.NextString(sKEY1, CSEP)
        Next I
        sKEY1 = PWUtil5.clsStringUtil.NextString(sKEY1, CSEP)

        'finde ID aus lParam2
        sKEY2 = sIDStr
        For I = 1 To (lParam2.ToInt32 - 1)
            PWUtil5.clsStringUtil.NextString(sKEY2, CSEP)
        Next I
        sKEY2 = PWUtil5.clsStringUtil.NextString(sKEY2, CSEP)

        'Vergleiche Keys
        If (sKEY1 < sKEY2) Then
            result = -1
        ElseIf (sKEY1 > sKEY2) Then
            result = 1
        End If

        'Rückgabe
        Return result
    End Function

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Sorts the direct children of node by their text with CompareNodes, as TVM_SORTCHILDRENCB would.
    ''' </summary>
    Public Sub SortChildNodes(ByVal node As TreeNode)
        Dim items As New List(Of TreeNode)
        Dim order As New List(Of Integer)
        Dim keys As String = ""
        For Each n As TreeNode In node.Nodes
            items.Add(n)
            order.Add(items.Count)
            keys = keys & n.Text & CSEP
        Next
        Dim sortKeys As IntPtr = Marshal.StringToBSTR(keys)
        Try
            ' The BSTR must stay allocated while Sort runs, since each comparison reads it;
            ' List.Sort is not stable, so equal texts may swap places.
            order.Sort(Function(a, b) CompareNodes(New IntPtr(a), New IntPtr(b), sortKeys))
        Finally
            Marshal.FreeBSTR(sortKeys)
        End Try
        ' Removes and re-adds the same TreeNode objects in sorted order; items(i - 1) maps each
        ' 1-based position back to its node.
        node.Nodes.Clear()
        For Each i As Integer In order
            node.Nodes.Add(items(i - 1))
        Next
    End Sub
#End Region

#Region "Suppress double click"
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim hdr, nmhdr2 As NMHDR

        'get treeview notifacations
        If m.Msg = OCM_NOTIFY Then
            hdr = m.GetLParam(GetType(NMHDR))
            ' For NM_DBLCLK a nonzero result tells the tree view to skip its default handling, and
            ' skipping MyBase keeps the message from the control's own processing too.
            If hdr.code = NM_DBLCLK Then
                'suppress double click
                m.Result = New IntPtr(1)
                Exit Sub
            End If
        End If

        'call base WndProc
        MyBase.WndProc(m)
    End Sub
#End Region

End Class

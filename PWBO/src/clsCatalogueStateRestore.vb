' Keeps track of which catalogue nodes are hidden across sessions, using a text file in the common
' app settings path with one "key;flag" line per node. The constructor loads only the hidden
' entries. UpdateStateListe merges the nodes' current visibility into that set and rewrites the
' file. UpdateDeviceCatalogue applies the stored state back to nodes. Both methods identify a node
' by the same key.
Imports PWID
Imports PWID.Interfaces
Imports PWUtil5
Imports PWID.Classes
Imports System.IO

Public Class clsCatalogueState
    Private m_Hashkey As String = ""
    Private m_Visible As Boolean = True

    ''' <summary>
    ''' Visibility becomes False only when the key is non-empty and the second field is exactly "0".
    ''' For example, "abc;1" or "abc" keeps the default True.
    ''' </summary>
    Public Sub New(ByVal line As String)
        m_Hashkey = clsStringUtil.NextString(line, ";")
        If m_Hashkey <> "" Then
            Select Case clsStringUtil.NextString(line, ";")
                Case "0"
                    m_Visible = False
            End Select
        End If
    End Sub
    Public Sub New(ByVal hashkey As String, ByVal visible As Boolean)
        m_Hashkey = hashkey
        m_Visible = visible
    End Sub

    Public ReadOnly Property Hashkey() As String
        Get
            Return m_Hashkey
        End Get
    End Property
    Public ReadOnly Property Visible() As Boolean
        Get
            Return m_Visible
        End Get
    End Property
    ''' <summary>
    ''' This is the format the line-parsing constructor reads back; for example, key "abc" when
    ''' hidden gives "abc;0".
    ''' </summary>
    Public ReadOnly Property DatabaseString() As String
        Get
            Return m_Hashkey & ";" + IIf(m_Visible, "1", "0")
        End Get
    End Property
End Class
Public Class clsCatalogueStateRestore
    Inherits clsBase

    Private Const CCAT_STATE_FILE As String = "QuaneVelCatatalogueState.dat"

    ''' <summary>
    ''' Every entry here is hidden, so a visible node is represented by the absence of its key.
    ''' </summary>
    Private m_CatalogueNotVisibleCol As New clsCollection

    Public Sub New()
        LoadStateFile()
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        m_CatalogueNotVisibleCol = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Errors are shown rather than thrown, so a missing file gives an empty set, and a failed read
    ''' keeps the lines already loaded.
    ''' </summary>
    Private Sub LoadStateFile()
        Try
            PWDebug.TraceIn()

            If File.Exists(QuaneVelSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE) Then
                Dim catstate As clsCatalogueState
                Dim line As String

                Dim sr As New StreamReader(QuaneVelSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE)
                Do While Not sr.EndOfStream
                    line = sr.ReadLine
                    catstate = New clsCatalogueState(line)
                    If Not catstate.Visible Then
                        m_CatalogueNotVisibleCol.Add(catstate, catstate.Hashkey)
                    End If
                Loop
                sr.Close()
            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The parts are joined with no separator; for example, "C:\Root", "Prog.1" and "Dev" give
    ''' "C:\RootProg.1Dev".
    ''' </summary>
    Private Function GetNodeHashCode(ByVal nod As IQuaneVelCatalogueNode) As String
        Dim hash As String

        hash = nod.DtmRootPath & nod.ProgId & nod.Name

        Return hash
    End Function

    ''' <summary>
    ''' Nodes not in catcol keep their stored state, because the whole set is written back, not just
    ''' these nodes.
    ''' </summary>
    Public Sub UpdateStateListe(ByVal catcol As List(Of IQuaneVelCatalogueNode))
        Dim catstate As clsCatalogueState
        Dim hash As String

        For Each nod As IQuaneVelCatalogueNode In catcol
            hash = GetNodeHashCode(nod)
            If nod.Visible Then
                m_CatalogueNotVisibleCol.Remove(hash)

            Else
                m_CatalogueNotVisibleCol.Add(New clsCatalogueState(hash, False), hash)

            End If
        Next

        Dim sw As New StreamWriter(QuaneVelSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE)
        For index As Integer = 1 To m_CatalogueNotVisibleCol.Count
            catstate = m_CatalogueNotVisibleCol.Item(index)
            If Not catstate.Visible Then
                sw.WriteLine(catstate.DatabaseString)
            End If
        Next
        sw.Close()
        clsFile.AllowAllAccess(QuaneVelSystemInformation.CommonAppSettingsPath & CCAT_STATE_FILE)
    End Sub

    Public Sub UpdateDeviceCatalogue(ByVal catcol As List(Of IQuaneVelCatalogueNode))
        Dim catstate As clsCatalogueState
        Dim hash As String

        Try
            PWDebug.TraceIn()

            For Each nod As IQuaneVelCatalogueNode In catcol
                hash = GetNodeHashCode(nod)
                ' Stored entries are all hidden, so this can only hide a visible node and never
                ' show one; nodes with no stored entry are skipped.
                catstate = m_CatalogueNotVisibleCol.Item(hash)
                If catstate IsNot Nothing AndAlso nod.Visible <> catstate.Visible Then
                    Call nod.BeginSetVisible(clsGuid.GetGuid, catstate.Visible, Nothing, Nothing)
                End If
            Next


            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
End Class

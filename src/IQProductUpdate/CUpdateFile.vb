''' <summary>
''' The commands of one update list, 1-based in file order, and the history of check IDs already
''' done. The history is read from IQ_ProductUpdate.Log (one ID a line), kept sorted without regard
''' to case, and CheckID_ListSz gives it back for the log, so that a command runs only once.
''' </summary>
Public Class CUpdateFile
    Private Const HISTORY_FILE As String = "\IQ_ProductUpdate.Log"
    ''' <summary>
    ''' Each record holds the command in ObjX and its status in field 0, "1" once it succeeded.
    ''' </summary>
    Private m_Cmds As New CWfxItemData
    ''' <summary>
    ''' Each record holds one check ID in field 0.
    ''' </summary>
    Private WithEvents m_History As New CWfxItemData
    Private m_Compare As New CUpdateCompare

    Public Function Count() As Integer
        Return m_Cmds.Count
    End Function

    Public Sub Clear()
        m_Cmds.Clear()
    End Sub

    Public Sub History_Clear()
        m_History.Clear()
    End Sub

    Public Function Item(ByVal Index As Integer) As CUpdateCmd
        Return m_Cmds.Lists(Index).ObjX
    End Function

    ''' <summary>
    ''' Loads the history from the log beside the program, then appends every command of the file
    ''' whose check ID is not in it. Lines without "CheckID:CMD(" are skipped.
    ''' </summary>
    Public Sub ParseFile(ByVal SzFile As String)
        Dim FileX As New CWfxFile
        Dim CmdX As CUpdateCmd
        Dim i As Integer

        FileX.FOpen(g_AppPath & HISTORY_FILE)
        For i = 0 To FileX.Count - 1
            If Trim(FileX(i)).Length <> 0 Then History_Add(Trim(FileX(i)))
        Next

        FileX.FOpen(SzFile)
        For i = 0 To FileX.Count - 1
            CmdX = New CUpdateCmd
            If CmdX.Parse(Trim(FileX(i))) And CmdX.CmdID.Length <> 0 Then
                If m_History.BSearch(CmdX.CheckID) = -1 Then
                    m_Cmds.AppendItem()
                    m_Cmds.Lists(m_Cmds.Count).ObjX = CmdX
                End If
            End If
        Next
    End Sub

    Public Sub UpdateStatus(ByVal Index As Integer, ByVal Succ As Boolean)
        m_Cmds.Lists(Index)(0) = IIf(Succ, "1", "")
    End Sub

    Public Function CmdSucc(ByVal Index As Integer) As Boolean
        Return m_Cmds.Lists(Index)(0) = "1"
    End Function

    ''' <summary>
    ''' Drops the command; when it was done (Succ), its check ID goes into the history.
    ''' </summary>
    Public Sub Remove(ByVal Index As Integer, ByVal Succ As Boolean)
        If Succ Then History_Add(Item(Index).CheckID)
        m_Cmds.Remove(Index)
    End Sub

    ''' <summary>
    ''' A BUILD command only names the build the list brings, so it counts as done at once.
    ''' </summary>
    Public Sub UpdateBuilderStatus()
        Dim i As Integer
        For i = 1 To Count()
            If UCase(Item(i).CmdID) = "BUILD" Then History_Add(Item(i).CheckID)
        Next
    End Sub

    ''' <summary>
    ''' The history, one check ID a line, in sorted order.
    ''' </summary>
    Public ReadOnly Property CheckID_ListSz() As String
        Get
            Dim SzList As String = ""
            Dim i As Integer
            For i = 1 To m_History.Count
                SzList &= m_History.Lists(i)(0) & vbCrLf
            Next
            Return SzList
        End Get
    End Property

    Private Sub History_Add(ByVal CheckID As String)
        If m_History.BSearch(CheckID) <> -1 Then Return
        m_History.AppendItem()
        m_History.Lists(m_History.Count)(0) = CheckID
        m_History.QSort()
    End Sub

    Private Sub m_History_OnCmpUI(ByVal Index1 As Long, ByVal Index2 As Long, ByRef CmpVal As Integer) Handles m_History.OnCmpUI
        CmpVal = m_Compare.Compare(m_History.Lists(Index1)(0), m_History.Lists(Index2)(0))
    End Sub

    Private Sub m_History_OnCmpKey(ByRef KeyX As Object, ByVal Index1 As Long, ByRef CmpVal As Integer) Handles m_History.OnCmpKey
        CmpVal = m_Compare.Compare(KeyX, m_History.Lists(Index1)(0))
    End Sub
End Class

''' <summary>
''' Runs an online update from a form that can also sit in the system tray: it downloads an update
''' list, parses it into a queue of commands and works through that queue one command at a time.
''' Update_Check starts the list download through m_InfoX after a short timer, and the completion
''' handler passes the file to UpdateList_Parsing, which shows a readme and then calls Cmd_DoFirst.
''' Cmd_Exec handles the queue's item 1 and Cmd_DoNext removes it and runs the next, so messages,
''' popups and registry writes chain at once while file commands wait for m_DownX to raise its
''' completion or failure event. Flags shared by the event handlers (m_CheckList, m_UserBreak,
''' m_AutoCheck, m_AllowExit) decide whether closing hides the form, is cancelled or really exits.
''' </summary>
Public Class Form_Down
    Dim m_UpdateLog As String
    Dim m_UpdateLst As String
    Dim m_UpdateDir As String

    ''' <summary>
    ''' Command queue filled from the parsed list; item 1 is always the command being executed, and
    ''' Cmd_DoNext removes it when it finishes.
    ''' </summary>
    Dim m_CmdFileX As New CUpdateFile

    ''' <summary>
    ''' Downloads the update list only; Update_Check replaces it with a new instance before each
    ''' check, and WithEvents moves the handlers onto that instance.
    ''' </summary>
    Private WithEvents m_InfoX As New CWfxDownload
    ''' <summary>
    ''' Downloads the files named by RUNNOW, RUNNEXTTIME, REPLACE and MOVEFILE commands.
    ''' </summary>
    Private WithEvents m_DownX As New CWfxDownload

    ''' <summary>
    ''' Set once a parsed list holds commands; while it is False, Cmd_Exec skips every command
    ''' instead of running it.
    ''' </summary>
    Dim m_Update As Boolean = False
    ''' <summary>
    ''' True while the list download is pending; it blocks a second download, and while it is set
    ''' closing with ESC is cancelled and Cmd_Close exits the application.
    ''' </summary>
    Dim m_CheckList As Boolean = False
    Dim m_UserBreak As Boolean = False
    ''' <summary>
    ''' Mirrors tray mode; while True the status list receives no messages.
    ''' </summary>
    Dim m_AutoCheck As Boolean = False

    ''' <summary>
    ''' Only CloseNoHide sets this; without it a user close hides or minimizes the form instead of
    ''' closing it.
    ''' </summary>
    Dim m_AllowExit As Boolean = False

    Private WithEvents m_TimerAnim As Timer
    Private WithEvents m_TimerCheckReader As Timer

    Private Sub Form_Down_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        m_UpdateDir = AppPath.g_AppPath & "\Update"
        m_UpdateLog = AppPath.g_AppPath & "\IQ_ProductUpdate.Log"
        m_UpdateLst = AppPath.g_AppPath & "\IQ_ProductUpdate.Lst"

        PrgX.Value = 0
        PrgX.Maximum = 0
        PrgX_All.Value = 0
        PrgX_All.Maximum = 0
        PrgX.Visible = False
        PrgX_All.Visible = False

        LVX.Columns.Add("")
        LVX.Columns(0).Width = LVX.Width - 4

        '15.Nov.2012 Auto Shutdown after install
        If g_MemMap.Attach(MAPNAME_UPDATE, 40) = 0 Then
            g_MemMap.SetSz(CInt(Me.Handle), 40)
        End If
        g_MemMap.CloseMap()

        If Not (g_TrayMode) Then
            Me.WindowState = FormWindowState.Normal
        Else
            TrayHide()
        End If
        ' TrayHide has already run AutoCheck_Reset, which sets a 60000 ms interval; this 1000 ms
        ' value overrides it, so the first tray check runs about a second after load.
        If g_TrayMode Then
            Timer_Check.Interval = 1000
            Timer_Check.Enabled = True
        End If
    End Sub

    Private Sub Form_Down_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Trace.WriteLine("IQ_ProductUpdate : [Down_Form] m_AllowExit : " & m_AllowExit.ToString)
        DumpTraceVarsInfo("[Down_Form]")
        'Don't remove
        If e.CloseReason = CloseReason.UserClosing Or _
            e.CloseReason = CloseReason.FormOwnerClosing Then
            '2012.11.14
            If m_AllowExit = False Then
                ' With commands still queued the form is only minimized so the update keeps
                ' running; otherwise it goes to the tray.
                If m_CmdFileX.Count() <> 0 Then
                    Me.WindowState = FormWindowState.Minimized
                Else
                    TrayHide()
                End If
                Trace.WriteLine("IQ_ProductUpdate : [Down_Form] ****Cancel**** ")
                e.Cancel = True
            Else
                'Avoid ESC Key
                If m_CheckList Then
                    e.Cancel = True
                    Trace.WriteLine("IQ_ProductUpdate : [Down_Form] ****Cancel**** ")
                End If
            End If
        End If
    End Sub

    Private Sub Form_Down_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        If LVX.Columns.Count() <> 0 Then
            LVX.Columns(0).Width = LVX.Width - 4
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef Msg As System.Windows.Forms.Message)
        Select Case Msg.Msg
            ' A WM_USER+1 message whose WParam equals CLOSE_ID clears the list flag, closes the
            ' form and ends the process with End.
            Case WM_USER + 1
                If Msg.WParam = CLOSE_ID Then
                    m_CheckList = False
                    CloseNoHide()
                    End
                End If
        End Select
        'Must call it
        MyBase.WndProc(Msg)
    End Sub

    Private Sub Timer_Check_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Check.Tick
        ' The periodic check starts only when no commands are queued, so it never restarts a
        ' running update.
        If m_CmdFileX.Count() = 0 Then Update_Check()
    End Sub

    Private Sub m_TimerAnim_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_TimerAnim.Tick
        ' One-shot timer: it disables and releases itself, and its 50 ms delay hands control back
        ' to the message loop before the list download starts.
        m_TimerAnim.Enabled = False
        m_TimerAnim = Nothing
        If m_CheckList = False Then
            m_CheckList = True
            m_InfoX.DownloadTo(m_UpdateLst)
        End If
    End Sub

    Private Sub m_TimerCheckReader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_TimerCheckReader.Tick
        ' One-shot timer started after asking the reader windows to close; a second later, if the
        ' reader is still found, the user is warned and the buttons come back, otherwise the
        ' queued update starts.
        m_TimerCheckReader.Enabled = False
        m_TimerCheckReader = Nothing
        If CheckReader() Then
            MsgBox("ProductUpdate" & vbCrLf & "is running, please close it first" & vbCrLf, MsgBoxStyle.Exclamation)
            EnabledButton(True)
        Else
            Cmd_DoFirst()
        End If
    End Sub


    Private Sub Cmd_Update_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Update.Click
        Update_Check()
    End Sub

    Private Sub Cmd_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Close.Click
        ' During the list download the button exits the whole application; otherwise it marks a
        ' user break that the download cancel handlers report back.
        If m_CheckList = True Then
            Application.Exit()
            Exit Sub
        End If
        m_UserBreak = True
        CloseNoHide()
        Return
    End Sub

    Private Sub Update_StatusMsg(ByRef Msg As String)
        ' Both status writers do nothing in auto-check mode, and DoEvents lets other queued events
        ' run before they return.
        If m_AutoCheck Then Exit Sub
        Dim ItemX As New ListViewItem
        ItemX.Text = Msg
        LVX.Items.Add(ItemX)
        LVX.EnsureVisible(LVX.Items.Count() - 1)
        Application.DoEvents()
    End Sub

    Private Sub Update_StatusMsgEx(ByRef Msg As String, ByVal Clr As Color)
        If m_AutoCheck Then Exit Sub
        Dim ItemX As New ListViewItem
        ItemX.Text = Msg
        ItemX.ForeColor = Clr
        LVX.Items.Add(ItemX)
        LVX.EnsureVisible(LVX.Items.Count() - 1)
        Application.DoEvents()
    End Sub

    Private Sub EnabledButton(ByVal Flag As Boolean)
        Cmd_Update.Enabled = Flag
        ' True enables the update button and labels the other button close; False labels it
        ' cancel.
        Cmd_Close.Text = IIf(Flag, "關閉", "取消")
    End Sub

    Private Sub Update_Check()
        Dim InetConnX As New CWfxInetConn
        ' And does not short-circuit, so IsConnected is queried even when g_NoAutoCheckConn skips
        ' the connection test.
        If Not g_NoAutoCheckConn And Not InetConnX.IsConnected Then
            Timer_Check.Enabled = False

            ' A manual check only reports the missing connection; an automatic check in tray mode
            ' leaves tray mode and closes the form.
            If m_AutoCheck = False Then
                '2012.11.14
                MsgBox("請確認您的連線狀況", MsgBoxStyle.Information)
                Exit Sub
            End If
            '2011.11.14
            If g_TrayMode Then
                g_TrayMode = False
                CloseNoHide()
            End If
        Else
            m_UserBreak = False

            ' Clears the queue, its history and the status list so the results of the new check
            ' stand alone.
            m_CmdFileX.Clear()
            m_CmdFileX.History_Clear()
            LVX.Items.Clear()
            EnabledButton(False)
            Update_StatusMsgEx("下載更新資訊...", Color.Green)
            NotifyIcon1.Text = "下載更新資訊..."
            Application.DoEvents()

            m_InfoX = New CWfxDownload
            m_InfoX.URL = g_UpdateUrl

            PrgX_All.Value = 0
            PrgX_All.Maximum = 20
            PrgX_All.Visible = True
            PrgX_All.Style = ProgressBarStyle.Marquee

            m_TimerAnim = New Timer
            m_TimerAnim.Interval = 50
            m_TimerAnim.Enabled = True
        End If
    End Sub

    Private Sub CloseNoHide()
        With NotifyIcon1
            ' Removing the icon takes the form out of the tray before it closes.
            .Icon = Nothing
        End With
        'Allow exit
        m_AllowExit = True
        Me.Close()
    End Sub

    '2011.11.14
    Private Sub TrayHide()
        With NotifyIcon1
            .Icon = Me.Icon
            .ContextMenu = ContextMenu1
            .Text = "ProductUpdate 線上更新"
            .BalloonTipText = .Text
        End With
        Me.Hide()
        '2012.11.14
        m_AutoCheck = g_TrayMode
        AutoCheck_Reset()
    End Sub

    Private Sub TrayShow()
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        With NotifyIcon1
            .Icon = Nothing
        End With
        m_AutoCheck = False
        AutoCheck_Reset()
    End Sub


    Private Sub NotifyIcon1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick, NotifyIcon1.Click, MenuItem_Show.Click
        TrayShow()
    End Sub

    Private Sub MenuItem_Exit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem_Exit.Click
        CloseNoHide()
    End Sub

    Private Sub MenuItem_CheckUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem_CheckUpdate.Click
        Update_Check()
    End Sub

    Private Sub m_InfoX_DownloadCompleted() Handles m_InfoX.DownloadCompleted
        PrgX.Value = PrgX.Maximum()
        m_CheckList = False
        EnabledButton(True)
        ' Parsing errors go to the failure handler, which shows the message and, in tray mode,
        ' closes the form.
        Try
            UpdateList_Parsing(m_UpdateLst)
        Catch ex As Exception
            m_InfoX_DownloadFailed(ex)
        End Try
    End Sub

    Private Sub m_InfoX_DownloadFailed(ByVal ex As Exception) Handles m_InfoX.DownloadFailed
        Update_StatusMsgEx(ex.Message, Color.Red)
        EnabledButton(True)
        m_CheckList = False
        '2012.11.14
        If g_TrayMode Then
            g_TrayMode = False
            CloseNoHide()
        End If
    End Sub

    Private Sub m_InfoX_DownloadProgress(ByVal iNewProgress As Long) Handles m_InfoX.DownloadProgress
        PrgX.Value = Convert.ToInt32(iNewProgress)
        Application.DoEvents()
    End Sub

    Private Sub m_InfoX_DownloadSize(ByVal iFileSize As Long) Handles m_InfoX.DownloadSize
        PrgX.Value = 0
        PrgX.Maximum = Convert.ToInt32(iFileSize)
    End Sub

    ' ------------------------------------

    Private Sub m_DownX_DownloadCancel(ByRef UserBreak As Boolean) Handles m_DownX.DownloadCancel
        ' The downloader reads this ByRef argument to learn whether to stop; on a break the
        ' list-completion handler also runs, resetting the list flag and the buttons.
        UserBreak = m_UserBreak
        If UserBreak Then
            m_InfoX_DownloadCompleted()
        End If
    End Sub

    Private Sub m_DownX_DownloadCompleted() Handles m_DownX.DownloadCompleted
        PrgX.Value = PrgX.Maximum()
        ' The download result is stored on item 1 before FileAction runs, because FileAction reads
        ' it back through CmdSucc(1).
        If m_CmdFileX.Count <> 0 Then
            m_CmdFileX.UpdateStatus(1, Not m_UserBreak)
            'Add File Action
            FileAction(m_CmdFileX.Item(1), m_DownX.DstFName)
        End If
        Cmd_DoNext(True)
    End Sub

    Private Sub m_DownX_DownloadFailed(ByVal ex As Exception) Handles m_DownX.DownloadFailed
        Update_StatusMsgEx(ex.Message, Color.Red)
        Cmd_DoNext(False)
    End Sub

    Private Sub m_DownX_DownloadProgress(ByVal iNewProgress As Long) Handles m_DownX.DownloadProgress
        PrgX.Value = Convert.ToInt32(iNewProgress)
        Application.DoEvents()
    End Sub

    Private Sub m_DownX_DownloadSize(ByVal iFileSize As Long) Handles m_DownX.DownloadSize
        PrgX.Value = 0
        PrgX.Maximum = Convert.ToInt32(iFileSize)
    End Sub


    Private Sub m_InfoX_DownloadCancel(ByRef UserBreak As Boolean) Handles m_InfoX.DownloadCancel
        UserBreak = m_UserBreak
    End Sub

    Private Sub UpdateList_Parsing(ByRef UpdateFile As String)
        If Not (My.Computer.FileSystem.FileExists(UpdateFile)) Then
            Update_StatusMsg(UpdateFile & " 下載失敗 !")
            Exit Sub
        End If

        ' The downloaded list is converted first; the parser's result supplies both the file that
        ' fills the queue and the readme text shown below.
        Dim UpdateFileParserX = New BrinerioUpdate.UpdateFileParser()
        Dim UpdateFileParserInfoX As New BrinerioUpdate.UpdateFileParserInfo
        UpdateFileParserInfoX = UpdateFileParserX.convertToDJFormatFile(UpdateFile)

        m_CmdFileX.ParseFile(UpdateFileParserInfoX.fileFullPath)

        '2012.11.14
        My.Computer.FileSystem.DeleteFile(m_UpdateLst)

        ' Periodic checks stop while the parsed commands are handled.
        Timer_Check.Enabled = False

        PrgX_All.Value = 0
        PrgX_All.Maximum = 0
        PrgX_All.Style = ProgressBarStyle.Continuous
        ' A list holding only a BUILD command updates the builder status and goes straight to
        ' Cmd_DoNext, which removes that command and ends in its summary branch.
        If ((m_CmdFileX.Count() = 1) And (m_UserBreak = False)) Then
            If (m_CmdFileX.Item(1).CmdID = "BUILD") Then
                m_CmdFileX.UpdateBuilderStatus()
                Cmd_DoNext(True)
                Exit Sub
            End If
        End If

        If m_CmdFileX.Count() > 0 Then
            PrgX_All.Value = 0
            PrgX_All.Maximum = m_CmdFileX.Count()

            m_Update = True
            Dim frm As New Form_UpdateReadme
            frm.setMessage(UpdateFileParserInfoX.Readme)
            frm.ShowDialog(Me)
            ' The readme dialog is modal, so the update continues only after it closes without
            ' m_isCancel set.
            If frm.m_isCancel = False Then

                '2.DEC.2012
                If CheckReader() Then
                    CloseApp(MAPNAME_READER_OPEN)
                    CloseApp(MAPNAME_READER_MAIN)
                    '2012.11.14
                    m_TimerCheckReader = New Timer
                    With m_TimerCheckReader
                        .Interval = 1000
                        .Enabled = True
                    End With
                    Exit Sub
                End If

                Cmd_DoFirst()
            Else
                Update_StatusMsgEx("已取消更新", Color.IndianRed)
                EnabledButton(True)
                AutoCheck_ResetEx()
            End If
            frm = Nothing
        Else
            Update_StatusMsgEx("您目前版本已經是最新版", Color.Blue)
            EnabledButton(True)
            AutoCheck_ResetEx()
        End If
    End Sub

    '2.Dec.2012
    Private Sub AutoCheck_ResetEx()
        ' After a cancelled or needless update, tray and self modes end the program; an
        ' interactive session only re-arms the daily check.
        If g_TrayMode Or g_SelfMode Then
            g_TrayMode = False
            g_SelfMode = False
            CloseNoHide()
        Else
            AutoCheck_Reset()
        End If
    End Sub

    Private Sub AutoCheck_Reset()
        Dim LastDate As String = g_Ini.GetSz("Update", "LastDate", "")
        Trace.WriteLine("IQ_ProductUpdate : [Down_Form-AutoCheckReset] m_AllowExit : " & m_AllowExit.ToString)
        DumpTraceVarsInfo("[Down_Form-AutoCheckReset]")

        ' Only the day counts: a LastDate on today's year, month and day closes the form
        ' regardless of the time, unless date checking is skipped.
        If (String.IsNullOrEmpty(LastDate) = False) And (g_SkipDateTimeCheckMode = False) Then
            Dim LastDateX As Date = Convert.ToDateTime(LastDate)
            If LastDateX.Year = Date.Now.Year And _
                LastDateX.Month = Date.Now.Month And _
                LastDateX.Day = Date.Now.Day Then
                Trace.WriteLine("IQ_ProductUpdate : [Down_Form-AutoCheckReset] Close Windows by DateTime Check")
                Timer_Check.Enabled = False
                CloseNoHide()
                Exit Sub
            End If
        End If

        ' Otherwise the queue is emptied, the periodic check moves to 60000 ms and today is stored
        ' as yyyy/MM/dd, except in self mode.
        m_CmdFileX.Clear()
        With Timer_Check
            Timer_Check.Interval = 60000
            If g_SelfMode = False Then
                Trace.WriteLine("IQ_ProductUpdate : [Down_Form-AutoCheckReset] Write Last DateTime")
                g_Ini.SetSz("Update", "LastDate", Date.Now.ToString("yyyy/MM/dd"))
            End If
        End With
    End Sub

    Private Sub Update_StatusMsgEnd()
        Trace.WriteLine("[Down_Form-Update_StatusMsgEnd] 已經完成更新.")
        Trace.WriteLine("IQ_ProductUpdate : [Down_Form-Update_StatusMsgEnd] m_AllowExit : " & m_AllowExit.ToString)
        DumpTraceVarsInfo("[Down_Form-Update_StatusMsgEnd]")
        Update_StatusMsgEx("已經完成更新.", Color.Blue)
        Update_StatusMsg("")

        '2. Dec.2012
        '2011.11.14
        If g_SelfMode Then
            CloseNoHide()
            Exit Sub
        End If

        '2011.11.14
        If (g_TrayMode And g_SkipDateTimeCheckMode) Then
            Trace.WriteLine("IQ_ProductUpdate : [Down_Form-Update_StatusMsgEnd] Close Windows")
            CloseNoHide()
            Exit Sub
        End If

        AutoCheck_Reset()
    End Sub

    Private Sub Cmd_DoFirst()
        EnabledButton(False)
        Update_StatusMsg("進行更新中…")

        ' A hidden tray form is shown so the update's progress can be seen.
        If Me.Visible = False Then
            Me.Show()
        End If

        PrgX.Visible = True
        ' The overall bar appears only when more than one command is queued.
        If m_CmdFileX.Count() > 1 Then
            PrgX_All.Visible = True
        End If
        Cmd_Exec(m_CmdFileX.Item(1))
    End Sub

    Private Sub Cmd_DoNext(Optional ByVal ExecSucc As Boolean = True)
        ' The command only counts as successful when it ran well and the user did not break off; a
        ' break then drops the rest of the queue.
        m_CmdFileX.Remove(1, ExecSucc And Not m_UserBreak)
        If m_UserBreak Then
            m_CmdFileX.Clear()
            Me.BringToFront()
        End If

        ' Synchronous commands call back into this method from Cmd_Exec, so the chain runs on the
        ' call stack until a download starts or the queue empties.
        If m_CmdFileX.Count() <> 0 Then
            PrgX_All.Value += 1
            Cmd_Exec(m_CmdFileX.Item(1))
        Else
            PrgX_All.Value = PrgX_All.Maximum
            ' When the queue is empty the log file is overwritten with the queue's CheckID list
            ' before the result is shown.
            My.Computer.FileSystem.WriteAllText(m_UpdateLog, m_CmdFileX.CheckID_ListSz, False)
            If m_UserBreak Then
                Update_StatusMsgEx("取消更新", Color.Red)
            ElseIf m_Update = False Then
                Update_StatusMsgEx("目前版本已經是最新版.", Color.Blue)
            Else
                Update_StatusMsgEnd()
            End If

            EnabledButton(True)
            PrgX.Value = 0
            PrgX_All.Value = 0

            PrgX.Visible = False
            PrgX_All.Visible = False
        End If
    End Sub

    'Move from CmdFile
    Private Function Cmd_Exec(ByRef CmdX As CUpdateCmd) As Boolean
        If CmdX Is Nothing Then Return False

        ' Before a list has produced commands, each command is skipped through Cmd_DoNext without
        ' running.
        If m_Update = False Then
            Cmd_DoNext()
            Return True
        End If

        Select Case UCase(CmdX.CmdID)
            Case "INFORMATION"
                ' When all three values are present they are read as red, green and blue for the
                ' message colour.
                If CmdX.ActionVal1.Length <> 0 And CmdX.ActionVal2.Length <> 0 And CmdX.ActionVal3.Length <> 0 Then
                    Update_StatusMsgEx(CmdX.ActionKey, Color.FromArgb(255, CmdX.ActionVal1, CmdX.ActionVal2, CmdX.ActionVal3))
                Else
                    Update_StatusMsg(CmdX.ActionKey)
                End If
                Cmd_DoNext()

            Case "POPUP"
                MsgBox(CmdX.ActionKey, MsgBoxStyle.Information)
                Cmd_DoNext()

            Case "REGEDIT" 'val1: MachineKey/SubKey  val2: Key  val3: value
                ' Writes value ActionVal2 with data ActionVal3 under the key path ActionKey joined
                ' to ActionVal1.
                My.Computer.Registry.SetValue(CmdX.ActionKey & "\" & CmdX.ActionVal1, _
                    CmdX.ActionVal2, CmdX.ActionVal3)
                Cmd_DoNext()

            Case "RUNNOW", "RUNNEXTTIME", "REPLACE", "MOVEFILE"
                ' File commands do not call Cmd_DoNext here; the download events continue the
                ' chain.
                Cmd_DownFile(CmdX)

            Case Else
                Cmd_DoNext()
        End Select
        Return True
    End Function

    Private Sub Cmd_DownFile(ByRef CmdX As CUpdateCmd)
        ' The command's ActionKey is the file URL; ActionVal1 chooses the target folder, and any
        ' other value uses the Update folder.
        m_DownX.URL = CmdX.ActionKey
        If Not (My.Computer.FileSystem.DirectoryExists(m_UpdateDir)) Then
            My.Computer.FileSystem.CreateDirectory(m_UpdateDir)
        End If

        Select Case UCase(CmdX.CmdID)
            Case "RUNNOW", "RUNNEXTTIME", "MOVEFILE", "REPLACE"
                Update_StatusMsg(m_DownX.SrcFName & "-> Updating...")
        End Select
        Select Case UCase(CmdX.ActionVal1)
            Case "_SYSTEM32"
                m_DownX.DownloadAsyncToFolder(GetSysDir())
            Case "_WINDOWS"
                m_DownX.DownloadAsyncToFolder(GetWinDir())
            Case "_FONTS"
                m_DownX.DownloadAsyncToFolder(GetWinDir() & "\Fonts")
            Case "_MYDIR"
                m_DownX.DownloadAsyncToFolder(g_AppPath)
            Case Else
                '2012.11.14
                m_DownX.DownloadAsyncToFolder(m_UpdateDir)
        End Select
    End Sub

    '2.Nov.2012
    Private Function FileAction(ByRef CmdX As CUpdateCmd, ByRef DstFName As String) As Boolean
        If CmdX Is Nothing Then Return False
        Dim RegName As String
        Select Case UCase(CmdX.CmdID)
            Case "RUNNOW"
                ' The downloaded file runs only if its download succeeded, with ActionVal1 as its
                ' arguments when given.
                If m_CmdFileX.CmdSucc(1) Then
                    If (CmdX.ActionVal1.Length() <> 0) Then
                        CWfxShell.ExecAndWait(DstFName, CmdX.ActionVal1)
                    Else
                        CWfxShell.ExecAndWait(DstFName, "")
                    End If
                End If
                Cmd_ForVal3(CmdX, DstFName)

            Case "RUNNEXTTIME"
                'HKEY_LOCAL_MACHINE Default
                RegName = "HKEY_LOCAL_MACHINE\"
                If (CmdX.ActionVal2.Length() <> 0) Then RegName = CmdX.ActionVal2
                ' Registers the downloaded file under RunOnce, with the source file name as the
                ' value name.
                My.Computer.Registry.SetValue(RegName + "SOFTWARE\Microsoft\Windows\CurrentVersion\RunOnce", _
                    m_DownX.SrcFName, DstFName)
                Cmd_ForVal3(CmdX, DstFName)

            Case "MKDIR"
                My.Computer.FileSystem.CreateDirectory(CmdX.ActionVal1)

            Case "MOVEFILE"
                ' Only the _NONE setting moves the file: to ActionVal2 as a full path, or else
                ' into the application folder under the source name.
                RegName = UCase(CmdX.ActionVal1)
                Select Case RegName
                    Case "_NONE"
                        If (CmdX.ActionVal2.Length() <> 0) Then
                            Cmd_MoveFile(CmdX, DstFName, CmdX.ActionVal2)
                        Else
                            'Default AppPath
                            Cmd_MoveFile(CmdX, DstFName, g_AppPath & "\" & m_DownX.SrcFName)
                        End If
                End Select

            Case "REPLACE"
                RegName = UCase(CmdX.ActionVal1)
                Select Case RegName
                    Case "_NONE"
                        If (CmdX.ActionVal2.Length() <> 0) Then
                            ' For REPLACE, ActionVal2 is a subfolder of the application folder:
                            ' with bin and x.dll the target is g_AppPath\bin\x.dll.
                            Cmd_MoveFile(CmdX, DstFName, g_AppPath & "\" & CmdX.ActionVal2 & "\" & m_DownX.SrcFName)
                        Else
                            'Default AppPath
                            Cmd_MoveFile(CmdX, DstFName, g_AppPath & "\" & m_DownX.SrcFName)
                        End If
                End Select

        End Select
        Return True
    End Function

    Private Sub Cmd_MoveFile(ByRef CmdX As CUpdateCmd, ByRef SrcFName As String, ByRef DstFName As String)
        With My.Computer.FileSystem
            ' The move, which overwrites, is skipped when both paths share a parent folder; a
            ' failed move is only reported, and the follow-up actions still use the target path.
            If .GetParentPath(SrcFName) <> .GetParentPath(DstFName) Then
                Try
                    My.Computer.FileSystem.MoveFile(SrcFName, DstFName, True)
                Catch ex As Exception
                    Update_StatusMsgEx(ex.Message, Color.Red)
                End Try
            End If
            Cmd_ForVal2(CmdX, DstFName)
            Cmd_ForVal3(CmdX, DstFName)
        End With
    End Sub

    Private Sub Cmd_ForVal2(ByRef CmdX As CUpdateCmd, ByRef DstFName As String)
        Select Case UCase(CmdX.ActionVal2)
            Case "_RUNNOW"
                ' _RUNNOW runs the moved file only when its download succeeded.
                If m_CmdFileX.CmdSucc(1) Then
                    CWfxShell.ExecAndWait(DstFName, "")
                End If
        End Select
    End Sub

    Private Sub Cmd_ForVal3(ByRef CmdX As CUpdateCmd, ByRef DstFName As String)
        Select Case UCase(CmdX.ActionVal3)
            ' _DELETE removes the file and reports failures in the status list, and _REBOOT opens
            ' the reboot dialog modally.
            Case "_DELETE"
                Try
                    My.Computer.FileSystem.DeleteFile(DstFName)
                Catch ex As Exception
                    Update_StatusMsgEx(ex.Message, Color.Red)
                End Try
            Case "_REBOOT"
                Form_Reboot.ShowDialog()
        End Select
    End Sub

End Class

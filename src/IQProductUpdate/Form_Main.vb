' Runs a product update check through the ProductUpdateCOM component and reports the outcome in a
' list view. Load sets the component's paths and publishes the window handle in a shared memory
' map. The Update button drives Update_Check, which blocks on CheckProduct and then passes the
' returned status string to Check_RetID for messages. m_Checking is set by ButtonDisable and
' cleared by ButtonEnable, and while it is set FormClosing refuses user closes; a WM_USER + 1
' message carrying CLOSE_ID bypasses that and ends the process.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Imports ProductUpdateCOM

Public Class Form_Main
    ''' <summary>
    ''' Component instance shared by Load, which sets its properties, and Update_Check, which calls
    ''' CheckProduct on it.
    ''' </summary>
    Dim DjPU As ProductUpdateCOM.DJProductUpdateCom = New ProductUpdateCOM.DJProductUpdateComClass
    Dim m_Checking As Boolean = False

    ''' <summary>
    ''' Animation state for Timer_Conn: m_ImgX starts at -40 so the first image is drawn partly left
    ''' of the panel, and m_ImgID picks the direction (0 moves right with m_Img1, 1 moves left with
    ''' m_Img2).
    ''' </summary>
    Private m_ImgX As Integer = -40
    Private m_ImgY As Integer = 0
    Private m_ImgID As Integer = 0
    Private m_Img1 As Image
    Private m_Img2 As Image

    ''' <summary>
    ''' When False, a user close hides to the tray instead of closing; CloseEx sets it True before
    ''' closing.
    ''' </summary>
    Private m_AllowExit As Boolean = True


    Private Sub Form_Main_Load(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles MyBase.Load

        Panel_Prg.Visible = False
        Panel_Prg.BackColor = Color.FromArgb(255, 212, 208, 200)
        m_Img1 = ImageList1.Images(0)
        m_Img2 = ImageList1.Images(1)

        With DjPU
            .ProductID = AppVars.g_UpdateUrl
            .LocalMachine = 1
            .TempDir = AppPath.g_AppPath & "\"
            .UpdateRecordFile = AppPath.g_AppPath & "\Log.txt"
            .UpdateURL = "updates.example/ProductUpdate"
            .InstallPath = AppPath.g_AppPath
        End With

        If AppVars.g_TrayMode Then
            Me.WindowState = FormWindowState.Minimized
            ' Tray mode starts minimized and hides almost at once through Timer_Hide, after the
            ' load handler returns.
            Me.Timer_Hide.Interval = 5 : Me.Timer_Hide.Enabled = True
        End If

        Me.LVX.Columns.Add("")
        Me.LVX.Columns(0).Width = Me.LVX.Width - 4

        ' The handle is written as a decimal string only when Attach returns 0, and the map is
        ' closed either way; this is the window whose WndProc handles the close message.
        If AppVars.g_MemMap.Attach(AppVars.MAPNAME_UPDATE, 40) = 0 Then
            AppVars.g_MemMap.SetSz(CStr(CInt(Me.Handle)), 40)
        End If
        AppVars.g_MemMap.CloseMap()

    End Sub

    Private Sub Form_Main_FormClosing(ByVal sender As Object, _
                                    ByVal e As System.Windows.Forms.FormClosingEventArgs) _
                                    Handles MyBase.FormClosing
        Trace.WriteLine("IQ_ProductUpdate : [Main_Form] m_AllowExit : " & m_AllowExit.ToString)
        AppVars.DumpTraceVarsInfo("[Main_Form]")
        ' Only user or owner closes are intercepted, so other close reasons proceed.
        If e.CloseReason = CloseReason.UserClosing Or e.CloseReason = CloseReason.FormOwnerClosing Then
            If m_AllowExit = False Then
                TrayHide()
                e.Cancel = True
                Trace.WriteLine("IQ_ProductUpdate : [Main_Form] ****Cancel**** ")
            ElseIf m_Checking = True Then
                e.Cancel = True
                Trace.WriteLine("IQ_ProductUpdate : [Main_Form] ****Cancel**** ")
            End If
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef Msg As System.Windows.Forms.Message)
        Select Case Msg.Msg
            Case WM_USER + 1
                ' Clearing m_Checking lets the Close in CloseEx pass FormClosing; End then
                ' terminates the process, so MyBase.WndProc is not reached for this message.
                If Msg.WParam = CType(CLOSE_ID, IntPtr) Then
                    m_Checking = False
                    CloseEx()
                    End
                End If
        End Select
        MyBase.WndProc(Msg)
    End Sub

    Private Sub Cmd_Update_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Update.Click
        Update_Check()
    End Sub

    Private Sub Cmd_Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Close.Click
        Me.Close()
    End Sub

    Private Sub Timer_Hide_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Hide.Tick
        Timer_Hide.Enabled = False
        TrayHide()
    End Sub

    Private Sub Timer_Conn_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Conn.Tick
        Dim ImgStep As Integer
        ImgStep = 20
        ' Example with a 400-pixel form: X grows by 20 per tick, and a draw at 300 leaves 320,
        ' which exceeds 300 and switches to moving left; moving left, a draw at 0 leaves -20 and
        ' switches back.
        If m_ImgID = 0 Then
            If Me.Visible Then
                With Panel_Prg.CreateGraphics()
                    .DrawImage(m_Img1, m_ImgX, m_ImgY)
                    .Dispose()
                End With
            End If
            m_ImgX = m_ImgX + ImgStep
            If m_ImgX > Me.Width - 100 Then m_ImgID = 1
        Else
            If Me.Visible Then
                With Panel_Prg.CreateGraphics()
                    .DrawImage(m_Img2, m_ImgX, m_ImgY)
                    .Dispose()
                End With
            End If
            m_ImgX = m_ImgX - ImgStep
            If m_ImgX < 0 Then m_ImgID = 0
        End If
    End Sub

    ''' <summary>
    ''' A Nothing status is treated as no connection; any status other than the four listed adds no
    ''' message.
    ''' </summary>
    Private Sub Check_RetID(ByRef Status As String)
        If Status Is Nothing Then
            MsgBox("Please make sure you are connected to the internet.", CType(MsgBoxStyle.Information + MsgBoxStyle.OkOnly, MsgBoxStyle))
            Exit Sub
        End If

        Select Case Status
            Case "_OK"
                Update_StatusMsgEnd()

            Case "_REBOOT"
                Update_StatusMsgEnd()
                Form_Reboot.ShowDialog()

            Case "_NONE"
                Update_StatusMsgEx("Your version is the latest.", Color.Blue)

            Case "_TIMEOUT"
                Update_StatusMsg("Connection timeout, please try again later.")

        End Select

    End Sub

    Private Sub Update_StatusMsgEnd()
        Update_StatusMsgEx("Update has been done.", Color.Blue)
        Update_StatusMsgEx("You need to restart your DalreRix Reader", Color.Blue)
        Update_StatusMsgEx("in order to complete the update.", Color.Blue)
        Update_StatusMsg("")
    End Sub

    Private Sub Update_StatusMsgEx(ByRef Msg As String, ByVal Clr As Color)
        Dim itm As New ListViewItem
        itm.Text = Msg : itm.ForeColor = Clr
        LVX.Items.Add(itm)
        LVX.EnsureVisible(LVX.Items.Count - 1)
        ' DoEvents repaints the list so each line shows before the next blocking step.
        Application.DoEvents()
    End Sub

    Private Sub Update_StatusMsg(ByRef Msg As String)
        Dim itm As New ListViewItem
        itm.Text = Msg
        LVX.Items.Add(itm)
        LVX.EnsureVisible(LVX.Items.Count - 1)
        Application.DoEvents()
    End Sub

    Private Sub Update_Check()
        LVX.Items.Clear()
        Cmd_Update.Enabled = False
        With Timer_Conn
            .Interval = 50 : .Enabled = True
        End With
        Try
            ButtonDisable()
            Update_StatusMsgEx("Checking, please wait...", Color.Green)
            ' CheckProduct runs synchronously on the UI thread; its string result selects the
            ' message in Check_RetID.
            Dim retVal As String = DjPU.CheckProduct
            Timer_Conn.Enabled = False
            With Panel_Prg.CreateGraphics()
                .Clear(Panel_Prg.BackColor)
                .Dispose()
            End With
            Update_StatusMsg("Done")
            Application.DoEvents()
            Check_RetID(retVal)
            ' ButtonEnable runs on both the success and failure paths, so the buttons, cursor and
            ' m_Checking are restored either way.
            ButtonEnable()
        Catch ex As Exception
            ButtonEnable()
            Update_StatusMsgEx(ex.Message, Color.Red)
        End Try
    End Sub

    Private Sub ButtonDisable()
        ' Setting m_Checking here makes FormClosing cancel user closes until ButtonEnable clears
        ' it.
        m_Checking = True
        Panel_Prg.Visible = True
        NotifyIcon1.Text = "Please Wait..."
        Cmd_Close.Enabled = False
        Cmd_Update.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
    End Sub

    Private Sub ButtonEnable()
        Timer_Conn.Enabled = False
        Panel_Prg.Visible = False
        Cmd_Close.Enabled = True
        Cmd_Update.Enabled = True
        Me.Cursor = Cursors.Arrow
        m_Checking = False
    End Sub


#Region "Tray Icon"

    Private Sub CloseEx()
        'Remove the trap in FormClosing then call "Me.Close()"
        With NotifyIcon1
            .Icon = Nothing
        End With

        m_AllowExit = True
        Me.Close()
    End Sub

    Private Sub TrayHide()
    End Sub
    Private Sub TrayShow()
    End Sub

#End Region

End Class

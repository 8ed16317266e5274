Option Strict On
Option Explicit On

Module AppMain
    Private m_SelfUpdate As Boolean = False
    <STAThread()>
    Public Sub Main(ByVal sArgs() As String)
        Dim AutoRun As Boolean = False
        Dim OldName As String
        Dim X As Integer
        Dim MainVer As String
        Dim AppProc() As Process

        Dim SzArg As String
        Application.EnableVisualStyles()

        g_AppPath = Application.StartupPath

        ' GetProcessesByName also counts this process, so a length above 1 means another copy is
        ' already running.
        AppProc = System.Diagnostics.Process.GetProcessesByName("IQ_ProductUpdate")
        If (AppProc.Length > 1) Then
            If (sArgs.Length <> 0) Then
                If (LCase(sArgs(0)) = "/q") Then
                    ' With /q first, this second copy asks the running one to close through the
                    ' MAPNAME_UPDATE map ("IQ_ProductUpdate-").
                    CloseApp(MAPNAME_UPDATE)
                End If
            End If
            ' Kill ends the process at once, so a second copy never reads its switches or opens a
            ' window.
            System.Diagnostics.Process.GetCurrentProcess.Kill()
            Application.Exit()
            Return
        End If

        ' Switches match without regard to case, and unknown ones are ignored. /q ends the program
        ' where it is met, so switches after it are never read.
        For X = 0 To (sArgs.Length - 1)
            SzArg = LCase(sArgs(X))

            If (SzArg = "/skipdatetime") Then
                g_SkipDateTimeCheckMode = True
                g_TrayMode = True
            ElseIf (SzArg = "/self") Then
                g_SelfMode = True
            ElseIf (SzArg = "/t") Then
                g_TrayMode = True
            ElseIf (SzArg = "/q") Then
                End
            ElseIf (SzArg = "/u") Then
                m_SelfUpdate = True
            ElseIf (SzArg = "/nac") Then
                g_NoAutoCheckConn = True
            ElseIf (SzArg = "/dj") Then
                AutoRun = True
                ' /dj refuses to start while a reader window is found through either reader map.
                If (CheckReader()) Then
                    MsgBox("ProductUpdate" & vbCrLf & "is running, please close it first." & vbCrLf, MsgBoxStyle.Exclamation)
                    Application.Exit()
                    Return
                End If
            End If
        Next

        g_Ini.INIFName = g_AppPath & "\Update.ini"
        If (g_SelfMode = True) Then
            ' The placeholder spelling "$MainVeresion$" must match the INI template exactly, or it
            ' stays in the URL.
            g_UpdateUrl = g_Ini.GetSz("Update", "UpdateURL", "").Replace("$MainVeresion$", g_Ini.GetSz("Update", "Version", "")).Replace("$Revision$", g_Ini.GetSz("Update", "Revision", ""))
        Else
            g_UpdateUrl = g_Ini.GetSz("Update", "BrinerioURL", "")
            ' Without a BrinerioURL entry the updater exits with no message.
            If (g_UpdateUrl = "") Then
                System.Diagnostics.Process.GetCurrentProcess.Kill()
                Application.Exit()
                Return
            End If

            ' The message is shown only outside tray mode. Either way the program exits.
            If (String.IsNullOrEmpty(BrinerioUpdate.ProductInfo.GetInstallProductVersion) = True) Then
                If Not g_TrayMode Then
                    MsgBox("您必須先安裝『範例科技』所開發的系列軟體，才能執行本更新程式" & vbCrLf, MsgBoxStyle.Exclamation)
                End If
                Application.Exit()
                Return
            End If
            Dim VerInfo As BrinerioUpdate.ProductInfo.VersionInformation
            VerInfo = BrinerioUpdate.ProductInfo.VersionParser(BrinerioUpdate.ProductInfo.GetInstallProductVersion)
            ' The parts are joined with no separator. For example, Version 5, SubVersion 2 and
            ' SupportBit 64 give "5264".
            MainVer = VerInfo.Version.ToString & VerInfo.SubVersion.ToString & VerInfo.SupportBit.ToString
            Dim strRevision As String
            strRevision = VerInfo.Revision.ToString()

            g_UpdateUrl = g_UpdateUrl.Replace("$MainVeresion$", MainVer)
            g_UpdateUrl = g_UpdateUrl.Replace("$Revision$", strRevision)
        End If

        OldName = Application.ExecutablePath & ".tmp"

        ' Renaming the running executable frees its path for a new file. An old .tmp is deleted
        ' first because MoveFile throws when the target exists.
        If (m_SelfUpdate) Then
            With My.Computer.FileSystem
                If (.FileExists(OldName)) Then
                    .DeleteFile(OldName)
                End If

                .MoveFile(Application.ExecutablePath, OldName)
            End With
        End If

        If (AutoRun) Then
            Application.Run(Form_Main)
        Else
            ' Under Mono a form closed in its Load event (the tray's once-a-day check) is already
            ' disposed when Application.Run goes on to show it.
            Try
                Application.Run(Form_Down)
            Catch ex As ObjectDisposedException
            End Try
        End If

        ' If no new executable was placed at the path, the old one is moved back so the updater
        ' can still start.
        If (m_SelfUpdate) Then
            With My.Computer.FileSystem
                If (.FileExists(Application.ExecutablePath) = False) Then
                    .MoveFile(OldName, Application.ExecutablePath)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' The other instance stores its window handle as text in a 40-byte map. A missing map leaves
    ''' an empty string, Val gives 0, and IsWindow(0) fails, so nothing is sent.
    ''' </summary>
    Public Sub CloseApp(ByRef MapName As String)
        Dim SzHwnd As String = ""

        If (g_MemMap.Attach(MapName, 40) = 1) Then
            SzHwnd = g_MemMap.GetSz(-1)
        End If
        g_MemMap.CloseMap()

        Dim hWnd As Integer = CInt(Val(SzHwnd))
        If (IsWindow(hWnd) <> 0) Then
            ' The receiving window must treat WM_USER + 1 with wParam CLOSE_ID as its close
            ' request.
            SendMessage(hWnd, WM_USER + 1, CLOSE_ID, 0)
        End If
        ' Lets pending messages run before the caller kills this process.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns True only when the map holds the handle of a window that still exists.
    ''' </summary>
    Public Function CheckAppExist(ByRef MapName As String) As Boolean
        Dim SzHwnd As String = ""

        If (g_MemMap.Attach(MapName, 40) = 1) Then
            SzHwnd = g_MemMap.GetSz(-1)
        End If
        g_MemMap.CloseMap()

        Dim hWnd As Integer = CInt(Val(SzHwnd))
        If (IsWindow(hWnd) <> 0) Then
            Return True
        End If
        Return False
    End Function

    Public Function CheckReader() As Boolean
        If (CheckAppExist(MAPNAME_READER_OPEN)) Then
            Return True
        End If
        Return CheckAppExist(MAPNAME_READER_MAIN)
    End Function
End Module

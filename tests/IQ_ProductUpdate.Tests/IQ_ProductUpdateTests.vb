Imports System.Net
Imports System.Text
Imports System.Threading
Imports IQ_ProductUpdate

' The program tests start bin/IQ_ProductUpdate.exe under Mono from a copy in a temporary install folder,
' with its own HOME and machine registry, against an HttpListener on 127.0.0.1, and answer its
' dialogs with Return through xdotool (the test run is under Xvfb).
Public Class IQ_ProductUpdateTests
    Implements IDisposable
    ''' <summary>
    ''' The test assembly's folder. Install copies the updater, its libraries and the Update.ini
    ''' template from here, and Start puts stubs/ShutDown, resolved relative to it, first on PATH.
    ''' </summary>
    Private Shared ReadOnly Bin As String = Path.GetDirectoryName(GetType(CUpdateCmd).Assembly.Location)
    ''' <summary>
    ''' A fresh folder for each test instance. It serves as the install folder and g_AppPath, and
    ''' Dispose deletes it with everything under it.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "iq-test-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Maps a request path to the body Serve returns. "$URL" in a body is replaced at serve time,
    ''' so update lists can point back at this listener.
    ''' </summary>
    Private ReadOnly m_Files As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each requested path, in arrival order. Serve's thread adds to it while the test thread reads
    ''' it, so it is locked.
    ''' </summary>
    Private ReadOnly m_Hits As New List(Of String)
    ''' <summary>
    ''' Every process Start launched; Dispose kills those still running.
    ''' </summary>
    Private ReadOnly m_Procs As New List(Of Process)
    Private m_Listener As HttpListener
    Private m_Url As String
    ''' <summary>
    ''' Set only for offline runs. Start, the listener thread and Dispose all branch on it being
    ''' Nothing.
    ''' </summary>
    Private m_Ns As String
    ''' <summary>
    ''' Declared WithEvents so the two handlers below supply the ordinal comparisons that QSort,
    ''' BSearch and RemoveDuplicate ask for.
    ''' </summary>
    Private WithEvents m_Data As CWfxItemData

    <Fact>
    Public Sub UpdateCmdSplitsIdCommandKeyAndThreeValues()
        Dim C As New CUpdateCmd
        ' The space before the URL is trimmed, the fourth value "dropped" is not kept, and text
        ' after ")" is ignored.
        Assert.True(C.Parse("A1:REPLACE( http://h/a.zip, _NONE,sub, x, dropped);tail"))
        Assert.Equal({"A1", "REPLACE", "http://h/a.zip", "_NONE", "sub", "x"}, {C.CheckID, C.CmdID, C.ActionKey, C.ActionVal1, C.ActionVal2, C.ActionVal3})
        C = New CUpdateCmd
        ' Without a parenthesis Parse fails and CmdID stays empty, which is what
        ' CUpdateFile.ParseFile filters on.
        Assert.False(C.Parse("B:NOPAREN"))
        Assert.Equal("", C.CmdID)
        ' A line with a parenthesis but no colon still parses.
        Assert.True(C.Parse("no colon(x)"))
    End Sub

    ''' <summary>
    ''' Compares field 0 of two records by ordinal order, for sorting.
    ''' </summary>
    Private Sub m_Data_OnCmpUI(I1 As Long, I2 As Long, ByRef CmpVal As Integer) Handles m_Data.OnCmpUI
        CmpVal = String.CompareOrdinal(m_Data.Lists(I1)(0), m_Data.Lists(I2)(0))
    End Sub

    ''' <summary>
    ''' Compares the searched key with field 0 of one record, for BSearch.
    ''' </summary>
    Private Sub m_Data_OnCmpKey(ByRef KeyX As Object, I1 As Long, ByRef CmpVal As Integer) Handles m_Data.OnCmpKey
        CmpVal = String.CompareOrdinal(KeyX, m_Data.Lists(I1)(0))
    End Sub

    Private Function Texts() As String
        ' Records count from 1 to Count, as in CUpdateFile.
        Return String.Join(" ", Enumerable.Range(1, m_Data.Count).Select(Function(I) m_Data.Lists(I)(0)))
    End Function

    <Fact>
    Public Sub ItemDataSortsSearchesRemovesAndDropsDuplicates()
        m_Data = New CWfxItemData
        ' Seven values, three of them "b", so the sort and the duplicate removal both have
        ' something to show.
        For Each S In "d b e a c b b".Split(" "c)
            m_Data.AppendItem()
            m_Data.Lists(m_Data.Count)(0) = S
        Next
        m_Data.QSort()
        Assert.Equal("a b b b c d e", Texts())
        ' Keeps one record per distinct value, which relies on the list being sorted first.
        m_Data.RemoveDuplicate()
        Assert.Equal("a b c d e", Texts())
        ' The third record is found as 2; a missing key gives -1, the only result CUpdateFile
        ' tests for.
        Assert.Equal(2, m_Data.BSearch("c"))
        Assert.Equal(-1, m_Data.BSearch("bb"))
        ' Removes two records starting at record 2: from "a b c d e" that drops b and c, leaving
        ' "a d e".
        m_Data.Remove(2, 2)
        Assert.Equal("a d e", Texts())
        m_Data.Clear()
        Assert.Equal(0, m_Data.Count)
        ' After Clear, ListsEx gives Nothing for a position that no longer exists.
        Assert.Null(m_Data.ListsEx(1))
        ' Max = 1 gives the item fields 0 and 1; AppendUI adds it as a record, field 1 included.
        Dim Ui As New CWfxItemUI With {.Max = 1}
        Ui(0) = "k" : Ui(1) = "v"
        m_Data.AppendUI(Ui)
        Assert.Equal("v", m_Data.Lists(1)(1))
        For I = 2 To 300
            m_Data.AppendItem()
            m_Data.Lists(I)(0) = CStr(I)
        Next
        m_Data.Remove(260)
        Assert.Equal("261", m_Data.Lists(260)(0))
    End Sub

    <Fact>
    Public Sub FileCountsItsLinesAndKeepsBackslashes()
        Directory.CreateDirectory(m_Dir)
        Dim F = m_Dir & "/a.txt", FileX As New CWfxFile
        ' Three CRLF-separated lines with no trailing newline count as three.
        File.WriteAllText(F, "a" & vbCrLf & "b" & vbCrLf & "c")
        FileX.FOpen(F)
        Assert.Equal(3, FileX.Count)
        ' Reopening re-reads the file; backslashes must come back unchanged and not be taken as
        ' escapes.
        File.WriteAllText(F, "C:\new\readme.txt")
        FileX.FOpen(F)
        Assert.Equal(1, FileX.Count)
        Assert.Equal("C:\new\readme.txt", FileX(0))
    End Sub

    <Fact>
    Public Sub MemMapKeepsTextInsideItsLengthAndUnmapsTheView()
        Dim M As New CWfxMemMap, Name = "iqtest-memmap"
        ' Attach returns 0 on success for a map of 8 characters.
        Assert.Equal(0, M.Attach(Name, 8))
        ' The length 4 caps what is stored, so only "abcd" of the ten characters is kept.
        M.SetSz("abcdefghij", 4)
        Assert.Equal("abcd", M.GetSz())
        M.CloseMap()
        ' /proc/self/maps lists this process's mapped files; the map's /dev/shm entry must be gone
        ' once CloseMap has run.
        Assert.DoesNotContain("/dev/shm/" & Name, File.ReadAllText("/proc/self/maps"))
        M.Detach()
    End Sub

    <Fact>
    Public Sub ACancelledDownloadIsNoSuccess()
        Install()
        m_Files("/files/a.dat") = New String("a"c, 1000)
        Dim D As New CWfxDownload With {.URL = m_Url & "/files/a.dat"}, Completed = False
        ' The cancel event asks to stop at once, so DownloadAsyncTo reports failure and
        ' DownloadCompleted is never raised.
        AddHandler D.DownloadCancel, Sub(ByRef Break As Boolean) Break = True
        AddHandler D.DownloadCompleted, Sub() Completed = True
        Assert.False(D.DownloadAsyncTo(m_Dir & "/a.dat"))
        Assert.False(Completed)
    End Sub

    <Fact>
    Public Sub IniTurnsUtf16AndReadsWritesThroughKernel32()
        Directory.CreateDirectory(m_Dir)
        Dim F = m_Dir & "/Update.ini"
        File.WriteAllText(F, "[Update]" & vbCrLf & "Version = 1  " & vbCrLf, Encoding.ASCII)
        Dim Ini As New CWfxIni With {.INIFName = F}
        ' Setting INIFName rewrites the ASCII file as UTF-16 little-endian, whose byte order mark
        ' is FF FE.
        Assert.Equal("FF-FE", BitConverter.ToString(File.ReadAllBytes(F), 0, 2))
        ' Section and key match without regard to case, and "Version = 1  " yields the trimmed
        ' "1".
        Assert.Equal("1", Ini.GetSz("update", "VERSION"))
        ' A missing key returns the third argument.
        Assert.Equal("none", Ini.GetSz("Update", "LastDate", "none"))
        Ini.SetSz("Update", "LastDate", "2024/01/02")
        ' Writing to a section that does not exist yet creates it.
        Ini.SetSz("Other", "Key", "x")
        Assert.Equal("2024/01/02", Ini.GetSz("Update", "LastDate"))
        Assert.Equal("x", Ini.GetSz("Other", "Key"))
        Assert.Contains("LastDate=2024/01/02", File.ReadAllText(F))
    End Sub

    <Fact>
    Public Sub FormatFileSizePicksTheUnit()
        Assert.Equal("500 bytes", CWfxDownload.FormatFileSize(500))
        ' 1536 / 1024 gives 1.5 in KB, formatted with the culture's "N" pattern.
        Assert.Equal((1.5).ToString("N") & "KB", CWfxDownload.FormatFileSize(1536))
        ' 1024000 bytes is below 1048576 yet shows as about 0.98 MB, so the unit moves up before
        ' the value reaches 1024 of the smaller one.
        Assert.Equal((1024000 / 1048576).ToString("N") & "MB", CWfxDownload.FormatFileSize(1024000))
        Assert.Equal((5).ToString("N") & "GB", CWfxDownload.FormatFileSize(5L << 30))
    End Sub

    <Fact>
    Public Sub HistorySkipsDoneCheckIdsAndKeepsThemSortedForTheLog()
        Directory.CreateDirectory(m_Dir)
        ' ParseFile reads the history log from g_AppPath, so it must point at the test folder.
        AppPath.g_AppPath = m_Dir
        ' The history holds "b2" in lower case; it must still match the list's "B2".
        File.WriteAllText(m_Dir & "/IQ_ProductUpdate.Log", "b2" & vbCrLf & "Z9" & vbCrLf)
        File.WriteAllText(m_Dir & "/IQ_ProductUpdate.Lst", "Read me" & vbCrLf & "[Commands]" & vbCrLf & "A1:INFORMATION(hi);" & vbCrLf & "B2:POPUP(x);" & vbCrLf & "junk" & vbCrLf & "C3:BUILD(7);")
        Dim Info = New BrinerioUpdate.UpdateFileParser().convertToDJFormatFile(m_Dir & "/IQ_ProductUpdate.Lst")
        Assert.Equal("Read me", Info.Readme)
        Dim List As New CUpdateFile
        List.ParseFile(Info.fileFullPath)
        ' A1 and C3 remain: B2 matches the history without regard to case, and "junk" has no
        ' parenthesis.
        Assert.Equal(2, List.Count())
        Assert.False(List.CmdSucc(1))
        List.UpdateStatus(1, True)
        Assert.True(List.CmdSucc(1))
        ' An unsuccessful removal logs nothing, so A1 never reaches the history, and C3 moves up
        ' to record 1.
        List.Remove(1, False)
        Assert.Equal("C3", List.Item(1).CheckID)
        List.UpdateBuilderStatus()
        ' C3 is already in the history from UpdateBuilderStatus, so History_Add returns early and
        ' no duplicate appears.
        List.Remove(1, True)
        Assert.Equal(0, List.Count())
        ' The history sorts without regard to case: b2, C3, Z9.
        Assert.Equal("b2" & vbCrLf & "C3" & vbCrLf & "Z9" & vbCrLf, List.CheckID_ListSz)
    End Sub

    ' ---- the start modes, through the program ----

    Private Declare Function setns Lib "libc" (Fd As Integer, NsType As Integer) As Integer

    ' Offline: the listener and the updater run in a network namespace that holds only loopback.
    Private Sub Install(Optional Version As String = Nothing, Optional Offline As Boolean = False)
        ' A random port, so runs do not collide on a fixed one.
        Dim Port = New Random().Next(20000, 60000)
        m_Url = "http://127.0.0.1:" & Port
        If Offline Then
            m_Ns = "iqtest" & Port
            Process.Start("ip", "netns add " & m_Ns).WaitForExit()
            Process.Start("ip", "netns exec " & m_Ns & " ip link set lo up").WaitForExit()
        End If
        m_Listener = New HttpListener()
        ' An HttpListener prefix has to end in "/".
        m_Listener.Prefixes.Add(m_Url & "/")
        ' A thread joins a network namespace on its own (CLONE_NEWNET), and the listener's socket is
        ' made where Start is called.
        Dim Opener As New Thread(Sub()
                                     If m_Ns IsNot Nothing Then
                                         Using F = File.OpenRead("/var/run/netns/" & m_Ns)
                                             setns(F.SafeFileHandle.DangerousGetHandle().ToInt32(), &H40000000)
                                         End Using
                                     End If
                                     m_Listener.Start()
                                 End Sub)
        ' Joining waits until the listener has started; otherwise Serve would see IsListening
        ' False and end at once.
        Opener.Start()
        Opener.Join()
        ' A background thread does not keep the test process alive.
        Dim T As New Thread(AddressOf Serve) With {.IsBackground = True}
        T.Start()
        Directory.CreateDirectory(m_Dir & "/home")
        For Each F In Directory.GetFiles(Bin).Where(Function(N) N Like "*IQ_ProductUpdate.exe" Or N Like "*ProductUpdateCOM.dll" Or N Like "*/System.*.dll" Or N Like "*/lib*.so")
            File.Copy(F, m_Dir & "/" & Path.GetFileName(F))
        Next
        ' The template's server address is swapped for this listener's URL.
        File.WriteAllText(m_Dir & "/Update.ini", File.ReadAllText(Bin & "/Update.ini").Replace("http://127.0.0.1:8000", m_Url))
        ' Without Seed there is no Version value, and the updater sees no installed product.
        If Version IsNot Nothing Then Seed(Version)
    End Sub

    ' The installed product's version, where Mono keeps HKEY_LOCAL_MACHINE\SOFTWARE\Brinerio.
    Private Sub Seed(Version As String)
        ' Mono keeps each key as a lower-case folder under MONO_REGISTRY_PATH, with its values in
        ' values.xml.
        Directory.CreateDirectory(m_Dir & "/registry/LocalMachine/software/brinerio")
        File.WriteAllText(m_Dir & "/registry/LocalMachine/software/brinerio/values.xml", "<values><value name=""Version"" type=""string"">" & Version & "</value></values>")
    End Sub

    Private Sub Serve()
        While m_Listener.IsListening
            Dim C As HttpListenerContext
            Try
                ' GetContext throws once Dispose closes the listener, which ends this loop.
                C = m_Listener.GetContext()
            Catch
                Return
            End Try
            SyncLock m_Hits
                m_Hits.Add(C.Request.Url.AbsolutePath)
            End SyncLock
            If m_Files.ContainsKey(C.Request.Url.AbsolutePath) Then
                ' "$URL" becomes this listener's base URL, so lists can name files served here.
                Dim B = Encoding.UTF8.GetBytes(m_Files(C.Request.Url.AbsolutePath).Replace("$URL", m_Url))
                C.Response.ContentLength64 = B.Length
                C.Response.OutputStream.Write(B, 0, B.Length)
            Else
                ' Any path not in m_Files gets 404, which the updater treats as no list.
                C.Response.StatusCode = 404
            End If
            C.Response.Close()
        End While
    End Sub

    Private Function Start(Args As String, Optional Mono As String = "mono") As Process
        Dim Cmd = """" & m_Dir & "/IQ_ProductUpdate.exe"" " & Args
        ' In offline runs the runtime is started through "ip netns exec" so the updater shares the
        ' listener's namespace.
        Dim Psi As New ProcessStartInfo(If(m_Ns Is Nothing, Mono, "ip"), If(m_Ns Is Nothing, Cmd, "netns exec " & m_Ns & " " & Mono & " " & Cmd)) With {.UseShellExecute = False}
        ' A separate HOME keeps Mono's current-user registry and the _WINDOWS and _SYSTEM32
        ' folders under m_Dir/home.
        Psi.EnvironmentVariables("HOME") = m_Dir & "/home"
        Psi.EnvironmentVariables("MONO_REGISTRY_PATH") = m_Dir & "/registry"
        ' MONO_IOMAP lets the updater's Windows-style paths with backslashes and any case resolve
        ' on this file system.
        Psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Psi.EnvironmentVariables("PRODUCTUPDATECOM_HOST") = m_Url.Substring(7)
        ' A ShutDown command then runs the program in stubs/ShutDown, which writes
        ' home/ShutDown.log.
        Psi.EnvironmentVariables("PATH") = Bin & "/../stubs/ShutDown:" & Environment.GetEnvironmentVariable("PATH")
        Dim P = Process.Start(Psi)
        m_Procs.Add(P)
        Return P
    End Function

    Private Shared Sub WaitFor(Cond As Func(Of Boolean))
        ' Polls every 200 ms and gives up after 60 s.
        Dim Till = Date.Now.AddSeconds(60)
        While Not Cond()
            If Date.Now > Till Then Throw New TimeoutException()
            Thread.Sleep(200)
        End While
    End Sub

    ' Presses Return (a dialog's default button) every 2 s until Cond holds.
    Private Shared Sub Answer(Cond As Func(Of Boolean))
        Dim Till = Date.Now.AddSeconds(60)
        ' Waits 1.5 s for a dialog, then after each press polls Cond ten times at 200 ms.
        Thread.Sleep(1500)
        While Not Cond()
            If Date.Now > Till Then Throw New TimeoutException()
            Process.Start("xdotool", "key Return").WaitForExit()
            For I = 1 To 10
                If Cond() Then Return
                Thread.Sleep(200)
            Next
        End While
    End Sub

    Private Function Hit(Name As String) As Func(Of Boolean)
        ' Returns a predicate so Answer and WaitFor can evaluate it again and again.
        Return Function()
                   SyncLock m_Hits
                       Return m_Hits.Any(Function(H) H.EndsWith(Name))
                   End SyncLock
               End Function
    End Function

    Private Function Log() As String
        ' The log may not exist yet, which counts as empty.
        Return If(File.Exists(m_Dir & "/IQ_ProductUpdate.Log"), File.ReadAllText(m_Dir & "/IQ_ProductUpdate.Log"), "")
    End Function

    Private Sub ListOf(Name As String, ParamArray Cmds() As String)
        m_Files("/ProductUpdate/UpdateList/" & Name) = "Readme" & vbCrLf & "[Commands]" & vbCrLf & String.Join(vbCrLf, Cmds)
    End Sub

    <Fact>
    Public Sub DefaultRunsEachNewCommandAfterTheReadmeAndLogsItsId()
        Install("5.2.64.3")
        ListOf("5264-3.txt", "I1:INFORMATION(Hello, 0, 0, 255);", "R1:REGEDIT(HKEY_CURRENT_USER, Software\IQTest, Name, Value);",
               "F1:REPLACE($URL/files/a.dat, _NONE, sub);", "F2:MOVEFILE($URL/files/b.dat, _NONE);", "F3:REPLACE($URL/files/c.dat, _MYDIR);", "X1:INFORMATION(done before);",
               "F4:REPLACE($URL/files/d.dat, _NONE, sub, _DELETE);", "F5:REPLACE($URL/files/w.dat, _WINDOWS);", "F6:REPLACE($URL/files/s.dat, _SYSTEM32);", "N1:RUNNEXTTIME($URL/files/setup.exe);")
        m_Files("/files/a.dat") = "A" : m_Files("/files/b.dat") = "B" : m_Files("/files/c.dat") = "C"
        m_Files("/files/d.dat") = "D" : m_Files("/files/w.dat") = "W" : m_Files("/files/s.dat") = "S" : m_Files("/files/setup.exe") = "E"
        Directory.CreateDirectory(m_Dir & "/home/Windows/System32")
        ' X1 is already in the history, so its command is skipped but stays in the log.
        File.WriteAllText(m_Dir & "/IQ_ProductUpdate.Log", "X1" & vbCrLf)
        Start("")
        ' The first Return answers the readme dialog, the later ones any dialogs the commands
        ' raise.
        Answer(Hit("5264-3.txt"))
        Answer(Function() Log().Contains("F3"))
        WaitFor(Function() File.ReadAllText(m_Dir & "/Update.ini").Contains("LastDate=" & Date.Now.ToString("yyyy/MM/dd")))
        ' Every new ID is logged, sorted, next to the earlier X1.
        Assert.Equal("F1 F2 F3 F4 F5 F6 I1 N1 R1 X1", Log().Replace(vbCrLf, " ").Trim())
        ' _NONE with "sub" targets m_Dir/sub, MOVEFILE with _NONE targets m_Dir, and _MYDIR
        ' targets m_Dir.
        Assert.Equal("ABC", File.ReadAllText(m_Dir & "/sub/a.dat") & File.ReadAllText(m_Dir & "/b.dat") & File.ReadAllText(m_Dir & "/c.dat"))
        ' _DELETE as the third value removes the target, although F4 is logged as done.
        Assert.False(File.Exists(m_Dir & "/sub/d.dat"))
        Assert.Equal("WS", File.ReadAllText(m_Dir & "/home/Windows/w.dat") & File.ReadAllText(m_Dir & "/home/Windows/System32/s.dat"))
        Dim RunOnce = m_Dir & "/registry/LocalMachine/software/microsoft/windows/currentversion/runonce/values.xml"
        WaitFor(Function() File.Exists(RunOnce))
        ' RUNNEXTTIME records the downloaded setup under Update\ in RunOnce.
        Assert.Contains("Update\setup.exe<", File.ReadAllText(RunOnce))
        ' Mono writes the registry out a few seconds after the change.
        WaitFor(Function() File.Exists(m_Dir & "/home/.mono/registry/CurrentUser/software/iqtest/values.xml"))
        Assert.Contains(">Value<", File.ReadAllText(m_Dir & "/home/.mono/registry/CurrentUser/software/iqtest/values.xml"))
    End Sub

    <Fact>
    Public Sub WithoutAProductOrAListTheUpdaterEndsQuietlyInTheTray()
        ' Offline and with no version installed, /t must end without any request.
        Install(Offline:=True)
        Assert.True(Start("/t").WaitForExit(30000))
        Assert.Empty(m_Hits)
        Seed("1.0.32.0")
        ' No connection but loopback: the check stops the tray copy, and /nac skips the check.
        Assert.True(Start("/t /skipdatetime").WaitForExit(30000))
        Assert.Empty(m_Hits)
        ' /nac skips the connection check, so the list is requested from the listener inside the
        ' namespace; the 404 leaves the log empty.
        Assert.True(Start("/t /nac /skipdatetime").WaitForExit(30000))
        Assert.True(Hit("1032-0.txt")())
        Assert.Equal("", Log())
    End Sub

    <Fact>
    Public Sub TrayChecksOnceADayUnlessToldToSkipTheDate()
        Install("5.2.64.3")
        ListOf("5264-3.txt", "B1:BUILD(3);")
        ' B1 is logged already, so there is nothing to run and the tray run just ends.
        File.WriteAllText(m_Dir & "/IQ_ProductUpdate.Log", "B1" & vbCrLf)
        Assert.True(Start("/t").WaitForExit(30000))
        ' Same day: the second /t makes no request and exits with 0.
        Dim Again = Start("/t")
        Assert.True(Again.WaitForExit(30000))
        Assert.Equal(0, Again.ExitCode)
        Assert.Equal(1, m_Hits.Count)
        ' /skipdatetime ignores the last check date and fetches again.
        Assert.True(Start("/skipdatetime").WaitForExit(30000))
        Assert.Equal(2, m_Hits.Count)
    End Sub

    <Fact>
    Public Sub SelfTakesVersionFromTheIniAndUpdatesItsOwnExecutable()
        Install()
        ' With no product in the registry, /self names the list after its own version taken from
        ' Update.ini.
        ListOf("IQ_ProductUpdate-1-0.txt", "U1:REPLACE($URL/files/IQ_ProductUpdate.exe, _MYDIR);")
        m_Files("/files/IQ_ProductUpdate.exe") = "new"
        Dim P = Start("/u /self")
        Answer(Hit("IQ_ProductUpdate-1-0.txt"))
        Answer(Function() P.HasExited)
        Assert.Equal("new", File.ReadAllText(m_Dir & "/IQ_ProductUpdate.exe"))
        ' The replaced executable leaves a .tmp file beside it.
        Assert.True(File.Exists(m_Dir & "/IQ_ProductUpdate.exe.tmp"))
    End Sub

    <Fact>
    Public Sub ASecondCopyEndsAndWithQClosesTheFirst()
        Install("5.2.64.3")
        ' Mono names another process by its executable file, so the first copy runs through a copy of
        ' the runtime named IQ_ProductUpdate, as Windows would name it.
        File.Copy(Process.GetCurrentProcess().MainModule.FileName, m_Dir & "/IQ_ProductUpdate")
        Dim First = Start("", m_Dir & "/IQ_ProductUpdate")
        ' Gives the first copy time to start before the second looks for it.
        Thread.Sleep(5000)
        Assert.True(Start("").WaitForExit(30000))
        Assert.False(First.HasExited)
        Assert.True(Start("/q").WaitForExit(30000))
        Assert.True(First.WaitForExit(30000))
    End Sub

    <Fact>
    Public Sub DjAsksTheUpdateComponentAndOffersTheReboot()
        Install("5.2.64.3")
        ' One file, core.dat, flagged REBOOT.
        m_Files("/ProductUpdate/Update.lst") = "core.dat REBOOT"
        m_Files("/ProductUpdate/core.dat") = "core"
        ' A reader window (here the root window) in the reader's map: /dj warns and ends there, Update.ini untouched.
        Dim Reader As New CWfxMemMap, X = Process.Start(New ProcessStartInfo("xdotool", "search --maxdepth 0 --name """"") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' A reader map of 40 characters holding a window ID makes /dj warn and end.
        Reader.Attach("ProductUpdate-O-", 40)
        Reader.SetSz(X.StandardOutput.ReadToEnd().Trim(), 40)
        Dim Ini = File.ReadAllBytes(m_Dir & "/Update.ini"), P = Start("/dj")
        Answer(Function() P.HasExited)
        ' Detaching removes the reader map, so the next /dj proceeds.
        Reader.Detach()
        Assert.Equal(Ini, File.ReadAllBytes(m_Dir & "/Update.ini"))
        Start("/dj")
        Answer(Function() File.Exists(m_Dir & "/Log.txt"))
        Answer(Function() File.Exists(m_Dir & "/home/ShutDown.log"))
        Assert.Equal("core", File.ReadAllText(m_Dir & "/core.dat"))
        ' The REBOOT flag ends in a "ShutDown /r" call.
        Assert.Equal("ShutDown /r", File.ReadAllText(m_Dir & "/home/ShutDown.log").Trim())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the updaters still running, then closing the listener ends Serve; the namespace
        ' and the folder go last.
        For Each P In m_Procs.Where(Function(X) Not X.HasExited)
            P.Kill()
            P.WaitForExit()
        Next
        If m_Listener IsNot Nothing Then m_Listener.Close()
        If m_Ns IsNot Nothing Then Process.Start("ip", "netns del " & m_Ns).WaitForExit()
        If Directory.Exists(m_Dir) Then Directory.Delete(m_Dir, True)
    End Sub
End Class

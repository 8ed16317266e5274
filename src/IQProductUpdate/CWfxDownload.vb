Imports System.IO
Imports System.Net

Public Class CWfxDownload
	Public Event DownloadCompleted()
	Public Event DownloadFailed(ByVal ex As Exception)
    Public Event DownloadSize(iFileSize As Long)
    Public Event DownloadCancel(ByRef UserBreak As Boolean)
    Public Event DownloadProgress(ByVal iNewProgress As Long)
    Private m_WRemote As WebRequest
    Private m_URL As String = String.Empty
    Private m_SrcFName As String = String.Empty
    Private m_DstFName As String = String.Empty
    ''' <summary>
    ''' CWfxDownload 取消 下載檔案
    ''' </summary>
    Public Sub Cancel()
        ' m_WRemote is set only by DownloadAsyncTo, so there is a request to abort only after that
        ' has started.
        m_WRemote.Abort()
    End Sub
    ''' <summary>
    ''' CWfxDownload 來源文件 URL
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property URL() As String
        Get
            Return m_URL
        End Get
        Set(value As String)
            m_URL = value
            ' URL here reads m_URL, which already holds the new value; SrcFName follows every URL
            ' change.
            m_SrcFName = ExtractURL(URL)
        End Set
    End Property
    ''' <summary>
    ''' CWfxDownload 目的檔案 全部路徑檔案
    ''' </summary>
    ''' <returns>若使用 DownloadTo 為檔案名, 若使用 DownloadToFolder 為檔案名含路徑</returns>
    Public ReadOnly Property DstFName As String
        Get
            Return m_DstFName
        End Get
    End Property
    ''' <summary>
    ''' CWfxDownload 取得來源檔案 檔案名
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property SrcFName As String
        Get
            Return m_SrcFName
        End Get
    End Property
    ''' <summary>
    ''' CWfxDownload 自動從來源URL 抓取檔案名
    ''' </summary>
    ''' <param name="URL">來源URL</param>
    ''' <returns>檔案名</returns>
    Private Function ExtractURL(URL As String) As String
        Dim sTmp As String

        Try
            ' This keeps the text after the last "/". "dir/a.zip" gives "a.zip", a string without
            ' "/" is kept whole, and a trailing "/" gives an empty name.
            sTmp = URL.Substring(URL.LastIndexOf("/") + 1)
        Catch ex As System.Exception
            sTmp = URL
        End Try
        Return sTmp
    End Function
    ''' <summary>
    ''' CWfxDownload 下載檔案 => DownloadTo的包裝函數 不使用Async 同步 同檔案下載到指定位置 且具有檔案名
    ''' </summary>
    ''' <param name="DstFolder">指定位置 資料夾名稱</param>
    ''' <returns>回傳 下載結果 ; 若為True 為成功下載 ; 若為False 為下載失敗</returns>
    Public Function DownloadToFolder(DstFolder As String) As Boolean
		' SrcFName comes from URL, so URL must be set first. The folder is joined with a single
		' backslash.
		Return DownloadTo(DstFolder + "\" + SrcFName)
	End Function
    ''' <summary>
    ''' CWfxDownload 下載檔案 => 不使用Async 同步 同檔案下載到指定位置 且具有檔案名
    ''' </summary>
    ''' <param name="DstFName">指定位置 檔案名 ex: c:\1.htm</param>
    ''' <returns>回傳 下載結果 ; 若為True 為成功下載 ; 若為False 為下載失敗</returns>
    Public Function DownloadTo(DstFName As String) As Boolean
        Try
            Trace.WriteLine("Download From : " + m_URL + " Save To : " + DstFName)
            m_DstFName = DstFName
            ' DownloadFile blocks until it finishes and raises no size, progress or cancel events.
            ' Only DownloadCompleted or DownloadFailed follows.
            Dim WC As New WebClient
            ' => 不使用Async 同步 同檔案下載到指定位置 且具有檔案名
            WC.DownloadFile(m_URL, DstFName)
            RaiseEvent DownloadCompleted()
            DownloadTo = True
        Catch ex As System.Exception
            Trace.WriteLine("Download From Exception : " + ex.Message)
            RaiseEvent DownloadFailed(ex)
            DownloadTo = False
        End Try
    End Function
    ''' <summary>
    ''' CWfxDownload 下載檔案 => DownloadAsyncTo的包裝函數 使用Async 非同步 同檔案下載到指定位置 且具有檔案名
    ''' </summary>
    ''' <param name="DstFolder">指定位置 資料夾名稱</param>
    ''' <returns>回傳 下載結果 ; 若為True 為成功下載 ; 若為False 為下載失敗</returns>
    Public Function DownloadAsyncToFolder(DstFolder As String) As Boolean
		Return DownloadAsyncTo(DstFolder + "\" + SrcFName)
	End Function
    ''' <summary>
    ''' CWfxDownload 下載檔案 => 使用Async 非同步 同檔案下載到指定位置 且具有檔案名
    ''' </summary>
    ''' <param name="DstFName">指定位置 檔案名 ex: c:\1.htm</param>
    ''' <returns>回傳 下載結果 ; 若為True 為成功下載 ; 若為False 為下載失敗</returns>
    Public Function DownloadAsyncTo(DstFName As String) As Boolean
        Dim Fs As FileStream = Nothing ' 檔案流
        Dim lReadTotal As Integer
        Dim WResp As WebResponse = Nothing
        Dim i As Integer
        Dim Rs As Stream
        Dim Rx() As Byte
        Dim UserBreak As Boolean

        Try
            m_DstFName = DstFName
            ' FileMode.Create empties an existing file before the request is made, so a failed
            ' request still leaves that file truncated.
            Fs = New FileStream(DstFName, FileMode.Create, FileAccess.Write) ' 開始下載 檔案 寫入模式 若有同樣檔案會覆蓋
            m_WRemote = WebRequest.Create(m_URL) ' 遠端
            m_WRemote.Timeout = 60000 ' 比預設好點0.1mins
            WResp = m_WRemote.GetResponse()
            ' ContentLength is -1 when the server gives no length.
            RaiseEvent DownloadSize(WResp.ContentLength) ' 檔案大小
            Rs = WResp.GetResponseStream()
            ReDim Rx(256)
            i = 0 ' 資料量變數
            Do
                ' Read   offset              count
                '   ↓      ↓                  ↓
                i = Rs.Read(Rx, 0,           256)
                ' Read returns 0 only at the end of the stream. Writing those 0 bytes changes
                ' nothing, and the Loop While then ends.
                Fs.Write(Rx, 0, i)
                lReadTotal = lReadTotal + i
                ' 現在拿了多少 Bytes
                If WResp.ContentLength < lReadTotal Then
                    ' Progress never exceeds ContentLength, and when that is -1, -1 is reported
                    ' every time.
                    RaiseEvent DownloadProgress(WResp.ContentLength)
                Else
                    RaiseEvent DownloadProgress(lReadTotal)
                End If
                ' 檢查是否 取消 下載
                RaiseEvent DownloadCancel(UserBreak)
                ' UserBreak is never reset. A break still falls through to the closes, and is then
                ' reported through DownloadFailed, returning False.
                If UserBreak Then
                    ' 終止 回覆 到 Application
                    Exit Do
                End If
                ' This lets the message loop run between 256-byte chunks so the DownloadCancel
                ' handler can see a cancel click. Other UI events can also run here.
                System.Windows.Forms.Application.DoEvents() ' 把控制權釋回Application

            Loop While i <> 0
            Rs.Close()
            Fs.Close()
            If UserBreak Then Throw New OperationCanceledException()
            ' 正常結束
            RaiseEvent DownloadCompleted()
            DownloadAsyncTo = True
        Catch ex As System.Exception
            If Fs IsNot Nothing Then
                ' A partly written file is closed but left on disk.
                Fs.Close()
                Fs = Nothing
            End If
            If WResp IsNot Nothing Then WResp.Close()
            RaiseEvent DownloadFailed(ex)
            DownloadAsyncTo = False
        End Try
    End Function
    ''' <summary>
    ''' CWfxDownload 格式化檔案大小
    ''' </summary>
    ''' <param name="Size"></param>
    ''' <returns></returns>
    Public Shared Function FormatFileSize(Size As Long) As String
		Dim KB As Integer, MB As Integer, GB As Integer

		Try
			KB = 1024
			MB = KB * KB
			' GB is 1,073,741,824, which still fits in an Integer.
			GB = KB * KB * KB
			' Size / KB is Double division. For example, 1536 bytes gives 1.5, shown as "1.50KB"
			' in the culture's number format.
			If Size < KB Then
				Return Size.ToString("D") + " bytes"
            ElseIf Size / KB < 1000 Then
                Return (Size / KB).ToString("N") + "KB"
            ElseIf Size / KB < 1000000 Then
                ' Sizes from 1000 KB to 1023 KB already count as MB, so 1,024,000 bytes shows as
                ' "0.98MB".
                Return (Size / MB).ToString("N") + "MB"
            ElseIf (Size / KB) < 10000000 Then
                ' Size / MB / KB equals Size / GB.
                Return (Size / MB / KB).ToString("N") + "GB"
            Else
                Return (Size / GB / KB).ToString("N") + "TB"
            End If
        Catch ex As Exception
            Return Size.ToString
        End Try
    End Function
End Class

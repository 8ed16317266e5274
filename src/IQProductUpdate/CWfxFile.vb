Imports System.IO
Imports System.Text

Public Class CWfxFile
	Public Event OnError(ByRef ex As System.Exception)
    Private m_Buf() As String
    Private m_SwX As StreamWriter
    ''' <summary>
    ''' With ASCII, characters above 127 are written as "?".
    ''' </summary>
    Private m_Encoding As Encoding = Encoding.ASCII
    ''' <summary>
    ''' CWfxFile 檔案 編碼
    ''' </summary>
    ''' <value></value>
    ''' <returns>可以是 Encoding.Default 有的機器是中文會自動抓取中文字碼 ; Encoding.Unicode 是 可讀可寫 模式,存檔時很安全 ; Encoding.ASCII 是 可讀可寫 ASCII 模式, 若控制電腦寫 iso-8859-1 字碼 overwrite存檔時 會發生錯誤 </returns>
    Public Property Encoding As Encoding
        Get
            Return m_Encoding
        End Get
        Set(value As Encoding)
            m_Encoding = value
        End Set
    End Property
    ''' <summary>
    ''' CWfxFile 目前檔案行數 : 這是OK的只要用這個 就OK
    ''' </summary>
	Public ReadOnly Property Count() As Integer
		Get
			If m_Buf.Length Then Return m_Buf.Length Else Return 0
		End Get
	End Property
	''' <summary>
	''' CWfxFile 取得那一行文字 : 這是OK的只要用這個 就OK
	''' </summary>
	''' <param name="Idx">檔案行數 例如 0</param>
	''' <returns>那一行文字</returns>
	Default Public ReadOnly Property Buff(Idx As Long) As String
		Get
            Try
                ' An index at or past the end, a negative index and an unloaded buffer all give ""
                ' instead of throwing.
                If Idx < m_Buf.Length() Then Return m_Buf(Idx) Else Return ""
            Catch ex As System.Exception
                Return ""
            End Try
        End Get
	End Property
    ''' <summary>
    ''' CWfxFile 讀取文件 返回讀取內容
    ''' </summary>
    ''' <param name="SzFileRead">源文件 ex =c:\test\a.vb</param>
    ''' <returns>success : 文件內容 fail : 返回 ""</returns>
    Public Function ReadFile(SzFileRead As String) As String
        Try
            ' m_Encoding is not used here. ReadAllText takes the encoding from a byte order mark,
            ' or uses UTF-8 otherwise.
            Return My.Computer.FileSystem.ReadAllText(SzFileRead)
        Catch ex As System.Exception
            RaiseEvent OnError(ex)
            Return ""
        End Try
    End Function
    ''' <summary>
	''' CWfxFile 讀取文件 到Buff
	''' </summary>
	''' <param name="SzFileRead">源文件 ex =c:\test\a.vb</param>
    Public Sub FOpen(ByRef SzFileRead As String)
        Dim sTmp As String

        Try
            If Not My.Computer.FileSystem.FileExists(SzFileRead) Then
                m_Buf = Split("", "")
                Exit Sub
            End If
            sTmp = ReadFile(SzFileRead)
            ' Removing CR first lets CRLF and LF files both split on LF into the same lines.
            sTmp = Replace(sTmp, Chr(13), "")

            m_Buf = Split(sTmp, Chr(10))

            ' n reload
            If UBound(m_Buf) = -1 Then m_Buf = Split("", "") : Exit Sub
            ' / r reload
            If UBound(m_Buf) = 0 Then m_Buf = Split(sTmp, Chr(13))
            ' / n reload
            If UBound(m_Buf) = 0 Then m_Buf = Split(sTmp, Chr(10))
        Catch ex As System.Exception
            RaiseEvent OnError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' CWfxFile : 產生要寫入 檔案的 Stream : 若使用這個 要使用 PutSz 寫檔 PutSz 原始函數
    ''' </summary>
    ''' <param name="SzFileOut">寫入檔案</param>
    ''' <param name="SzFileRead">選擇性參數 若要以其它檔案內容 增加 這才要放</param>
    Public Sub FWrite(ByRef SzFileOut As String, Optional ByRef SzFileRead As String = "")
		Dim SzPath As String

        Try
            ' With a source file, its lines are loaded into the buffer so they can be read back
            ' while SzFileOut is written.
            If SzFileRead.Length Then
                FOpen(SzFileRead)
            End If
            ' 建立目錄
            SzPath = My.Computer.FileSystem.GetParentPath(SzFileOut)
            If Not My.Computer.FileSystem.DirectoryExists(SzPath) Then
                My.Computer.FileSystem.CreateDirectory(SzPath)
            End If
            ' False overwrites any existing file, and m_Encoding applies only to writing. PutSz
            ' writes through this writer, so FWrite must have succeeded first.
            m_SwX = New StreamWriter(SzFileOut, False, m_Encoding)
        Catch ex As System.Exception
            ' On failure the buffer is emptied, even when FOpen had loaded it.
            m_Buf = Split("", "")
            RaiseEvent OnError(ex)
        End Try
    End Sub
	''' <summary>
	''' CWfxFile put 一項資料 到已經 使用 FWrite 開啟的空 檔案
	''' </summary>
	''' <param name="Buf">一項資料</param>
	Public Sub PutSz(Buf As String)
		' StreamWriter buffers, so lines may not reach the disk until the writer is flushed or
		' closed.
		m_SwX.WriteLine(Buf)
	End Sub
End Class

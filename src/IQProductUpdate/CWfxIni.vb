Imports System.IO
Imports System.Text

''' <summary>
''' 讀/寫 INI設定檔 類別
''' </summary>
Public Class CWfxIni
    Private m_INIFName As String
    ''' <summary>
    ''' The W profile functions write UTF-16 only into a file that already starts with a UTF-16 byte
    ''' order mark, and write ANSI otherwise. The INIFName setter prepares the file for that.
    ''' </summary>
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' CWfxIni 取得檔案編碼
    ''' </summary>
    ''' <param name="FName">檔案名稱</param>
    ''' <returns>Encoding.Unicode or Encoding.ASCII</returns>
    Public Function FileEncoding(ByRef FName As String) As Encoding
        Dim sOut As Encoding = Nothing
        ' FileMode.Open throws when the file is missing; the setter calls this only for existing
        ' files.
        Dim Fs As New FileStream(FName, FileMode.Open, FileAccess.Read, FileShare.Read)

        If Fs.CanSeek Then
            Dim rowBytes As Byte() = New Byte(3) {}

            ' Only the first four bytes are checked. Any UTF-8, UTF-16 or UTF-32 byte order mark
            ' counts as Unicode, so a UTF-8 file is reported as Unicode and left unconverted. An
            ' empty file reads as ASCII.
            Fs.Read(rowBytes, 0, 4)
            If (rowBytes(0) = &HEF AndAlso rowBytes(1) = &HBB AndAlso rowBytes(2) = &HBF) _
                OrElse (rowBytes(0) = &HFF AndAlso rowBytes(1) = &HFE) _
                OrElse (rowBytes(0) = &HFE AndAlso rowBytes(1) = &HFF) _
                OrElse (rowBytes(0) = 0 AndAlso rowBytes(1) = 0 AndAlso rowBytes(2) = &HFE AndAlso rowBytes(3) = &HFF) Then
                sOut = Encoding.Unicode
            Else
                sOut = Encoding.ASCII
            End If
            Fs.Seek(0, SeekOrigin.Begin)
        Else
            sOut = Encoding.ASCII
        End If
        Fs.Close()
        Return sOut
    End Function
    ''' <summary>
    ''' CWfxIni INI檔案位置 例如 INIFName = test.ini 為 目前目錄 c = > c:\test.ini
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property INIFName As String
        Get
            Return m_INIFName
        End Get
        Set(value As String)
            m_INIFName = value
            Dim SzPath As String
            Dim sr As StreamWriter
            Dim FileSys = My.Computer.FileSystem
            '檢查資料中的對應名稱是否存在
            If (Not FileSys.FileExists(m_INIFName)) Then
                ' A missing file is created empty with a UTF-16 byte order mark. If its folder is
                ' missing, nothing is created.
                SzPath = FileSys.GetParentPath(m_INIFName)
                If FileSys.DirectoryExists(SzPath) Then
                    ' 此檔案不存在-->寫入檔案
                    sr = New StreamWriter(m_INIFName, False, Encoding.Unicode) : sr.Close()
                End If
            Else
                ' 一但有 ini 把他轉成Encoding.Unicode
                If FileEncoding(m_INIFName) Is Encoding.ASCII Then
                    ' A file detected as ASCII, including an empty one, is read in the ANSI code
                    ' page, as the profile functions read it, and rewritten as UTF-16 with the same
                    ' text so later writes through the W functions stay UTF-16.
                    Dim sTmp = FileSys.ReadAllText(m_INIFName, Encoding.Default)
                    sr = New StreamWriter(m_INIFName, False, Encoding.Unicode) : sr.Write(sTmp)
                    sr.Close()
                End If
            End If
            FileSys = Nothing
        End Set
    End Property
    ''' <summary>
    ''' CWfxIni 設定資料到INI檔案
    ''' </summary>
    ''' <param name="Key">指定項目 ex : c</param>
    ''' <param name="SubKey">指定子項目 ex : a</param>
    ''' <param name="SubKeyValue">要設定的值 ex : " Value"</param>
    Public Sub SetSz(ByRef Key As String, ByRef SubKey As String, SubKeyValue As String)
        Dim rc As Long

        rc = WritePrivateProfileString(Key, SubKey, SubKeyValue, m_INIFName)
    End Sub
    ''' <summary>
    ''' CWfxIni 設定資料到INI檔案
    ''' </summary>
    ''' <param name="Key">指定項目 ex : c</param>
    ''' <param name="SubKey">指定子項目 ex : a</param>
    ''' <param name="iValue">要設定的值 ex : 0x111</param>
    Public Sub SetVal(ByRef Key As String, ByRef SubKey As String, iValue As Integer)
        ' The Integer is stored as its decimal text, so 15 is stored as "15".
        SetSz(Key, SubKey, iValue)
    End Sub
    ''' <summary>
    ''' CWfxIni 設定資料到INI檔案
    ''' </summary>
    ''' <param name="Key">指定項目 ex : c</param>
    ''' <param name="SubKey">指定子項目 ex : a</param>
    ''' <param name="lValue">要設定的值 ex : 0x111111</param>
    Public Sub SetLong(ByRef Key As String, ByRef SubKey As String, lValue As Long)
        SetSz(Key, SubKey, lValue)
    End Sub
    ''' <summary>
    ''' CWfxIni 設定資料到INI檔案
    ''' </summary>
    ''' <param name="Key">指定項目 ex : c</param>
    ''' <param name="SubKey">指定子項目 ex : a</param>
    ''' <param name="Flag">要設定的值 ex : False</param>
    Public Sub SetBOOL(ByRef Key As String, ByRef SubKey As String, Flag As Boolean)
        ' The value is stored as exactly "True" or "False". GetBOOL matches "True"
        ' case-sensitively, so "true" reads back as False.
        SetSz(Key, SubKey, IIf(Flag, "True", "False"))
    End Sub
    ''' <summary>
    ''' CWfxIni 取得資料在INI檔案
    ''' </summary>
    ''' <param name="Key" >指定項目 ex : c</param>
    ''' <param name="SubKey" >指定子項目 ex : a</param>
    ''' <param name="DefSz">若不存在那就直接設定回傳值 ; 反之為自動讀取</param>
    ''' <returns>若指定項目存在那就傳回該值</returns>
    Public Function GetSz(ByRef Key As String, ByRef SubKey As String, Optional DefSz As String = "") As String
        Dim sBuf As String
        Dim rc As Long

        ' The value is read into 255 spaces, so longer values come back cut. rc counts the
        ' characters copied, so a missing key and an empty value both give 0 and return DefSz.
        sBuf = Space(255) : rc = GetPrivateProfileString(Key, SubKey, "", sBuf, Len(sBuf), m_INIFName)
        If (rc = 0) Or (sBuf.Length = 0) Then
            Return DefSz
        Else
            ' The API ends the value with a null. For "abc", rc is 3 and the text before the null
            ' is "abc". RTrim also drops any trailing spaces in the value.
            Return RTrim(Left(sBuf, InStr(sBuf, Chr(0)) - 1))
        End If
    End Function
    ''' <summary>
    ''' CWfxIni 取得資料在INI檔案
    ''' </summary>
    ''' <param name="Key" >指定項目 ex : c</param>
    ''' <param name="SubKey" >指定子項目 ex : a</param>
    ''' <param name="DefVal">若不存在那就直接設定回傳值</param>
    ''' <returns>若指定項目存在那就傳回該值</returns>
    Public Function GetVal(ByRef Key As String, ByRef SubKey As String, Optional DefVal As Integer = 0) As Integer
        Dim sVal = GetSz(Key, SubKey, "")

        If sVal.Length = 0 Then
            Return DefVal
        Else
            ' Val reads the leading number, so "12abc" gives 12. Text without a number gives 0,
            ' not DefVal.
            Return Val(sVal)
        End If
    End Function
    ''' <summary>
    ''' CWfxIni 取得資料在INI檔案
    ''' </summary>
    ''' <param name="Key" >指定項目 ex : c</param>
    ''' <param name="SubKey" >指定子項目 ex : a</param>
    ''' <param name="DefVal">若不存在那就直接設定回傳值</param>
    ''' <returns>若指定項目存在那就傳回該值</returns>
    Public Function GetLong(ByRef Key As String, ByRef SubKey As String, Optional DefVal As Long = 0) As Long
        Dim val = GetSz(Key, SubKey, "")

        If val.Length Then
            ' Unlike GetVal, CLng throws on text that is not a number.
            Return CLng(val)
        Else
            Return DefVal
        End If
    End Function
    ''' <summary>
    ''' CWfxIni 取得資料在INI檔案
    ''' </summary>
    ''' <param name="Key" >指定項目 ex : c</param>
    ''' <param name="SubKey" >指定子項目 ex : a</param>
    ''' <param name="DefVal">若不存在那就直接設定回傳值</param>
    ''' <returns>若指定項目存在那就傳回該值</returns>
    Public Function GetBOOL(ByRef Key As String, ByRef SubKey As String, Optional DefVal As Boolean = False) As Boolean
        Dim val = GetSz(Key, SubKey, "")

        If val.Length Then
            Return IIf(val = "True", True, False)
        Else
            Return DefVal
        End If
    End Function
    ''' <summary>
    ''' CWfxIni 刪除 此key 底下的subkey
    ''' </summary>
    ''' <param name="Key">指定項目 ex : c</param>
    Public Sub DelKey(ByRef Key As String)
        ' A null key name removes the whole section with all its entries.
        WritePrivateProfileString(Key, vbNullString, vbNullString, m_INIFName)
    End Sub
    ''' <summary>
    ''' CWfxIni 刪除 此key 底下的subkey
    ''' </summary>
    ''' <param name="Key" >指定項目 ex : c</param>
    ''' <param name="SubKey" >指定子項目 ex : a</param>
    Public Sub DelSubKey(ByRef Key As String, ByRef SubKey As String)
        ' A null value removes only this entry.
        WritePrivateProfileString(Key, SubKey, vbNullString, m_INIFName)
    End Sub
End Class

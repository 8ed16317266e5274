' Shares one text string between processes through a named shared-memory mapping backed by the
' paging file. Attach opens the mapping by name or creates it, then maps a view of the whole
' region. SetSz writes a 4-byte length prefix followed by the encoded text and its null
' terminator. GetSz reads that prefix back and returns the text. Attach must succeed before SetSz
' or GetSz; until then SetSz does nothing and GetSz returns "". CloseMap releases only the view,
' while Detach also closes the mapping handle.
Imports System.Runtime.InteropServices

Public Class CWfxMemMap
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure
    '
    '-Shared Operation
    '
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    '-Module Error Check
    Private Declare Function GetLastError Lib "kernel32" () As Integer
    '
    '-Internal File Mapping Memory Operation
    '
    Private Declare Function CreateFileMapping Lib "kernel32" Alias "CreateFileMappingA" (ByVal hFile As Integer, ByVal lpFileMappigAttributes As IntPtr, ByVal flProtect As Integer, ByVal dwMaximumSizeHigh As Integer, ByVal dwMaximumSizeLow As Integer, ByVal lpName As String) As Integer
    Private Declare Function OpenFileMapping Lib "kernel32" Alias "OpenFileMappingA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer
    Private Declare Function MapViewOfFile Lib "kernel32" (ByVal hFileMappingObject As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As Integer) As Integer
    Private Declare Function MapViewOfFileEx Lib "kernel32" (ByVal hFileMappingObject As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As Integer, ByRef lpBaseAddress As Object) As Integer
    Private Declare Function UnmapViewOfFile Lib "kernel32" (ByVal lpBaseAddress As Integer) As Integer
    '
    '-safety Memory Copy
    '
    Private Declare Function lstrcpyn Lib "kernel32" Alias "lstrcpynA" (ByVal lpString1 As String, ByVal lpString2 As String, ByVal iMaxLength As Integer) As Integer
    '
    '-Private Variable
    '
    Dim m_MapHd As IntPtr
    Dim m_MapAddr As IntPtr
    Dim m_ErrMsg As String
    Dim m_MapLen As Integer
    Dim m_MapName As String

    Private Const FILE_MAP_WRITE As Integer = &H2
    Private Const ERROR_ALREADY_EXISTS As Integer = 387
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const PAGE_READWRITE As Integer = &H4
    Private Const SECTION_QUERY As Integer = &H1
    Private Const SECTION_MAP_WRITE As Integer = &H2
    Private Const SECTION_MAP_READ As Integer = &H4
    Private Const SECTION_MAP_EXECUTE As Integer = &H8
    Private Const SECTION_EXTEND_SIZE As Integer = &H10
    ''' <summary>
    ''' Combines the standard required rights with every section right; FILE_MAP_ALL_ACCESS is used
    ''' for both opening and mapping.
    ''' </summary>
    Private Const SECTION_ALL_ACCESS As Integer = STANDARD_RIGHTS_REQUIRED Or SECTION_QUERY Or SECTION_MAP_WRITE Or SECTION_MAP_READ Or SECTION_MAP_EXECUTE Or SECTION_EXTEND_SIZE
    Private Const FILE_MAP_ALL_ACCESS As Integer = SECTION_ALL_ACCESS

    Public Sub New()
        m_MapAddr = 0
    End Sub
    Public Sub CloseMap()
        Dim R As Integer
        ' Clears the address so SetSz and GetSz stop touching the released view, and a second call
        ' does nothing.
        If m_MapAddr <> 0 Then
            R = UnmapViewOfFile(m_MapAddr.ToInt32)
            m_MapAddr = 0
        End If
    End Sub
    Public Sub Detach()
        CloseMap()
        If m_MapHd <> 0 Then
            CloseHandle(m_MapHd.ToInt32)
            m_MapHd = 0
        End If
    End Sub
    Public Function AlreadyExist(ByVal MapName As String) As Boolean
        Dim pHd As IntPtr
        ' Opens and immediately closes the handle, so this only reports whether the name currently
        ' exists with full access.
        pHd = OpenFileMapping(FILE_MAP_ALL_ACCESS, 0, MapName)
        If pHd = 0 Then
            Return False
        End If
        CloseHandle(pHd.ToInt32)
        Return True
    End Function
    ''' <summary>
    ''' Returns 0 when it created a new mapping, 1 when it opened an existing one and -1 on failure,
    ''' with the error codes kept in m_ErrMsg. On the open path m_MapLen takes the caller's value,
    ''' not the size the creator used.
    ''' </summary>
    Public Function Attach(ByVal MapName As String, ByVal MapLen As Integer) As Integer
        Dim SzBlank As String
        m_MapLen = MapLen
        m_MapName = MapName
        m_MapHd = OpenFileMapping(FILE_MAP_ALL_ACCESS, 0, m_MapName)
        If m_MapHd = 0 Then
            ' INVALID_HANDLE_VALUE as the file handle makes the mapping paging-file backed. The 40
            ' extra bytes leave room past MapLen for the length prefix and terminator.
            m_MapHd = CreateFileMapping(INVALID_HANDLE_VALUE, IntPtr.Zero, PAGE_READWRITE, 0, MapLen + 40, m_MapName)
            If m_MapHd <> 0 Then
                m_MapAddr = MapViewOfFile(m_MapHd.ToInt32, FILE_MAP_ALL_ACCESS, 0, 0, 0)
                ' A newly created region is filled with MapLen spaces, so a reader sees blanks
                ' rather than zeros.
                SzBlank = StrDup(MapLen, " ")
                SetSz(SzBlank, MapLen)
                Return 0
            End If
            m_ErrMsg = GetLastError() & Chr(13) & Chr(10) & Marshal.GetLastWin32Error()
            Return -1
        End If
        ' An existing mapping is mapped as is, and its current text is kept.
        m_MapAddr = MapViewOfFile(m_MapHd.ToInt32, FILE_MAP_ALL_ACCESS, 0, 0, 0)
        Return 1
    End Function
    ''' <summary>
    ''' Takes its arguments in the opposite order from Attach.
    ''' </summary>
    Public Function AttachWithErrMsg(ByVal MapLen As Integer, ByVal MapName As String) As Integer
        Dim Rtv As Integer
        Rtv = Attach(MapName, MapLen)
        If Rtv = -1 Then
            MsgBox(GetLastError & Chr(13) & Chr(10) & Marshal.GetLastWin32Error.ToString, MsgBoxStyle.Exclamation)
        End If
        Return Rtv
    End Function
    Public Sub SetSz(ByVal SzData As String, ByVal DataLen As Integer)
        ' DataLen is checked only against the requested length. The bytes written are the encoded
        ' text, cut at DataLen bytes, plus its terminator.
        If (m_MapAddr <> 0) And (DataLen <= m_MapLen) Then
            ' Encoding.Default is the system ANSI code page, so a character may need more than one
            ' byte, and DataLen counts bytes, not characters.
            Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(SzData & vbNullChar)
            ' Example: DataLen 10 with 15 text bytes gives 16 bytes, which is more than 11. The
            ' array shrinks to 11 bytes and the last is zeroed, leaving 10 text bytes plus the
            ' terminator.
            If bytes.Length > DataLen + 1 Then ReDim Preserve bytes(DataLen) : bytes(DataLen) = 0
            ' The stored length includes the terminator.
            Marshal.WriteInt32(m_MapAddr, bytes.Length)
            Marshal.Copy(bytes, 0, IntPtr.Add(m_MapAddr, 4), bytes.Length)
        End If

    End Sub
    Public Function GetSz(Optional ByVal DataLen As Integer = -1) As String
        If m_MapAddr <> 0 Then
            If (DataLen = -1) Then '-해당 메모리의 길이를 맵핑당시의 길이를 모를경우
                ' Without a length, the prefix written by SetSz decides how many bytes to read.
                DataLen = Marshal.ReadInt32(m_MapAddr)
            End If
            If (DataLen > 0) Then
                ' The text ends at its first null character.
                Dim bytes(DataLen) As Byte
                ' The array has DataLen + 1 elements, so its last byte stays zero even when the
                ' copied bytes hold no null.
                Marshal.Copy(IntPtr.Add(m_MapAddr, 4), bytes, 0, DataLen)
                Return Split(System.Text.Encoding.Default.GetString(bytes), vbNullChar)(0)
            End If
        End If
        Return ""
    End Function
End Class

Module AppPath
    Public g_AppPath As String  '取代 AppClass.AppPath

    Public Function GetWinDir() As String
        Dim Result As Integer
        Dim sTmp As String = ""

        ' The API writes into the passed string, so it is filled with 255 spaces to give room for
        ' up to 255 characters.
        sTmp = StrDup(255, " ")
        Result = GetWindowsDirectory(sTmp, 255)
        GetWinDir = sTmp
    End Function

    Public Function GetSysDir() As String
        Dim Result As Integer
        Dim sTmp As String = ""

        sTmp = StrDup(255, " ")
        Result = GetSystemDirectory(sTmp, 255)
        GetSysDir = sTmp
    End Function
End Module

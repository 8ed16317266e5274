Module AppPath
    Public g_AppPath As String  '取代 AppClass.AppPath

    Public Function GetWinDir() As String
        Dim Result As Integer
        Dim sTmp As String = ""

        ' The API writes into the passed string, so it is filled with 255 spaces to give room for
        ' up to 255 characters; Result is the length of the folder it wrote.
        sTmp = StrDup(255, " ")
        Result = GetWindowsDirectory(sTmp, 255)
        GetWinDir = Left(sTmp, Result)
    End Function

    Public Function GetSysDir() As String
        Dim Result As Integer
        Dim sTmp As String = ""

        sTmp = StrDup(255, " ")
        Result = GetSystemDirectory(sTmp, 255)
        GetSysDir = Left(sTmp, Result)
    End Function
End Module

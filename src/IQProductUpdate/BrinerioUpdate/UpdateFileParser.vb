Namespace BrinerioUpdate
''' <summary>
''' The downloaded update list is text: the readme lines first, then a line "[Commands]", then one
''' command a line in the form CUpdateCmd reads, "CheckID:CMD(ActionKey, Val1, Val2, Val3);".
''' </summary>
Public Class UpdateFileParser
    Private Const COMMANDS_LINE As String = "[Commands]"

    ''' <summary>
    ''' Writes the command lines beside the list, with the extension .Cmd, and returns that file and
    ''' the readme text.
    ''' </summary>
    Public Function convertToDJFormatFile(ByVal SzFile As String) As UpdateFileParserInfo
        Dim Info As New UpdateFileParserInfo
        Dim Text As String = My.Computer.FileSystem.ReadAllText(SzFile).Replace(vbCr, "")
        Dim X As Integer = (vbLf & Text & vbLf).IndexOf(vbLf & COMMANDS_LINE & vbLf)

        Info.fileFullPath = System.IO.Path.ChangeExtension(SzFile, "Cmd")
        If X < 0 Then X = Text.Length
        Info.Readme = Text.Substring(0, X).Trim(ControlChars.Lf).Replace(vbLf, vbCrLf)
        My.Computer.FileSystem.WriteAllText(Info.fileFullPath, Mid(Text, X + COMMANDS_LINE.Length + 2), False)
        Return Info
    End Function
End Class
End Namespace

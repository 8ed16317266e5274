' Launches external programs after checking that the file exists, and shows a message box
' otherwise. Exec hands the file to the shell's "open" verb and returns without waiting.
' ExecAndWait starts it as a Process and blocks until it exits.
Imports System.Runtime.InteropServices

Public Class CWfxShell
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, _
        ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Long
    ''' <summary>
    ''' These values go to ShellExecute as nShowCmd to set how the launched window is shown.
    ''' </summary>
    Public Const SW_HIDE = 0
    Public Const SW_SHOW = 5
    Public Const SW_SHOWNORMAL = 1
    Public Shared Sub Exec(ByVal ProcessFName As String, Optional ByVal ProcessParam As String = "", _
                           Optional ByVal DispMode As Integer = CWfxShell.SW_SHOWNORMAL)
        Dim Retval As Long
        If My.Computer.FileSystem.FileExists(ProcessFName) Then
            ' Passing Nothing as the directory leaves the working directory to the shell. The call
            ' returns as soon as the shell has started the program.
            Retval = ShellExecute(0, "OPEN", ProcessFName, ProcessParam, Nothing, DispMode)
        Else
            System.Windows.Forms.MessageBox.Show(ProcessFName & ControlChars.CrLf & "not found", "Error")
        End If
    End Sub
    Public Shared Sub ExecAndWait(ByVal ProcessFName As String, Optional ByVal ProcessParam As String = "")
        Try
            If My.Computer.FileSystem.FileExists(ProcessFName) Then
                Dim App As New Process()
                With App
                    With .StartInfo
                        .FileName = ProcessFName
                        .Arguments = ProcessParam
                        .WindowStyle = ProcessWindowStyle.Normal
                    End With
                    .Start()
                    ' Blocks the calling thread until the program exits; on a UI thread, the
                    ' window stops responding until then.
                    .WaitForExit()
                    .Close()
                End With
            Else
                System.Windows.Forms.MessageBox.Show(ProcessFName & ControlChars.CrLf & "not found", "Error")
            End If
        Catch
            System.Windows.Forms.MessageBox.Show("Could not start the process " & ProcessFName, "Error")
        End Try
    End Sub
End Class

''' <summary>
''' Shows the update list's readme before the update; m_isCancel stays True unless the user chooses
''' to go on.
''' </summary>
Public Class Form_UpdateReadme
    Public m_isCancel As Boolean = True

    Public Sub setMessage(ByVal Msg As String)
        Txt_Readme.Text = Msg
    End Sub

    Private Sub Cmd_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_OK.Click
        m_isCancel = False
        Me.Close()
    End Sub

    Private Sub Cmd_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Cancel.Click
        Me.Close()
    End Sub
End Class

' Confirms a restart: the reboot button starts the Windows shutdown command with /r to restart,
' and either button closes the dialog.
Option Explicit On
Option Strict On

Public Class Form_Reboot

    Private Sub Cmd_Reboot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Reboot.Click
        System.Diagnostics.Process.Start("ShutDown", "/r")
        Me.Close()
    End Sub

    Private Sub Cmd_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cmd_Cancel.Click
        Me.Close()
    End Sub
End Class

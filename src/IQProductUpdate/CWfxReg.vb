' Reads and writes string and DWORD values under a registry section, on the local machine hive
' unless a different hive is passed. Reads open the key read-only and fall back to a default
' value. Writes go through OpenRoot, which opens the section for writing or creates it. Each call
' opens and closes its own keys, so no key stays open between calls.
Imports Microsoft.Win32

Public Class CWfxReg
    ''' <summary>
    ''' This opens the section for writing, and falls back to CreateSubKey when it is missing. A
    ''' hive not listed below then yields Nothing.
    ''' </summary>
    Private Function OpenRoot(ByRef SzSec As String, Optional ByVal hKey As RegistryHive = RegistryHive.LocalMachine) As RegistryKey
        ' An empty machine name makes OpenRemoteBaseKey open the hive on the local machine.
        Dim hORoot As RegistryKey = RegistryKey.OpenRemoteBaseKey(hKey, "").OpenSubKey(SzSec, True)
        If hORoot Is Nothing Then
            Select Case hKey
                Case RegistryHive.CurrentConfig
                    hORoot = Registry.CurrentConfig.CreateSubKey(SzSec)
                Case RegistryHive.CurrentUser
                    hORoot = Registry.CurrentUser.CreateSubKey(SzSec)
                Case RegistryHive.LocalMachine
                    hORoot = Registry.LocalMachine.CreateSubKey(SzSec)
                Case RegistryHive.Users
                    hORoot = Registry.Users.CreateSubKey(SzSec)
                Case RegistryHive.ClassesRoot
                    hORoot = Registry.ClassesRoot.CreateSubKey(SzSec)
            End Select
        End If
        Return hORoot
    End Function

    Public Function GetSz(ByRef SzSec As String, ByRef SzItem As String, _
                          Optional ByRef SzDef As String = "", Optional ByVal hKey As RegistryHive = RegistryHive.LocalMachine) As String
        ' Any error leaves Rtv at what it held so far, so a failed read ends up returning SzDef.
        On Error Resume Next
        Dim Rtv As String = ""
        Dim hObRoot As RegistryKey = RegistryKey.OpenRemoteBaseKey(hKey, "")
        If Not hObRoot Is Nothing Then
            Dim hOSec As RegistryKey = hObRoot.OpenSubKey(SzSec)
            If Not hOSec Is Nothing Then
                ' A missing value reads as "".
                Rtv = hOSec.GetValue(SzItem, "")
                hOSec.Close()
            End If
            hObRoot.Close()
        End If
        '
        If Len(Rtv) = 0 Then
            Rtv = SzDef
        End If
        GetSz = Rtv
    End Function
    Private Sub SetVal(ByRef SzSec As String, ByRef SzItem As String, _
                          Optional ByRef SzVal As String = "", Optional ByVal hKey As RegistryHive = RegistryHive.LocalMachine)
        Dim hObRoot As RegistryKey = OpenRoot(SzSec, hKey)
        If Not hObRoot Is Nothing Then
            ' No Finally here, so if SetValue throws, the key is not closed and the exception
            ' reaches the caller.
            hObRoot.SetValue(SzItem, SzVal)
            hObRoot.Close()
        End If
    End Sub
    Public Sub SetSz(ByRef SzSec As String, ByRef SzItem As String, _
                          Optional ByRef SzVal As String = "", Optional ByVal hKey As RegistryHive = RegistryHive.LocalMachine)
        SetVal(SzSec, SzItem, SzVal, hKey)
    End Sub
    Public Sub SetDWord(ByRef SzSec As String, ByRef SzItem As String, _
                          Optional ByRef SzVal As String = "", Optional ByVal hKey As RegistryHive = RegistryHive.LocalMachine)
        Dim hObRoot As RegistryKey = OpenRoot(SzSec, hKey)
        If Not hObRoot Is Nothing Then
            Try
                hObRoot.SetValue(SzItem, SzVal, RegistryValueKind.DWord)
            Finally
                ' Closes the key even when SetValue throws; the exception still reaches the
                ' caller.
                hObRoot.Close()
            End Try
        End If
    End Sub
    Public Sub DelKey(ByRef SzSec As String, Optional ByVal hKey As RegistryHive = RegistryHive.LocalMachine)
        Dim hObRoot As RegistryKey = RegistryKey.OpenRemoteBaseKey(hKey, "")

        If Not hObRoot Is Nothing Then
            Try
                ' DeleteSubKey throws if the key has subkeys or does not exist. Finally still
                ' closes the hive, and the exception goes to the caller.
                hObRoot.DeleteSubKey(SzSec)
            Finally
                hObRoot.Close()
            End Try
        End If
    End Sub
    Public Sub New()
    End Sub
End Class

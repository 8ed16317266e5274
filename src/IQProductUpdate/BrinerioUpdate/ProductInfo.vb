Namespace BrinerioUpdate
''' <summary>
''' The installed product's version, as its installer keeps it: the text value Version under
''' HKEY_LOCAL_MACHINE\SOFTWARE\Brinerio, four numbers joined by dots, for example "5.2.64.3".
''' </summary>
Public Class ProductInfo
    Private Const REG_KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Brinerio"

    Public Structure VersionInformation
        Dim Version As Integer
        Dim SubVersion As Integer
        Dim SupportBit As Integer
        Dim Revision As Integer
    End Structure

    ''' <summary>
    ''' Returns "" when no product is installed.
    ''' </summary>
    Public Shared Function GetInstallProductVersion() As String
        Return My.Computer.Registry.GetValue(REG_KEY, "Version", "") & ""
    End Function

    ''' <summary>
    ''' "5.2.64.3" gives Version 5, SubVersion 2, SupportBit 64 and Revision 3; missing parts are 0.
    ''' </summary>
    Public Shared Function VersionParser(ByVal Text As String) As VersionInformation
        Dim Part() As String = (Text & "...").Split("."c)
        Dim VerInfo As VersionInformation
        VerInfo.Version = Val(Part(0))
        VerInfo.SubVersion = Val(Part(1))
        VerInfo.SupportBit = Val(Part(2))
        VerInfo.Revision = Val(Part(3))
        Return VerInfo
    End Function
End Class
End Namespace

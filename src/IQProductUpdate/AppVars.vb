Imports System
Module AppVars
    Public Const APP_NAME As String = "IQ_ProductUpdate"
    Public Const APP_CAPTION As String = "ProductUpdate"
    ''' <summary>
    ''' These single shared objects serve every module. Each map use must attach and then CloseMap
    ''' before the next use.
    ''' </summary>
    Public g_Ini As New CWfxIni
    Public g_Reg As New CWfxReg
    Public g_MemMap As New CWfxMemMap
    Public Const UPDATE_URL_FOR_MAIN As String = "www.vendor.example/ProductUpdate"
    Public Const UPDATE_URL_FOR_DOWN As String = "http://www.vendor.example/ProductUpdate/UpdateList/"
    Public g_UpdateUrl As String

    Public g_TrayMode As Boolean = False
    Public g_SelfMode As Boolean = False
    Public g_SkipDateTimeCheckMode As Boolean = False
    Public g_NoAutoCheckConn As Boolean = False
    ''' <summary>
    ''' Sent as wParam with WM_USER + 1, so the receiving window must use the same value.
    ''' </summary>
    Public Const CLOSE_ID As Integer = 2000
    ''' <summary>
    ''' Equals the name Main passes to CloseApp, "IQ_ProductUpdate-".
    ''' </summary>
    Public Const MAPNAME_UPDATE As String = APP_NAME & "-"
    Public Const MAPNAME_READER_OPEN As String = "ProductUpdate" & "-O-"
    Public Const MAPNAME_READER_MAIN As String = "ProductUpdate" & "-M-"
    Public Sub DumpTraceVarsInfo(ByVal callerTitle As String)
        System.Diagnostics.Trace.WriteLine(APP_NAME & " : " & callerTitle & " g_TrayMode : " & g_TrayMode.ToString)
        System.Diagnostics.Trace.WriteLine(APP_NAME & " : " & callerTitle & " g_SelfMode : " & g_SelfMode.ToString)
        System.Diagnostics.Trace.WriteLine(APP_NAME & " : " & callerTitle & " g_SkipDateTimeCheckMode : " & g_SkipDateTimeCheckMode.ToString)
    End Sub
End Module

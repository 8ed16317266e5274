Imports System.Net.NetworkInformation

''' <summary>
''' Tells whether this machine has a network connection up (other than loopback).
''' </summary>
Public Class CWfxInetConn
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return NetworkInterface.GetIsNetworkAvailable()
        End Get
    End Property
End Class

Imports System.Net.NetworkInformation

''' <summary>
''' Tells whether this machine has a network connection up (other than loopback).
''' </summary>
Public Class CWfxInetConn
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' GetIsNetworkAvailable always answers True under Mono, so the interfaces are asked.
            Return NetworkInterface.GetAllNetworkInterfaces().Any(Function(N) N.OperationalStatus = OperationalStatus.Up AndAlso
                N.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso N.NetworkInterfaceType <> NetworkInterfaceType.Tunnel)
        End Get
    End Property
End Class

Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SIMS Connect stand-in (stubs/SIMSConnect) on a free loopback port with its seed data,
''' and gives the NetworkInfo that points ClientFunctions at it. Each test class gets its own copy.
''' </summary>
Public Class ConnectorFixture
    Implements IDisposable

    Public Const Key As String = "shared key for the tests"
    Public ReadOnly Info As NetworkInfo
    Private ReadOnly StandIn As SIMSConnectStandIn.Connector

    Public Sub New()
        Dim Port As Integer = FreePort()
        StandIn = New SIMSConnectStandIn.Connector(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"), Key)
        StandIn.Start(Port)
        Info = New NetworkInfo With {.baseurl = "http://127.0.0.1:" & Port & "/", .EncryptionKey = Key}
    End Sub

    Public Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Return Port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Dispose()
    End Sub
End Class

' Licence-server stand-in (not the real server): one small program that listens on 127.0.0.1
' over HTTP, for CodeAdapterSerializer, and over WCF net.tcp, for the contract
' hKbV0NIkrxmjDtgaD7cJbeLP, and refuses every request: each reply is the one byte 1.
' Start: mono LicenceServer.exe [httpPort] [tcpPort]   (8733 and 8734 when not given)
Imports System.Net
Imports System.ServiceModel

Namespace Stubs
<ServiceContract>
Public Interface hKbV0NIkrxmjDtgaD7cJbeLP
    <OperationContract>
    Function EIGwTGOrLkVIf0FnPhJw9iR(ByVal e As Byte()) As Byte()
End Interface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class LicenceServer
    Implements hKbV0NIkrxmjDtgaD7cJbeLP

    Private ReadOnly m_Listener As New HttpListener()
    Private ReadOnly m_Host As ServiceHost

    Public Sub New(ByVal httpPort As Integer, ByVal tcpPort As Integer)
        m_Listener.Prefixes.Add("http://127.0.0.1:" & httpPort & "/")
        m_Host = New ServiceHost(Me)
        m_Host.AddServiceEndpoint(GetType(hKbV0NIkrxmjDtgaD7cJbeLP), New NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:" & tcpPort & "/")
    End Sub

    Public Function EIGwTGOrLkVIf0FnPhJw9iR(ByVal e As Byte()) As Byte() Implements hKbV0NIkrxmjDtgaD7cJbeLP.EIGwTGOrLkVIf0FnPhJw9iR
        Return New Byte() {1}
    End Function

    Public Sub Start()
        m_Listener.Start()
        m_Listener.BeginGetContext(AddressOf Answer, Nothing)
        m_Host.Open()
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
        m_Host.Close()
    End Sub

    Private Sub Answer(ByVal result As IAsyncResult)
        Try
            Dim context As HttpListenerContext = m_Listener.EndGetContext(result)
            m_Listener.BeginGetContext(AddressOf Answer, Nothing)
            Dim reply As Byte() = EIGwTGOrLkVIf0FnPhJw9iR(Nothing)
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Catch ex As ObjectDisposedException
        Catch ex As HttpListenerException
        End Try
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim server As New LicenceServer(If(args.Length > 0, CInt(args(0)), 8733), If(args.Length > 1, CInt(args(1)), 8734))
        server.Start()
        Console.WriteLine("Licence-server stand-in on 127.0.0.1; it refuses every request. Enter ends it.")
        Console.ReadLine()
        server.Stop()
    End Sub
End Class
End Namespace

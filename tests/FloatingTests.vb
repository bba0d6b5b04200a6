Imports System.Net
Imports System.Net.Sockets
Imports IntelliLock.Resolver
Imports TribeCleaner.Dispatcher
Imports TribeCleaner.Identifiers

Public Class FloatingTests
    Private Shared Function FreePort() As Integer
        ' Port 0 makes the system choose a free port, which is read back and released so the
        ' server can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Function Request(ByVal http As String, ByVal tcp As String) As ProductDefinitionID
        Dim settings As CustomerServiceResolver.ComparatorPrototypePage = Stores.Reset()
        ' Each call sets one address and leaves the other empty.
        settings._AuthenticationPage = http
        settings._AttributePage = tcp
        Stores.Check()
        ' Whatever the transport gives, Product stays Unlicensed; the outcome is read from
        ' ErrorProduct.
        Assert.True(Config.FloatingLicense)
        Assert.True(Config.HasErrorState)
        Assert.Equal(ProductDefinitionID.Unlicensed, Config.Product)
        Return Config.ErrorProduct
    End Function

    <Fact>
    Public Sub StandInRefusesAndSilenceIsUnavailableOnBothTransports()
        Dim http As String = "http://127.0.0.1:" & FreePort() & "/"
        Dim tcp As String = "net.tcp://127.0.0.1:" & FreePort() & "/"
        Dim server As New Stubs.LicenceServer(New Uri(http).Port, New Uri(tcp).Port)
        server.Start()
        Try
            Assert.Equal(ProductDefinitionID.FloatingLicenseLimitReached, Request(http, ""))
            Assert.Equal(ProductDefinitionID.FloatingLicenseLimitReached, Request("", tcp))
            Assert.Null(CustomerServiceResolver.CandidateDecoratorDispatcher._ProcessPage)
        Finally
            server.Stop()
        End Try
        ' After Stop neither endpoint listens, so the same two requests now meet no server.
        Assert.Equal(ProductDefinitionID.FloatingServerUnavailable, Request(http, ""))
        Assert.Equal(ProductDefinitionID.FloatingServerUnavailable, Request("", tcp))
    End Sub
End Class

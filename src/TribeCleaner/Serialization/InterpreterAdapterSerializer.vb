Imports IntelliLock.Resolver

Namespace TribeCleaner.Serialization
''' <summary>
''' Keeps the main window disabled while an expiry message stands: started before the message,
''' first after CustomerServiceResolver._ReaderCustomer ms, then every 30 seconds.
''' </summary>
Friend Class InterpreterAdapterSerializer
    Friend Shared m_TokenModel As System.Threading.Timer

    Friend Sub DisableModel(ByVal e As Object)
        Try
            CustomerServiceResolver.ExcludePage(Process.GetCurrentProcess().MainWindowHandle, False)
        Catch
        End Try
    End Sub
End Class
End Namespace

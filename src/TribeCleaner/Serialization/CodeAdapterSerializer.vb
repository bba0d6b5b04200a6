Imports System.Net

Namespace TribeCleaner.Serialization
''' <summary>
''' Sends a request to the licence server at an HTTP address and gives its reply, or Nothing when
''' nothing answers.
''' </summary>
Friend Class CodeAdapterSerializer
    Private ReadOnly m_AddressModel As String

    Sub New(ByVal address As String)
        m_AddressModel = address
    End Sub

    Friend Function StartModel(ByVal request As Byte()) As Byte()
        Try
            Using client As New WebClient()
                Return client.UploadData(m_AddressModel, request)
            End Using
        Catch ex As WebException
            Return Nothing
        End Try
    End Function
End Class
End Namespace

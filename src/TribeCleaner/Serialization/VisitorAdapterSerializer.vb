Imports TribeCleaner.Wrappers

Namespace TribeCleaner.Serialization
''' <summary>
''' Holds the one ConfigModel of the process.
''' </summary>
Friend NotInheritable Class VisitorAdapterSerializer
    Friend Delegate Sub ExpressionTestsPool()

    Friend Shared Event DeleteProxy As ExpressionTestsPool

    Private Shared ReadOnly m_ConfigProxy As New ConfigModel

    Friend Shared Function LogoutProxy() As ConfigModel
        Return m_ConfigProxy
    End Function
End Class
End Namespace

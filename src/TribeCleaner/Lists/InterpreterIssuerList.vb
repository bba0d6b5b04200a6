Namespace TribeCleaner.Lists
Class InterpreterIssuerList
    ''' <summary>
    ''' Shared, so one value for the whole process; starts False.
    ''' </summary>
    Shared m_WriterVisitor As Boolean
    ''' <summary>
    ''' The body is empty, so the string passed here has no effect.
    ''' </summary>
    Friend Shared Sub FlushVisitor(e As String)

    End Sub
End Class
End Namespace

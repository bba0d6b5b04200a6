Namespace TribeCleaner.Listeners
Class GlobalTemplateListener
    Friend Shared _ModuleHandle As ModuleHandle

    Shared Sub New()
        ' Tokens given to the methods below resolve only against this first module of the
        ' assembly.
        _ModuleHandle = GetType(GlobalTemplateListener).Assembly.GetModules()(0).ModuleHandle
    End Sub

    ''' <summary>
    ''' A token not valid in that module throws instead of returning a handle.
    ''' </summary>
    Friend Shared Function GetTypeHandle(token As Integer) As RuntimeTypeHandle
        Return _ModuleHandle.GetRuntimeTypeHandleFromMetadataToken(token)
    End Function

    Friend Shared Function GetFieldHandle(token As Integer) As RuntimeFieldHandle
        Return _ModuleHandle.GetRuntimeFieldHandleFromMetadataToken(token)
    End Function

    Friend Shared Function EnableListener() As Boolean
        Return True
    End Function

    Friend Shared Function RunListener() As Boolean
        Return False
    End Function
End Class
End Namespace

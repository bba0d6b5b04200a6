Imports TribeCleaner.Wrappers
Imports TribeCleaner.Identifiers
Imports TribeCleaner.Serialization

Namespace TribeCleaner.Dispatcher
Module AccountDecoratorDispatcher
    Public ReadOnly Property Config As ConfigModel
        Get
            Return VisitorAdapterSerializer.LogoutProxy
        End Get
    End Property
    Public ReadOnly Property Product As ProductDefinitionID
        Get
            ' Reads through ConfigModel.Product, so an active error state overrides the stored
            ' product here too.
            With VisitorAdapterSerializer.LogoutProxy
                Return .Product
            End With
        End Get
    End Property

End Module

End Namespace

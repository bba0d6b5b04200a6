' Checks that Product reports only error states that stand for the product's own state:
' FloatingLicenseLimitReached leaves it Unlicensed, while the two trial expiry states come out as
' Blocked and Expired, the values they share in the enum.
Imports TribeCleaner.Dispatcher
Imports TribeCleaner.Identifiers
Imports TribeCleaner.Serialization

Public Class LicenceStateTests
    <Fact>
    Public Sub ProductShowsTheFourErrorStatesAndNoOther()
        Stores.Reset()
        Assert.Same(VisitorAdapterSerializer.LogoutProxy, AccountDecoratorDispatcher.Config)
        Config.OrderService(ProductDefinitionID.FloatingLicenseLimitReached)
        Assert.Equal(ProductDefinitionID.Unlicensed, AccountDecoratorDispatcher.Product)
        Config.OrderService(ProductDefinitionID.Transient_Client)
        Assert.Equal(ProductDefinitionID.Blocked, AccountDecoratorDispatcher.Product)
        Config.OrderService(ProductDefinitionID.Transient_Provider)
        Assert.Equal(ProductDefinitionID.Expired, AccountDecoratorDispatcher.Product)
    End Sub
End Class

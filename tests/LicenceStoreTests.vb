' Checks the licence stores: a key set through Config is written to the registry, to the shared
' application-data folder and beside the assembly, and reading picks one copy among them. A copy
' with a higher token beats the saved one, and a registry value that isn't a stored licence is
' passed over.
Imports IntelliLock.Resolver
Imports IntelliLock.Shared
Imports Microsoft.Win32
Imports TribeCleaner.Dispatcher

Public Class LicenceStoreTests
    <Fact>
    Public Sub KeyIsWrittenToEveryStoreAndReadsBack()
        Stores.Reset()
        Config.LicenseKey = "AB~CD"
        Assert.Equal("AB~CD", Config.LicenseKey)
        Dim name As String = CustomerServiceResolver.factoryCustomer
        Assert.NotNull(Registry.CurrentUser.OpenSubKey(HelperCustomer._ClientCustomer & name & TestsCustomer.CompareCustomer(388)))
        Assert.True(File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & HelperCustomer.messageCustomer & name))
        Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(GetType(CustomerServiceResolver).Assembly.Location), name)))
    End Sub

    <Fact>
    Public Sub HigherTokenWinsAndUnreadableCopiesAreSkipped()
        Stores.Reset()
        Stores.Save(New CustomerServiceResolver.PrototypePage With {._ConsumerPage = "saved", ._TokenPage = 100})
        Dim registryCopy As RegistryKey = Registry.CurrentUser.CreateSubKey(HelperCustomer._ClientCustomer & CustomerServiceResolver.factoryCustomer & TestsCustomer.CompareCustomer(388))
        ' The first copy sets no token, so the saved copy with 100 still wins; the second carries
        ' 200 and wins.
        For Each copy As CustomerServiceResolver.PrototypePage In {New CustomerServiceResolver.PrototypePage With {._ConsumerPage = "older"}, New CustomerServiceResolver.PrototypePage With {._ConsumerPage = "newer", ._TokenPage = 200}}
            registryCopy.SetValue(TestsCustomer.CompareCustomer(392), copy.ResetPage(CustomerServiceResolver.m_ImporterCustomer, CustomerServiceResolver._TaskCustomer))
            Assert.Equal(If(copy._TokenPage > 100, "newer", "saved"), Config.LicenseKey)
        Next
        ' With the registry copy unreadable, the read falls back to the copy saved with token 100.
        registryCopy.SetValue(TestsCustomer.CompareCustomer(392), "not a stored licence")
        Assert.Equal("saved", Config.LicenseKey)
    End Sub

    <Fact>
    Public Sub NothingKeyStoresNothing()
        Stores.Reset()
        Config.LicenseKey = "kept"
        ' Setting Nothing writes no copy, so the earlier key is what reads back.
        Config.LicenseKey = Nothing
        Assert.Equal("kept", Config.LicenseKey)
    End Sub
End Class

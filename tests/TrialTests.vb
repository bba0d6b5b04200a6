' Checks the trial: a check on empty stores gives an empty key, 60 runs and 31 days, and counts
' one run. Runs and days since the saved date are counted, and a limit lowered to or below them
' turns the product Expired. The counts show up only after Check returns, so the tests wait with
' WaitFor.
Imports IntelliLock.Resolver
Imports TribeCleaner.Dispatcher
Imports TribeCleaner.Identifiers

Public Class TrialTests
    <Fact>
    Public Sub CheckOnAnEmptyStoreStartsTheTrial()
        Stores.Reset()
        Dim licence As ComponentModel.License = Stores.Check()
        Assert.Equal("", licence.LicenseKey)
        Assert.False(Config.IsActivated)
        Assert.False(Config.FloatingLicense)
        Assert.Equal(60, Config.Executions)
        Assert.Equal(31, Config.ExpirationDays)
        Assert.True(WaitFor(Function() Config.ExecutionsCurrent = 1))
        Assert.Equal(ProductDefinitionID.Unlicensed, AccountDecoratorDispatcher.Product)
    End Sub

    <Fact>
    Public Sub StoredKeyThatFailsVerificationIsInvalidAndTheTrialRuns()
        Stores.Reset()
        ' The key is a four-byte length 1, the letter A and three bytes that are no valid
        ' signature; verification refuses it, so Product shows Invalid while the trial still
        ' counts a run.
        Config.LicenseKey = Convert.ToBase64String(New Byte() {1, 0, 0, 0, 65, 1, 2, 3})
        Stores.Check()
        Assert.False(Config.IsActivated)
        Assert.Equal(ProductDefinitionID.Invalid, AccountDecoratorDispatcher.Product)
        Assert.True(WaitFor(Function() Config.ExecutionsCurrent = 1))
    End Sub

    <Fact>
    Public Sub EachStartAddsARunAndTheLimitExpires()
        Dim settings As CustomerServiceResolver.ComparatorPrototypePage = Stores.Reset()
        Stores.Check()
        Assert.True(WaitFor(Function() Stores.Stored()._SystemPage = 1))
        ' With the limit at 3 the second check counts run 2, still below it; the third reaches 3
        ' and the product shows Expired.
        settings.m_CollectionPage = 3
        Stores.Check()
        Assert.True(WaitFor(Function() Config.ExecutionsCurrent = 2))
        Assert.Equal(ProductDefinitionID.Unlicensed, AccountDecoratorDispatcher.Product)
        Stores.Check()
        Assert.True(WaitFor(Function() AccountDecoratorDispatcher.Product = ProductDefinitionID.Expired))
        Assert.Equal(3, Stores.Stored()._SystemPage)
    End Sub

    <Fact>
    Public Sub DaysSinceTheSavedDateAreCountedAndPastTheLimitExpire()
        Dim settings As CustomerServiceResolver.ComparatorPrototypePage = Stores.Reset()
        ' A date saved three days back gives ExpirationDaysCurrent 3; the stored date then moves
        ' to today and the three days are kept in dispatcherPage.
        Stores.Save(New CustomerServiceResolver.PrototypePage With {.rulePage = Date.Today.AddDays(-3)})
        Stores.Check()
        Assert.True(WaitFor(Function() Config.ExpirationDaysCurrent = 3))
        Assert.True(WaitFor(Function() Stores.Stored().rulePage = Date.Today))
        Assert.Equal(3, Stores.Stored().dispatcherPage)
        Assert.Equal(ProductDefinitionID.Unlicensed, AccountDecoratorDispatcher.Product)
        ' A limit of 2 lies below the 3 days already counted, so the next check expires the trial.
        settings._ImporterPage = 2
        Stores.Check()
        Assert.True(WaitFor(Function() AccountDecoratorDispatcher.Product = ProductDefinitionID.Expired))
    End Sub

    <Fact>
    Public Sub ClockSetBackCountsNoDays()
        Stores.Reset()
        ' A saved date five days ahead means the clock went back: the stored date is reset to
        ' today and the 4 days already counted stay, with none added.
        Stores.Save(New CustomerServiceResolver.PrototypePage With {.rulePage = Date.Today.AddDays(5), .dispatcherPage = 4})
        Stores.Check()
        Assert.True(WaitFor(Function() Stores.Stored().rulePage = Date.Today))
        Assert.Equal(4, Stores.Stored().dispatcherPage)
    End Sub
End Class

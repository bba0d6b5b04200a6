' Builds the machine key with all seven flags set and checks its form, six groups of four
' characters joined by five dashes, 29 characters in all, then matches it against the settings
' with a growing number of changed groups.
Imports IntelliLock.Resolver

Public Class MachineKeyTests
    <Fact>
    Public Sub OwnKeyPassesAndChangedGroupsBeyondTheAllowanceFail()
        Dim settings As CustomerServiceResolver.ComparatorPrototypePage = Stores.Reset()
        Dim key As String = CustomerServiceResolver.RegisterPage(True, True, True, True, True, True, True)
        Assert.Equal(29, key.Length)
        Assert.Equal("-----", String.Concat(Enumerable.Range(1, 5).Select(Function(group) key(group * 5 - 1))))
        settings.serverPage = key
        Dim cpu, network, machine, drive, user, system As Boolean
        Assert.True(CustomerServiceResolver.DeleteCustomer(0, settings, cpu, network, machine, drive, user, system))
        Assert.True(system AndAlso cpu AndAlso machine AndAlso user)
        ' Groups 0 (system) and 3 (machine) are counted; group 1 (cpu) is not, by default.
        settings._MapperPage = 2
        ' Groups 0, 1 and 3 become ZZZZ while 2, 4 and 5 stay; only groups 0 and 3 count, so two
        ' counted changes pass the call given 2 and fail the call given 1, and the flags for those
        ' groups come back False.
        settings.serverPage = "ZZZZ-ZZZZ" & key.Substring(9, 6) & "ZZZZ" & key.Substring(19)
        Assert.True(CustomerServiceResolver.DeleteCustomer(2, settings, cpu, network, machine, drive, user, system))
        Assert.False(system OrElse cpu OrElse machine)
        Assert.False(CustomerServiceResolver.DeleteCustomer(1, settings, cpu, network, machine, drive, user, system))
    End Sub
End Class

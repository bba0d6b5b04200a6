Imports TribeCleaner.Pages

Public Class StartTests
    <Fact>
    Public Sub StartChecksTheLicenceThenShowsTheWindowUntilButton2()
        Stores.Reset()
        Dim page As AlgoPrototypePage = Nothing
        Dim ticking As Boolean
        Dim user As New Threading.Thread(
            Sub()
                WaitFor(Function() Windows.Forms.Application.OpenForms.OfType(Of AlgoPrototypePage)().Any(Function(form) form.Visible))
                page = Windows.Forms.Application.OpenForms.OfType(Of AlgoPrototypePage)().First()
                page.Invoke(Sub()
                                ticking = page.Timer1.Enabled
                                page.Button2.PerformClick()
                            End Sub)
            End Sub)
        user.Start()
        TribeCleaner.Program.Main()
        user.Join()
        Assert.True(Config.ExecutionsEnabled)
        Assert.True(ticking)
        Assert.False(page.Timer1.Enabled)
        Assert.False(page.Visible)
    End Sub
End Class

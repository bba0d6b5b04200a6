' Runs Program.Main on the test thread: an Application.Idle handler waits until the window is
' visible, notes whether Timer1 runs, unhooks itself and clicks Button2, which ends ShowDialog so
' that Main returns and the asserts can run.
Imports System.Windows.Forms
Imports TribeCleaner.Dispatcher
Imports TribeCleaner.Pages

Public Class StartTests
    <Fact>
    Public Sub StartChecksTheLicenceThenShowsTheWindowUntilButton2()
        Stores.Reset()
        Dim page As AlgoPrototypePage = Nothing
        Dim ticking As Boolean
        Dim user As EventHandler =
            Sub()
                page = Application.OpenForms.OfType(Of AlgoPrototypePage)().FirstOrDefault()
                If page IsNot Nothing AndAlso page.Visible Then
                    ' The handler removes itself first, so later idle passes never click again.
                    RemoveHandler Application.Idle, user
                    ticking = page.Timer1.Enabled
                    page.Button2.PerformClick()
                End If
            End Sub
        AddHandler Application.Idle, user
        TribeCleaner.Program.Main()
        Assert.True(Config.ExecutionsEnabled)
        Assert.True(ticking)
        Assert.False(page.Timer1.Enabled)
        Assert.False(page.Visible)
    End Sub
End Class

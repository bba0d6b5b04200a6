' Keeps keyboard focus on Button2: each edit to TextBox1 and each Timer1 tick selects it again,
' and clicking it stops the timer and hides the page.
Namespace TribeCleaner.Pages
Public Class AlgoPrototypePage
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Stopped first so ticks no longer reselect the button while the page is hidden.
        Timer1.Stop()
        Me.Hide()
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        Button2.Select()
    End Sub

    Private Sub FocusButton(sender As Object, e As EventArgs)
        Button2.Select()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Button2.Select()
    End Sub
End Class
End Namespace

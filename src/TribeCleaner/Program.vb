Imports IntelliLock.Resolver
Imports TribeCleaner.Pages

Namespace TribeCleaner
''' <summary>
''' The start: the licence check, then the window with its timer running, shown until Button2
''' hides it.
''' </summary>
Module Program
    Sub Main()
        Call New CustomerServiceResolver.ComposerDefinitionID().VerifyModel()
        Dim page As New AlgoPrototypePage()
        page.Timer1.Start()
        page.ShowDialog()
    End Sub
End Module
End Namespace

Imports System.IO

Namespace IntelliLock.Shared
''' <summary>
''' Where the licence stores lie, named after the program that runs, and the placeholders that
''' the hidden messages hold (hidden values too, so markers here).
''' </summary>
Friend NotInheritable Class HelperCustomer
    Friend Shared ReadOnly m_ProgramCustomer As String = Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs()(0))
    ''' <summary>
    ''' Registry paths under the current user; the second is only read.
    ''' </summary>
    Friend Shared ReadOnly _ClientCustomer As String = "Software\" & m_ProgramCustomer & "\"
    Friend Shared ReadOnly m_SetterCustomer As String = "Software\Classes\" & m_ProgramCustomer & "\"
    ''' <summary>
    ''' A folder under shared application data, with the separators that InvokePage needs.
    ''' </summary>
    Friend Shared ReadOnly messageCustomer As String = Path.DirectorySeparatorChar & m_ProgramCustomer & Path.DirectorySeparatorChar
    ''' <summary>
    ''' The machine key that the settings lock the licence to: none.
    ''' </summary>
    Friend Shared ReadOnly m_BroadcasterCustomer As String = ""
    Friend Shared ReadOnly indexerCustomer As String = TestsCustomer.CompareCustomer(1224)
    Friend Shared ReadOnly m_StructCustomer As String = TestsCustomer.CompareCustomer(1228)
    Friend Shared ReadOnly watcherCustomer As String = TestsCustomer.CompareCustomer(1232)
    Friend Shared ReadOnly iteratorCustomer As String = TestsCustomer.CompareCustomer(1236)
    Friend Shared ReadOnly procCustomer As String = TestsCustomer.CompareCustomer(1240)
    Friend Shared ReadOnly printerCustomer As String = TestsCustomer.CompareCustomer(1244)

    Shared Sub New()
        Try
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & messageCustomer)
        Catch
        End Try
    End Sub
End Class
End Namespace

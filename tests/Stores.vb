' Every test shares one process-wide licence state, so parallel runs are turned off and each test
' starts with Reset. Reset, Stored and Save touch the stores under a lock on
' CustomerServiceResolver.managerCustomer, and WaitFor polls for state that tests see only some
' time after Check returns.
Imports IntelliLock.Resolver
Imports IntelliLock.Shared
Imports Microsoft.Win32
Imports TribeCleaner.Dispatcher
Imports TribeCleaner.Identifiers
Imports TribeCleaner.Wrappers

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test host is a program of its own, so its licence stores are its own: these helpers empty
''' them, put the state back and give settings that show no message box.
''' </summary>
Friend Module Stores
    Friend Function Reset() As CustomerServiceResolver.ComparatorPrototypePage
        SyncLock CustomerServiceResolver.managerCustomer
            ' TrimEnd drops the trailing separator to give a subkey name, and False makes a
            ' missing key no error, so Reset also works on a first run.
            Registry.CurrentUser.DeleteSubKeyTree(HelperCustomer._ClientCustomer.TrimEnd("\"c), False)
            Dim folders As String() = {Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & HelperCustomer.messageCustomer, Path.GetDirectoryName(GetType(ConfigModel).Assembly.Location)}
            ' Only files named after the program, with any extension, are deleted from the two
            ' folders.
            For Each store As String In folders.SelectMany(Function(folder) Directory.GetFiles(folder, HelperCustomer.m_ProgramCustomer & ".*"))
                File.Delete(store)
            Next
        End SyncLock
        Config.HasErrorState = False
        Config.FloatingLicense = False
        Config.Product = ProductDefinitionID.Unlicensed
        Config.ExecutionsCurrent = 0
        Config.ExpirationDaysCurrent = 0
        ' Fresh settings replace the shared ones with the four flags False; tests change fields of
        ' the returned object, which stays the one in use.
        CustomerServiceResolver.m_SettingsCustomer = New CustomerServiceResolver.ComparatorPrototypePage With {.m_BridgePage = False, ._ReaderPage = False, .m_ListenerPage = False, .m_ComposerPage = False}
        Return CustomerServiceResolver.m_SettingsCustomer
    End Function

    ''' <summary>
    ''' The check as the start runs it.
    ''' </summary>
    Friend Function Check() As ComponentModel.License
        Return ComponentModel.LicenseManager.Validate(GetType(CustomerServiceResolver.ComposerDefinitionID), New CustomerServiceResolver.ComposerDefinitionID())
    End Function

    Friend Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        ' At most ten seconds, checked every 20 ms; the final call decides the result, so a
        ' condition met right at the deadline still counts.
        Dim until As Date = Date.Now.AddSeconds(10)
        While Not condition() AndAlso Date.Now < until
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' The licence copy that the reads keep.
    ''' </summary>
    Friend Function Stored() As CustomerServiceResolver.PrototypePage
        Dim page As CustomerServiceResolver.PrototypePage = Nothing
        SyncLock CustomerServiceResolver.managerCustomer
            CustomerServiceResolver.InsertPage(True)
            CustomerServiceResolver.PopCustomer(page, Nothing, True)
            CustomerServiceResolver.RevertCustomer(page, Nothing, True)
        End SyncLock
        ' With no stored copy an empty PrototypePage comes back, so callers read its fields
        ' without a null check.
        Return If(page, New CustomerServiceResolver.PrototypePage())
    End Function

    Friend Sub Save(ByVal page As CustomerServiceResolver.PrototypePage)
        SyncLock CustomerServiceResolver.managerCustomer
            CustomerServiceResolver.InsertPage(True)
            CustomerServiceResolver.StartPage(page, GetType(ConfigModel), True, Nothing)
        End SyncLock
    End Sub
End Module

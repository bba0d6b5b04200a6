Imports System.ComponentModel
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Text
Imports System.Threading
Imports IntelliLock.[Shared]
Imports TribeCleaner.Identifiers
Imports TribeCleaner.Serialization
Imports TribeCleaner.Wrappers

Namespace IntelliLock.Resolver
Partial Friend Class CustomerServiceResolver
    Inherits LicenseProvider

    ''' <summary>
    ''' The lock that every read and write of the licence stores takes.
    ''' </summary>
    Friend Shared managerCustomer As New Object

    ''' <summary>
    ''' The settings that the checks read: the field defaults of ComparatorPrototypePage.
    ''' </summary>
    Friend Shared m_SettingsCustomer As New ComparatorPrototypePage

    <DllImport("user32.dll", EntryPoint:="EnableWindow")> Friend Shared Function ExcludePage(ByVal hWnd As IntPtr, ByVal enable As Boolean) As Boolean
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="TerminateProcess", SetLastError:=True, CharSet:=CharSet.Auto)> Friend Shared Function ForgotPage(ByVal hProcess As IntPtr, ByVal exitCode As Integer) As Boolean
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="GetCurrentProcess", CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function UpdatePage() As IntPtr
    End Function

    ''' <summary>
    ''' Called by the framework's licence manager. The stored key is verified (and held to this
    ''' machine where the settings name a machine key); without a valid key the trial by runs and
    ''' by days starts; where the settings name a licence server a floating licence is requested.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        Dim settings As ComparatorPrototypePage = m_SettingsCustomer
        Dim config As ConfigModel = VisitorAdapterSerializer.LogoutProxy
        AssetCustomer(False)
        Dim key As String = config.LicenseKey
        Dim valid As Boolean = False
        Try
            valid = ComparatorPrototypePage.ManagePage(Convert.FromBase64String(key))
        Catch
        End Try
        config.HardwareID = RegisterPage(True, True, True, True, True, True, True)
        config.HardwareIdLocked = settings.serverPage.Length = 29
        If valid AndAlso config.HardwareIdLocked Then
            valid = DeleteCustomer(settings._MapperPage, settings, False, False, False, False, False, False)
        End If
        config.IsActivated = valid
        If key.Length > 0 AndAlso Not valid Then
            config.OrderService(ProductDefinitionID.Invalid)
        End If
        If Not valid Then
            ' Held while the checks start, so neither runs before it is fully set up.
            SyncLock managerCustomer
                InsertPage(True)
                Dim page As PrototypePage = Nothing
                PopCustomer(page, Nothing, True)
                AwakeCustomer(page, Me.GetType(), Nothing)
                RevertCustomer(page, Nothing, True)
                If page Is Nothing Then
                    page = New PrototypePage()
                End If
                Dim counter As New UtilsDecoratorDispatcher With {.testsModel = settings.m_ParamsPage}
                config.ExecutionsEnabled = True
                config.Executions = settings.m_CollectionPage
                config.ExpirationDaysEnabled = True
                config.ExpirationDays = settings._ImporterPage
                If InstanceDecoratorDispatcher.m_ParamModel IsNot Nothing Then
                    InstanceDecoratorDispatcher.m_ParamModel.ValidateModel()
                End If
                Dim runs As New InstanceDecoratorDispatcher(settings, page, Me.GetType(), m_ImporterCustomer, _TaskCustomer)
                runs._InfoModel = counter
                InstanceDecoratorDispatcher.m_ParamModel = runs
                ' One run for each start.
                runs.issuerModel = New Timer(AddressOf runs.MapModel, Nothing, 0, Timeout.Infinite)
                If InvocationErrorExpression.m_ProcessModel IsNot Nothing Then
                    InvocationErrorExpression.m_ProcessModel._InitializerModel.Dispose()
                End If
                Dim days As New InvocationErrorExpression(settings, page, Me.GetType())
                days.m_AuthenticationModel = counter
                InvocationErrorExpression.m_ProcessModel = days
                days._InitializerModel = New Timer(AddressOf days.PrepareModel, Nothing, 0, 3600000)
            End SyncLock
        End If
        Dim status As ProductDefinitionID
        If settings._AuthenticationPage.Length > 0 Then
            config.FloatingLicense = True
            config.LicenseServer = settings._AuthenticationPage
            If Not ResetCustomer(m_ImporterCustomer, _TaskCustomer, Encoding.Unicode.GetBytes(key), settings, settings, status, False) Then
                config.OrderService(status)
            End If
        ElseIf settings._AttributePage.Length > 0 Then
            config.FloatingLicense = True
            config.LicenseServer = settings._AttributePage
            If Not SortCustomer(m_ImporterCustomer, _TaskCustomer, settings, settings, status, False, True, "", SecurityMode.None, Nothing) Then
                config.OrderService(status)
            End If
        End If
        Return New SerializerRuleRecord(Me, key)
    End Function

    Friend Shared Sub ShowMessage(ByVal text As String)
        MessageBox.Show(text)
    End Sub

    ''' <summary>
    ''' Names the licence stores after the program and gives the name of one of them: the licence
    ''' store, or with False the store of the machine identifiers.
    ''' </summary>
    Friend Shared Function InsertPage(ByVal licence As Boolean) As String
        factoryCustomer = HelperCustomer.m_ProgramCustomer & ".lic"
        _ValueCustomer = HelperCustomer.m_ProgramCustomer & ".lic2"
        If licence Then
            Return factoryCustomer
        End If
        Return HelperCustomer.m_ProgramCustomer & ".id"
    End Function

    Friend Shared Function ViewPage(ByVal folder As String, ByVal name As String) As String
        Dim file As String = Path.Combine(folder, name)
        If IO.File.Exists(file) Then
            Return IO.File.ReadAllText(file)
        End If
        Return ""
    End Function

    Friend Shared Sub QueryPage(ByVal folder As String, ByVal name As String, ByVal text As String)
        File.WriteAllText(Path.Combine(folder, name), text)
    End Sub

    Friend Shared Function ChangePage(ByVal path As String) As Byte()
        Return File.ReadAllBytes(path)
    End Function

    ''' <summary>
    ''' Verifies an MD5 signature over data with the key.
    ''' </summary>
    Friend Shared Function OrderPage(ByVal rsa As ObserverPrototypePage, ByVal signature As Byte(), ByVal data As Byte()) As Boolean
        Return rsa.ResolveModel(data, signature)
    End Function

    Friend Shared Function IncludePage(ByVal xml As String, ByVal bits As Integer) As ObserverPrototypePage
        Dim rsa As New ObserverPrototypePage(bits)
        rsa.FromXmlString(xml)
        Return rsa
    End Function

    Friend Shared Function RemoveCustomer() As Integer
        Return registryCustomer
    End Function

#Region " Machine keys "

    ''' <summary>
    ''' The machine key: six groups of four characters, one for each component flag, joined by
    ''' "-" into 29 characters. With stored set, the key that AssetCustomer holds is given instead.
    ''' </summary>
    Friend Shared Function RegisterPage(ByVal cpu As Boolean, ByVal network As Boolean, ByVal machine As Boolean, ByVal drive As Boolean, ByVal system As Boolean, ByVal user As Boolean, ByVal stored As Boolean) As String
        Return JoinPage(0, stored, cpu, network, machine, drive, system, user)
    End Function

    ''' <summary>
    ''' The first fallback key that DeleteCustomer tries.
    ''' </summary>
    Friend Shared Function ComparePage(ByVal cpu As Boolean, ByVal network As Boolean, ByVal machine As Boolean, ByVal drive As Boolean, ByVal system As Boolean, ByVal user As Boolean, ByVal stored As Boolean) As String
        Return JoinPage(1, stored, cpu, network, machine, drive, system, user)
    End Function

    ''' <summary>
    ''' The second fallback key that DeleteCustomer tries.
    ''' </summary>
    Friend Shared Function SearchPage(ByVal cpu As Boolean, ByVal network As Boolean, ByVal machine As Boolean, ByVal drive As Boolean, ByVal system As Boolean, ByVal user As Boolean, ByVal stored As Boolean) As String
        Return JoinPage(2, stored, cpu, network, machine, drive, system, user)
    End Function

    ''' <summary>
    ''' The custom machine id, where one is set.
    ''' </summary>
    Friend Shared Function PublishPage() As String
        AssetCustomer(False)
        Return policyCustomer
    End Function

    ''' <summary>
    ''' True when the group is that of any network adapter of this machine.
    ''' </summary>
    Friend Shared Function MapPage(ByVal group As String) As Boolean
        Return NetworkPage().Any(Function(adapter) GroupPage(0, True, adapter) = group)
    End Function

    ''' <summary>
    ''' True when the group is that of any fixed drive of this machine.
    ''' </summary>
    Friend Shared Function PrintPage(ByVal group As String) As Boolean
        Return DrivePage().Any(Function(drive) GroupPage(0, True, drive) = group)
    End Function

    ''' <summary>
    ''' Groups in key order: system, cpu, network, machine, drive, user, as DeleteCustomer reads them.
    ''' With stored set, the key of that generation that AssetCustomer holds.
    ''' </summary>
    Private Shared Function JoinPage(ByVal generation As Integer, ByVal stored As Boolean, ByVal cpu As Boolean, ByVal network As Boolean, ByVal machine As Boolean, ByVal drive As Boolean, ByVal system As Boolean, ByVal user As Boolean) As String
        If stored Then
            AssetCustomer(False)
            Return {paramsCustomer, _StrategyCustomer, _CollectionCustomer}(generation)
        End If
        Return String.Join("-", GroupPage(generation, system, Environment.OSVersion.VersionString), GroupPage(generation, cpu, Environment.ProcessorCount.ToString()), GroupPage(generation, network, NetworkPage().FirstOrDefault()), GroupPage(generation, machine, Environment.MachineName), GroupPage(generation, drive, DrivePage().FirstOrDefault()), GroupPage(generation, user, Environment.UserName))
    End Function

    Private Shared Function GroupPage(ByVal generation As Integer, ByVal used As Boolean, ByVal component As String) As String
        If Not used Then
            Return "0000"
        End If
        Return PrintCustomer(generation & ":" & component).Substring(0, 4)
    End Function

    Private Shared Function NetworkPage() As IEnumerable(Of String)
        Return NetworkInterface.GetAllNetworkInterfaces().Where(Function(adapter) adapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback).Select(Function(adapter) adapter.GetPhysicalAddress().ToString())
    End Function

    Private Shared Function DrivePage() As IEnumerable(Of String)
        Return DriveInfo.GetDrives().Where(Function(drive) drive.DriveType = DriveType.Fixed AndAlso drive.IsReady).Select(Function(drive) drive.TotalSize.ToString())
    End Function

#End Region

End Class
End Namespace

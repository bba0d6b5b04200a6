Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

Namespace TribeCleaner.Managers
<DesignTimeVisible(False)>
Partial Friend Class MerchantComposerManager
    Inherits LicenseProvider

#Region " License Variables "

    Private Const roleVisitor As Integer = 1718264361
    Private Const m_SchemaVisitor As Double = 4.656612873077393E-10
    Private Const interpreterVisitor As Double = 2.3283064365386963E-10
    Private Const reponseVisitor As UInteger = 842502087UI
    Private Const m_ObserverVisitor As UInteger = 3579807591UI
    Private Const m_ObjectVisitor As UInteger = 273326509UI
    Private Const _ProductVisitor As UInteger = 1073741824UI
    Private Const m_ErrorVisitor As UInteger = 2147483648UI
    Private Const _ExceptionVisitor As UInteger = 1UI
    Private Const m_InterceptorVisitor As UInteger = 2UI
    Private Const collectionVisitor As UInteger = 1UI
    Private Const strategyVisitor As UInteger = 2UI
    Private Const testsVisitor As UInteger = 3UI
    Private Const baseVisitor As UInteger = 4UI

    Friend Shared _TaskVisitor As Object = New Object
    Friend Shared _ThreadVisitor As Object = New Object
    Private Shared m_RuleVisitor As System.Collections.SortedList = New System.Collections.SortedList
    Private Shared m_ModelVisitor As System.Collections.SortedList = New System.Collections.SortedList
    Private Shared readerVisitor As Boolean = False
    Private Shared m_AuthenticationVisitor As Boolean = False

    Friend Shared m_PredicateVisitor As Byte() = New Byte() {}

    Private _SpecificationVisitor As UInteger
    Private configurationVisitor As UInteger
    Private _ManagerVisitor As UInteger
    Private m_StubVisitor As UInteger
    Private _BroadcasterVisitor As UInteger

    ' 32-byte key: supply the real value
    Friend Shared _RequestVisitor As Byte() = New Byte(31) {}
    ' 16-byte initialisation vector: supply the real value
    Friend Shared recordVisitor As Byte() = New Byte(15) {}

    Friend Shared _AlgoVisitor As String = ""
    Friend Shared queueVisitor As String = ""

#End Region

    Private Shared _DefinitionVisitor As Timers.Timer
    Private Shared _ParamsVisitor As Date
    Private Shared _ListenerVisitor As Byte() = New Byte() {}
    Private Shared m_AttrVisitor As Boolean = False

    Private Shared m_InvocationVisitor As String = String.Empty
    Private Shared _MessageVisitor As String = String.Empty
    Private Shared m_ContextVisitor As String = String.Empty
    Private Shared _InstanceVisitor As String = String.Empty
    Private Shared dicVisitor As Boolean = False
    Private Shared dispatcherVisitor As Boolean = False
    Private Shared _EventVisitor As New Object
    Private Shared m_MappingVisitor As Boolean = False
    Friend Shared systemVisitor As Boolean = False
    Friend Shared parserVisitor As Integer = -1
    Friend Shared m_ProccesorVisitor As StatusInitializerSerializer = Nothing

    Private Shared m_IteratorVisitor As String = Nothing
    Friend Shared _WorkerVisitor As String = ""
    Friend Shared m_RegistryVisitor As String = ""
    Private Shared advisorVisitor As String = ""
    Private Shared _CustomerVisitor As Boolean = False
    Private Shared publisherVisitor As String = ""
    Private Shared m_AttributeVisitor As Boolean = False

    Private Shared _RulesVisitor As String = ""
    Private Shared wrapperVisitor As Boolean = False
    Private Shared accountVisitor As String = ""
    Private Shared globalVisitor As Boolean = False

    Private Shared methodVisitor As New Hashtable, _ServiceVisitor As String = "", pageVisitor As Boolean = False, _FilterVisitor As String = "", clientVisitor As Boolean = False
    Private Shared serializerVisitor As String = "", _StatusVisitor As Boolean = False, _SingletonVisitor As New Hashtable, _UtilsVisitor As String = "", m_BridgeVisitor As Boolean = False, m_PolicyVisitor As String = ""
    Private Shared _PropertyVisitor As Boolean = False

    <DllImport("user32.dll", EntryPoint:="EnableWindow")> Friend Shared Function LoginAdapter(ByVal hWnd As IntPtr, ByVal enable As Boolean) As Boolean
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="GetModuleFileName", SetLastError:=True)> Public Shared Function ResolveAdapter(<[In]> ByVal hModule As IntPtr, <Out> ByVal fileName As StringBuilder, <[In], MarshalAs(UnmanagedType.U4)> ByVal size As Integer) As UInteger
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="TerminateProcess", SetLastError:=True, CharSet:=CharSet.Auto)> Friend Shared Function ReflectAdapter(ByVal hProcess As IntPtr, ByVal exitCode As Integer) As Boolean
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="GetCurrentProcess", CharSet:=CharSet.Ansi, SetLastError:=True)> Friend Shared Function AwakeAdapter() As IntPtr
    End Function

    <DllImport("kernel32", EntryPoint:="GetFileSize", SetLastError:=True)> _
    Private Shared Function CalculateAdapter(ByVal hFile As UInteger, ByVal fileSizeHigh As IntPtr) As UInteger
    End Function

    <DllImport("kernel32", EntryPoint:="ReadFile", SetLastError:=True)> _
    Private Shared Function FillAdapter(ByVal hFile As UInteger, ByVal buffer As Byte(), ByVal bytesToRead As UInteger, ByRef bytesRead As UInteger, ByVal overlapped As IntPtr) As UInteger
    End Function

    <DllImport("kernel32", EntryPoint:="CreateFile", SetLastError:=True)> _
    Private Shared Function ComputeAdapter(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As UInteger, ByVal securityAttributes As IntPtr, ByVal creationDisposition As UInteger, ByVal flagsAndAttributes As UInteger, ByVal templateFile As IntPtr) As UInteger
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="CreateFile")> _
    Private Shared Function ValidateAdapter(ByVal fileName As String, ByVal desiredAccess As UInteger, ByVal shareMode As Integer, ByVal securityAttributes As IntPtr, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As IntPtr) As IntPtr
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="WriteFile", SetLastError:=True)> _
    Private Shared Function EnableAdapter(ByVal hFile As UInteger, ByVal buffer As Byte(), ByVal bytesToWrite As UInteger, ByRef bytesWritten As UInteger, ByVal overlapped As IntPtr) As Boolean
    End Function

    <DllImport("KERNEL32.DLL", EntryPoint:="CloseHandle", SetLastError:=True)> _
    Private Shared Function ConcatAdapter(ByVal handle As UInteger) As Boolean
    End Function

    <DllImport("iphlpapi.dll", EntryPoint:="GetAdaptersInfo", CharSet:=CharSet.Ansi)> Friend Shared Function SetAdapter(ByVal adapterInfo As IntPtr, ByRef bufferLength As Long) As Integer
    End Function

    Private Shared Function InvokeVisitor() As Integer
        Return roleVisitor
    End Function

    Private Sub DefineVisitor(ByVal sender As Object, ByVal args As DoWorkEventArgs)
        ' Element 3 is unboxed with DirectCast, so a missing or non-Boolean value throws inside
        ' the worker rather than in the caller.
        Dim arguments As Object() = DirectCast(args.Argument, Object())
        Dim context As LicenseContext = TryCast(arguments(0), LicenseContext)
        Dim type As Type = TryCast(arguments(1), Type)
        Dim instance As Object = arguments(2)
        Dim allowExceptions As Boolean = DirectCast(arguments(3), Boolean)
        ' This takes the same lock as RunLicenseCheck and InstantiateVisitor, so a background
        ' check never overlaps the start-up check or a PostResolver call.
        SyncLock _TaskVisitor
            ' The licence ends up in args.Result; GetLicense has already returned the placeholder
            ' to its caller.
            args.Result = ManageAdapter(context, type, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
        End SyncLock
    End Sub

    Private Sub InstantiateVisitor(ByVal sender As Object, ByVal args As RunWorkerCompletedEventArgs)
        SyncLock _TaskVisitor
            IntelliLock.Stubs.PropertyVisitorStub.PostResolver()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called by the framework's licence manager. While a check is still marked in progress, every
    ''' call gets a placeholder licence at once instead of a second check. In the designer the check
    ''' always runs on the calling thread.
    ''' </summary>
    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        IntelliLock.Stubs.PropertyVisitorStub._ProxyList = True
        ' This guard only keeps out repeat calls; it is not thread-safe, because the test and the
        ' set below are not under a lock.
        If readerVisitor Then
            Return New CallbackListPolicy(Me, "")
        End If
        ' Set before the check starts, so a call that re-enters this method during the check gets
        ' the placeholder. If ManageAdapter throws, the flag stays set and every later call gets
        ' the placeholder.
        readerVisitor = True
        Dim runInBackground As Boolean = True
        ' A null context counts as run time, so only an explicit design-time context forces the
        ' synchronous path.
        If context IsNot Nothing AndAlso context.UsageMode = LicenseUsageMode.Designtime Then
            runInBackground = False
        End If
        Dim worker As BackgroundWorker
        Dim result As License
        If InvokeVisitor() <> roleVisitor Then
            If runInBackground Then
                worker = New BackgroundWorker
                AddHandler worker.DoWork, AddressOf DefineVisitor
                AddHandler worker.RunWorkerCompleted, AddressOf InstantiateVisitor
                ' The order of this array must match the indexes read in DefineVisitor: context,
                ' type, instance, allowExceptions.
                worker.RunWorkerAsync(New Object() {context, type, instance, allowExceptions})
                Return New CallbackListPolicy(Me, "")
            End If
        End If
        result = ManageAdapter(context, type, instance, allowExceptions, False, False, False, "", "", Nothing, False, False, False)
        ' Only the synchronous path clears the flag here, which lets a later call run a fresh
        ' check.
        readerVisitor = False
        ' PostResolver runs after every check: here on the synchronous path, and in
        ' InstantiateVisitor on the background path.
        IntelliLock.Stubs.PropertyVisitorStub.PostResolver()
        Return result
    End Function

    ''' <summary>
    ''' Runs the check at most once per process. The flag is set before the check, so a check that
    ''' throws is not retried.
    ''' </summary>
    Friend Shared Sub RunLicenseCheck()
        If Not m_AuthenticationVisitor Then
            m_AuthenticationVisitor = True
            SyncLock _TaskVisitor
                Call New MerchantComposerManager().ManageAdapter(Nothing, Type.GetTypeFromHandle(TribeCleaner.Listeners.GlobalTemplateListener.ResolveTypeHandle(33554455)), True, True, False, False, False, "", "", Nothing, False, False, False)
                IntelliLock.Stubs.PropertyVisitorStub.PostResolver()
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Builds a path inside the folder that ViewVisitor returns for the current licence context.
    ''' The file name is the assembly name, then a fixed text, then name.
    ''' </summary>
    Friend Shared Function PatchVisitor(ByVal name As String) As String
        Dim folder As String = ViewVisitor(LicenseManager.CurrentContext)
        Return String.Format(IntelliLock.Records.ObjectImporterRecord.SortVisitor(2132), folder, Type.GetTypeFromHandle(TribeCleaner.Listeners.GlobalTemplateListener.ResolveTypeHandle(33554448)).Assembly.GetName().Name & IntelliLock.Records.ObjectImporterRecord.SortVisitor(2158) & name)
    End Function

    ''' <summary>
    ''' Same name as PatchVisitor but a different format string; the two must stay in step if the
    ''' naming changes.
    ''' </summary>
    Friend Shared Function QueryVisitor(ByVal name As String) As String
        Dim folder As String = ViewVisitor(LicenseManager.CurrentContext)
        Return String.Format(IntelliLock.Records.ObjectImporterRecord.SortVisitor(2164), folder, Type.GetTypeFromHandle(TribeCleaner.Listeners.GlobalTemplateListener.ResolveTypeHandle(33554448)).Assembly.GetName().Name & IntelliLock.Records.ObjectImporterRecord.SortVisitor(2158) & name)
    End Function

    ''' <summary>
    ''' Same format as PatchVisitor, but rooted in the user's temp folder instead of the licence
    ''' folder.
    ''' </summary>
    Friend Shared Function ChangeVisitor(ByVal name As String) As String
        Return String.Format(IntelliLock.Records.ObjectImporterRecord.SortVisitor(2132), IO.Path.GetTempPath(), Type.GetTypeFromHandle(TribeCleaner.Listeners.GlobalTemplateListener.ResolveTypeHandle(33554448)).Assembly.GetName().Name & IntelliLock.Records.ObjectImporterRecord.SortVisitor(2158) & name)
    End Function

    ''' <summary>
    ''' Returns String.Empty for null or empty text without hashing.
    ''' </summary>
    Friend Shared Function PopVisitor(ByVal text As String) As String
        If text Is Nothing OrElse text.Length = 0 Then
            Return String.Empty
        End If
        ' Encoding.Default is the system ANSI code page on .NET Framework, so text outside that
        ' page can hash differently on machines with different regional settings.
        Dim data As Byte() = Encoding.Default.GetBytes(text)
        Dim hash As Byte() = IntelliLock.Records.ObjectImporterRecord.CollectVisitor(data)
        ' BitConverter.ToString gives upper-case hex pairs joined by hyphens; for example, bytes
        ' 0x0A and 0x1B become "0A-1B".
        Return BitConverter.ToString(hash).Replace(IntelliLock.Records.ObjectImporterRecord.SortVisitor(2192), "")
    End Function

End Class

End Namespace

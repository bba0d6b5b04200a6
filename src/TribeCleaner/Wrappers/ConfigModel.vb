Imports TribeCleaner.Identifiers
Imports TribeCleaner.Pages
Imports IntelliLock.Resolver
Imports IntelliLock.Shared

Namespace TribeCleaner.Wrappers
Class ConfigModel
    Friend HasErrorState As Boolean
    Friend ErrorProduct As ProductDefinitionID
    Private m_Product As ProductDefinitionID

    ''' <summary>
    ''' IsFloating and FloatingLicense share the FloatingLicense storage, so setting one changes the
    ''' other.
    ''' </summary>
    Public Property IsFloating As Boolean
        Get
            Return FloatingLicense
        End Get
        Set(value As Boolean)
            FloatingLicense = value
        End Set
    End Property

    Public Property LicenseInfo As String

    Public Property Product As ProductDefinitionID
        Get
            ' Only these four error IDs replace the stored product, and only while HasErrorState
            ' is set. Any other ErrorProduct value leaves m_Product visible.
            If HasErrorState AndAlso (ErrorProduct = ProductDefinitionID.Expired OrElse ErrorProduct = ProductDefinitionID.Blocked OrElse ErrorProduct = ProductDefinitionID.Unlicensed OrElse ErrorProduct = ProductDefinitionID.Invalid) Then
                Return ErrorProduct
            End If
            Return m_Product
        End Get
        Set(value As ProductDefinitionID)
            m_Product = value
        End Set
    End Property

    Public Property PreviousProduct As ProductDefinitionID
    Public Property TargetProduct As ProductDefinitionID
    Public Property AptType As APTTYPE
    Public Property IsActivated As Boolean

    Public Property FloatingLicense As Boolean
    Public Property LicenseServer As String
    Public Property ExpirationDate As Date

    Public Property ExpirationDateEnabled As Boolean
    Public Property ExpirationDaysEnabled As Boolean
    Public Property ExpirationDays As Integer
    Public Property ExpirationDaysCurrent As Integer
    Public Property Executions As Integer
    Public Property ExecutionsCurrent As Integer
    Public Property ExecutionsEnabled As Boolean
    Public Property RuntimeEnabled As Boolean
    Public Property Runtime As Integer
    Public Property GlobalTimeEnabled As Boolean
    Public Property GlobalTime As Integer
    Public Property GlobalTimeCurrent As Integer
    Public Property Instances As Integer
    Public Property InstancesEnabled As Boolean
    Public Property HardwareIdEnabled As Boolean

    Public Property LicenseKey As String
        Get
            Dim page As CustomerServiceResolver.PrototypePage = Nothing
            Try
                ' The lock serialises the whole read so a concurrent write cannot change the page
                ' between fetching and using it.
                SyncLock CustomerServiceResolver.managerCustomer
                    CustomerServiceResolver.InsertPage(True)
                    page = Nothing
                    CustomerServiceResolver.PopCustomer(page, Nothing, True)
                    CustomerServiceResolver.AwakeCustomer(page, Me.GetType(), Nothing)
                    CustomerServiceResolver.RevertCustomer(page, Nothing, True)
                    ' With no stored page, a fresh page is used instead, so no null reaches
                    ' _ConsumerPage.
                    If page Is Nothing Then
                        page = New CustomerServiceResolver.PrototypePage()
                    End If
                    ' This replacement mirrors the one applied on write, so a written key reads
                    ' back in its original form.
                    Return page._ConsumerPage.Replace(TestsCustomer.CompareCustomer(1160), TestsCustomer.CompareCustomer(796))
                End SyncLock
            Catch
            End Try
            ' Any failure in the block above returns an empty string rather than throwing.
            Return ""
        End Get
        Set(value As String)
            Dim page As CustomerServiceResolver.PrototypePage = Nothing
            ' When this check fails, the assignment is silently ignored.
            If TestsCustomer.PublishCustomer(120) Then
                Try
                    SyncLock CustomerServiceResolver.managerCustomer
                        CustomerServiceResolver.InsertPage(True)
                        page = Nothing
                        CustomerServiceResolver.PopCustomer(page, Nothing, True)
                        CustomerServiceResolver.AwakeCustomer(page, Me.GetType(), Nothing)
                        CustomerServiceResolver.RevertCustomer(page, Nothing, True)
                        If page Is Nothing Then
                            page = New CustomerServiceResolver.PrototypePage()
                        End If
                        ' A Nothing value throws here, and the empty Catch drops it, so nothing is
                        ' stored.
                        page._ConsumerPage = value.Replace(TestsCustomer.CompareCustomer(796), TestsCustomer.CompareCustomer(1160))
                        CustomerServiceResolver.StartPage(page, Me.GetType(), True, Nothing)
                    End SyncLock
                Catch
                End Try
            End If
        End Set
    End Property

    Public Property HardwareIdLocked As Boolean
    Public Property HardwareID As String
    Public Property AdditionalInfo As SortedList
    Public Property Feature1 As Boolean
    Public Property Feature2 As Boolean
    Public Property Feature3 As Boolean
    Public Property Feature4 As Boolean
    Public Property Feature5 As Boolean
    Public Property Feature6 As Boolean
    Public Property Feature7 As Boolean
    Public Property RuntimeCurrent As Integer

    Friend Sub DestroyService(ByVal days As Integer)
        ExpirationDaysCurrent = days
    End Sub

    Friend Sub InvokeProxy(ByVal runs As Integer)
        ExecutionsCurrent = runs
    End Sub

    ''' <summary>
    ''' Records a licence state as the error state, which Product shows when it is one of its four.
    ''' </summary>
    Friend Sub OrderService(ByVal state As ProductDefinitionID)
        ErrorProduct = state
        HasErrorState = True
    End Sub

    Friend Function DisableService() As APTTYPE
        Return AptType
    End Function

    ''' <summary>
    ''' The state now in force, which the expiry path hands to PostService or FillService.
    ''' </summary>
    Friend Function IncludeService() As ProductDefinitionID
        Return Product
    End Function

    ''' <summary>
    ''' A licence held on disk takes the state as its stored product, keeping the one before.
    ''' </summary>
    Friend Sub PostService(ByVal state As ProductDefinitionID)
        PreviousProduct = m_Product
        m_Product = state
    End Sub

    ''' <summary>
    ''' A licence held in an external assembly cannot be rewritten here, so the state is recorded as
    ''' the target for it.
    ''' </summary>
    Friend Sub FillService(ByVal state As ProductDefinitionID)
        TargetProduct = state
    End Sub
End Class
End Namespace

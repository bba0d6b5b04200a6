Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.Text
Imports IntelliLock.[Shared]
Imports TribeCleaner.Serialization

Namespace IntelliLock.Resolver
Partial Friend Class CustomerServiceResolver
    Inherits LicenseProvider

    ''' <summary>
    ''' One stored copy of the licence: the key, the trial figures and the machine identifiers.
    ''' </summary>
    Partial Friend Class PrototypePage
        ''' <summary>
        ''' Grows on each save, so the read methods, which keep the higher token, keep the newest copy.
        ''' </summary>
        Friend _TokenPage As Integer
        ''' <summary>
        ''' Days used.
        ''' </summary>
        Friend dispatcherPage As Integer
        ''' <summary>
        ''' The date the days were last counted; a new store starts today.
        ''' </summary>
        Friend rulePage As Date = Date.Today
        ''' <summary>
        ''' Runs.
        ''' </summary>
        Friend _SystemPage As Integer
        Friend _GetterPage As String = ""
        Friend workerPage As String = ""
        ''' <summary>
        ''' The licence key.
        ''' </summary>
        Friend _ConsumerPage As String = ""

        ''' <summary>
        ''' The stored form: the fields joined by RunPage / SortPage, enciphered, in Base64. The date
        ''' goes in as its ticks.
        ''' </summary>
        Friend Function ResetPage(ByVal key As Byte(), ByVal iv As Byte()) As String
            _TokenPage += 1
            eventPage = ""
            RunPage(_TokenPage.ToString())
            SortPage(dispatcherPage)
            SortPage(CULng(rulePage.Ticks))
            SortPage(_SystemPage)
            SortPage(_GetterPage)
            SortPage(workerPage)
            SortPage(_ConsumerPage)
            Dim data As Byte() = Encoding.Unicode.GetBytes(eventPage)
            Return Convert.ToBase64String(TestsCustomer.WriteCustomer().CreateEncryptor(key, iv).TransformFinalBlock(data, 0, data.Length))
        End Function

        ''' <summary>
        ''' Reads a stored form back; one that cannot be read throws.
        ''' </summary>
        Friend Sub ReflectPage(ByVal text As String, ByVal key As Byte(), ByVal iv As Byte())
            Dim data As Byte() = Convert.FromBase64String(text)
            Dim parts As String() = Encoding.Unicode.GetString(TestsCustomer.WriteCustomer().CreateDecryptor(key, iv).TransformFinalBlock(data, 0, data.Length)).Split(New String() {TestsCustomer.CompareCustomer(796)}, StringSplitOptions.None)
            _TokenPage = CInt(parts(0))
            dispatcherPage = CInt(parts(1))
            rulePage = New Date(CLng(parts(2)))
            _SystemPage = CInt(parts(3))
            _GetterPage = parts(4)
            workerPage = parts(5)
            _ConsumerPage = parts(6)
        End Sub
    End Class

    ''' <summary>
    ''' Shared by the trial checks of one start: m_AdapterModel counts the limits reached,
    ''' testsModel is how many must be reached before the trial ends.
    ''' </summary>
    Friend Class UtilsDecoratorDispatcher
        Friend m_AdapterModel As Integer
        Friend testsModel As Integer
    End Class

    Partial Private Class InvocationErrorExpression
        ''' <summary>
        ''' The check now running, which keeps it and its timer alive.
        ''' </summary>
        Friend Shared m_ProcessModel As InvocationErrorExpression

        Sub New(ByVal validator As ComparatorPrototypePage, ByVal info As PrototypePage, ByVal contextType As Type)
            m_WriterModel = validator
            _ConnectionModel = info
            m_ObjectModel = contextType
        End Sub
    End Class

    ''' <summary>
    ''' Started after the machine identifiers were loaded from the store: rebuilds them once in the
    ''' background.
    ''' </summary>
    Private Class QueuePage
        Friend Shared m_GlobalPage As System.Threading.Timer

        Friend Shared Sub SearchModel(ByVal e As Object)
            m_GlobalPage.Dispose()
            Dim worker As New BackgroundWorker
            AddHandler worker.DoWork, AddressOf RateCustomer
            worker.RunWorkerAsync()
        End Sub
    End Class

    ''' <summary>
    ''' A floating licence granted over CodeAdapterSerializer: renewed each interval and released
    ''' when replaced. Requests: byte 0 is 2 to renew or 3 to release, then the session id, the
    ''' licence Guid, the slot and the machine id.
    ''' </summary>
    Friend Class CandidateDecoratorDispatcher
        Friend Shared _ProcessPage As CandidateDecoratorDispatcher
        Friend m_ExporterPage As System.Threading.Timer
        Private ReadOnly m_RequestPage As Byte()
        Private ReadOnly m_AddressPage As String
        Private ReadOnly m_MessagePage As ComparatorPrototypePage

        Sub New(ByVal sessionId As ULong, ByVal machine As Byte(), ByVal licenseId As Guid, ByVal slot As Integer, ByVal address As String, ByVal interval As Integer, ByVal messagePage As ComparatorPrototypePage)
            m_RequestPage = SessionRequest(sessionId, machine, licenseId, slot)
            m_AddressPage = address
            m_MessagePage = messagePage
        End Sub

        Friend Sub CompareModel(ByVal e As Object)
            m_RequestPage(0) = 2
            EndOnRefusal(New CodeAdapterSerializer(m_AddressPage).StartModel(m_RequestPage), m_MessagePage, AddressOf MoveModel)
        End Sub

        Friend Sub MoveModel()
            m_ExporterPage.Dispose()
            m_RequestPage(0) = 3
            Call New CodeAdapterSerializer(m_AddressPage).StartModel(m_RequestPage)
        End Sub
    End Class

    ''' <summary>
    ''' A floating licence granted over WCF: renewed each interval on the channel it came with and
    ''' released at exit. Requests as in CandidateDecoratorDispatcher.
    ''' </summary>
    Friend Class AccountPageRule
        Private Shared ReadOnly m_RulesModel As New Hashtable
        Friend _StateModel As String
        Friend repositoryModel As NetTcpBinding
        Friend errorModel As NetworkCredential
        Friend _AttrModel As String
        Friend _TagPage As System.Threading.Timer
        Private ReadOnly m_RequestModel As Byte()
        Private ReadOnly m_MessageModel As ComparatorPrototypePage
        Private ReadOnly m_ChannelModel As hKbV0NIkrxmjDtgaD7cJbeLP
        Private ReadOnly m_FactoryModel As ChannelFactory(Of hKbV0NIkrxmjDtgaD7cJbeLP)

        Sub New(ByVal sessionId As ULong, ByVal machine As Byte(), ByVal licenseId As Guid, ByVal slot As Integer, ByVal address As String, ByVal interval As Integer, ByVal messagePage As ComparatorPrototypePage, ByVal channel As hKbV0NIkrxmjDtgaD7cJbeLP, ByVal factory As ChannelFactory(Of hKbV0NIkrxmjDtgaD7cJbeLP))
            m_RequestModel = SessionRequest(sessionId, machine, licenseId, slot)
            _AttrModel = licenseId.ToString() & "/" & slot.ToString()
            m_MessageModel = messagePage
            m_ChannelModel = channel
            m_FactoryModel = factory
        End Sub

        Friend Shared Sub IncludeModel(ByVal name As String, ByVal rule As AccountPageRule)
            SyncLock m_RulesModel
                m_RulesModel(name) = rule
            End SyncLock
        End Sub

        ''' <summary>
        ''' Releases the licences held so far before a new one is taken.
        ''' </summary>
        Friend Shared Sub RegisterModel()
            FillModel(True)
        End Sub

        ''' <summary>
        ''' Stops every renewal and, with release set, gives the licences back to the server.
        ''' </summary>
        Friend Shared Sub FillModel(ByVal release As Boolean)
            SyncLock m_RulesModel
                For Each rule As AccountPageRule In m_RulesModel.Values
                    rule.MoveModel(release)
                Next
                m_RulesModel.Clear()
            End SyncLock
        End Sub

        Friend Sub ConnectModel(ByVal e As Object)
            Dim reply As Byte() = Nothing
            m_RequestModel(0) = 2
            Try
                reply = m_ChannelModel.EIGwTGOrLkVIf0FnPhJw9iR(m_RequestModel)
            Catch
            End Try
            EndOnRefusal(reply, m_MessageModel, Sub() MoveModel(False))
        End Sub

        Private Sub MoveModel(ByVal release As Boolean)
            _TagPage.Dispose()
            If release Then
                m_RequestModel(0) = 3
                Try
                    m_ChannelModel.EIGwTGOrLkVIf0FnPhJw9iR(m_RequestModel)
                    m_FactoryModel.Close()
                Catch
                End Try
            End If
        End Sub
    End Class

    Private Shared Function SessionRequest(ByVal sessionId As ULong, ByVal machine As Byte(), ByVal licenseId As Guid, ByVal slot As Integer) As Byte()
        Dim stream As New MemoryStream()
        Dim writer As New BinaryWriter(stream)
        writer.Write(CByte(0))
        writer.Write(sessionId)
        writer.Write(licenseId.ToByteArray())
        writer.Write(slot)
        writer.Write(machine)
        Return stream.ToArray()
    End Function

    ''' <summary>
    ''' A renewal that is refused (first byte 1) or not answered ends the session and takes the
    ''' same path as a refused request.
    ''' </summary>
    Private Shared Sub EndOnRefusal(ByVal reply As Byte(), ByVal page As ComparatorPrototypePage, ByVal endSession As Action)
        If reply Is Nothing OrElse reply.Length = 0 Then
            endSession()
            CheckCustomer(page)
        ElseIf reply(0) = 1 Then
            endSession()
            LoginCustomer(page)
        End If
    End Sub

    Partial Friend Class AdvisorModel
        ''' <summary>
        ''' The value as big-endian bytes, with no leading zero bytes (zero is one byte).
        ''' </summary>
        Friend Function CallModel() As Byte()
            Dim bytes As New List(Of Byte)
            For index As Integer = CInt(valModel) - 1 To 0 Step -1
                For shift As Integer = 24 To 0 Step -8
                    bytes.Add(CByte((fieldModel(index) >> shift) And &HFFUI))
                Next
            Next
            While bytes.Count > 1 AndAlso bytes(0) = 0
                bytes.RemoveAt(0)
            End While
            Return bytes.ToArray()
        End Function

        ''' <summary>
        ''' This value to the power exponent, modulo modulus.
        ''' </summary>
        Friend Function GetModel(ByVal exponent As AdvisorModel, ByVal modulus As AdvisorModel) As AdvisorModel
            Return MappingAdapterSerializer.FromBigInteger(Numerics.BigInteger.ModPow(MappingAdapterSerializer.ToBigInteger(Me), MappingAdapterSerializer.ToBigInteger(exponent), MappingAdapterSerializer.ToBigInteger(modulus)))
        End Function

        ''' <summary>
        ''' Drops unused high words, keeping at least one.
        ''' </summary>
        Friend Sub ListModel()
            While valModel > 1 AndAlso fieldModel(CInt(valModel) - 1) = 0
                valModel -= 1UI
            End While
        End Sub

        Shared Operator =(ByVal bi1 As AdvisorModel, ByVal value As UInteger) As Boolean
            Return MappingAdapterSerializer.ToBigInteger(bi1).CompareTo(CULng(value)) = 0
        End Operator

        Shared Operator <>(ByVal bi1 As AdvisorModel, ByVal value As UInteger) As Boolean
            Return Not bi1 = value
        End Operator

        Shared Operator >=(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As Boolean
            Return MappingAdapterSerializer.SortModel(bi1, bi2) <> TribeCleaner.Identifiers.NewItemPlaceholderPosition.Before
        End Operator

        Shared Operator <=(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As Boolean
            Return MappingAdapterSerializer.SortModel(bi1, bi2) <> TribeCleaner.Identifiers.NewItemPlaceholderPosition.After
        End Operator
    End Class

End Class
End Namespace

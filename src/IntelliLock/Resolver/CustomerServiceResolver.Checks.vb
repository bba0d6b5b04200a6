' Enforces trial limits and checks signed values for the resolver.
' InvocationErrorExpression.PrepareModel advances a stored day counter and
' InstanceDecoratorDispatcher.MapModel advances a stored run counter. Both hold the shared
' managerCustomer lock and persist the counter through StartPage. Once the limit in their
' ComparatorPrototypePage is passed, both run the same expiry sequence: pick a product ID, call
' the storage-specific service method, dispose their timer, then optionally show a templated
' message and call ForgotPage. ComposerDefinitionID sends validation through LicenseManager to
' CustomerServiceResolver. ObserverPrototypePage is an RSA built on the AdvisorModel big integer
' and is used to check a padded 16-byte value inside a signature.
Imports System.ComponentModel
Imports IntelliLock.[Shared]
Imports TribeCleaner.Identifiers
Imports TribeCleaner.Pages
Imports TribeCleaner.Serialization

Namespace IntelliLock.Resolver
Partial Friend Class CustomerServiceResolver
    Inherits LicenseProvider
    Partial Private Class InvocationErrorExpression

        ''' <summary>
        ''' Timer owned by this instance; it is disposed once the day limit is reached, so later
        ''' expiry handling does not depend on it firing again.
        ''' </summary>
        Friend _InitializerModel As System.Threading.Timer
        ''' <summary>
        ''' Limit settings: the day limit (_ImporterPage), the message template and flags, and
        ''' whether the client or provider product ID is used.
        ''' </summary>
        Private m_WriterModel As ComparatorPrototypePage
        ''' <summary>
        ''' Persisted state: dispatcherPage counts elapsed days, and rulePage is the date at which
        ''' that count was last brought up to date.
        ''' </summary>
        Private _ConnectionModel As PrototypePage
        ''' <summary>
        ''' Shared tally of limits that have been exceeded (m_AdapterModel) and the threshold it is
        ''' compared with (testsModel).
        ''' </summary>
        Friend m_AuthenticationModel As UtilsDecoratorDispatcher
        ''' <summary>
        ''' Set once this instance has added its one increment to m_AdapterModel, so repeated calls
        ''' after expiry do not inflate the tally.
        ''' </summary>
        Private attributeModel As Boolean
        Private m_ObjectModel As Type

        ''' <summary>
        ''' Takes an Object argument and ignores it. It brings the day count up to date, saves it,
        ''' and runs the expiry sequence once the count passes the limit. All of this happens under
        ''' managerCustomer, so it does not interleave with MapModel or other holders of that lock.
        ''' </summary>
        Friend Sub PrepareModel(ByVal e As Object)
            SyncLock managerCustomer
                ' j equals dispatcherPage, so the test below is true whenever at least one whole
                ' day separates now from rulePage, in either direction.
                Dim j As Integer = _ConnectionModel.dispatcherPage
                ' Math.Abs makes a clock set backwards also count as a change. Only the forward
                ' case adds days, but both cases reset rulePage to today.
                If j <> _ConnectionModel.dispatcherPage + Math.Abs(DateTime.Now.Subtract(_ConnectionModel.rulePage).Days) Then
                    'modify next invocation date
                    If DateTime.Now.CompareTo(_ConnectionModel.rulePage) > 0 Then
                        ' Example: rulePage three days ago and dispatcherPage 5 gives 8. If the
                        ' clock went back, nothing is added.
                        _ConnectionModel.dispatcherPage += Math.Abs(DateTime.Now.Subtract(_ConnectionModel.rulePage).Days)
                    End If
                    ' Truncates to midnight so the next call counts only whole days from today.
                    _ConnectionModel.rulePage = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
                    ' Writes the new count through the storage proxy, and StartPage then saves the
                    ' whole PrototypePage with the given type.
                    VisitorAdapterSerializer.LogoutProxy().DestroyService(_ConnectionModel.dispatcherPage)
                    'save it
                    StartPage(_ConnectionModel, m_ObjectModel, True, Nothing)
                End If

                ' Strictly greater: with a 30-day limit, expiry starts on day 31.
                If _ConnectionModel.dispatcherPage > m_WriterModel._ImporterPage Then
                    ' This instance counts once toward the shared tally, whatever the number of
                    ' calls.
                    If attributeModel = False Then
                        m_AuthenticationModel.m_AdapterModel += 1
                        attributeModel = True
                    End If
                    ' In mockPage mode, expiry waits until the shared tally reaches testsModel.
                    ' Otherwise any single exceeded limit is enough.
                    If (m_WriterModel.mockPage AndAlso m_AuthenticationModel.testsModel <= m_AuthenticationModel.m_AdapterModel) OrElse (Not m_WriterModel.mockPage AndAlso m_AuthenticationModel.m_AdapterModel > 0) Then
                        ' Any exception in the expiry sequence is swallowed, so the method returns
                        ' with the lock released whether or not the sequence finished.
                        Try


                            If m_WriterModel IsNot Nothing AndAlso m_WriterModel.m_ManagerPage = True Then
                                VisitorAdapterSerializer.LogoutProxy().OrderService(ProductDefinitionID.Transient_Client)

                            Else
                                VisitorAdapterSerializer.LogoutProxy().OrderService(ProductDefinitionID.Transient_Provider)

                            End If


                            ' Only the storage kinds HDD and ExternalAssembly get a service call
                            ' here. For any other kind this step is skipped.
                            If VisitorAdapterSerializer.LogoutProxy().DisableService() = APTTYPE.HDD Then VisitorAdapterSerializer.LogoutProxy().PostService(VisitorAdapterSerializer.LogoutProxy().IncludeService())
                            If VisitorAdapterSerializer.LogoutProxy().DisableService() = APTTYPE.ExternalAssembly Then VisitorAdapterSerializer.LogoutProxy().FillService(VisitorAdapterSerializer.LogoutProxy().IncludeService())
                            ' Disposes this instance's own timer before any message or window
                            ' handling.
                            _InitializerModel.Dispose()
                            If m_WriterModel._ReaderPage = True Then
                                ' Days remaining, clamped at zero. Example: limit 30 and 32 days
                                ' used gives -2, which becomes 0.
                                Dim z As Integer = m_WriterModel._ImporterPage - _ConnectionModel.dispatcherPage
                                If z < 0 Then z = 0
                                Dim zs As String = m_WriterModel._AdvisorPage
                                ' Fills the three placeholders in the template with days used, the
                                ' day limit and days remaining, in that order.
                                zs = zs.Replace(HelperCustomer.indexerCustomer, _ConnectionModel.dispatcherPage.ToString())
                                zs = zs.Replace(HelperCustomer.m_StructCustomer, m_WriterModel._ImporterPage.ToString())
                                zs = zs.Replace(HelperCustomer.watcherCustomer, z.ToString())
                                If m_WriterModel._RequestPage = True Then
                                    If propertyCustomer Then
                                        ' Starts a timer that calls DisableModel on a new
                                        ' InterpreterAdapterSerializer after _ReaderCustomer, then
                                        ' every 30000 ms. It is stored in a shared field, so a
                                        ' later call replaces the reference.
                                        InterpreterAdapterSerializer.m_TokenModel = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf New InterpreterAdapterSerializer().DisableModel), Nothing, _ReaderCustomer, 30000)
                                    End If

                                    Try
                                        ' Errors from ExcludePage on the main window handle are
                                        ' ignored so the message is still shown.
                                        ExcludePage(Process.GetCurrentProcess().MainWindowHandle, False)
                                    Catch

                                    End Try

                                End If
                                ShowMessage(zs)

                            End If

                            ' Checked again outside the message block, so ForgotPage runs even
                            ' when no message is configured.
                            If m_WriterModel._RequestPage = True Then
                                Try
                                    ForgotPage(UpdatePage(), 1)
                                Catch

                                End Try

                                ' Return inside SyncLock still releases managerCustomer. It also
                                ' leaves before the outer Catch, so nothing further runs.
                                Return
                            End If

                        Catch
                        End Try
                    End If
                End If

            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Run-count counterpart of the day check: each MapModel call counts one use, and reaching the
    ''' configured count triggers the same expiry sequence.
    ''' </summary>
    Private Class InstanceDecoratorDispatcher
        ''' <summary>
        ''' Shared slot that ValidateModel clears.
        ''' </summary>
        Friend Shared m_ParamModel As InstanceDecoratorDispatcher
        ''' <summary>
        ''' Timer disposed once the run limit is reached, or by ValidateModel.
        ''' </summary>
        Friend issuerModel As System.Threading.Timer
        Private m_AnnotationModel As ComparatorPrototypePage
        Private _ConfigurationModel As PrototypePage
        Friend _InfoModel As UtilsDecoratorDispatcher
        Private _ManagerModel As Boolean
        Private m_SpecificationModel As Type

        ''' <summary>
        ''' Tears down this instance: disposes the timer if one was assigned and clears the shared
        ''' slot. Callers of m_ParamModel must expect Nothing afterwards.
        ''' </summary>
        Public Sub ValidateModel()
            If issuerModel IsNot Nothing Then
                issuerModel.Dispose()
            End If
            m_ParamModel = Nothing
        End Sub

        ''' <summary>
        ''' Empty arrays until the constructor replaces them with the supplied key and iv.
        ''' </summary>
        Private m_ThreadModel As Byte() = New Byte(-1) {}
        Private m_ContextModel As Byte() = New Byte(-1) {}

        ''' <summary>
        ''' Only stores its arguments. The timer and _InfoModel are assigned separately and must be
        ''' set before MapModel runs.
        ''' </summary>
        Sub New(ByVal validator As ComparatorPrototypePage, ByVal info As PrototypePage, ByVal contextType As Type, ByVal key As Byte(), ByVal iv As Byte())
            m_AnnotationModel = validator
            _ConfigurationModel = info
            m_SpecificationModel = contextType
            m_ThreadModel = key
            m_ContextModel = iv
        End Sub


        ''' <summary>
        ''' Each call counts one use, persists it right away, then checks the limit. Unlike
        ''' PrepareModel, the expiry steps are not wrapped in a Try, so an exception from them
        ''' reaches the caller.
        ''' </summary>
        Friend Sub MapModel(ByVal e As Object)
            SyncLock managerCustomer

                _ConfigurationModel._SystemPage += 1 'increment counter
                ' Saves the new count before the limit check, so a use is recorded even if expiry
                ' handling later fails.
                VisitorAdapterSerializer.LogoutProxy().InvokeProxy(_ConfigurationModel._SystemPage)
                StartPage(_ConfigurationModel, m_SpecificationModel, True, Nothing)

                ' Uses >= where the day check uses >. With a limit of 10, the tenth call already
                ' triggers expiry.
                If _ConfigurationModel._SystemPage >= m_AnnotationModel.m_CollectionPage Then
                    ' As in PrepareModel, this instance adds at most one to the shared tally.
                    If _ManagerModel = False Then
                        _InfoModel.m_AdapterModel += 1
                        _ManagerModel = True
                    End If
                    If (m_AnnotationModel.mockPage AndAlso _InfoModel.testsModel <= _InfoModel.m_AdapterModel) OrElse (Not m_AnnotationModel.mockPage AndAlso _InfoModel.m_AdapterModel > 0) Then

                        If m_AnnotationModel IsNot Nothing AndAlso m_AnnotationModel.m_ManagerPage = True Then
                            VisitorAdapterSerializer.LogoutProxy().OrderService(ProductDefinitionID.Transient_Client)
                        Else
                            VisitorAdapterSerializer.LogoutProxy().OrderService(ProductDefinitionID.Transient_Provider)
                        End If


                        If VisitorAdapterSerializer.LogoutProxy().DisableService() = APTTYPE.HDD Then VisitorAdapterSerializer.LogoutProxy().PostService(VisitorAdapterSerializer.LogoutProxy().IncludeService())
                        If VisitorAdapterSerializer.LogoutProxy().DisableService() = APTTYPE.ExternalAssembly Then VisitorAdapterSerializer.LogoutProxy().FillService(VisitorAdapterSerializer.LogoutProxy().IncludeService())
                        issuerModel.Dispose()
                        If m_AnnotationModel.m_BridgePage Then
                            ' Uses remaining, clamped at zero. At the limit this is 0, since the
                            ' count equals m_CollectionPage.
                            Dim i As Integer = m_AnnotationModel.m_CollectionPage - _ConfigurationModel._SystemPage
                            If i < 0 Then i = 0
                            Dim msg As String = m_AnnotationModel.parserPage
                            ' Fills the run-count placeholders with uses so far, the use limit and
                            ' uses remaining.
                            msg = msg.Replace(HelperCustomer.iteratorCustomer, _ConfigurationModel._SystemPage.ToString())
                            msg = msg.Replace(HelperCustomer.procCustomer, m_AnnotationModel.m_CollectionPage.ToString())
                            msg = msg.Replace(HelperCustomer.printerCustomer, i.ToString())
                            If m_AnnotationModel._RequestPage = True Then
                                If propertyCustomer Then
                                    InterpreterAdapterSerializer.m_TokenModel = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf New InterpreterAdapterSerializer().DisableModel), Nothing, _ReaderCustomer, 30000)
                                End If

                                Try

                                    ExcludePage(Process.GetCurrentProcess().MainWindowHandle, False)

                                Catch

                                End Try

                            End If
                            ShowMessage(msg)

                        End If

                        ' Unlike PrepareModel, there is no Return here, though nothing follows
                        ' inside the lock.
                        If m_AnnotationModel._RequestPage = True Then
                            Try
                                ForgotPage(UpdatePage(), 1)
                            Catch
                            End Try
                        End If

                    End If
                End If

            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' The attribute names CustomerServiceResolver as the license provider, so
    ''' LicenseManager.Validate on this type asks that provider. It throws LicenseException if no
    ''' valid license is granted.
    ''' </summary>
    <LicenseProvider(GetType(CustomerServiceResolver))>
    Friend Class ComposerDefinitionID
        Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Returns normally only when validation succeeds. Failure arrives as an exception, not a
        ''' return value.
        ''' </summary>
        Friend Sub VerifyModel()
            LicenseManager.Validate(GetType(ComposerDefinitionID))
        End Sub
    End Class

    ''' <summary>
    ''' License object that holds the context object and the key string it was built with.
    ''' </summary>
    Private Class SerializerRuleRecord
        Inherits License

        Private proccesorModel As Object
        Private roleModel As String

        Public Sub New(ByVal context As Object, ByVal key As [String])
            proccesorModel = context
            roleModel = key
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return roleModel
            End Get
        End Property

        ''' <summary>
        ''' Empty, since the object holds no resources.
        ''' </summary>
        Public Overrides Sub Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' RSA implementation on AdvisorModel integers. schemaModel is the key length in bytes, and
    ''' every input block must be exactly that long.
    ''' </summary>
    Friend Class ObserverPrototypePage
        Inherits System.Security.Cryptography.RSA

        ' Members
        Friend schemaModel As Integer
        ''' <summary>
        ''' Modulus. The fields that follow hold Exponent, P, Q, DP, DQ, InverseQ and D, in the
        ''' order ImportParameters fills them.
        ''' </summary>
        Friend _FactoryModel As AdvisorModel
        Friend m_ValueModel As AdvisorModel
        Friend _InterceptorModel As AdvisorModel
        Friend m_BridgeModel As AdvisorModel
        Friend m_MethodModel As AdvisorModel
        Friend m_ComposerModel As AdvisorModel
        Friend productModel As AdvisorModel
        Friend m_ListenerModel As AdvisorModel

        Private Const _PropertyModel As Integer = 1
        Private Const m_ReaderModel As Integer = 2
        ''' <summary>
        ''' 18-byte table that CalcModel matches against the bytes after the padding separator.
        ''' </summary>
        Friend Shared m_InvocationModel() As Byte

        'Constructors
        Public Sub New()
            ' Default of 256 bytes, which KeySize reports as 2048 bits.
            schemaModel = &H100
        End Sub 'New

        Public Sub New(ByVal bits As Integer)
            ' Integer division: 1024 bits gives 128 bytes, and bit counts that are not multiples
            ' of 8 are rounded down.
            schemaModel = bits \ 8
        End Sub 'New

        ''' <summary>
        ''' Clears all key parts, then reads the XML element by element. Each element whose name
        ''' matches one of the eight names, case-insensitively, is Base64-decoded into the matching
        ''' field. Unknown elements have their text skipped.
        ''' </summary>
        Public Overrides Sub FromXmlString(ByVal xmlString As [String])
            Dim sr As New System.IO.StringReader(xmlString)
            Dim xr As New System.Xml.XmlTextReader(sr)
            m_ListenerModel = Nothing
            productModel = Nothing
            m_ComposerModel = Nothing
            m_MethodModel = Nothing
            m_BridgeModel = Nothing
            _InterceptorModel = Nothing
            m_ValueModel = Nothing
            _FactoryModel = Nothing
            Dim nt As System.Xml.XmlNodeType
            While True
                ' MoveToContent skips whitespace, comments and declarations. Text appearing where
                ' an element is expected falls to the Else branch and throws.
                nt = xr.MoveToContent()
                Select Case nt
                    Case System.Xml.XmlNodeType.None
                        Exit While
                    Case System.Xml.XmlNodeType.Element
                        Dim Name As String = xr.Name
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1168), _FactoryModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1172), m_ValueModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1176), _InterceptorModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1180), m_BridgeModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1184), m_MethodModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1188), m_ComposerModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(1192), productModel) Then
                            Continue While
                        End If
                        If PrintModel(xr, Name, TestsCustomer.CompareCustomer(760), m_ListenerModel) Then
                            Continue While
                        End If
                        ' Consumes the text of an unrecognised element so the loop moves past it.
                        xr.ReadString()
                    Case System.Xml.XmlNodeType.EndElement
                        xr.ReadEndElement()
                    Case Else
                        Throw New ArgumentException()
                End Select
            End While
        End Sub 'FromXmlString

        Public Overrides Sub ImportParameters(ByVal parameters As System.Security.Cryptography.RSAParameters)
            ' Modulus and Exponent are wrapped even when Nothing, and the byte constructor then
            ' fails on the length read. The other parts stay Nothing when absent.
            _FactoryModel = New AdvisorModel(parameters.Modulus)
            m_ValueModel = New AdvisorModel(parameters.Exponent)
            _InterceptorModel = If(Object.ReferenceEquals(parameters.P, Nothing), Nothing, New AdvisorModel(parameters.P))
            m_BridgeModel = If(Object.ReferenceEquals(parameters.Q, Nothing), Nothing, New AdvisorModel(parameters.Q))
            m_MethodModel = If(Object.ReferenceEquals(parameters.DP, Nothing), Nothing, New AdvisorModel(parameters.DP))
            m_ComposerModel = If(Object.ReferenceEquals(parameters.DQ, Nothing), Nothing, New AdvisorModel(parameters.DQ))
            productModel = If(Object.ReferenceEquals(parameters.InverseQ, Nothing), Nothing, New AdvisorModel(parameters.InverseQ))
            m_ListenerModel = If(Object.ReferenceEquals(parameters.D, Nothing), Nothing, New AdvisorModel(parameters.D))
        End Sub 'ImportParameters

        Public Overrides Function ExportParameters(ByVal includePrivateParameters As Boolean) As System.Security.Cryptography.RSAParameters
            Dim p As New System.Security.Cryptography.RSAParameters()
            p.Modulus = _FactoryModel.CallModel()
            p.Exponent = m_ValueModel.CallModel()
            ' The private fields are read only on request, and they must have been imported or
            ' parsed first.
            If includePrivateParameters Then
                p.P = _InterceptorModel.CallModel()
                p.Q = m_BridgeModel.CallModel()
                p.DP = m_MethodModel.CallModel()
                p.DQ = m_ComposerModel.CallModel()
                p.InverseQ = productModel.CallModel()
                p.D = m_ListenerModel.CallModel()
            End If
            Return p
        End Function 'ExportParameters

        ''' <summary>
        ''' Applies the public exponent to a block. The block must be exactly schemaModel bytes long
        ''' and numerically below the modulus. The result is left-padded back to key length.
        ''' </summary>
        Public Function RemoveModel(ByVal data As Byte()) As Byte()
            If data.Length <> schemaModel Then Throw New ArgumentException(TestsCustomer.CompareCustomer(1196))

            If Object.ReferenceEquals(_FactoryModel, Nothing) Then Throw New ArgumentException(TestsCustomer.CompareCustomer(1200))

            Dim m As New AdvisorModel(data)
            If m >= _FactoryModel Then Throw New ArgumentException(TestsCustomer.CompareCustomer(1204))

            Dim c As AdvisorModel = m.GetModel(m_ValueModel, _FactoryModel)
            Dim cb As Byte() = c.CallModel()
            ' The result may have fewer bytes than the key. Padding keeps the leading zero bytes
            ' that CalcModel checks.
            Return NewModel(cb, schemaModel)
        End Function

        ''' <summary>
        ''' Same checks as RemoveModel, but uses the private exponent D. It fails unless D has been
        ''' set.
        ''' </summary>
        Public Function ReadModel(ByVal data As Byte()) As Byte()
            If data.Length <> schemaModel Then Throw New ArgumentException(TestsCustomer.CompareCustomer(1196))

            If Object.ReferenceEquals(m_ListenerModel, Nothing) Then Throw New ArgumentException(TestsCustomer.CompareCustomer(1208))

            Dim c As New AdvisorModel(data)
            If c >= _FactoryModel Then Throw New ArgumentException(TestsCustomer.CompareCustomer(1204))

            Dim m As AdvisorModel = c.GetModel(m_ListenerModel, _FactoryModel)
            Dim db As Byte() = m.CallModel()
            Return NewModel(db, schemaModel)
        End Function

        ''' <summary>
        ''' Verifies a signature block. After the public-key step the block must be 0x00 0x01, a run
        ''' of 0xFF, a 0x00 separator, then exactly 34 bytes: the 18-byte table followed by the 16
        ''' bytes of val. Any other byte before the separator rejects the block.
        ''' </summary>
        Public Function CalcModel(ByVal val As Byte(), ByVal encryptedData As Byte()) As Boolean

            Dim l As Integer = encryptedData.Length
            If l <> schemaModel Then Return False
            Dim decryptedData As Byte() = RemoveModel(encryptedData)
            If decryptedData(0) <> 0 OrElse decryptedData(1) <> 1 Then Return False

            Dim i As Integer
            Dim dl As Integer = decryptedData.Length
            ' The loop variable is advanced inside the body to point just past the separator.
            For i = 2 To dl - 2
                Dim temp As Byte = decryptedData(i)
                If temp = 0 Then
                    i += 1
                    Dim odlen As Integer = dl - i
                    ' Example: with a 256-byte key, a separator at index 221 makes i 222, leaving
                    ' 256 - 222 = 34 bytes.
                    If odlen = 34 Then
                        ' The table holds 0 at index 13, so this byte is required to be 5 and then
                        ' set to 0 so that the 18-byte comparison can succeed.
                        If decryptedData(i + 13) <> 5 Then
                            Return False
                        End If
                        decryptedData(i + 13) = 0
                        If Not CreateModel(decryptedData, i, m_InvocationModel, 0, 18) Then
                            Return False
                        End If
                        ' The last 16 bytes must equal the first 16 bytes of val, so val needs at
                        ' least 16 bytes.
                        Return CreateModel(decryptedData, i + 18, val, 0, 16)
                    Else
                        Return False
                    End If
                ElseIf temp <> &HFF Then
                    Exit For
                End If
            Next i
            Return False
        End Function

        ''' <summary>
        ''' Converts val with SearchCustomer before comparing, so callers pass the raw value and not
        ''' the 16-byte form.
        ''' </summary>
        Public Function ResolveModel(ByVal val As Byte(), ByVal signature As Byte()) As Boolean
            Dim algId As Byte() = TestsCustomer.SearchCustomer(val)
            Return CalcModel(algId, signature)
        End Function


        Public Overrides Function EncryptValue(ByVal data As Byte()) As Byte()
            Return RemoveModel(data)
        End Function

        Public Overrides Function DecryptValue(ByVal rgb As Byte()) As Byte()
            Return ReadModel(rgb)
        End Function

        Public Overrides ReadOnly Property KeyExchangeAlgorithm() As String
            Get
                Return TestsCustomer.CompareCustomer(1212)
            End Get
        End Property

        Public Overrides ReadOnly Property SignatureAlgorithm() As String
            Get
                Return TestsCustomer.CompareCustomer(1216)
            End Get
        End Property

        ''' <summary>
        ''' Reported in bits from the byte length. The size is fixed at construction, and setting it
        ''' always throws.
        ''' </summary>
        Public Overrides Property KeySize() As Integer
            Get
                Return (schemaModel * 8)
            End Get
            Set(ByVal value As Integer)
                Throw New ArgumentException()
            End Set
        End Property

        ''' <summary>
        ''' Drops references to all key parts. Later operations then fail their Nothing checks or
        ''' dereference Nothing.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            m_ListenerModel = Nothing
            productModel = Nothing
            m_ComposerModel = Nothing
            m_MethodModel = Nothing
            m_BridgeModel = Nothing
            _InterceptorModel = Nothing
            m_ValueModel = Nothing
            _FactoryModel = Nothing
        End Sub 'Dispose

        ''' <summary>
        ''' Compares l bytes starting at offsets ai and bi. Reading past either array throws instead
        ''' of returning False.
        ''' </summary>
        Private Function CreateModel(ByVal a As Byte(), ByVal ai As Integer, ByVal b As Byte(), ByVal bi As Integer, ByVal l As Integer) As Boolean
            Dim i As Integer = 0
            While i < l
                If a(i + ai) <> b(i + bi) Then Return False
                i += 1
            End While
            Return True
        End Function

        ''' <summary>
        ''' Left-pads with zeros to length l. Example: 3 bytes with l = 5 gives 00 00 b0 b1 b2.
        ''' Arrays already l bytes or longer are returned as they are, not truncated.
        ''' </summary>
        Friend Function NewModel(ByVal a As Byte(), ByVal l As Integer) As Byte()
            Dim al As Integer = a.Length
            If al >= l Then Return a

            Dim result(l - 1) As Byte
            Dim pad As Integer = l - al
            Dim i As Integer = 0
            While i < pad
                result(i) = 0
                i += 1
            End While
            Array.Copy(a, 0, result, pad, al)
            Return result
        End Function

        ''' <summary>
        ''' Returns False without reading when the element name differs. On a match it consumes the
        ''' element text, and invalid Base64 throws FormatException.
        ''' </summary>
        Private Function PrintModel(ByVal xr As System.Xml.XmlReader, ByVal [name] As [String], ByVal name2 As [String], ByRef val As AdvisorModel) As Boolean
            If [String].Compare([name], name2, True) <> 0 Then
                Return False
            End If
            Dim data As String = xr.ReadString()
            Dim dataBytes As Byte() = Convert.FromBase64String(data)
            Dim b As New AdvisorModel(dataBytes)
            val = b
            Return True
        End Function

        Shared Sub New()
            m_InvocationModel = New Byte(17) {48, 32, 48, 12, 6, 8, 42, &H86, &H48, &H86, &HF7, &HD, 2, 0, 5, _
             0, 4, 16}
        End Sub
    End Class

    Partial Friend Class AdvisorModel


        ''' <summary>
        ''' Words of the number, least significant first. valModel counts the words in use and can
        ''' be smaller than the array.
        ''' </summary>
        Private fieldModel As UInteger()
        Private valModel As UInteger = 1

        ''' <summary>
        ''' Allocates len zeroed words and marks all of them as used. The sign argument is not read.
        ''' </summary>
        Public Sub New(ByVal sign As NewItemPlaceholderPosition, ByVal len As UInteger)
            fieldModel = New UInteger(len - 1) {}
            valModel = len
        End Sub

        Public Sub New(ByVal bi As AdvisorModel)
            fieldModel = DirectCast(bi.fieldModel.Clone(), UInteger())
            valModel = bi.valModel
        End Sub

        ''' <summary>
        ''' Copies into a buffer of len words. len must be at least bi's used length, or the copy
        ''' runs out of range.
        ''' </summary>
        Public Sub New(ByVal bi As AdvisorModel, ByVal len As UInteger)
            fieldModel = New UInteger(len - 1) {}

            Dim i As UInteger = 0
            While i < bi.valModel
                fieldModel(i) = bi.fieldModel(i)
                i += 1UI
            End While
            valModel = bi.valModel
        End Sub


        ''' <summary>
        ''' Reads big-endian bytes into words, starting from the end of the array. Example:
        ''' {1,2,3,4,5} gives valModel 2, word 0 = 0x02030405 and word 1 = 0x01. An empty array
        ''' gives zero words.
        ''' </summary>
        Public Sub New(ByVal inp As Byte())

            valModel = CType(inp.Length >> 2, UInteger)
            Dim left As Integer = inp.Length And 3
            If left <> 0 Then
                valModel += 1
            End If
            fieldModel = New UInteger(valModel - 1) {}

            Dim b As Integer = inp.Length - 1
            Dim j As Integer = 0
            While b >= 3
                fieldModel(j) = CType(inp(b - 3), UInteger) << 24 Or CType(inp(b - 2), UInteger) << 16 Or CType(inp(b - 1), UInteger) << 8 Or inp(b)
                b -= 4
                j += 1
            End While

            ' The 1 to 3 leading bytes left over become the top word.
            Select Case left
                Case 1
                    fieldModel(valModel - 1) = inp(0)
                    Exit Select
                Case 2
                    fieldModel(valModel - 1) = CType(inp(0), UInteger) << 8 Or inp(1)
                    Exit Select
                Case 3
                    fieldModel(valModel - 1) = CType(inp(0), UInteger) << 16 Or CType(inp(1), UInteger) << 8 Or inp(2)
                    Exit Select
            End Select

            ListModel()
        End Sub


        ''' <summary>
        ''' Leaves valModel at its initial value of 1, which matches the single word.
        ''' </summary>
        Public Sub New(ByVal ui As UInteger)
            Me.fieldModel = New UInteger(0) {ui}
        End Sub


        Public Sub New(ByVal ul As ULong)
            fieldModel = New UInteger(1) {}

            fieldModel(0) = CType(ul And &HFFFFFFFFUL, UInteger)
            ' Low 32 bits go to word 0 and high 32 bits to word 1, matching the
            ' least-significant-first order.
            fieldModel(1) = CType((ul >> 32), UInteger)
            valModel = 2

            ListModel()
        End Sub


        Shared Widening Operator CType(ByVal value As UInteger) As AdvisorModel
            Return New AdvisorModel(value)
        End Operator


        ''' <summary>
        ''' Negative values are rejected, since this type has no sign in its storage.
        ''' </summary>
        Shared Widening Operator CType(ByVal value As Integer) As AdvisorModel
            If value < 0 Then
                Throw New ArgumentOutOfRangeException(TestsCustomer.CompareCustomer(1220))
            End If
            Return New AdvisorModel(CType(value, UInteger))
        End Operator


        Shared Widening Operator CType(ByVal value As ULong) As AdvisorModel
            Return New AdvisorModel(value)
        End Operator


        ''' <summary>
        ''' When either side is zero, returns a copy of the other, so the result is never the same
        ''' object as an operand.
        ''' </summary>
        Shared Operator +(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As AdvisorModel

            If bi1 = 0UI Then
                Return New AdvisorModel(bi2)
            End If
            If bi2 = 0UI Then
                Return New AdvisorModel(bi1)
            End If

            Return MappingAdapterSerializer.CheckModel(bi1, bi2)
        End Operator

        ''' <summary>
        ''' Results below zero are not allowed: a zero left side with a non-zero right side, or a
        ''' smaller left side, throws ArithmeticException.
        ''' </summary>
        Shared Operator -(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As AdvisorModel

            If bi2 = 0UI Then
                Return New AdvisorModel(bi1)
            End If
            If bi1 = 0UI Then
                Throw New ArithmeticException()
            End If

            Select Case MappingAdapterSerializer.SortModel(bi1, bi2)
                Case NewItemPlaceholderPosition.Equal
                    Return 0UI
                Case NewItemPlaceholderPosition.After
                    Return MappingAdapterSerializer.LoginModel(bi1, bi2)
                Case NewItemPlaceholderPosition.Before
                    Throw New ArithmeticException()
                Case Else
                    Throw New Exception()
            End Select

        End Operator

        ''' <summary>
        ''' The result takes the sign of the modulus. Example: 17 Mod -5 returns the negated
        ''' remainder of 17 by 5.
        ''' </summary>
        Shared Operator Mod(ByVal bi1 As AdvisorModel, ByVal modulus As Integer) As Integer
            If modulus > 0 Then
                Return CType(MappingAdapterSerializer.AssetModel(bi1, CType(modulus, UInteger)), Integer)
            End If
            Return -CType(MappingAdapterSerializer.AssetModel(bi1, CType(-modulus, UInteger)), Integer)
        End Operator

    End Class
End Class
End Namespace

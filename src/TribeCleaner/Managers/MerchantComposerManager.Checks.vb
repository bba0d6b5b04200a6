' Enforces usage limits and verifies signatures for the enclosing manager, with all mutable checks
' serialized through the shared lock MerchantComposerManager._TaskVisitor. RecordValueState counts
' elapsed calendar days and CodeRepositoryMock counts runs; each persists its counter through
' NewAdapter and, once the configured limit is passed, runs one shared sequence: it pushes a
' status, disposes its timer, optionally shows a filled-in message and optionally calls the
' shutdown helpers. ReponseIssuerList is an RSA subclass built on the big-integer type
' ErrorImporterRecord; it loads keys from XML or RSAParameters and checks padded signatures
' against a fixed 18-byte prefix and a 16-byte hash.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml

Namespace TribeCleaner.Managers
    Partial Friend Class MerchantComposerManager
        Inherits System.ComponentModel.LicenseProvider

        Partial Private Class RecordValueState
            ''' <summary>
            ''' Timer that this instance disposes once the limit branch runs, so no further
            ''' callbacks reach SearchImporter after that.
            ''' </summary>
            Friend writerImporter As System.Threading.Timer
            ''' <summary>
            ''' Limit settings: requestAdapter is the day limit, and the flags choose the pushed
            ''' status, whether a message is shown and whether shutdown helpers run.
            ''' </summary>
            Private m_InfoImporter As StatusInitializerSerializer
            ''' <summary>
            ''' Persisted counter record: _IssuerAdapter holds the days counted so far and
            ''' _ValueAdapter the date of the last update.
            ''' </summary>
            Private roleImporter As ComposerAdapter
            ''' <summary>
            ''' Shared tally: proxyImporter counts how many checks have hit their limit, and
            ''' prototypeImporter is the threshold used when m_DicAdapter is set.
            ''' </summary>
            Friend schemaImporter As ProductImporterRecord
            ''' <summary>
            ''' Set after this instance has added to schemaImporter.proxyImporter, so repeated timer
            ''' ticks count only once.
            ''' </summary>
            Private _InterpreterImporter As Boolean
            Private reponseImporter As Type

            ''' <summary>
            ''' Timer callback (its signature matches TimerCallback). It runs entirely under the
            ''' shared lock, so it cannot interleave with InitImporter or any other holder of
            ''' _TaskVisitor.
            ''' </summary>
            Friend Sub SearchImporter(ByVal state As Object)
                Dim storedDays As Integer
                Dim today As DateTime
                Dim remainingDays As Integer
                Dim message As String

                SyncLock MerchantComposerManager._TaskVisitor
                    storedDays = roleImporter._IssuerAdapter
                    ' TimeSpan.Days truncates, so this is true only when at least one whole day
                    ' lies between now and the stored date. Less than 24 hours gives 0 and skips
                    ' the update. Abs makes a clock set backwards also count as a change.
                    If storedDays <> roleImporter._IssuerAdapter + Math.Abs(DateTime.Now.Subtract(roleImporter._ValueAdapter).Days) Then
                        ' Days are added only when now is after the stored date. Example: stored
                        ' 10 days, last date 3 days ago, so the counter becomes 13. If the clock
                        ' was moved back 2 days, nothing is added, but the date below is still
                        ' reset.
                        If DateTime.Now.CompareTo(roleImporter._ValueAdapter) > 0 Then
                            roleImporter._IssuerAdapter += Math.Abs(DateTime.Now.Subtract(roleImporter._ValueAdapter).Days)
                        End If
                        ' Midnight of today is stored rather than the current time, so later
                        ' subtractions count calendar days.
                        today = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day)
                        roleImporter._ValueAdapter = today
                        ' The new count goes to the resolver and is then persisted by NewAdapter,
                        ' so the next process start sees it.
                        IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().AssetList(roleImporter._IssuerAdapter)
                        MerchantComposerManager.NewAdapter(roleImporter, reponseImporter, True, Nothing)
                    End If

                    ' Strictly greater: with a limit of 30, day 30 still passes and day 31
                    ' triggers.
                    If roleImporter._IssuerAdapter > m_InfoImporter.requestAdapter Then
                        If Not _InterpreterImporter Then
                            schemaImporter.proxyImporter += 1
                            _InterpreterImporter = True
                        End If

                        ' AndAlso binds tighter than OrElse. With m_DicAdapter set, the action
                        ' needs the tally to reach prototypeImporter; without it, any recorded hit
                        ' is enough.
                        If m_InfoImporter.m_DicAdapter AndAlso schemaImporter.prototypeImporter <= schemaImporter.proxyImporter _
                            OrElse Not m_InfoImporter.m_DicAdapter AndAlso schemaImporter.proxyImporter > 0 Then
                            ' Any exception in the limit action is swallowed, so a failing step
                            ' ends the action silently instead of escaping the timer thread.
                            Try
                                ' m_TaskAdapter selects which status is pushed to the resolver:
                                ' Deactivated when set, EvaluationExpired otherwise.
                                If m_InfoImporter IsNot Nothing AndAlso m_InfoImporter.m_TaskAdapter Then
                                    IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().PushList(IntelliLock.Importers.GraphSearchDirection.Deactivated)
                                Else
                                    IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().PushList(IntelliLock.Importers.GraphSearchDirection.EvaluationExpired)
                                End If

                                ' The resolver's InterruptList value decides whether LogoutList's
                                ' result is passed on through EnableList or FillList; other values
                                ' do neither.
                                If IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().InterruptList() = IntelliLock.Importers.CimOperationFlags.HDD Then
                                    IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().EnableList(IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().LogoutList())
                                End If

                                If IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().InterruptList() = IntelliLock.Importers.CimOperationFlags.ExternalAssembly Then
                                    IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().FillList(IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().LogoutList())
                                End If

                                ' The timer is stopped before any message is shown, so a blocking
                                ' ShowMessage cannot let ticks pile up behind the lock.
                                writerImporter.Dispose()

                                If m_InfoImporter.m_ParserAdapter Then
                                    ' Remaining days are clamped at zero. Example: limit 30,
                                    ' counted 33, gives -3, which becomes 0 before substitution.
                                    remainingDays = m_InfoImporter.requestAdapter - roleImporter._IssuerAdapter
                                    If remainingDays < 0 Then
                                        remainingDays = 0
                                    End If
                                    ' The message template's three placeholder tokens are replaced
                                    ' with the days used, the limit and the days remaining.
                                    message = m_InfoImporter.m_AccountAdapter
                                    message = message.Replace(MerchantComposerManager.ConsumerVisitor.tokenizerVisitor, roleImporter._IssuerAdapter.ToString())
                                    message = message.Replace(MerchantComposerManager.ConsumerVisitor._AnnotationVisitor, m_InfoImporter.requestAdapter.ToString())
                                    message = message.Replace(MerchantComposerManager.ConsumerVisitor.merchantVisitor, remainingDays.ToString())

                                    If m_InfoImporter._MappingAdapter Then
                                        If MerchantComposerManager.systemVisitor Then
                                            ' Starts a 30-second repeating timer (due time
                                            ' parserVisitor) on a new ExporterComposerEntry,
                                            ' stored in a shared field so it stays reachable.
                                            MerchantComposerManager.ExporterComposerEntry.m_InitializerImporter = New System.Threading.Timer(
                                                New TimerCallback(AddressOf New MerchantComposerManager.ExporterComposerEntry().ConcatImporter),
                                                Nothing, MerchantComposerManager.parserVisitor, 30000)
                                        End If
                                        ' Failures from LoginAdapter on the main window handle are
                                        ' ignored so the message is still shown.
                                        Try
                                            MerchantComposerManager.LoginAdapter(Process.GetCurrentProcess().MainWindowHandle, False)
                                        Catch
                                        End Try
                                    End If
                                    MerchantComposerManager.ShowMessage(message)
                                End If

                                ' When _MappingAdapter is set, ReflectAdapter is the last step and
                                ' any error from it is ignored; the Return then ends the callback.
                                If m_InfoImporter._MappingAdapter Then
                                    Try
                                        MerchantComposerManager.ReflectAdapter(MerchantComposerManager.AwakeAdapter(), 1)
                                    Catch
                                    End Try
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
        ''' Run-count counterpart of RecordValueState: each InitImporter call counts one run instead
        ''' of elapsed days.
        ''' </summary>
        Private Class CodeRepositoryMock
            ''' <summary>
            ''' Shared reference to the active instance, cleared by RunImporter.
            ''' </summary>
            Friend Shared productImporter As CodeRepositoryMock
            Friend _ErrorImporter As System.Threading.Timer
            Private exceptionImporter As StatusInitializerSerializer
            Private _InterceptorImporter As ComposerAdapter
            Friend collectionImporter As ProductImporterRecord
            Private strategyImporter As Boolean
            Private m_TestsImporter As Type

            ''' <summary>
            ''' Stops this instance's timer if it exists and clears the shared reference, so the run
            ''' check no longer fires through it.
            ''' </summary>
            Public Sub RunImporter()
                If _ErrorImporter IsNot Nothing Then
                    _ErrorImporter.Dispose()
                End If
                productImporter = Nothing
            End Sub

            Private m_BaseImporter As Byte() = New Byte(-1) {}
            Private m_TaskImporter As Byte() = New Byte(-1) {}

            ''' <summary>
            ''' Stores the limit settings, the persisted counter record and the type later handed to
            ''' NewAdapter. The two byte arrays replace the empty defaults.
            ''' </summary>
            Public Sub New(ByVal settings As StatusInitializerSerializer, ByVal counter As ComposerAdapter, ByVal ownerType As Type,
                           ByVal firstData As Byte(), ByVal secondData As Byte())
                exceptionImporter = settings
                _InterceptorImporter = counter
                m_TestsImporter = ownerType
                m_BaseImporter = firstData
                m_TaskImporter = secondData
            End Sub

            ''' <summary>
            ''' Timer callback that counts one run per invocation under the shared lock, then
            ''' persists the count with NewAdapter before testing the limit.
            ''' </summary>
            Friend Sub InitImporter(ByVal state As Object)
                Dim remainingRuns As Integer
                Dim message As String

                SyncLock MerchantComposerManager._TaskVisitor
                    _InterceptorImporter.exporterAdapter += 1
                    IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().NewResolver(_InterceptorImporter.exporterAdapter)
                    MerchantComposerManager.NewAdapter(_InterceptorImporter, m_TestsImporter, True, Nothing)

                    ' Greater-or-equal, unlike the day check: with invocationAdapter 5, the fifth
                    ' run already triggers.
                    If _InterceptorImporter.exporterAdapter >= exceptionImporter.invocationAdapter Then
                        ' Adds to the shared tally only once per instance, however often the
                        ' callback fires after the limit.
                        If Not strategyImporter Then
                            collectionImporter.proxyImporter += 1
                            strategyImporter = True
                        End If

                        ' Same rule as the day check. With m_DicAdapter set, the tally must reach
                        ' prototypeImporter; otherwise any hit suffices.
                        If exceptionImporter.m_DicAdapter AndAlso collectionImporter.prototypeImporter <= collectionImporter.proxyImporter _
                            OrElse Not exceptionImporter.m_DicAdapter AndAlso collectionImporter.proxyImporter > 0 Then
                            If exceptionImporter IsNot Nothing AndAlso exceptionImporter.m_TaskAdapter Then
                                IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().PushList(IntelliLock.Importers.GraphSearchDirection.Deactivated)
                            Else
                                IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().PushList(IntelliLock.Importers.GraphSearchDirection.EvaluationExpired)
                            End If

                            If IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().InterruptList() = IntelliLock.Importers.CimOperationFlags.HDD Then
                                IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().EnableList(IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().LogoutList())
                            End If

                            If IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().InterruptList() = IntelliLock.Importers.CimOperationFlags.ExternalAssembly Then
                                IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().FillList(IntelliLock.Stubs.PropertyVisitorStub.OrderResolver().LogoutList())
                            End If

                            ' Unlike SearchImporter, this dereferences the timer directly and has
                            ' no surrounding Try, so exceptions here escape the callback.
                            _ErrorImporter.Dispose()

                            If exceptionImporter._CustomerAdapter Then
                                ' Clamped the same way as the days: limit 5 and count 7 give -2,
                                ' which is shown as 0.
                                remainingRuns = exceptionImporter.invocationAdapter - _InterceptorImporter.exporterAdapter
                                If remainingRuns < 0 Then
                                    remainingRuns = 0
                                End If
                                message = exceptionImporter.filterAdapter
                                ' Uses its own three placeholder tokens for runs used, run limit
                                ' and runs remaining.
                                message = message.Replace(MerchantComposerManager.ConsumerVisitor.codeVisitor, _InterceptorImporter.exporterAdapter.ToString())
                                message = message.Replace(MerchantComposerManager.ConsumerVisitor.m_StateVisitor, exceptionImporter.invocationAdapter.ToString())
                                message = message.Replace(MerchantComposerManager.ConsumerVisitor._ContainerVisitor, remainingRuns.ToString())

                                If exceptionImporter._MappingAdapter Then
                                    If MerchantComposerManager.systemVisitor Then
                                        MerchantComposerManager.ExporterComposerEntry.m_InitializerImporter = New System.Threading.Timer(
                                            New TimerCallback(AddressOf New MerchantComposerManager.ExporterComposerEntry().ConcatImporter),
                                            Nothing, MerchantComposerManager.parserVisitor, 30000)
                                    End If
                                    Try
                                        MerchantComposerManager.LoginAdapter(Process.GetCurrentProcess().MainWindowHandle, False)
                                    Catch
                                    End Try
                                End If
                                MerchantComposerManager.ShowMessage(message)
                            End If

                            If exceptionImporter._MappingAdapter Then
                                Try
                                    MerchantComposerManager.ReflectAdapter(MerchantComposerManager.AwakeAdapter(), 1)
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End SyncLock
            End Sub
        End Class

        ''' <summary>
        ''' The LicenseProvider attribute makes LicenseManager.Validate consult
        ''' MerchantComposerManager, which derives from LicenseProvider, when this type is
        ''' validated.
        ''' </summary>
        <LicenseProvider(GetType(MerchantComposerManager))>
        Private Class ThreadImporter
            Private Sub FlushImporter()
                ' The type is resolved from a numeric token via ResolveTypeHandle.
                ' LicenseManager.Validate throws LicenseException when the provider supplies no
                ' valid license.
                System.ComponentModel.LicenseManager.Validate(Type.GetTypeFromHandle(TribeCleaner.Listeners.GlobalTemplateListener.ResolveTypeHandle(33554455)))
            End Sub
        End Class

        ''' <summary>
        ''' Minimal License holding an owner object and a key string; LicenseKey returns the key
        ''' unchanged.
        ''' </summary>
        Private Class CallbackListPolicy
            Inherits License

            Private m_RuleImporter As Object
            Private modelImporter As String

            Public Sub New(ByVal owner As Object, ByVal key As String)
                m_RuleImporter = owner
                modelImporter = key
            End Sub

            Public Overrides ReadOnly Property LicenseKey() As String
                Get
                    Return modelImporter
                End Get
            End Property

            ''' <summary>
            ''' Holds no resources, so Dispose does nothing.
            ''' </summary>
            Public Overrides Sub Dispose()
            End Sub
        End Class

        ''' <summary>
        ''' RSA subclass that stores the modulus, exponents and CRT parts as ErrorImporterRecord
        ''' values. It exposes the raw public and private operations and a signature check.
        ''' </summary>
        Friend Class ReponseIssuerList
            Inherits RSA

            Private Const eventImporter As Integer = 1
            ''' <summary>
            ''' Leading-byte count used in InstantiateImporter's length check: 2 + 32 = 34 bytes
            ''' must follow the zero separator, 18 prefix bytes plus a 16-byte hash.
            ''' </summary>
            Private Const _MappingImporter As Integer = 2
            ''' <summary>
            ''' 18-byte prefix that every accepted signature block must carry right after the
            ''' separator.
            ''' </summary>
            Friend Shared systemImporter As Byte()
            ''' <summary>
            ''' Modulus length in bytes. Inputs to both key operations must be exactly this long,
            ''' and outputs are left-padded to it.
            ''' </summary>
            Friend _ParserImporter As Integer
            Friend proccesorImporter As ErrorImporterRecord
            Friend _IteratorImporter As ErrorImporterRecord
            Friend m_WorkerImporter As ErrorImporterRecord
            Friend registryImporter As ErrorImporterRecord
            Friend advisorImporter As ErrorImporterRecord
            Friend m_CustomerImporter As ErrorImporterRecord
            Friend publisherImporter As ErrorImporterRecord
            Friend m_AttributeImporter As ErrorImporterRecord

            Public Sub New()
                ' default to 2048 bit
                _ParserImporter = 256
            End Sub

            ''' <summary>
            ''' Integer division turns bits into bytes: 1024 gives 128. A size that is not a
            ''' multiple of 8 is truncated, so 1025 also gives 128.
            ''' </summary>
            Public Sub New(ByVal keySize As Integer)
                _ParserImporter = keySize \ 8
            End Sub

            ''' <summary>
            ''' Resets every key component first, so components missing from the XML stay Nothing
            ''' instead of keeping values from an earlier key.
            ''' </summary>
            Public Overrides Sub FromXmlString(ByVal xml As String)
                Dim textReader As New StringReader(xml)
                Dim reader As New XmlTextReader(textReader)

                m_AttributeImporter = Nothing
                publisherImporter = Nothing
                m_CustomerImporter = Nothing
                advisorImporter = Nothing
                registryImporter = Nothing
                m_WorkerImporter = Nothing
                _IteratorImporter = Nothing
                proccesorImporter = Nothing

                Do
                    ' MoveToContent skips whitespace, comments and processing instructions, so
                    ' only elements, end tags and end of input reach this Select.
                    Select Case reader.MoveToContent()
                        ' End of input ends parsing, even if some components were never found.
                        Case XmlNodeType.None
                            Return
                        Case XmlNodeType.Element
                            Dim elementName As String = reader.Name

                            ' Each PopImporter call compares the element name case-insensitively.
                            ' The first match reads the base64 text into its field and restarts
                            ' the loop.
                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11134), proccesorImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11152), _IteratorImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11172), m_WorkerImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11178), registryImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11184), advisorImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11192), m_CustomerImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(11200), publisherImporter) Then
                                Continue Do
                            End If

                            If PopImporter(reader, elementName, IntelliLock.Records.ObjectImporterRecord.SortVisitor(6048), m_AttributeImporter) Then
                                Continue Do
                            End If

                            ' An unrecognized element has its text read and discarded, so unknown
                            ' elements are skipped.
                            reader.ReadString()
                        Case XmlNodeType.EndElement
                            reader.ReadEndElement()
                        ' Any other content node, such as top-level text, rejects the whole XML.
                        Case Else
                            Throw New ArgumentException()
                    End Select
                Loop
            End Sub

            ''' <summary>
            ''' Modulus and exponent are always replaced. Each private component is cleared when
            ''' absent, so importing a public-only key removes private parts left from an earlier
            ''' import.
            ''' </summary>
            Public Overrides Sub ImportParameters(ByVal parameters As RSAParameters)
                proccesorImporter = New ErrorImporterRecord(parameters.Modulus)
                _IteratorImporter = New ErrorImporterRecord(parameters.Exponent)

                If Not Object.ReferenceEquals(parameters.P, Nothing) Then
                    m_WorkerImporter = New ErrorImporterRecord(parameters.P)
                Else
                    m_WorkerImporter = Nothing
                End If

                If Not Object.ReferenceEquals(parameters.Q, Nothing) Then
                    registryImporter = New ErrorImporterRecord(parameters.Q)
                Else
                    registryImporter = Nothing
                End If

                If Not Object.ReferenceEquals(parameters.DP, Nothing) Then
                    advisorImporter = New ErrorImporterRecord(parameters.DP)
                Else
                    advisorImporter = Nothing
                End If

                If Not Object.ReferenceEquals(parameters.DQ, Nothing) Then
                    m_CustomerImporter = New ErrorImporterRecord(parameters.DQ)
                Else
                    m_CustomerImporter = Nothing
                End If

                If Not Object.ReferenceEquals(parameters.InverseQ, Nothing) Then
                    publisherImporter = New ErrorImporterRecord(parameters.InverseQ)
                Else
                    publisherImporter = Nothing
                End If

                If Not Object.ReferenceEquals(parameters.D, Nothing) Then
                    m_AttributeImporter = New ErrorImporterRecord(parameters.D)
                Else
                    m_AttributeImporter = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Private export dereferences all six private components, so it requires a key that
            ''' was loaded with them.
            ''' </summary>
            Public Overrides Function ExportParameters(ByVal includePrivateParameters As Boolean) As RSAParameters
                Dim parameters As RSAParameters = New RSAParameters()

                parameters.Modulus = proccesorImporter.SetImporter()
                parameters.Exponent = _IteratorImporter.SetImporter()

                If includePrivateParameters Then
                    parameters.P = m_WorkerImporter.SetImporter()
                    parameters.Q = registryImporter.SetImporter()
                    parameters.DP = advisorImporter.SetImporter()
                    parameters.DQ = m_CustomerImporter.SetImporter()
                    parameters.InverseQ = publisherImporter.SetImporter()
                    parameters.D = m_AttributeImporter.SetImporter()
                End If
                Return parameters
            End Function

            ''' <summary>
            ''' Public-key operation. The input must be exactly the key length and numerically below
            ''' the modulus, and the result is left-padded back to the key length.
            ''' </summary>
            Public Function InvokeImporter(ByVal data As Byte()) As Byte()
                If data.Length <> _ParserImporter Then _
                    Throw New ArgumentException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11220))
                ' Checks that a key has been loaded before the value is compared with the modulus.
                If Object.ReferenceEquals(proccesorImporter, Nothing) Then _
                    Throw New ArgumentException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11292))
                Dim value As New ErrorImporterRecord(data)

                If value >= proccesorImporter Then _
                    Throw New ArgumentException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11318))
                ' AssetImporter combines the value with the public exponent and the modulus, and
                ' SetImporter turns the result back into bytes.
                value = value.AssetImporter(_IteratorImporter, proccesorImporter)
                Dim result As Byte() = value.SetImporter()

                Return ChangeImporter(result, _ParserImporter)
            End Function

            ''' <summary>
            ''' Private-key counterpart of InvokeImporter. It uses the private exponent, so it fails
            ''' unless D was loaded.
            ''' </summary>
            Public Function DefineImporter(ByVal data As Byte()) As Byte()
                If data.Length <> _ParserImporter Then _
                    Throw New ArgumentException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11220))
                If Object.ReferenceEquals(m_AttributeImporter, Nothing) Then _
                    Throw New ArgumentException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11364))
                Dim value As New ErrorImporterRecord(data)

                If value >= proccesorImporter Then _
                    Throw New ArgumentException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11318))
                value = value.AssetImporter(m_AttributeImporter, proccesorImporter)
                Dim result As Byte() = value.SetImporter()

                Return ChangeImporter(result, _ParserImporter)
            End Function

            ''' <summary>
            ''' Accepts only a block that decodes to 0, 1, then bytes of 255, then a 0 separator,
            ''' the 18-byte prefix and the 16-byte hash. Any deviation returns False.
            ''' </summary>
            Public Function InstantiateImporter(ByVal hash As Byte(), ByVal signature As Byte()) As Boolean
                ' A wrong-length signature returns False here instead of throwing from
                ' InvokeImporter's length check.
                Dim signatureLength As Integer = signature.Length

                ' not a sig of appropriate length
                If signatureLength <> _ParserImporter Then
                    Return False
                End If
                Dim decoded As Byte() = InvokeImporter(signature)
                ' Decoding always yields at least the key length in bytes because of
                ' ChangeImporter's padding, so indexes 0 and 1 exist.
                If decoded(0) <> 0 OrElse decoded(1) <> 1 Then
                    ' bad padding
                    Return False
                End If

                Dim decodedLength As Integer = decoded.Length

                ' Padding bytes must all be 255 until the first 0. Reaching the end without a 0
                ' falls through to the final False.
                For r As Integer = 2 To decodedLength - 2
                    Dim current As Byte = decoded(r)

                    If current = 0 Then
                        r += 1
                        ' Example with a 256-byte key: if the separator sits at index 221, r
                        ' becomes 222 and 256 - 222 = 34 bytes remain, which is the only accepted
                        ' length.
                        Dim restLength As Integer = decodedLength - r

                        If restLength <> _MappingImporter + 32 Then
                            Return False
                        End If
                        ' The byte 13 positions past the separator must be 5. It is then
                        ' overwritten with 0 in the decoded buffer, so the prefix comparison below
                        ' sees 0 there.
                        If decoded(r + 13) <> 5 Then
                            Return False
                        End If

                        decoded(r + 13) = 0
                        If Not QueryImporter(decoded, r, systemImporter, 0, 18) Then
                            Return False
                        End If
                        ' The last 16 bytes must equal the supplied hash exactly.
                        Return QueryImporter(decoded, r + 18, hash, 0, 16)
                    ElseIf current <> 255 Then
                        Return False
                    End If
                Next

                Return False
            End Function

            ''' <summary>
            ''' Hashes the data with CollectVisitor and checks the signature against that hash.
            ''' </summary>
            Public Function PatchImporter(ByVal data As Byte(), ByVal signature As Byte()) As Boolean
                Dim hash As Byte() = IntelliLock.Records.ObjectImporterRecord.CollectVisitor(data)

                Return InstantiateImporter(hash, signature)
            End Function

            ''' <summary>
            ''' The RSA base-class entry points map straight to the raw public and private
            ''' operations.
            ''' </summary>
            Public Overrides Function EncryptValue(ByVal rgb As Byte()) As Byte()
                Return InvokeImporter(rgb)
            End Function

            Public Overrides Function DecryptValue(ByVal rgb As Byte()) As Byte()
                Return DefineImporter(rgb)
            End Function

            Public Overrides ReadOnly Property KeyExchangeAlgorithm() As String
                Get
                    Return IntelliLock.Records.ObjectImporterRecord.SortVisitor(11406)
                End Get
            End Property

            Public Overrides ReadOnly Property SignatureAlgorithm() As String
                Get
                    Return IntelliLock.Records.ObjectImporterRecord.SortVisitor(11440)
                End Get
            End Property

            ''' <summary>
            ''' Reports the size fixed at construction; setting it always throws, so the key length
            ''' cannot change afterwards.
            ''' </summary>
            Public Overrides Property KeySize() As Integer
                Get
                    Return _ParserImporter * 8
                End Get

                Set(ByVal value As Integer)
                    Throw New ArgumentException()
                End Set
            End Property

            ''' <summary>
            ''' Drops every key component reference; afterwards the key operations and
            ''' ExportParameters fail until a key is loaded again.
            ''' </summary>
            Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                m_AttributeImporter = Nothing
                publisherImporter = Nothing
                m_CustomerImporter = Nothing
                advisorImporter = Nothing
                registryImporter = Nothing
                m_WorkerImporter = Nothing
                _IteratorImporter = Nothing
                proccesorImporter = Nothing
            End Sub

            ''' <summary>
            ''' Compares count bytes starting at the two offsets. It has no bounds checks of its
            ''' own, so short arrays throw IndexOutOfRangeException.
            ''' </summary>
            Private Function QueryImporter(ByVal first As Byte(), ByVal firstOffset As Integer, ByVal second As Byte(), ByVal secondOffset As Integer,
                                           ByVal count As Integer) As Boolean
                Dim r As Integer = 0

                While r < count
                    If first(r + firstOffset) <> second(r + secondOffset) Then
                        Return False
                    End If
                    r += 1
                End While
                Return True
            End Function

            ''' <summary>
            ''' Left-pads with zeros to the requested length, keeping the big-endian value
            ''' unchanged. Longer or equal input is returned as is, not truncated.
            ''' </summary>
            Friend Function ChangeImporter(ByVal data As Byte(), ByVal length As Integer) As Byte()
                Dim dataLength As Integer = data.Length

                If dataLength >= length Then
                    Return data
                End If
                Dim padded As Byte() = New Byte(length - 1) {}
                Dim padding As Integer = length - dataLength
                Dim r As Integer = 0
                While r < padding
                    padded(r) = 0
                    r += 1
                End While
                ' Example: 254 data bytes and length 256 give padding 2, so the data lands at
                ' indexes 2 through 255.
                Array.Copy(data, 0, padded, padding, dataLength)
                Return padded
            End Function

            ''' <summary>
            ''' Returns True only when the element name matches; only then is the element's text
            ''' consumed and target replaced.
            ''' </summary>
            Private Function PopImporter(ByVal reader As XmlReader, ByVal elementName As String, ByVal expectedName As String,
                                         ByRef target As ErrorImporterRecord) As Boolean
                If String.Compare(elementName, expectedName, True) <> 0 Then
                    Return False
                End If
                Dim text As String = reader.ReadString()
                ' Convert.FromBase64String throws FormatException on malformed text, which aborts
                ' FromXmlString.
                Dim bytes As Byte() = Convert.FromBase64String(text)
                Dim value As New ErrorImporterRecord(bytes)

                target = value

                Return True
            End Function

            Shared Sub New()
                systemImporter = New Byte(17) {48, 32, 48, 12, 6, 8, 42, 134, 72, 134, 247, 13, 2, 0, 5, 0, 4, 16}
            End Sub
        End Class

        Partial Friend Class ErrorImporterRecord
            ''' <summary>
            ''' Magnitude as 32-bit words, least significant word first. rulesImporter is the count
            ''' of words in use and can be smaller than the array.
            ''' </summary>
            Private m_WrapperImporter As UInt32()
            Private rulesImporter As UInt32 = 1

            ''' <summary>
            ''' The sign argument is ignored. The result is zero-filled with length words marked as
            ''' used.
            ''' </summary>
            Public Sub New(ByVal sign As AccountImporter, ByVal length As UInt32)
                m_WrapperImporter = New UInt32(CInt(length) - 1) {}
                rulesImporter = length
            End Sub

            Public Sub New(ByVal other As ErrorImporterRecord)
                m_WrapperImporter = DirectCast(other.m_WrapperImporter.Clone(), UInt32())
                rulesImporter = other.rulesImporter
            End Sub

            ''' <summary>
            ''' Copies other's used words into a larger zero-filled buffer, so length must be at
            ''' least other.rulesImporter.
            ''' </summary>
            Public Sub New(ByVal other As ErrorImporterRecord, ByVal length As UInt32)
                m_WrapperImporter = New UInt32(CInt(length) - 1) {}

                For o As UInt32 = 0 To other.rulesImporter - 1UI
                    m_WrapperImporter(o) = other.m_WrapperImporter(o)
                Next

                rulesImporter = other.rulesImporter
            End Sub

            ''' <summary>
            ''' Reads big-endian bytes. Full 4-byte groups are taken from the end, and any 1 to 3
            ''' leading bytes form the top word. Example: {1,2,3,4,5} gives word 0 = &amp;H02030405
            ''' and word 1 = 1.
            ''' </summary>
            Public Sub New(ByVal bytes As Byte())
                ' Word count is bytes divided by 4, rounded up by the leftover check: 5 bytes give
                ' 1 + 1 = 2 words.
                rulesImporter = CType(bytes.Length >> 2, UInt32)
                Dim leftover As Integer = bytes.Length And 3

                If leftover <> 0 Then
                    rulesImporter += 1UI
                End If
                m_WrapperImporter = New UInt32(CInt(rulesImporter) - 1) {}

                Dim o As Integer = bytes.Length - 1
                Dim p As Integer = 0

                While o >= 3
                    m_WrapperImporter(p) = (CType(bytes(o - 3), UInt32) << 24) Or (CType(bytes(o - 2), UInt32) << 16) _
                        Or (CType(bytes(o - 1), UInt32) << 8) Or bytes(o)
                    o -= 4
                    p += 1
                End While

                Select Case leftover
                    Case 1
                        m_WrapperImporter(rulesImporter - 1UI) = bytes(0)
                    Case 2
                        m_WrapperImporter(rulesImporter - 1UI) = (CType(bytes(0), UInt32) << 8) Or bytes(1)
                    Case 3
                        m_WrapperImporter(rulesImporter - 1UI) = (CType(bytes(0), UInt32) << 16) Or (CType(bytes(1), UInt32) << 8) _
                            Or bytes(2)
                End Select
                PostImporter()
            End Sub

            ''' <summary>
            ''' rulesImporter keeps its field default of 1, so the single word counts as used.
            ''' </summary>
            Public Sub New(ByVal value As UInt32)
                m_WrapperImporter = New UInt32(0) {value}
            End Sub

            ''' <summary>
            ''' Low 32 bits go into word 0 and high 32 bits into word 1, matching the
            ''' least-significant-first order.
            ''' </summary>
            Public Sub New(ByVal value As UInt64)
                m_WrapperImporter = New UInt32(1) {CUInt(value And &HFFFFFFFFUL), CUInt(value >> 32)}
                rulesImporter = 2
                PostImporter()
            End Sub

            Public Shared Widening Operator CType(ByVal value As UInt32) As ErrorImporterRecord
                Return New ErrorImporterRecord(value)
            End Operator

            ''' <summary>
            ''' Negative integers cannot be represented and are rejected instead of wrapping to a
            ''' large unsigned value.
            ''' </summary>
            Public Shared Widening Operator CType(ByVal value As Integer) As ErrorImporterRecord
                If value < 0 Then
                    Throw New ArgumentOutOfRangeException(IntelliLock.Records.ObjectImporterRecord.SortVisitor(11528))
                End If
                Return New ErrorImporterRecord(CType(value, UInt32))
            End Operator

            Public Shared Widening Operator CType(ByVal value As UInt64) As ErrorImporterRecord
                Return New ErrorImporterRecord(value)
            End Operator

            ''' <summary>
            ''' A zero operand returns a copy of the other one, so the result never shares storage
            ''' with an input.
            ''' </summary>
            Public Shared Operator +(ByVal left As ErrorImporterRecord, ByVal right As ErrorImporterRecord) As _
                ErrorImporterRecord
                If left = 0UI Then
                    Return New ErrorImporterRecord(right)
                End If
                If right = 0UI Then
                    Return New ErrorImporterRecord(left)
                End If
                Return PageImporter.OrderImporter(left, right)
            End Operator

            ''' <summary>
            ''' Only non-negative results are allowed. Subtracting from zero, or a larger value from
            ''' a smaller one, throws ArithmeticException.
            ''' </summary>
            Public Shared Operator -(ByVal left As ErrorImporterRecord, ByVal right As ErrorImporterRecord) As _
                ErrorImporterRecord
                If right = 0UI Then
                    Return New ErrorImporterRecord(left)
                End If
                If left = 0UI Then
                    Throw New ArithmeticException()
                End If

                Select Case PageImporter.CountImporter(left, right)
                    Case AccountImporter.Zero
                        ' Equal operands give zero through the Integer widening conversion.
                        Return 0
                    Case AccountImporter.Positive
                        Return PageImporter.RestartImporter(left, right)
                    Case AccountImporter.Negative
                        Throw New ArithmeticException()
                    Case Else
                        Throw New Exception()
                End Select
            End Operator

            ''' <summary>
            ''' A positive divisor returns ForgotImporter's result directly. A negative one passes
            ''' its magnitude and negates the result, so divisor -5 calls ForgotImporter with 5 and
            ''' returns its negative.
            ''' </summary>
            Public Shared Operator Mod(ByVal value As ErrorImporterRecord, ByVal divisor As Integer) As Integer
                If divisor > 0 Then
                    Return CInt(PageImporter.ForgotImporter(value, CType(divisor, UInt32)))
                End If

                Return -CInt(PageImporter.ForgotImporter(value, CType(-divisor, UInt32)))
            End Operator
        End Class
    End Class
End Namespace

' Builds separator-joined text from values and checks product keys packed as a length-prefixed
' user name followed by key bytes. PrototypePage accumulates text in eventPage, adding a separator
' before each value after the first. ComparatorPrototypePage holds many settings fields with
' defaults and two key checks that split the input buffer the same way and hand the parts to
' CustomerServiceResolver.OrderPage. ManagePage first builds a shared ObserverPrototypePage from a
' decrypted embedded resource and reuses it on later calls.
Imports System.IO
Imports System.Security.Cryptography
Imports IntelliLock.Shared

Namespace IntelliLock.Resolver
    Partial Friend Class CustomerServiceResolver
        Inherits System.ComponentModel.LicenseProvider

        Partial Friend Class PrototypePage
            Private eventPage As String

            ''' <summary>
            ''' Adds the separator only when the buffer already has text, so the first appended
            ''' string has no leading separator.
            ''' </summary>
            Friend Sub RunPage(ByVal e As String)
                If Me.eventPage.Length > 0 Then
                    Me.eventPage &= TestsCustomer.CompareCustomer(796)
                End If
                Me.eventPage &= e
            End Sub

            ''' <summary>
            ''' Always adds the separator first, then formats the value by its runtime type. For
            ''' example, an Integer 42 appends the separator followed by "42".
            ''' </summary>
            Friend Sub SortPage(ByVal e As Object)
                Me.eventPage &= TestsCustomer.CompareCustomer(796)
                If TypeOf e Is Integer Then
                    Me.eventPage &= DirectCast(e, Integer).ToString
                ElseIf TypeOf e Is Date Then
                    ' The year, month and day are each formatted with a looked-up format string
                    ' and joined without separators.
                    Me.eventPage &= DirectCast(e, Date).Year.ToString(TestsCustomer.CompareCustomer(800)) & DirectCast(e, Date).Month.ToString(TestsCustomer.CompareCustomer(804)) & DirectCast(e, Date).Day.ToString(TestsCustomer.CompareCustomer(804))
                ElseIf TypeOf e Is ULong Then
                    Me.eventPage &= DirectCast(e, ULong).ToString
                ElseIf TypeOf e Is String Then
                    Me.eventPage &= (CStr(e)).ToString
                ElseIf TypeOf e Is Boolean Then
                    ' A Boolean appends one of two looked-up strings instead of its own ToString
                    ' text.
                    If DirectCast(e, Boolean) Then
                        Me.eventPage &= TestsCustomer.CompareCustomer(392)
                    Else
                        Me.eventPage &= TestsCustomer.CompareCustomer(808)
                    End If
                Else
                    ' Any type not handled above throws, so callers may only pass Integer, Date,
                    ' ULong, String or Boolean.
                    Throw New Exception(TestsCustomer.CompareCustomer(812))
                End If
            End Sub
        End Class

        Partial Friend Class ComparatorPrototypePage
            ''' <summary>
            ''' Settings fields with their starting values; only the members shown here read
            ''' _WrapperPage.
            ''' </summary>
            Friend _MerchantPage As String = ""

            ''' <summary>
            ''' Shared across all instances and filled on first use by ManagePage, so the resource
            ''' is decrypted once per process.
            ''' </summary>
            Friend Shared _WrapperPage As ObserverPrototypePage
            Friend _RecordPage As ArrayList = New ArrayList
            Friend _SerializerPage As Boolean = True
            Friend registryPage As Boolean = True
            Friend _AuthenticationPage As String = ""
            Friend _AttributePage As String = ""
            Friend m_CallbackPage As Boolean = True
            Friend _AnnotationPage As Boolean = True
            Friend connectionPage As Boolean
            Friend _SpecificationPage As String = ""
            Friend _InitializerPage As Boolean
            Friend _WriterPage As Boolean
            Friend m_ThreadPage As Boolean = True
            Friend _RolePage As String = TestsCustomer.CompareCustomer(816)
            Friend creatorPage As Integer = 28
            Friend serverPage As String = HelperCustomer.m_BroadcasterCustomer
            Friend _ExpressionPage As Integer = 5
            Friend _ImporterPage As Integer = 31
            ''' <summary>
            ''' Set when each instance is created, one day after the current local time.
            ''' </summary>
            Friend _CandidatePage As Date = Date.Now.AddDays(1)
            Friend _ObjectPage As Boolean
            Friend instancePage As Integer = 20
            Friend m_FacadePage As Boolean
            Friend _ProducerPage As Integer = 10
            Friend m_CollectionPage As Integer = 60
            Friend m_ParamsPage As Integer = 1
            Friend mockPage As Boolean = True
            Friend m_FilterPage As Boolean = True
            Friend _ParamPage As Boolean
            Friend m_TemplatePage As Boolean = True
            Friend _IssuerPage As Boolean
            Friend _RequestPage As Boolean = True
            Friend _PropertyPage As Boolean = True
            Friend _ReaderPage As Boolean = True
            Friend m_InvocationPage As Boolean = True
            Friend schemaPage As Boolean = True
            Friend _FactoryPage As Boolean = True
            Friend valuePage As Boolean = True
            Friend interceptorPage As Boolean = True
            Friend m_BridgePage As Boolean = True
            Friend m_ComposerPage As Boolean = True
            Friend productPage As Boolean = True
            Friend m_ConfigurationPage As Boolean
            Friend m_ListenerPage As Boolean = True
            Friend _AdvisorPage As String = TestsCustomer.CompareCustomer(820)
            Friend valPage As String = TestsCustomer.CompareCustomer(824)
            Friend m_FieldPage As String = TestsCustomer.CompareCustomer(828)
            Friend predicatePage As String = TestsCustomer.CompareCustomer(832)
            Friend algoPage As String = TestsCustomer.CompareCustomer(836)
            Friend parserPage As String = TestsCustomer.CompareCustomer(840)
            Friend m_InfoPage As Boolean
            Friend _ComparatorPage As String = TestsCustomer.CompareCustomer(844)
            Friend m_ManagerPage As Boolean
            Friend resolverPage As String = TestsCustomer.CompareCustomer(848)
            Friend m_ObserverPage As String = TestsCustomer.CompareCustomer(852)
            Friend regPage As String = TestsCustomer.CompareCustomer(856)
            Friend m_StubPage As String = TestsCustomer.CompareCustomer(860)
            Friend m_ContextPage As Boolean
            Friend _ExceptionPage As Boolean = True
            Friend _ProccesorPage As Boolean
            Friend _ParameterPage As Boolean
            Friend _MapperPage As Integer
            Friend basePage As Integer = 90
            Friend _ConfigPage As String = ""
            Friend rulesPage As Boolean
            Friend itemPage As Boolean
            Friend m_TaskPage As Boolean
            Friend m_HelperPage As String = TestsCustomer.CompareCustomer(864)
            Friend utilsPage As Boolean
            Friend _ClientPage As New Hashtable
            Friend _AccountPage As Boolean
            Friend m_IdentifierPage As Boolean
            Friend _StrategyPage As Boolean
            Friend policyPage As Boolean
            Friend methodPage As Boolean

            ''' <summary>
            ''' The buffer starts with a four-byte length, followed by that many user-name bytes,
            ''' and every remaining byte is the key. The check itself is done by OrderPage against a
            ''' value built by IncludePage.
            ''' </summary>
            Friend Function RatePage(ByVal e() As Byte) As Boolean
                'This function tests, if the supplied product key is a valid one
                Try
                    Dim stream As New MemoryStream(e)
                    Dim reader As New BinaryReader(stream)
                    stream.Position = 0
                    Dim UserName() As Byte = reader.ReadBytes(reader.ReadInt32)
                    ' Key length is the total minus the four-byte prefix minus the name. For
                    ' example, a 20-byte buffer with prefix 6 gives a 6-byte name and a 10-byte
                    ' key.
                    Dim key() As Byte = reader.ReadBytes(CInt(stream.Length - 4 - UserName.Length))
                    reader.Close()

                    If CustomerServiceResolver.OrderPage(CustomerServiceResolver.IncludePage(TestsCustomer.CompareCustomer(412), 2048), key, UserName) Then
                        'product key is valid
                        Return True
                    End If

                    'product key is invalid
                    Return False
                Catch
                    ' Any parsing error, such as a short buffer or a negative length prefix, makes
                    ' the key count as invalid instead of throwing.
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' Reads one chunk at offset: a single length byte, then that many bytes, so a chunk
            ''' holds at most 255 bytes. If data(offset) is 3, three bytes are copied and offset
            ''' advances by 4. A length byte of 0 gives an empty chunk.
            ''' </summary>
            Private Shared Function AssetPage(ByRef offset As Integer, ByVal data() As Byte) As Byte()
                'reads a data chunk with 1 byte size information
                Dim len As Integer = CInt(data(offset))
                Dim chunk(len - 1) As Byte
                Array.Copy(data, offset + 1, chunk, 0, chunk.Length)
                offset += 1 + chunk.Length
                Return chunk
            End Function

            Friend Shared Function ManagePage(ByVal e() As Byte) As Boolean
                Dim stream As MemoryStream
                Dim reader As BinaryReader

                Try
                    Try
                        If _WrapperPage Is Nothing Then
                            'here we load the encrypted resource
                            reader = New BinaryReader(System.Type.GetTypeFromHandle(TribeCleaner.Listeners.GlobalTemplateListener.GetTypeHandle(33554449)).Assembly.GetManifestResourceStream(TestsCustomer.CompareCustomer(868)))
                            reader.BaseStream.Position = 0
                            ' Reads the whole resource stream into memory before decrypting.
                            Dim enkey As Byte() = reader.ReadBytes(CInt(reader.BaseStream.Length))

                            'Decrypt the encrypted Resource
                            Dim __PageKeyl As Byte() = New Byte(31) {}
                            Dim _PageKeyIV As Byte() = New Byte(15) {}
                            ' The algorithm comes from WriteCustomer and is switched to CBC, so
                            ' the resource must have been encrypted in CBC mode with the same key
                            ' and IV.
                            Dim algorithm As SymmetricAlgorithm = TestsCustomer.WriteCustomer()
                            algorithm.Mode = CipherMode.CBC
                            Dim dec As ICryptoTransform = algorithm.CreateDecryptor(__PageKeyl, _PageKeyIV)
                            Dim decryptedStream As New MemoryStream
                            Dim cryptoStream As New CryptoStream(decryptedStream, dec, CryptoStreamMode.Write)
                            cryptoStream.Write(enkey, 0, enkey.Length)
                            ' Flushing processes and unpads the last block. Without it, ToArray
                            ' would miss the final decrypted bytes.
                            cryptoStream.FlushFinalBlock()
                            Dim data() As Byte = decryptedStream.ToArray()

                            decryptedStream.Close()
                            cryptoStream.Close()
                            reader.Close()

                            ' The instance is assigned before the chunks are read, so it is no
                            ' longer Nothing even if reading a chunk below throws.
                            _WrapperPage = New ObserverPrototypePage(1024)

                            'Read data from decrypted resource
                            Dim offset As Integer = 0
                            ' The chunks are read in a fixed order, so the field each chunk fills
                            ' depends on its position in the decrypted data.
                            _WrapperPage._FactoryModel = New AdvisorModel(AssetPage(offset, data))
                            _WrapperPage.m_ValueModel = New AdvisorModel(AssetPage(offset, data))
                            ' More chunks are read only while at least two bytes remain. A
                            ' resource holding just two chunks leaves the other six models unset.
                            If offset < data.Length - 1 Then
                                _WrapperPage._InterceptorModel = New AdvisorModel(AssetPage(offset, data))
                                _WrapperPage.m_BridgeModel = New AdvisorModel(AssetPage(offset, data))
                                _WrapperPage.m_MethodModel = New AdvisorModel(AssetPage(offset, data))
                                _WrapperPage.m_ComposerModel = New AdvisorModel(AssetPage(offset, data))
                                _WrapperPage.productModel = New AdvisorModel(AssetPage(offset, data))
                                _WrapperPage.m_ListenerModel = New AdvisorModel(AssetPage(offset, data))
                            End If
                        End If
                    Catch 'errors can be caused, e.g. if the resource is not found
                    End Try
                    ' This check comes after the load attempt, so a Nothing argument still
                    ' triggers the one-time resource load.
                    If e Is Nothing Then Return False

                    stream = New MemoryStream(e)
                    reader = New BinaryReader(stream)
                    stream.Position = 0
                    ' The split matches RatePage: a four-byte name length, the name, and then the
                    ' rest as the key.
                    Dim UserName() As Byte = reader.ReadBytes(reader.ReadInt32)
                    Dim key() As Byte = reader.ReadBytes(CInt(stream.Length - 4 - UserName.Length))
                    reader.Close()

                    ' If the resource could not be loaded, _WrapperPage may still be Nothing here,
                    ' and the result then depends on how OrderPage handles it.
                    If CustomerServiceResolver.OrderPage(_WrapperPage, key, UserName) Then
                        'product key is valid
                        Return True
                    End If

                    'product key is invalid
                    Return False
                Catch
                    Return False
                End Try
            End Function

        End Class
    End Class
End Namespace

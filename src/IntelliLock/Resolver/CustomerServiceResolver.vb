' Acts as a LicenseProvider that also holds a xorshift random generator, a helper that finds the
' licensed assembly's folder, a helper that turns text into hex, and two floating-license clients.
' The generator's four state words belong to each instance: Reseed sets them, and every Next
' method advances them one step per word drawn. ResetCustomer and SortCustomer each send a nonce
' and a machine id to a server and check that the reply echoes the nonce. On success they hand the
' license id, slot and interval to an object driven by a repeating timer; on failure they set
' status and, unless silent, go through LoginCustomer or CheckCustomer. AssetCustomer loads or
' recomputes cached machine identifiers once per process, guarded by shared flags.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports IntelliLock.[Shared]
Imports TribeCleaner.Identifiers
Imports TribeCleaner.Serialization
Imports System.ServiceModel
Imports System.Threading


Namespace IntelliLock.Resolver
Partial Friend Class CustomerServiceResolver
    Inherits LicenseProvider

    ''' <summary>
    ''' When RemoveCustomer() returns this value, AssetCustomer ignores any stored identifiers and
    ''' recomputes them.
    ''' </summary>
    Private Const registryCustomer As Integer = 1718264361
    ''' <summary>
    ''' Scales a 31-bit value into [0, 1): the largest, 2147483647, maps to about 0.9999999995.
    ''' </summary>
    Private Const InverseOf2Pow31 As Double = 4.656612873077393E-10
    ''' <summary>
    ''' Scales a full 32-bit word into [0, 1); used only on DrawInRange's wide-span path.
    ''' </summary>
    Private Const InverseOf2Pow32 As Double = 2.3283064365386963E-10
    ''' <summary>
    ''' Reseed resets the second, third and fourth state words to these three fixed
    ''' values, so equal seeds always give equal sequences.
    ''' </summary>
    Private Const SeedStateY As UInteger = 842502087UI
    Private Const SeedStateZ As UInteger = 3579807591UI
    Private Const SeedStateW As UInteger = 273326509UI
    ''' <summary>
    ''' Start value of m_BitMask after a refill, so NextBool reads bits from the most significant
    ''' down.
    ''' </summary>
    Private Const TopBit As UInteger = 2147483648UI
    ''' <summary>
    ''' Four words of xorshift state; every Next method shifts X&lt;-Y&lt;-Z&lt;-W and computes the
    ''' new W from the old X and W, so all draws from one instance share a single sequence.
    ''' </summary>
    Private m_StateX As UInteger
    Private m_StateY As UInteger
    Private m_StateZ As UInteger
    Private m_StateW As UInteger
    ''' <summary>
    ''' Last word drawn by NextBool; its 32 bits are handed out one per call before a new word is
    ''' drawn.
    ''' </summary>
    Private m_BitWord As UInteger
    ''' <summary>
    ''' Time of the previous StopCustomer tick, compared with the current tick.
    ''' </summary>
    Private Shared m_AccountCustomer As DateTime
    ''' <summary>
    ''' Set once the ProcessExit handler is attached, so repeated SortCustomer calls attach
    ''' RunCustomer only once.
    ''' </summary>
    Private Shared _IdentifierCustomer As Boolean
    Private Shared _CollectionCustomer As String
    Private Shared _StrategyCustomer As String
    Private Shared paramsCustomer As String
    ''' <summary>
    ''' Starts empty and keeps its last value when AssetCustomer finds no replacement among
    ''' _MethodCustomer, m_ResolverCustomer and interceptorCustomer.
    ''' </summary>
    Private Shared policyCustomer As String = ""
    ''' <summary>
    ''' Set by the first AssetCustomer run; later calls do nothing unless force is True.
    ''' </summary>
    Private Shared mockCustomer As Boolean
    ''' <summary>
    ''' Guarded by _TemplateCustomer so the QueuePage timer and DeleteProxy handler are set up at
    ''' most once.
    ''' </summary>
    Private Shared _FilterCustomer As Boolean
    Private Shared _TemplateCustomer As New Object
    ''' <summary>
    ''' Set by ManageCustomer so the handler is removed only on its first call.
    ''' </summary>
    Private Shared requestCustomer As Boolean
    ''' <summary>
    ''' When True, the failure handlers start the DisableModel timer with _ReaderCustomer as its
    ''' first delay in milliseconds.
    ''' </summary>
    Friend Shared propertyCustomer As Boolean
    Friend Shared _ReaderCustomer As Integer
    Private Shared interceptorCustomer As String
    Private Shared _MethodCustomer As String
    Private Shared m_ResolverCustomer As String
    ''' <summary>
    ''' Bit selector for NextBool; Reseed sets it to 1 so the next NextBool call draws a fresh word.
    ''' </summary>
    Private m_BitMask As UInt32

    ''' <summary>
    ''' Returns an empty string for Nothing or empty input. Otherwise the text is encoded with
    ''' Encoding.Default, the system ANSI code page, so one string can give different bytes on
    ''' machines with other code pages. The bytes pass through TestsCustomer.SearchCustomer, and
    ''' BitConverter.ToString writes the result as hyphen-joined hex pairs before every occurrence
    ''' of the CompareCustomer(364) text is removed.
    ''' </summary>
    Friend Overloads Shared Function PrintCustomer(ByVal expressionCustomer As String) As String
      If expressionCustomer Is Nothing OrElse expressionCustomer.Length = 0 Then
        Return String.Empty
      End If

      Dim paramCustomer() As Byte = Encoding.Default.GetBytes(expressionCustomer)
      Dim subjectCustomer() As Byte = TestsCustomer.SearchCustomer(paramCustomer)
      Return BitConverter.ToString(subjectCustomer).Replace(TestsCustomer.CompareCustomer(364), "")
    End Function

    ''' <summary>
    ''' At design time the LicenseContext can supply an ITypeResolutionService, which gives this
    ''' assembly's file path, and its folder is returned. A Nothing context or missing service
    ''' leaves responseCustomer Nothing and falls through to the runtime lookup below.
    ''' </summary>
    Friend Overloads Shared Function ComputeCustomer(ByVal observerCustomer As LicenseContext) As String
      Dim responseCustomer As String = Nothing
      If observerCustomer IsNot Nothing Then
        Dim serviceCustomer As ITypeResolutionService = DirectCast(observerCustomer.GetService(GetType(ITypeResolutionService)), ITypeResolutionService)
        If serviceCustomer IsNot Nothing Then
          ' Try to load the Class Library containing the .licx file.
          responseCustomer = Path.GetDirectoryName(serviceCustomer.GetPathOfAssembly(GetType(CustomerServiceResolver).Assembly.GetName()))
        End If
      End If

      If responseCustomer IsNot Nothing Then
        Return responseCustomer
      End If

      ' If the Class Library containing the .licx file could not be found,
      ' search the Application path.
      responseCustomer = GetType(CustomerServiceResolver).Assembly.CodeBase

      ' When CodeBase begins with the CompareCustomer(368) prefix, Replace removes every
      ' occurrence of it, not just the leading one; any other form falls back to the module's file
      ' name on disk.
      If responseCustomer.StartsWith(TestsCustomer.CompareCustomer(368)) Then
        responseCustomer = responseCustomer.Replace(TestsCustomer.CompareCustomer(368), "")
      Else
        responseCustomer = GetType(CustomerServiceResolver).Module.FullyQualifiedName
      End If

      Return Path.GetDirectoryName(responseCustomer)
    End Function

    ''' <summary>
    ''' Only X takes the seed, bit for bit, so -1 gives X = 4294967295. Resetting m_BitMask to 1
    ''' discards any bits NextBool had left in m_BitWord.
    ''' </summary>
    Friend Sub Reseed(ByVal seed As Integer)
      m_StateX = CUInt(CLng(seed) And &HFFFFFFFFL)
      m_StateY = SeedStateY
      m_StateZ = SeedStateZ
      m_StateW = SeedStateW
      m_BitMask = 1UI
    End Sub

    Friend Function NextInt() As Integer
      ' One xorshift step; the result comes from the low 31 bits of the new W.
      Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
      m_StateX = m_StateY
      m_StateY = m_StateZ
      m_StateZ = m_StateW
      m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
      Dim result As UInteger = m_StateW And 2147483647UI
      ' The value 2147483647 is redrawn through recursion, so NextInt never returns Int32.MaxValue
      ' and its range is [0, 2147483646].
      If result = 2147483647UI Then
        Return NextInt()
      End If
      Return CInt(result)
    End Function

    Friend Function NextBelow(ByVal upperBound As Integer) As Integer
      ' Zero is accepted and always yields 0; a negative bound throws before the generator
      ' advances.
      If upperBound < 0 Then
        Throw New Exception(TestsCustomer.CompareCustomer(372) & upperBound.ToString() & TestsCustomer.CompareCustomer(376))
      End If
      Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
      m_StateX = m_StateY
      m_StateY = m_StateZ
      m_StateZ = m_StateW
      m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
      ' Scales the low 31 bits into [0, 1), multiplies by upperBound and truncates. Example: low
      ' bits of 1073741824 give 0.5, and with upperBound 10 the result is 5; for any positive
      ' bound the result stays below it.
      Return CInt(Math.Truncate(InverseOf2Pow31 * CInt(m_StateW And &H7FFFFFFFUI) * upperBound))
    End Function

    ''' <summary>
    ''' DrawInRange normally stays below upperBound. Any result outside [lowerBound, upperBound] is
    ''' replaced by upperBound rather than rejected.
    ''' </summary>
    Friend Function NextInRange(ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer
      ' DrawInRange throws when lowerBound exceeds upperBound, and that exception reaches
      ' NextInRange's caller unchanged.
      Dim result As Integer = DrawInRange(lowerBound, upperBound)
      If result < lowerBound OrElse result > upperBound Then
        Return upperBound
      End If
      Return result
    End Function

    Private Function DrawInRange(ByVal lowerBound As Integer, ByVal upperBound As Integer) As Integer
      If lowerBound > upperBound Then
        Throw New Exception(TestsCustomer.CompareCustomer(380))
      End If
      ' Three of the four state moves happen before the span is measured; both branches then
      ' finish the same step by computing W, so each call advances the generator exactly once.
      Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
      m_StateX = m_StateY
      m_StateY = m_StateZ
      m_StateZ = m_StateW
      ' A range above Int32.MaxValue means the span does not fit an Integer. That path scales the
      ' whole 32-bit word by 1/2^32 and multiplies by the span.
      Dim range As Long = CLng(upperBound) - CLng(lowerBound)
      If range > Integer.MaxValue Then
        m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
        ' Example: bounds -2147483648 and 2147483647 give range 4294967295; a W of 2147483648 maps
        ' to half of that, truncated to 2147483647, so the result is -1.
        Return CInt(lowerBound + Math.Truncate(InverseOf2Pow32 * m_StateW * range))
      End If
      m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
      ' Narrow spans use the 31-bit fraction, so the result lies in [lowerBound, upperBound).
      ' Example: bounds 5 and 15 give range 10, and a fraction of 0.25 yields 5 + 2 = 7.
      Return lowerBound + CInt(Math.Truncate(InverseOf2Pow31 * CInt(m_StateW And &H7FFFFFFFUI) * range))
    End Function

    Friend Function NextDouble() As Double
      Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
      m_StateX = m_StateY
      m_StateY = m_StateZ
      m_StateZ = m_StateW
      m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
      ' Same step as NextInt but without rejection; the result lies in [0, 1), since the largest
      ' 31-bit value maps just below 1.
      Return InverseOf2Pow31 * CInt(m_StateW And &H7FFFFFFFUI)
    End Function

    ''' <summary>
    ''' Works on local copies of the state and writes them back at the end. Each step gives four
    ''' bytes, lowest byte first.
    ''' </summary>
    Friend Sub NextBytes(ByVal buffer As Byte())
      Dim stateX As UInteger = m_StateX
      Dim stateY As UInteger = m_StateY
      Dim stateZ As UInteger = m_StateZ
      Dim stateW As UInteger = m_StateW
      Dim index As Integer = 0
      Dim mixed As UInteger
      ' limit is Length - 3, so the loop runs only while four bytes remain. A 6-byte buffer fills
      ' bytes 0 to 3 in the loop and bytes 4 and 5 in the tail; an empty buffer runs neither part
      ' and leaves the state unchanged.
      Dim limit As Integer = buffer.Length - 3
      While index < limit
        mixed = stateX Xor (stateX << 11)
        stateX = stateY
        stateY = stateZ
        stateZ = stateW
        stateW = stateW Xor (stateW >> 19) Xor (mixed Xor (mixed >> 8))
        buffer(index) = CByte(stateW And &HFFUI)
        index += 1
        buffer(index) = CByte((stateW >> 8) And &HFFUI)
        index += 1
        buffer(index) = CByte((stateW >> 16) And &HFFUI)
        index += 1
        buffer(index) = CByte((stateW >> 24) And &HFFUI)
        index += 1
      End While
      ' One to three bytes remain: one more step is taken, only as many low bytes as fit are used,
      ' and the rest of that word is discarded.
      If index < buffer.Length Then
        mixed = stateX Xor (stateX << 11)
        stateX = stateY
        stateY = stateZ
        stateZ = stateW
        stateW = stateW Xor (stateW >> 19) Xor (mixed Xor (mixed >> 8))
        buffer(index) = CByte(stateW And &HFFUI)
        index += 1
        If index < buffer.Length Then
          buffer(index) = CByte((stateW >> 8) And &HFFUI)
          index += 1
          If index < buffer.Length Then
            buffer(index) = CByte((stateW >> 16) And &HFFUI)
            index += 1
            If index < buffer.Length Then
              buffer(index) = CByte((stateW >> 24) And &HFFUI)
            End If
          End If
        End If
      End If
      m_StateX = stateX
      m_StateY = stateY
      m_StateZ = stateZ
      m_StateW = stateW
    End Sub

    Friend Function NextUInt() As UInteger
      Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
      m_StateX = m_StateY
      m_StateY = m_StateZ
      m_StateZ = m_StateW
      m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
      ' Returns all 32 bits of the new W, with no masking or rejection.
      Return m_StateW
    End Function

    ''' <summary>
    ''' Unlike NextInt, this can return Int32.MaxValue.
    ''' </summary>
    Friend Function NextMaskedInt() As Integer
      Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
      m_StateX = m_StateY
      m_StateY = m_StateZ
      m_StateZ = m_StateW
      m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
      Return CInt(m_StateW And &H7FFFFFFFUI)
    End Function

    Friend Function NextBool() As Boolean
      ' A mask of 1 means the last bit of m_BitWord has been used, or Reseed just ran, so a fresh
      ' word is drawn and reading starts at its top bit.
      If m_BitMask = 1UI Then
        Dim mixed As UInteger = m_StateX Xor (m_StateX << 11)
        m_StateX = m_StateY
        m_StateY = m_StateZ
        m_StateZ = m_StateW
        m_StateW = m_StateW Xor (m_StateW >> 19) Xor (mixed Xor (mixed >> 8))
        m_BitWord = m_StateW
        m_BitMask = TopBit
        Return (m_BitWord And m_BitMask) = 0UI
      End If
      ' Moves to the next lower bit; after 31 shifts the mask is 1 again, so each word supplies 32
      ' results. True means the selected bit is 0.
      m_BitMask = m_BitMask >> 1
      Return (m_BitWord And m_BitMask) = 0UI
    End Function

    ''' <summary>
    ''' Timer Elapsed handler. FILETIME values count 100-nanosecond units, so 10000000 is one
    ''' second: when this tick comes less than a second after the previous one,
    ''' ForgotPage(UpdatePage(), 1) is called. The time is recorded after the check so each tick
    ''' compares against the one before it.
    ''' </summary>
    Private Shared Sub StopCustomer(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
      If Math.Abs(DateTime.Now.ToFileTimeUtc() - m_AccountCustomer.ToFileTimeUtc()) < 10000000L Then
        ForgotPage(UpdatePage(), 1)
      End If
      m_AccountCustomer = DateTime.Now
    End Sub

    ''' <summary>
    ''' Compares count bytes of first from firstOffset with count bytes of second from secondOffset.
    ''' A range running past either array returns False instead of throwing, and a count of 0 within
    ''' bounds returns True.
    ''' </summary>
    Private Shared Function LogoutCustomer(ByVal first As Byte(), ByVal second As Byte(), ByVal firstOffset As Integer, ByVal secondOffset As Integer, ByVal count As Integer) As Boolean
      If firstOffset + count > first.Length OrElse secondOffset + count > second.Length Then
        Return False
      End If
      For index As Integer = 0 To count - 1
        If first(firstOffset + index) <> second(secondOffset + index) Then
          Return False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' Failure path for server-unavailable results. The message is shown only when m_ComposerPage
    ''' is set, but the closing ForgotPage call depends on _RequestPage alone and runs whether or
    ''' not a message was shown.
    ''' </summary>
    Private Shared Sub CheckCustomer(ByVal page As ComparatorPrototypePage)
      If page.m_ComposerPage Then
        Dim message As String = page.m_ObserverPage
        If page._RequestPage Then
          If propertyCustomer Then
            Dim serializer As New InterpreterAdapterSerializer()
            ' Starts a Threading.Timer that calls DisableModel after _ReaderCustomer milliseconds
            ' and every 30000 after that. The reference in a shared field keeps the timer alive,
            ' and a later failure replaces it.
            InterpreterAdapterSerializer.m_TokenModel = New System.Threading.Timer(New TimerCallback(AddressOf serializer.DisableModel), Nothing, _ReaderCustomer, 30000)
          End If
          Try
            ' Errors from ExcludePage are swallowed so the message is still shown.
            ExcludePage(Process.GetCurrentProcess().MainWindowHandle, False)
          Catch
          End Try
        End If
        ShowMessage(message)
      End If
      If page._RequestPage Then
        Try
          ForgotPage(UpdatePage(), 1)
        Catch
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Same flow as CheckCustomer for limit-reached results, keyed on m_ListenerPage and showing
    ''' m_StubPage.
    ''' </summary>
    Private Shared Sub LoginCustomer(ByVal page As ComparatorPrototypePage)
      If page.m_ListenerPage Then
        Dim message As String = page.m_StubPage
        If page._RequestPage Then
          If propertyCustomer Then
            Dim serializer As New InterpreterAdapterSerializer()
            InterpreterAdapterSerializer.m_TokenModel = New System.Threading.Timer(New TimerCallback(AddressOf serializer.DisableModel), Nothing, _ReaderCustomer, 30000)
          End If
          Try
            ExcludePage(Process.GetCurrentProcess().MainWindowHandle, False)
          Catch
          End Try
        End If
        ShowMessage(message)
      End If
      If page._RequestPage Then
        Try
          ForgotPage(UpdatePage(), 1)
        Catch
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Requests a floating-license slot through CodeAdapterSerializer, with
    ''' serverPage._AuthenticationPage as the server. Returns True only when the decrypted, accepted
    ''' reply echoes the nonce. Every other outcome, including any exception, returns False with
    ''' status set, and shows the matching message when silent is False; a True result leaves status
    ''' untouched.
    ''' </summary>
    Friend Shared Function ResetCustomer(ByVal key As Byte(), ByVal iv As Byte(), ByVal payload As Byte(), ByVal serverPage As ComparatorPrototypePage, ByVal messagePage As ComparatorPrototypePage, ByRef status As ProductDefinitionID, ByVal silent As Boolean) As Boolean
      Try
        Dim generator As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim nonce(7) As Byte
        generator.GetBytes(nonce)
        ' The same random bytes serve as the nonce sent to the server and, read as a ULong, as the
        ' session id passed to the dispatcher.
        Dim sessionId As ULong = BitConverter.ToUInt64(nonce, 0)
        Dim machineBytes As Byte() = Encoding.Unicode.GetBytes(RegisterPage(True, True, True, True, True, True, True))
        Dim customId As String = PublishPage()
        ' A non-empty custom id from PublishPage replaces the hardware-derived id unless it equals
        ' the CompareCustomer(384) text.
        If customId IsNot Nothing AndAlso customId.Length > 0 AndAlso customId <> TestsCustomer.CompareCustomer(384) Then
          machineBytes = Encoding.Unicode.GetBytes(customId)
        End If
        Dim lengthBytes As Byte() = BitConverter.GetBytes(payload.Length)
        ' Layout: byte 0 is 0, bytes 1-8 the nonce, byte 9 the machine id length, bytes 10-13 the
        ' payload length, then the id and the payload. The bound 13 + m + p gives 14 + m + p
        ' bytes; a 40-byte id and a 100-byte payload give 154 bytes, with the payload from byte
        ' 54.
        Dim request(13 + machineBytes.Length + payload.Length) As Byte
        request(0) = 0
        Array.Copy(nonce, 0, request, 1, 8)
        ' Convert.ToByte throws for ids over 255 bytes, and the outer Catch turns that into
        ' FloatingServerUnavailable.
        request(9) = Convert.ToByte(machineBytes.Length)
        Array.Copy(lengthBytes, 0, request, 10, 4)
        Array.Copy(machineBytes, 0, request, 14, machineBytes.Length)
        Array.Copy(payload, 0, request, 14 + machineBytes.Length, payload.Length)
        Dim serializer As New CodeAdapterSerializer(serverPage._AuthenticationPage)
        Dim response As Byte() = serializer.StartModel(request)
        ' A first byte of 1 is checked before the empty case; AndAlso keeps a Nothing response
        ' from being indexed.
        If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
          status = ProductDefinitionID.FloatingLicenseLimitReached
          If Not silent Then
            LoginCustomer(messagePage)
          End If
          Return False
        End If
        If response Is Nothing OrElse response.Length = 0 Then
          status = ProductDefinitionID.FloatingServerUnavailable
          If Not silent Then
            CheckCustomer(messagePage)
          End If
          Return False
        End If
        Dim decrypted As Byte() = New Byte() {}
        Dim algorithm As SymmetricAlgorithm = TestsCustomer.WriteCustomer()
        algorithm.Mode = CipherMode.CBC
        ' The whole reply is decrypted in CBC mode with the caller's key and iv; a wrong key or
        ' bad padding throws at FlushFinalBlock and ends in the Catch as server unavailable.
        Dim decryptor As ICryptoTransform = algorithm.CreateDecryptor(key, iv)
        Dim memory As New MemoryStream()
        Dim crypto As New CryptoStream(memory, decryptor, CryptoStreamMode.Write)
        crypto.Write(response, 0, response.Length)
        crypto.FlushFinalBlock()
        decrypted = memory.ToArray()
        memory.Close()
        crypto.Close()
        ' Only bytes accepted by messagePage.RatePage are parsed. They start with an Int32
        ' signature length and the signature; the rest, total length minus 4 minus the signature,
        ' is the body.
        If messagePage.RatePage(decrypted) Then
          Dim stream As New MemoryStream(decrypted)
          Dim reader As New BinaryReader(stream)
          stream.Position = 0L
          Dim signature As Byte() = reader.ReadBytes(reader.ReadInt32())
          Dim body As Byte() = reader.ReadBytes(CInt(stream.Length - 4L - signature.Length))
          reader.Close()
          ' Body byte 0 must be 0; any other value is reported as limit reached.
          If body.Length > 0 AndAlso body(0) = 0 Then
            ' Body bytes 1-8 must equal the nonce sent, tying the reply to this request; a
            ' mismatch or a body under 9 bytes means server unavailable.
            If LogoutCustomer(nonce, body, 0, 1, 8) Then
              Dim guidBytes(15) As Byte
              ' Then bytes 9-24 are the license GUID, 25-28 the slot and 29-32 the interval in
              ' seconds; a body shorter than 33 bytes throws here and is caught as server
              ' unavailable.
              Array.Copy(body, 9, guidBytes, 0, 16)
              Dim licenseId As New Guid(guidBytes)
              Dim slot As Integer = BitConverter.ToInt32(body, 25)
              Dim interval As Integer = BitConverter.ToInt32(body, 29)
              ' Only one dispatcher is kept in the shared _ProcessPage; MoveModel is called on the
              ' old one before it is replaced.
              If CandidateDecoratorDispatcher._ProcessPage IsNot Nothing Then
                CandidateDecoratorDispatcher._ProcessPage.MoveModel()
              End If
              CandidateDecoratorDispatcher._ProcessPage = New CandidateDecoratorDispatcher(sessionId, machineBytes, licenseId, slot, serverPage._AuthenticationPage, interval, messagePage)
              ' The timer first fires after one interval and then every interval, calling
              ' CompareModel on the new dispatcher; an interval of 30 gives 30000 ms.
              CandidateDecoratorDispatcher._ProcessPage.m_ExporterPage = New System.Threading.Timer(New TimerCallback(AddressOf CandidateDecoratorDispatcher._ProcessPage.CompareModel), Nothing, interval * 1000, interval * 1000)
              Return True
            End If
            status = ProductDefinitionID.FloatingServerUnavailable
            If Not silent Then
              CheckCustomer(messagePage)
            End If
            Return False
          End If
          status = ProductDefinitionID.FloatingLicenseLimitReached
          If Not silent Then
            LoginCustomer(messagePage)
          End If
          Return False
        End If
        status = ProductDefinitionID.FloatingServerUnavailable
        If Not silent Then
          CheckCustomer(messagePage)
        End If
        Return False
      Catch ex As Exception
        status = ProductDefinitionID.FloatingServerUnavailable
        If Not silent Then
          CheckCustomer(messagePage)
        End If
        Return False
      End Try
    End Function

    ''' <summary>
    ''' ProcessExit handler attached by SortCustomer; FillModel errors are swallowed so no exception
    ''' escapes the handler.
    ''' </summary>
    Private Shared Sub RunCustomer(ByVal sender As Object, ByVal e As EventArgs)
      Try
        AccountPageRule.FillModel(True)
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Same exchange as ResetCustomer but over a WCF NetTcpBinding to serverPage._AttributePage,
    ''' with no payload and no decryption of the reply. On success the session becomes an
    ''' AccountPageRule registered under its _AttrModel name, which is returned in sessionName;
    ''' every failure path leaves sessionName empty.
    ''' </summary>
    Friend Shared Function SortCustomer(ByVal key As Byte(), ByVal iv As Byte(), ByVal serverPage As ComparatorPrototypePage, ByVal messagePage As ComparatorPrototypePage, ByRef status As ProductDefinitionID, ByVal silent As Boolean, ByVal resetRules As Boolean, ByRef sessionName As String, ByVal securityMode As SecurityMode, ByVal credential As NetworkCredential) As Boolean
      sessionName = ""
      Try
        If Not _IdentifierCustomer Then
          _IdentifierCustomer = True
          AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf RunCustomer
        End If
        Dim generator As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim nonce(7) As Byte
        generator.GetBytes(nonce)
        Dim sessionId As ULong = BitConverter.ToUInt64(nonce, 0)
        Dim machineBytes As Byte() = Encoding.Unicode.GetBytes(RegisterPage(True, True, True, True, True, True, True))
        Dim customId As String = PublishPage()
        If customId IsNot Nothing AndAlso customId.Length > 0 AndAlso customId <> TestsCustomer.CompareCustomer(384) Then
          machineBytes = Encoding.Unicode.GetBytes(customId)
        End If
        Dim nameBytes As Byte() = Encoding.Unicode.GetBytes(Environment.MachineName)
        ' Layout: byte 0 is 0, bytes 1-8 the nonce, byte 9 the id length, then the id, one byte
        ' holding the name length, and the UTF-16 machine name. A 40-byte id and a 20-byte name
        ' give 71 bytes, with the name length at 50 and the name from 51.
        Dim request(10 + machineBytes.Length + nameBytes.Length) As Byte
        request(0) = 0
        Array.Copy(nonce, 0, request, 1, 8)
        request(9) = Convert.ToByte(machineBytes.Length)
        Array.Copy(machineBytes, 0, request, 10, machineBytes.Length)
        request(10 + machineBytes.Length) = Convert.ToByte(nameBytes.Length)
        Array.Copy(nameBytes, 0, request, 11 + machineBytes.Length, nameBytes.Length)
        Dim endpoint As New EndpointAddress(New Uri(serverPage._AttributePage))
        ' The caller's SecurityMode sets the transport security and MaxConnections is raised to
        ' 4500; the rule below gets its own binding with the same settings.
        Dim tcpBinding As New NetTcpBinding(securityMode)
        tcpBinding.MaxConnections = 4500
        Dim channelFactory As New ChannelFactory(Of hKbV0NIkrxmjDtgaD7cJbeLP)(tcpBinding, endpoint)
        If credential IsNot Nothing Then
          ' Windows credentials are set only when one is given; otherwise the factory's defaults
          ' apply.
          channelFactory.Credentials.Windows.ClientCredential = credential
        End If
        Dim channel As hKbV0NIkrxmjDtgaD7cJbeLP = channelFactory.CreateChannel()
        Dim response As Byte() = channel.EIGwTGOrLkVIf0FnPhJw9iR(request)
        If response IsNot Nothing AndAlso response.Length > 0 AndAlso response(0) = 1 Then
          status = ProductDefinitionID.FloatingLicenseLimitReached
          If Not silent Then
            LoginCustomer(messagePage)
          End If
          Return False
        End If
        If response Is Nothing OrElse response.Length = 0 Then
          status = ProductDefinitionID.FloatingServerUnavailable
          If Not silent Then
            CheckCustomer(messagePage)
          End If
          Return False
        End If
        Dim received As Byte() = response
        ' The reply is checked by ComparatorPrototypePage.ManagePage instead of decryption plus
        ' RatePage; the parse below matches ResetCustomer's.
        If ComparatorPrototypePage.ManagePage(received) Then
          Dim stream As New MemoryStream(received)
          Dim reader As New BinaryReader(stream)
          stream.Position = 0L
          Dim signature As Byte() = reader.ReadBytes(reader.ReadInt32())
          Dim body As Byte() = reader.ReadBytes(CInt(stream.Length - 4L - signature.Length))
          reader.Close()
          If body.Length > 0 AndAlso body(0) = 0 Then
            If LogoutCustomer(nonce, body, 0, 1, 8) Then
              Dim guidBytes(15) As Byte
              Array.Copy(body, 9, guidBytes, 0, 16)
              Dim licenseId As New Guid(guidBytes)
              Dim slot As Integer = BitConverter.ToInt32(body, 25)
              Dim interval As Integer = BitConverter.ToInt32(body, 29)
              ' With resetRules, AccountPageRule.RegisterModel runs before the new rule is built
              ' and registered.
              If resetRules Then
                AccountPageRule.RegisterModel()
              End If
              ' The rule keeps the open channel and factory, a fresh binding, and the credential,
              ' so they stay reachable from its timer-driven ConnectModel calls.
              Dim rule As New AccountPageRule(sessionId, machineBytes, licenseId, slot, serverPage._AttributePage, interval, messagePage, channel, channelFactory)
              rule._StateModel = serverPage._AttributePage
              rule.repositoryModel = New NetTcpBinding(securityMode)
              rule.repositoryModel.MaxConnections = 4500
              rule.errorModel = credential
              AccountPageRule.IncludeModel(rule._AttrModel, rule)
              ' ConnectModel first runs after one interval and then every interval seconds.
              rule._TagPage = New System.Threading.Timer(New TimerCallback(AddressOf rule.ConnectModel), Nothing, interval * 1000, interval * 1000)
              sessionName = rule._AttrModel
              Return True
            End If
            status = ProductDefinitionID.FloatingServerUnavailable
            If Not silent Then
              CheckCustomer(messagePage)
            End If
            Return False
          End If
          status = ProductDefinitionID.FloatingLicenseLimitReached
          If Not silent Then
            LoginCustomer(messagePage)
          End If
          Return False
        End If
        status = ProductDefinitionID.FloatingServerUnavailable
        If Not silent Then
          CheckCustomer(messagePage)
        End If
        Return False
      Catch ex As Exception
        status = ProductDefinitionID.FloatingServerUnavailable
        If Not silent Then
          CheckCustomer(messagePage)
        End If
        Return False
      End Try
    End Function

    ''' <summary>
    ''' DoWork handler that runs a forced AssetCustomer on a background worker.
    ''' </summary>
    Private Shared Sub RateCustomer(ByVal sender As Object, ByVal e As DoWorkEventArgs)
      AssetCustomer(True)
    End Sub

    ''' <summary>
    ''' Fills the three identifier fields and policyCustomer, either from the PrototypePage stored
    ''' at InsertPage(False) or freshly computed, and saves fresh values. A forced call never uses
    ''' stored values, because the load branch needs Not force, so it always recomputes and saves;
    ''' it also skips the one-time setup at the end.
    ''' </summary>
    Friend Shared Sub AssetCustomer(ByVal force As Boolean)
      If Not mockCustomer OrElse force Then
        mockCustomer = True
        Dim storePath As String = ""
        Dim loaded As Boolean = False
        Dim prototype As PrototypePage = Nothing
        Try
          storePath = InsertPage(False)
          CollectCustomer(prototype, Nothing, storePath)
          AwakeCustomer(prototype, GetType(PrototypePage), storePath)
          InvokePage(prototype, Nothing, storePath)
          ' Stored values are three parts split on backslash with empty parts dropped, plus policy
          ' text kept as Base64 of UTF-16. Fewer than three parts or bad Base64 throws, the Catch
          ' swallows it, and loaded stays False so the values are recomputed.
          If Not force AndAlso prototype IsNot Nothing AndAlso prototype._GetterPage IsNot Nothing AndAlso prototype._GetterPage.Length > 0 Then
            Dim stored As String = prototype._GetterPage
            Dim separators As Char() = New Char() {"\"c}
            Dim parts As String() = stored.Split(separators, StringSplitOptions.RemoveEmptyEntries)
            _CollectionCustomer = parts(0).Trim()
            _StrategyCustomer = parts(1).Trim()
            paramsCustomer = parts(2).Trim()
            policyCustomer = Encoding.Unicode.GetString(Convert.FromBase64String(prototype.workerPage))
            loaded = True
          End If
        Catch
        End Try
        ' A RemoveCustomer result equal to registryCustomer discards anything loaded and forces
        ' recomputation.
        If RemoveCustomer() = registryCustomer Then
          loaded = False
        End If
        If Not loaded Then
          _CollectionCustomer = SearchPage(True, True, True, True, True, True, False)
          _StrategyCustomer = ComparePage(True, True, True, True, True, True, False)
          paramsCustomer = RegisterPage(True, True, True, True, True, True, False)
          ' policyCustomer takes the first non-empty of _MethodCustomer, m_ResolverCustomer and
          ' interceptorCustomer; if all are empty it keeps what it had.
          If _MethodCustomer IsNot Nothing AndAlso _MethodCustomer.Length > 0 Then
            policyCustomer = _MethodCustomer
          ElseIf m_ResolverCustomer IsNot Nothing AndAlso m_ResolverCustomer.Length > 0 Then
            policyCustomer = m_ResolverCustomer
          ElseIf interceptorCustomer IsNot Nothing AndAlso interceptorCustomer.Length > 0 Then
            policyCustomer = interceptorCustomer
          End If
          If prototype Is Nothing Then
            prototype = New PrototypePage()
          End If
          ' Parts are joined with the CompareCustomer(388) text and saved by StartPage to the same
          ' storePath.
          prototype._GetterPage = _CollectionCustomer & TestsCustomer.CompareCustomer(388) & _StrategyCustomer & TestsCustomer.CompareCustomer(388) & paramsCustomer
          prototype.workerPage = Convert.ToBase64String(Encoding.Unicode.GetBytes(policyCustomer))
          StartPage(prototype, GetType(PrototypePage), False, storePath)
        End If
        ' Under the lock, the QueuePage timer (every 500 ms) and the DeleteProxy handler are set
        ' up once, and only after a non-forced call loaded values from storage.
        SyncLock _TemplateCustomer
          If Not force Then
            If loaded AndAlso Not _FilterCustomer Then
              _FilterCustomer = True
              QueuePage.m_GlobalPage = New System.Threading.Timer(New TimerCallback(AddressOf QueuePage.SearchModel), Nothing, 500, 500)
              AddHandler VisitorAdapterSerializer.DeleteProxy, New VisitorAdapterSerializer.ExpressionTestsPool(AddressOf ManageCustomer)
            End If
          End If
        End SyncLock
      End If
    End Sub

    ''' <summary>
    ''' Runs its body once: the first call sets requestCustomer and unsubscribes itself from
    ''' DeleteProxy. The new delegate equals the one added, since both point at this shared method,
    ''' so RemoveHandler finds it; errors are swallowed.
    ''' </summary>
    Private Shared Sub ManageCustomer()
      If Not requestCustomer Then
        requestCustomer = True
        Try
          RemoveHandler VisitorAdapterSerializer.DeleteProxy, New VisitorAdapterSerializer.ExpressionTestsPool(AddressOf ManageCustomer)
        Catch
        End Try
      End If
    End Sub

End Class
End Namespace

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports Microsoft.Win32
Imports IntelliLock.Shared

Namespace IntelliLock.Resolver
Partial Friend Class CustomerServiceResolver
    Inherits LicenseProvider

#Region " Private Declarations "

    Friend Shared m_ImporterCustomer() As Byte = New Byte(31) {}
    Friend Shared _TaskCustomer() As Byte = New Byte(15) {}
    Friend Shared factoryCustomer As String
    Friend Shared _ValueCustomer As String

#End Region

#Region " General Methods "

    ''' <summary>
    ''' Checks the stored fingerprint in serverPage against a freshly generated key. Both are 29
    ''' characters: six 4-character groups at offsets 0, 5, 10, 15, 20 and 25, one separator
    ''' character apart (6 × 4 + 5 = 29). serverPage must hold at least 29 characters or Substring
    ''' throws.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function DeleteCustomer(ByVal _ContainerPage As Integer, ByVal _ComparatorPage As ComparatorPrototypePage, _
                                ByRef metadataPage As Boolean, _
                                      ByRef inputPage As Boolean, _
                                      ByRef getPage As Boolean, _
                                      ByRef insertPage As Boolean, _
                                      ByRef addPage As Boolean, _
                                            ByRef removePage As Boolean) As Boolean
        ' All output flags start False, so the early return below reports no matching group.
        metadataPage = False
        inputPage = False
        getPage = False
        insertPage = False
        addPage = False
        removePage = False
        Dim generatedKey As String = RegisterPage(_ComparatorPage._ParamPage, _
                                _ComparatorPage._IssuerPage, _
                                _ComparatorPage.m_ThreadPage, _
                                _ComparatorPage.m_CallbackPage, _
                                _ComparatorPage._AnnotationPage, _
                                _ComparatorPage.m_ConfigurationPage, True)
        ' A key of any other length cannot be split into the six groups, so the check fails
        ' without comparing.
        If generatedKey.Length <> 29 Then
            Return False
        End If
        ' Only groups whose component flag is set add to the count. For example, with _MapperPage
        ' 1 and two enabled groups differing, 1 - 2 = -1, so the fallback keys below are tried.
        Dim mismatchCount As Integer = 0
        If _ComparatorPage._AnnotationPage Then
            If _ComparatorPage.serverPage.Substring(0, 4) <> generatedKey.Substring(0, 4) Then
                mismatchCount += 1 ' for _AnnotationPage
            End If
        End If
        ' The output flags record a match even when the component is not enabled for counting.
        If _ComparatorPage.serverPage.Substring(0, 4) = generatedKey.Substring(0, 4) Then
            removePage = True
        End If
        If _ComparatorPage._ParamPage Then
            If _ComparatorPage.serverPage.Substring(5, 4) <> generatedKey.Substring(5, 4) Then
                mismatchCount += 1 ' for _ParamPage
            End If
        End If
        If _ComparatorPage.serverPage.Substring(5, 4) = generatedKey.Substring(5, 4) Then
            metadataPage = True
        End If
        If _ComparatorPage._IssuerPage Then
            If _ComparatorPage.serverPage.Substring(10, 4) <> generatedKey.Substring(10, 4) Then
                ' A differing group that MapPage accepts is not counted, and it also sets
                ' inputPage below.
                If MapPage(_ComparatorPage.serverPage.Substring(10, 4)) = False Then
                    mismatchCount += 1 ' for _IssuerPage
                End If
            End If
        End If
        If _ComparatorPage.serverPage.Substring(10, 4) = generatedKey.Substring(10, 4) Then
            inputPage = True
        ElseIf MapPage(_ComparatorPage.serverPage.Substring(10, 4)) Then
            inputPage = True
        End If
        If _ComparatorPage.m_ThreadPage Then
            If _ComparatorPage.serverPage.Substring(15, 4) <> generatedKey.Substring(15, 4) Then
                mismatchCount += 1 ' for m_ThreadPage
            End If
        End If
        If _ComparatorPage.serverPage.Substring(15, 4) = generatedKey.Substring(15, 4) Then
            getPage = True
        End If
        If _ComparatorPage.m_CallbackPage Then
            If _ComparatorPage.serverPage.Substring(20, 4) <> generatedKey.Substring(20, 4) Then
                ' A differing group that PrintPage accepts is not counted, and it also sets
                ' insertPage below.
                If PrintPage(_ComparatorPage.serverPage.Substring(20, 4)) = False Then
                    mismatchCount += 1 ' for m_CallbackPage
                End If
            End If
        End If
        If _ComparatorPage.serverPage.Substring(20, 4) = generatedKey.Substring(20, 4) Then
            insertPage = True
        ElseIf PrintPage(_ComparatorPage.serverPage.Substring(20, 4)) Then
            insertPage = True
        End If
        If _ComparatorPage.m_ConfigurationPage Then
            If _ComparatorPage.serverPage.Substring(25, 4) <> generatedKey.Substring(25, 4) Then
                mismatchCount += 1 ' for m_ConfigurationPage
            End If
        End If
        If _ComparatorPage.serverPage.Substring(25, 4) = generatedKey.Substring(25, 4) Then
            addPage = True
        End If
        ' Fallback runs only when the mismatches exceed _MapperPage. The later passes count every
        ' differing enabled group with no MapPage or PrintPage allowance and leave the output
        ' flags as they are.
        If (_ComparatorPage._MapperPage - mismatchCount) < 0 Then
            generatedKey = ComparePage(_ComparatorPage._ParamPage, _
                    _ComparatorPage._IssuerPage, _
                    _ComparatorPage.m_ThreadPage, _
                    _ComparatorPage.m_CallbackPage, _
                    _ComparatorPage._AnnotationPage, _
                    _ComparatorPage.m_ConfigurationPage, True)
            ' If this key has the wrong length, mismatchCount keeps the value from the previous
            ' pass.
            If generatedKey.Length = 29 Then
                mismatchCount = 0
                If _ComparatorPage._AnnotationPage Then
                    If _ComparatorPage.serverPage.Substring(0, 4) <> generatedKey.Substring(0, 4) Then
                        mismatchCount += 1 ' for _AnnotationPage
                    End If
                End If
                If _ComparatorPage._ParamPage Then
                    If _ComparatorPage.serverPage.Substring(5, 4) <> generatedKey.Substring(5, 4) Then
                        mismatchCount += 1 ' for _ParamPage
                    End If
                End If
                If _ComparatorPage._IssuerPage Then
                    If _ComparatorPage.serverPage.Substring(10, 4) <> generatedKey.Substring(10, 4) Then
                        mismatchCount += 1 ' for _IssuerPage
                    End If
                End If
                If _ComparatorPage.m_ThreadPage Then
                    If _ComparatorPage.serverPage.Substring(15, 4) <> generatedKey.Substring(15, 4) Then
                        mismatchCount += 1 ' for m_ThreadPage
                    End If
                End If
                If _ComparatorPage.m_CallbackPage Then
                    If _ComparatorPage.serverPage.Substring(20, 4) <> generatedKey.Substring(20, 4) Then
                        mismatchCount += 1 ' for m_CallbackPage
                    End If
                End If
                If _ComparatorPage.m_ConfigurationPage Then
                    If _ComparatorPage.serverPage.Substring(25, 4) <> generatedKey.Substring(25, 4) Then
                        mismatchCount += 1 ' for m_ConfigurationPage
                    End If
                End If
            End If
            If (_ComparatorPage._MapperPage - mismatchCount) < 0 Then
                generatedKey = SearchPage(_ComparatorPage._ParamPage, _
                    _ComparatorPage._IssuerPage, _
                    _ComparatorPage.m_ThreadPage, _
                    _ComparatorPage.m_CallbackPage, _
                    _ComparatorPage._AnnotationPage, _
                    _ComparatorPage.m_ConfigurationPage, True)
                If generatedKey.Length = 29 Then
                    mismatchCount = 0
                    If _ComparatorPage._AnnotationPage Then
                        If _ComparatorPage.serverPage.Substring(0, 4) <> generatedKey.Substring(0, 4) Then
                            mismatchCount += 1 ' for _AnnotationPage
                        End If
                    End If
                    If _ComparatorPage._ParamPage Then
                        If _ComparatorPage.serverPage.Substring(5, 4) <> generatedKey.Substring(5, 4) Then
                            mismatchCount += 1 ' for _ParamPage
                        End If
                    End If
                    If _ComparatorPage._IssuerPage Then
                        If _ComparatorPage.serverPage.Substring(10, 4) <> generatedKey.Substring(10, 4) Then
                            mismatchCount += 1 ' for _IssuerPage
                        End If
                    End If
                    If _ComparatorPage.m_ThreadPage Then
                        If _ComparatorPage.serverPage.Substring(15, 4) <> generatedKey.Substring(15, 4) Then
                            mismatchCount += 1 ' for m_ThreadPage
                        End If
                    End If
                    If _ComparatorPage.m_CallbackPage Then
                        If _ComparatorPage.serverPage.Substring(20, 4) <> generatedKey.Substring(20, 4) Then
                            mismatchCount += 1 ' for m_CallbackPage
                        End If
                    End If
                    If _ComparatorPage.m_ConfigurationPage Then
                        If _ComparatorPage.serverPage.Substring(25, 4) <> generatedKey.Substring(25, 4) Then
                            mismatchCount += 1 ' for m_ConfigurationPage
                        End If
                    End If
                End If
                If (_ComparatorPage._MapperPage - mismatchCount) < 0 Then
                    generatedKey = PublishPage()
                    ' Only an exact match of the whole string clears the count, and not when the
                    ' generated key equals the CompareCustomer(384) value.
                    If _ComparatorPage.serverPage = generatedKey AndAlso generatedKey <> TestsCustomer.CompareCustomer(384) Then
                        mismatchCount = 0
                    End If
                End If
            End If
        End If
        ' The final decision uses _ContainerPage, not _MapperPage. With _ContainerPage 2, two
        ' mismatches pass (2 - 2 = 0) and three fail.
        If (_ContainerPage - mismatchCount) < 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loads the registry copy, trying _ValueCustomer first when checkPage is set and then
    ''' factoryCustomer.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub PopCustomer(ByRef license As PrototypePage, _
                    ByVal objectPage As String, _
                    ByVal checkPage As Boolean)
        If checkPage Then
            CollectCustomer(license, objectPage, _ValueCustomer)
        End If
        CollectCustomer(license, objectPage, factoryCustomer)
    End Sub

    ''' <summary>
    ''' Keeps whichever licence has the higher _TokenPage. Ties keep the licence already held, so
    ''' call order decides between equal tokens. Any exception leaves license unchanged.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CollectCustomer(ByRef license As PrototypePage, _
                        ByVal objectPage As String, _
                        ByVal helper As String)
        Try
            Dim clientPath As String = HelperCustomer._ClientCustomer
            Dim setterPath As String = HelperCustomer.m_SetterCustomer
            Dim keySuffix As String = helper & TestsCustomer.CompareCustomer(388)
            Dim regKey As RegistryKey = Nothing
            regKey = Registry.CurrentUser
            Dim subKey As RegistryKey = Nothing
            ' With no explicit path, the setterPath key is read only when the clientPath key is
            ' absent.
            If objectPage Is Nothing Then
                subKey = regKey.OpenSubKey(clientPath & keySuffix, False)
                If subKey Is Nothing Then
                    subKey = regKey.OpenSubKey(setterPath & keySuffix, False)
                End If
            Else
                subKey = regKey.OpenSubKey(objectPage & keySuffix, False)
            End If
            If Not (subKey Is Nothing) Then
                Dim candidate As New PrototypePage
                candidate.ReflectPage(DirectCast(subKey.GetValue(TestsCustomer.CompareCustomer(392)), String), m_ImporterCustomer, _TaskCustomer)
                ' An empty slot takes the candidate. The following comparison then sees equal
                ' tokens and keeps it.
                If license Is Nothing Then
                    license = candidate
                End If
                If candidate._TokenPage > license._TokenPage Then
                    license = candidate
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads licence copies from the program folder, then the user's documents, then qualifying
    ''' drives, each time keeping the higher _TokenPage.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub AwakeCustomer(ByRef license As PrototypePage, _
                    ByVal assemblyType As Type, _
                    ByVal _CurrentCustomer As String)
        Dim customerName As String = factoryCustomer
        If _CurrentCustomer IsNot Nothing AndAlso _CurrentCustomer.Length > 0 Then
            customerName = _CurrentCustomer
        End If
        Try
            If TestsCustomer.InsertCustomer(assemblyType.Assembly).ToString.Length > 0 Then
                If File.Exists(TestsCustomer.InsertCustomer(assemblyType.Assembly).ToString) Then
                    Dim temp As New PrototypePage
                    Dim key As String = ViewPage(Path.GetDirectoryName(TestsCustomer.InsertCustomer(assemblyType.Assembly).ToString), customerName)
                    If key IsNot Nothing Then
                        If key.Length > 0 Then
                            temp.ReflectPage(key, m_ImporterCustomer, _TaskCustomer)
                            If license Is Nothing Then
                                license = temp
                            End If
                            If temp._TokenPage > license._TokenPage Then
                                license = temp
                            End If
                        End If
                    End If
                End If
            End If
        Catch
        End Try
        Try
            ' An empty customerName makes index 0 throw. The outer Catch then skips the documents
            ' and drive search.
            Dim letterCode As Integer = System.Text.Encoding.UTF8.GetBytes(customerName)(0)
            ' The start letter is derived from the first byte. For example, "M" is 77, 77 And 15 =
            ' 13, and 13 + 64 = 77. Bytes of 27 or more give 64 to 79, so the search starts at "A"
            ' to "P". This must match the derivation in StartPage or the written folders are not
            ' found.
            letterCode = (letterCode And 255)
            If letterCode > 26 Then
                letterCode = (letterCode And 15)
            End If
            letterCode = letterCode + 64
            FlushCustomer(Environment.GetFolderPath(Environment.SpecialFolder.Personal), customerName, letterCode, license)
            Dim drives As DriveInfo() = DriveInfo.GetDrives()
            For Each drive As DriveInfo In drives
                ' Each drive has its own Try, so a drive that is not ready or fails to report its
                ' format does not stop the scan.
                Try
                    If drive.IsReady Then
                        If drive.DriveFormat = TestsCustomer.CompareCustomer(396) Then
                            If drive.DriveType.ToString.ToUpper = TestsCustomer.CompareCustomer(400) Then
                                FlushCustomer(drive.Name, customerName, letterCode, license)
                            End If
                        End If
                    End If
                Catch

                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Tries up to 26 letters, starting one past letterCode and wrapping from "Z" (90) to "A" (65).
    ''' For example, 77 searches "N" to "Z" and then "A" to "M".
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub FlushCustomer(ByVal rootPath As String, ByVal customerName As String, ByVal letterCode As Integer, ByRef license As PrototypePage)
        Try
            Dim letter As Byte = CByte(letterCode)
            For index As Integer = 0 To 25
                letter += 1
                ' letter is at most 91 before wrapping, so the Byte cannot overflow.
                If letter > 90 Then
                    letter = 65
                End If
                Dim directories As String() = Directory.GetDirectories(rootPath, Encoding.ASCII.GetString(New Byte() {letter}) & TestsCustomer.CompareCustomer(404))
                ' Only the first matching directory of the first matching letter is read. The loop
                ' stops there even if the key is empty or reading fails.
                If directories IsNot Nothing AndAlso directories.Length > 0 Then
                    Try
                        Dim temp As New PrototypePage
                        Dim key As String = ViewPage(directories(0), customerName)
                        If key IsNot Nothing Then
                            If key.Length > 0 Then
                                temp.ReflectPage(key, m_ImporterCustomer, _TaskCustomer)
                                If license Is Nothing Then
                                    license = temp
                                End If
                                If temp._TokenPage > license._TokenPage Then
                                    license = temp
                                End If
                            End If
                        End If
                        Exit For
                    Catch
                        Exit For
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The order is the reverse of PopCustomer: factoryCustomer first, then _ValueCustomer. With
    ''' equal tokens, the file read first wins.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RevertCustomer(ByRef license As PrototypePage, _
                      ByVal methodPage As String, _
                      ByVal checkPage As Boolean)
        InvokePage(license, methodPage, factoryCustomer)
        If checkPage Then
            InvokePage(license, methodPage, _ValueCustomer)
        End If
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub InvokePage(ByRef license As PrototypePage, ByVal basePath As String, ByVal fileSuffix As String)
        Try
            Dim folder As String = HelperCustomer.messageCustomer
            If basePath IsNot Nothing Then
                folder = basePath
            End If
            ' The path is joined with "+" and no separator, so folder must supply its own
            ' separators. This must equal the path StartPage writes.
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + folder + fileSuffix) Then
                Dim key As New PrototypePage
                ' The file is UTF-16 text, matching Encoding.Unicode on the write side.
                key.ReflectPage(Encoding.Unicode.GetString(ChangePage(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + folder + fileSuffix)), m_ImporterCustomer, _TaskCustomer)
                If license Is Nothing Then
                    license = key
                End If
                If key._TokenPage > license._TokenPage Then
                    license = key
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the licence to every store that the read methods search: the registry (the
    ''' _ValueCustomer key too when checkPage is set), the program folder, the documents and drives,
    ''' and shared application data.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub StartPage(ByRef license As PrototypePage, _
                  ByVal assemblyType As Type, _
                  ByVal checkPage As Boolean, ByVal _CurrentCustomer As String)
        Dim customerName As String = factoryCustomer
        If _CurrentCustomer IsNot Nothing AndAlso _CurrentCustomer.Length > 0 Then
            customerName = _CurrentCustomer
        End If
        If checkPage Then
            Try
                Dim clientPath As String = HelperCustomer._ClientCustomer
                Dim keyPath As String = _ValueCustomer & TestsCustomer.CompareCustomer(388)
                Dim rootKey As RegistryKey = Registry.CurrentUser
                ' A missing key is created, then reopened writable, because OpenSubKey with False
                ' gives read-only access.
                Dim subKey As RegistryKey = rootKey.OpenSubKey(clientPath & keyPath, False)
                If subKey Is Nothing Then
                    rootKey = Registry.CurrentUser
                    subKey = rootKey.CreateSubKey(clientPath & keyPath)
                End If
                rootKey = Registry.CurrentUser
                subKey = rootKey.OpenSubKey(clientPath & keyPath, True)
                If Not (subKey Is Nothing) Then
                    ' A Nothing license throws here. Each Try swallows the error, so nothing is
                    ' written.
                    Dim key As String = license.ResetPage(m_ImporterCustomer, _TaskCustomer)
                    subKey.SetValue(TestsCustomer.CompareCustomer(392), CType(key, Object))
                    subKey.Close()
                End If
            Catch
            End Try
        End If
        Try
            Dim clientPath As String = HelperCustomer._ClientCustomer
            Dim keyPath As String = customerName & TestsCustomer.CompareCustomer(388)
            Dim rootKey As RegistryKey = Registry.CurrentUser
            Dim subKey As RegistryKey = rootKey.OpenSubKey(clientPath & keyPath, False)
            If subKey Is Nothing Then
                rootKey = Registry.CurrentUser
                subKey = rootKey.CreateSubKey(clientPath & keyPath)
            End If
            rootKey = Registry.CurrentUser
            subKey = rootKey.OpenSubKey(clientPath & keyPath, True)
            If Not (subKey Is Nothing) Then
                Dim key As String = license.ResetPage(m_ImporterCustomer, _TaskCustomer)
                subKey.SetValue(TestsCustomer.CompareCustomer(392), CType(key, Object))
                subKey.Close()
            End If
        Catch
        End Try
        Try
            If TestsCustomer.InsertCustomer(assemblyType.Assembly).ToString.Length > 0 Then
                If File.Exists(TestsCustomer.InsertCustomer(assemblyType.Assembly).ToString) Then
                    Dim key As String = license.ResetPage(m_ImporterCustomer, _TaskCustomer)
                    QueryPage(Path.GetDirectoryName(TestsCustomer.InsertCustomer(assemblyType.Assembly).ToString), customerName, key)
                End If
            End If
        Catch
        End Try
        Try
            ' This must stay identical to the derivation in AwakeCustomer so that reads start at
            ' the same letter.
            Dim letterCode As Integer = System.Text.Encoding.UTF8.GetBytes(customerName)(0)
            letterCode = (letterCode And 255)
            If letterCode > 26 Then
                letterCode = (letterCode And 15)
            End If
            letterCode = letterCode + 64
            Dim value As String = license.ResetPage(m_ImporterCustomer, _TaskCustomer)
            SetPage(Environment.GetFolderPath(Environment.SpecialFolder.Personal), customerName, value, letterCode)
            Dim drives As DriveInfo() = DriveInfo.GetDrives()
            For Each drive As DriveInfo In drives
                Try
                    If drive.IsReady Then
                        If drive.DriveFormat = TestsCustomer.CompareCustomer(396) Then
                            If drive.DriveType.ToString.ToUpper = TestsCustomer.CompareCustomer(400) Then
                                SetPage(drive.Name, customerName, value, letterCode)
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        Dim stream As FileStream
        Dim buffer() As Byte
        Try
            ' FileMode.Create truncates an existing file. Without basePath, this is the path
            ' InvokePage reads when its suffix is customerName.
            stream = New FileStream(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + HelperCustomer.messageCustomer + customerName, FileMode.Create, FileAccess.ReadWrite)
            Dim content As String = license.ResetPage(m_ImporterCustomer, _TaskCustomer)
            buffer = Encoding.Unicode.GetBytes(content)
            stream.Write(buffer, 0, buffer.Length)
            stream.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Unlike FlushCustomer, a failed write moves on to the next letter instead of stopping.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub SetPage(ByVal rootPath As String, ByVal customerName As String, ByVal content As String, ByVal letterCode As Integer)
        Try
            Dim letter As Byte = CByte(letterCode)
            For index As Integer = 0 To 25
                letter += 1
                If letter > 90 Then
                    letter = 65
                End If
                Dim directories As String() = Directory.GetDirectories(rootPath, Encoding.ASCII.GetString(New Byte() {letter}) & TestsCustomer.CompareCustomer(404))
                If directories IsNot Nothing AndAlso directories.Length > 0 Then
                    Try
                        QueryPage(directories(0), customerName, content)
                        Exit For
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

#End Region

End Class
End Namespace

' Checks the RSA verifier ObserverPrototypePage against MD5 signatures made by
' RSACryptoServiceProvider with a 1024-bit key, so every block is 128 bytes. Verifier copies the
' signer's public part, or both parts, into a fresh verifier, so the two sides share one key.
Imports System.Security.Cryptography
Imports IntelliLock.Resolver

Public Class SignatureTests
    Private ReadOnly m_Signer As New RSACryptoServiceProvider(1024)
    Private ReadOnly m_Name As Byte() = Text.Encoding.UTF8.GetBytes("user")

    Private Function Verifier(ByVal withPrivate As Boolean) As CustomerServiceResolver.ObserverPrototypePage
        Dim rsa As New CustomerServiceResolver.ObserverPrototypePage(1024)
        rsa.ImportParameters(m_Signer.ExportParameters(withPrivate))
        Return rsa
    End Function

    <Fact>
    Public Sub SignatureVerifiesAndAChangedByteIsRefused()
        Dim signature As Byte() = m_Signer.SignData(m_Name, MD5.Create())
        Assert.True(CustomerServiceResolver.OrderPage(Verifier(False), signature, m_Name))
        ' Flipping the lowest bit of the last byte is enough for the signature to be refused.
        signature(signature.Length - 1) = signature(signature.Length - 1) Xor CByte(1)
        Assert.False(CustomerServiceResolver.OrderPage(Verifier(False), signature, m_Name))
    End Sub

    <Fact>
    Public Sub WrongLengthValueAboveModulusAndBadPaddingAreRefused()
        Dim rsa As CustomerServiceResolver.ObserverPrototypePage = Verifier(True)
        ' 127 bytes is one short of the block, and the modulus is not below itself, so both inputs
        ' throw ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() rsa.RemoveModel(New Byte(126) {}))
        Dim modulus As Byte() = m_Signer.ExportParameters(False).Modulus
        Assert.Throws(Of ArgumentException)(Function() rsa.RemoveModel(modulus))
        Assert.False(rsa.CalcModel(New Byte(15) {}, New Byte(126) {}))
        ' The block is laid out as PKCS #1 v1.5 signature padding: 0, 1, then 0xFF at 2 through
        ' 92, a 0 separator at 93 and the 34-byte tail at 94 through 127; with 0xAB at 2 and zeros
        ' after it the padding is refused.
        Dim block(127) As Byte
        block(1) = 1
        block(2) = &HAB
        Assert.False(rsa.ResolveModel(m_Name, rsa.ReadModel(block)))
        For index As Integer = 2 To 92
            block(index) = &HFF
        Next
        Dim tail As Byte() = CustomerServiceResolver.ObserverPrototypePage.m_InvocationModel.Concat(MD5.Create().ComputeHash(m_Name)).ToArray()
        ' The tail is the prefix m_InvocationModel followed by the 16-byte MD5 hash of the name,
        ' with its byte 13 set to 5 before the copy.
        tail(13) = 5
        Array.Copy(tail, 0, block, 94, 34)
        Assert.True(rsa.ResolveModel(m_Name, rsa.ReadModel(block)))
        ' The separator moves one place left, leaving 90 bytes of 0xFF and a 35-byte tail that
        ' starts with 0xFF, so the block is refused.
        block(93) = &HFF
        block(92) = 0
        Assert.False(rsa.ResolveModel(m_Name, rsa.ReadModel(block)))
    End Sub

    <Fact>
    Public Sub ProductKeyIsRefusedWithoutTheHiddenPublicKey()
        ' The key is the name's length as four little-endian bytes, then the name and a signature
        ' made with this test's own RSA key.
        Dim key As Byte() = BitConverter.GetBytes(m_Name.Length).Concat(m_Name).Concat(m_Signer.SignData(m_Name, MD5.Create())).ToArray()
        Assert.False(CustomerServiceResolver.ComparatorPrototypePage.ManagePage(key))
        Assert.False(New CustomerServiceResolver.ComparatorPrototypePage().RatePage(key))
    End Sub
End Class

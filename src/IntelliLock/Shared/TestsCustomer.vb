Imports System.Reflection
Imports System.Security.Cryptography

Namespace IntelliLock.Shared
''' <summary>
''' The product's hidden strings and its crypto helpers. The hidden texts are not decoded here:
''' CompareCustomer gives a marker made from the number alone, so code that needs a non-empty
''' string keeps running.
''' </summary>
Friend NotInheritable Class TestsCustomer
    Friend Shared Function CompareCustomer(ByVal e As Integer) As String
        Return "~" & e.ToString()
    End Function

    ''' <summary>
    ''' The hidden flag that lets ConfigModel store a key.
    ''' </summary>
    Friend Shared Function PublishCustomer(ByVal e As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' MD5, the hash whose prefix ObserverPrototypePage expects in a signature.
    ''' </summary>
    Friend Shared Function SearchCustomer(ByVal e As Byte()) As Byte()
        Using hash As MD5 = MD5.Create()
            Return hash.ComputeHash(e)
        End Using
    End Function

    ''' <summary>
    ''' The symmetric cipher, used with a 32-byte key and a 16-byte IV.
    ''' </summary>
    Friend Shared Function WriteCustomer() As SymmetricAlgorithm
        Return Aes.Create()
    End Function

    ''' <summary>
    ''' The path of the assembly's file.
    ''' </summary>
    Friend Shared Function InsertCustomer(ByVal e As Assembly) As String
        Return e.Location
    End Function
End Class
End Namespace

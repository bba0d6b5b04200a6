' Adds, subtracts, compares and reduces AdvisorModel values by turning each into a BigInteger,
' working there and turning the result back. ToBigInteger reverses AdvisorModel's bytes into
' BigInteger's little-endian order and adds a zero top byte, so every value reads as non-negative;
' FromBigInteger reverses BigInteger's bytes again.
Imports System.Numerics
Imports TribeCleaner.Identifiers
Imports AdvisorModel = IntelliLock.Resolver.CustomerServiceResolver.AdvisorModel

Namespace TribeCleaner.Serialization
''' <summary>
''' Arithmetic on AdvisorModel values, handed on to BigInteger.
''' </summary>
Friend NotInheritable Class MappingAdapterSerializer
    Friend Shared Function CheckModel(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As AdvisorModel
        Return FromBigInteger(ToBigInteger(bi1) + ToBigInteger(bi2))
    End Function

    Friend Shared Function SortModel(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As NewItemPlaceholderPosition
        Dim order As Integer = ToBigInteger(bi1).CompareTo(ToBigInteger(bi2))
        ' CompareTo's sign decides the case: 5 against 3 gives a positive order, so After; 3
        ' against 5 gives Before.
        If order > 0 Then Return NewItemPlaceholderPosition.After
        If order < 0 Then Return NewItemPlaceholderPosition.Before
        Return NewItemPlaceholderPosition.Equal
    End Function

    Friend Shared Function LoginModel(ByVal bi1 As AdvisorModel, ByVal bi2 As AdvisorModel) As AdvisorModel
        Return FromBigInteger(ToBigInteger(bi1) - ToBigInteger(bi2))
    End Function

    Friend Shared Function AssetModel(ByVal bi1 As AdvisorModel, ByVal modulus As UInteger) As UInteger
        ' ToBigInteger never gives a negative value, so the remainder lies between 0 and modulus -
        ' 1 and fits in UInteger; a zero modulus throws DivideByZeroException.
        Return CUInt(ToBigInteger(bi1) Mod modulus)
    End Function

    Friend Shared Function ToBigInteger(ByVal bi As AdvisorModel) As BigInteger
        ' BigInteger reads little-endian two's complement, so a zero byte keeps the value positive.
        Dim bytes As Byte() = bi.CallModel()
        Array.Reverse(bytes)
        ' ReDim Preserve grows the array by one and leaves a zero as the new top byte: {0x80}
        ' becomes {0x80, 0}, read as 128 rather than -128.
        ReDim Preserve bytes(bytes.Length)
        Return New BigInteger(bytes)
    End Function

    Friend Shared Function FromBigInteger(ByVal value As BigInteger) As AdvisorModel
        ' ToByteArray gives the shortest two's complement form, so 255 gives {0xFF, 0}, reversed
        ' to {0, 0xFF}, and zero gives {0}.
        Dim bytes As Byte() = value.ToByteArray()
        Array.Reverse(bytes)
        Return New AdvisorModel(bytes)
    End Function
End Class
End Namespace

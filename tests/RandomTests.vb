' Checks the seeded generator: reseeding with 7 repeats the same 64 bits, which hold both values,
' and NextInRange stays inside a span of 4,000,000,000, larger than Integer.MaxValue.
Imports IntelliLock.Resolver

Public Class RandomTests
    <Fact>
    Public Sub SeededGeneratorDrawsBitsAndSpansWiderThanAnInteger()
        Dim generator As New CustomerServiceResolver()
        generator.Reseed(7)
        Dim bits As Boolean() = Enumerable.Range(0, 64).Select(Function(index) generator.NextBool()).ToArray()
        Assert.Contains(True, bits)
        Assert.Contains(False, bits)
        generator.Reseed(7)
        Assert.Equal(bits, Enumerable.Range(0, 64).Select(Function(index) generator.NextBool()).ToArray())
        For Each value As Integer In Enumerable.Range(0, 100).Select(Function(index) generator.NextInRange(-2000000000, 2000000000))
            Assert.InRange(value, -2000000000, 2000000000)
        Next
    End Sub
End Class

Imports System.ServiceModel

Namespace TribeCleaner.Serialization
''' <summary>
''' The licence server's WCF contract: one request, one reply.
''' </summary>
<ServiceContract>
Public Interface hKbV0NIkrxmjDtgaD7cJbeLP
    <OperationContract>
    Function EIGwTGOrLkVIf0FnPhJw9iR(ByVal e As Byte()) As Byte()
End Interface
End Namespace

Namespace TribeCleaner.Identifiers
''' <summary>
''' Licence states. The trial checks' expiry states are the error states that
''' ConfigModel.Product shows: Transient_Client is Blocked, Transient_Provider is Expired.
''' </summary>
Public Enum ProductDefinitionID
    Unlicensed
    Expired
    Blocked
    Invalid
    FloatingServerUnavailable
    FloatingLicenseLimitReached
    Transient_Client = Blocked
    Transient_Provider = Expired
End Enum

''' <summary>
''' Where the licence is held: on disk or in an external assembly.
''' </summary>
Public Enum APTTYPE
    HDD
    ExternalAssembly
End Enum

''' <summary>
''' The result of comparing two AdvisorModel values: After when the first is larger.
''' </summary>
Public Enum NewItemPlaceholderPosition
    Equal
    After
    Before
End Enum
End Namespace

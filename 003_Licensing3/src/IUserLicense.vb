''' <summary>
''' Contract for a per-user license with a cap on machine/user pairs: check, activate or deactivate,
''' and read or replace its metadata.
''' </summary>
Public Interface IUserLicense

  ReadOnly Property Name As String

  ReadOnly Property MaxMachineUserPairs As Byte

  Function CanBeActivated() As Boolean

  Function Activate() As Boolean

  Sub DeActivate()

  Function IsLicensed() As Boolean

  Sub SetMetadata(metadata As String)

  Function GetMetadata() As String

  Property ReasonLicenseNotUsable As String

End Interface

''' <summary>
''' Contract for a license: create it, then read its type, whether it is licensed or active, why it
''' is unusable, its status text, info and local data.
''' </summary>
Public Interface ILicense

  Sub Create()

  ReadOnly Property LicenseType As String

  ReadOnly Property IsLicensed() As Boolean
  ReadOnly Property HasLicenseFile() As Boolean
  ReadOnly Property ReasonLicenseNotUsable() As String
  ReadOnly Property IsUnknownKey() As Boolean

  ReadOnly Property StatusText() As String
  ReadOnly Property LicenseLocalData() As ILicenseLocalData
  ReadOnly Property LicenseInfo As String
  ReadOnly Property IsActive() As Boolean

End Interface

''' <summary>
''' Contract for local license data: read it in, or delete its license file.
''' </summary>
Public Interface ILicenseLocalData

  Sub ReadData()

  Sub DeleteLicenseFile()

End Interface

''' <summary>
''' Holds one Friend constant, ApiKey, the key string for the live settings.
''' </summary>
Friend Module SettingsWelsaTecLive
  Friend Const ApiKey As String = "<STRIPE_LIVE_RESTRICTED_KEY>"
End Module

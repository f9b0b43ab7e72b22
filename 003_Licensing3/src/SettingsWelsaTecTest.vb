''' <summary>
''' Holds one Friend constant, ApiKey, the key string for the test settings.
''' </summary>
Friend Module SettingsWelsaTecTest
    Friend Const ApiKey As String = "<STRIPE_TEST_RESTRICTED_KEY>"
End Module

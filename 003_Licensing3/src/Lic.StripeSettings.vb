''' <summary>
''' Returns the Stripe API key for the current product. For the three named products,
''' LicenseManager.IsLive picks the live or test key; for "DC" or any other name the result is
''' Nothing.
''' </summary>
Friend Module StripeSettings

    Friend ReadOnly Property ApiKey
        'See Api keys at 
        'https://dashboard.stripe.com/test/apikeys
        Get
            Dim sk As Object = Nothing

            Select Case LicenseManager.ProductName
                Case "Code VBA", "VBA Mailer", "Access Mail Merge"
                    Select Case LicenseManager.IsLive
                        Case True
                            sk = "YOUR_STRIPE_LIVE_RESTRICTED_KEY"

                        Case False
                            'Test key
                            sk = "YOUR_STRIPE_TEST_RESTRICTED_KEY"

                    End Select

                Case "DC"


            End Select
            Return sk
        End Get
    End Property
End Module

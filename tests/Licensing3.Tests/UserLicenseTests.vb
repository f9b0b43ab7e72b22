' The tests of this assembly share LicenseManager's state and the process's AppData folders: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A user licence key as the licence dialog takes it. The product name is not one of those StripeSettings holds a
' billing key for, so the Stripe client has no API key and refuses before it builds a request: nothing reaches
' Stripe's servers.
Public Class UserLicenseTests
    Implements IDisposable

    Private ReadOnly _home As String = Path.Combine(Path.GetTempPath(), "lic3-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_home, "local"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_home, "roaming"))
        LicenseManager.ProductName = "Licensing3Test"
        LicenseManager.Today = Date.Today
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_home) Then Directory.Delete(_home, True)
    End Sub

    Private Function UserLicenseFile() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Licensing3Test", "license.txt")
    End Function

    <Fact>
    Public Sub KeyOfTheWrongSyntax_IsRefused_WithItsReason()
        LicenseManager.License = Nothing

        Assert.False(LicenseManager.UserLicenseKeyHasValidSyntax("ABCD-EFGH-1234", Silent:=True))
        Assert.Equal("Not a valid user license key", LicenseManager.ReasonLicenseNotUsable)
        Dim ex = Assert.Throws(Of ArgumentException)(Function() LicenseManager.SetUserLicense("ABCD-EFGH-1234").CanBeActivated())
        Assert.Equal("Unknown license type", ex.Message)
    End Sub

    <Fact>
    Public Sub Activation_ThatTheBillingServiceDoesNotConfirm_IsRefused_AndTheTrialStays()
        LicenseManager.Initialize()
        Dim key = "sub_Test0000000000#1"

        Dim lic = LicenseManager.SetUserLicense(key)
        Assert.False(lic.CanBeActivated())
        Assert.False(String.IsNullOrEmpty(lic.ReasonLicenseNotUsable))
        lic.Activate()

        Assert.DoesNotContain(key, File.ReadAllText(UserLicenseFile()))
        LicenseManager.Initialize()
        Assert.IsType(Of TrialLicense)(LicenseManager.License)
    End Sub

    <Fact>
    Public Sub WeeklyRecheck_ConfirmsThisMachine_AndAWeekOnRefusesItOnceItsSlotIsFreed()
        LicenseManager.Initialize()
        StripeBilling.Unpaid.Install()
        Dim item = "ii_Paid0000000000"
        StripeBilling.Unpaid.PaidInvoiceItem(item, "Licensing3Test", New Dictionary(Of String, String) From {{"#1", "empty"}})
        LicenseManager.SetUserLicense(item & "#1").Activate()
        LicenseManager.Initialize()

        Assert.True(LicenseManager.License.IsActive)
        Assert.StartsWith(item & "#1|", File.ReadAllText(UserLicenseFile()))
        Assert.NotEqual(item & "#1|", File.ReadAllText(UserLicenseFile())) ' the next check's date

        StripeBilling.Unpaid.PaidInvoiceItem(item, "Licensing3Test", New Dictionary(Of String, String) From {{"#1", "empty"}})
        LicenseManager.Initialize()
        Assert.True(LicenseManager.License.IsActive)
        LicenseManager.Today = Date.Today.AddDays(30)
        LicenseManager.Initialize()
        Assert.False(LicenseManager.License.IsActive)
        Assert.Equal("Not activated for user/machine", LicenseManager.ReasonLicenseNotUsable)
    End Sub
End Class

' The trial as LicenseManager starts it on a machine with no licence files (LocalAppData in a fresh folder).
Public Class TrialLicenseTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance of this class, so each test has its own randomly named
    ''' temporary home folder; Dispose deletes that folder and everything in it.
    ''' </summary>
    Private ReadOnly _home As String = Path.Combine(Path.GetTempPath(), "lic3-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' On Unix, .NET maps LocalApplicationData to XDG_DATA_HOME and ApplicationData to
        ' XDG_CONFIG_HOME. Pointing both into the empty home folder makes every test start on a
        ' machine with no licence files.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(_home, "local"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(_home, "roaming"))
        LicenseManager.ProductName = "Licensing3Test"
        ' Today is set to the real date here, so that a test which moves it forward does not leak
        ' the later date into the next test.
        LicenseManager.Today = Date.Today
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_home) Then Directory.Delete(_home, True)
    End Sub

    Private Function TrialFile() As String
        ' This is the LocalApplicationData path that the assertions expect the trial key to be
        ' written to.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Licensing3Test", "license.txt")
    End Function

    <Fact>
    Public Sub FreshMachine_GetsThirtyDayTrial_ThatIsLicensed()
        LicenseManager.Initialize()

        Dim trial = Assert.IsType(Of TrialLicense)(LicenseManager.License)
        Assert.True(File.Exists(TrialFile()))
        ' The expected end date goes through the same EncodeDate/DecodeDate round trip as the
        ' stored date, so both sides carry the same precision before they are compared.
        Assert.Equal(LicenseManager.DecodeDate(LicenseManager.EncodeDate(Date.Today.AddDays(30))), CDate(trial.EndDate))
        Assert.True(LicenseManager.IsLicensed(True))
    End Sub

    <Fact>
    Public Sub TrialPastItsEndDate_IsRefused_WithItsReason()
        LicenseManager.Initialize()
        ' MakeExpired changes the stored trial. A fresh TrialLicense re-reads the file, so the
        ' assertions check the persisted state rather than the object in memory.
        DirectCast(LicenseManager.License, TrialLicense).MakeExpired()

        Dim reread As New TrialLicense()
        Assert.False(reread.IsActive)
        Assert.Equal("Trial expired", reread.ReasonLicenseNotUsable)
        Assert.Equal("Your trial license has expired", reread.StatusText)
    End Sub

    <Fact>
    Public Sub TamperedTrialFile_IsRefused_AsUnknownKey()
        LicenseManager.Initialize()
        File.WriteAllText(TrialFile(), "not a key")

        Dim reread As New TrialLicense()
        Assert.True(reread.IsUnknownKey)
        Assert.False(reread.IsActive)
        Assert.Equal("Unknown key", reread.ReasonLicenseNotUsable)
    End Sub

    <Fact>
    Public Sub RemovedTrialWithUserFile_StartsNoNewTrial()
        LicenseManager.Initialize()
        File.Delete(TrialFile())

        ' The user licence file written by the first run is still there, so this second start
        ' neither loads a licence nor writes a new trial file.
        LicenseManager.Initialize()

        Assert.Null(LicenseManager.License)
        Assert.False(File.Exists(TrialFile()))
    End Sub
End Class

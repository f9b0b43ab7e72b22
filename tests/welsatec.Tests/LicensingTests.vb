Imports welsatec.Licensing2

' The add-in's licence gates: Licensing3's licence as the add-in starts it, and the legacy LicManager. Every refusal
' that an action meets shows a message box (LicenseManager.IsLicensed, LicManager.Allowed), so these tests stop at the
' state the gates read.
Public Class LicensingTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Licensing3.LicenseManager.Today = Nothing
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub TrialPastItsEnd_LeavesTheAddInUnlicensed_OnItsNextStart()
        Editor.Start()
        Dim trial = Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)

        Licensing3.LicenseManager.Today = CDate(trial.EndDate).AddDays(1)
        Editor.Start()

        Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)
        Assert.False(Licensing3.LicenseManager.License.IsActive)
        Assert.Equal("Trial expired", Licensing3.LicenseManager.ReasonLicenseNotUsable)
    End Sub

    <Fact>
    Public Sub LearnVbaOnlyHolder_IsAllowedItemsBelowTheAdvancedLevel()
        Editor.Start()
        Assert.Empty(Directory.GetFiles(AppSettings.SharedHiddenFolder(), "*.date")) ' outside the legacy trial period
        Dim learnVba = LicManager.LicenseItems(LicManager.pProduct.learnvba)
        Try
            Dim licensed = learnVba
            licensed.LicenseState = LicManager.LicenseState.lsLicensed
            LicManager.LicenseItems(LicManager.pProduct.learnvba) = licensed

            Assert.True(LicManager.IsOnlyLearnVBA())
            Assert.True(LicManager.Allowed(LicManager.pProduct.excel, 2))
        Finally
            LicManager.LicenseItems(LicManager.pProduct.learnvba) = learnVba
        End Try
    End Sub

    <Fact>
    Public Sub StoredActivation_RefusedByTheLicensingClient_LeavesAnInvalidLicence()
        Editor.Start()
        Dim excel = LicManager.LicenseItems(LicManager.pProduct.excel)
        Dim settings As New LicSettings("excellic.xml")
        settings.SetProperty("LicenseKey", "ABCDEF-ABCDEF-ABCDEF-ABCDEF-ABCDEF-ABCDEF")
        settings.SetProperty("ActivationKey", "ACTIVATIONKEY")
        settings.SetProperty("ActivationHardwareId", LicManager.GetHardwareId())
        settings.Save()
        Dim done As New Threading.ManualResetEventSlim()
        Dim completed As EventHandler = Sub(sender, e) done.Set()
        AddHandler LicManager.LicenseValidationThreadComplete, completed
        Try
            LicManager.BeginLicenseValidation(excel)

            Assert.True(done.Wait(10000))
            Assert.Equal(LicManager.LicenseState.lsInvalidLicense, LicManager.LicenseItems(LicManager.pProduct.excel).LicenseState)
        Finally
            RemoveHandler LicManager.LicenseValidationThreadComplete, completed
            LicManager.LicenseItems(LicManager.pProduct.excel) = excel
            File.Delete(Path.Combine(AppSettings.LocalAppDataFolder(), "excellic.xml"))
        End Try
    End Sub
    <Fact>
    Public Sub KeyActivation_RefusedByTheBilling_RecordsNoUserLicence()
        Editor.Start()
        Dim license = Licensing3.LicenseManager.SetUserLicense("sub_1NoSuchSubscription")

        license.Activate()

        Assert.False(license.CanBeActivated())
        Assert.Contains("No such object", license.ReasonLicenseNotUsable)
        Dim userFile = Path.Combine(AppSettings.AppDataFolder, "license.txt")
        Assert.DoesNotContain("sub_", If(File.Exists(userFile), File.ReadAllText(userFile), ""))
        Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)
    End Sub
End Class

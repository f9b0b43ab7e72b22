Imports welsatec.Licensing2

' The add-in's licence gates: Licensing3's licence as the add-in starts it, and the legacy LicManager; their refusals
' show a message box, which the tests answer.
Public Class LicensingTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setting Today to Nothing removes a date that a test forced. The *.date files are deleted
        ' so that no legacy trial state carries into the next test.
        Licensing3.LicenseManager.Today = Nothing
        Editor.Stop()
        If Directory.Exists(AppSettings.SharedHiddenFolder()) Then Array.ForEach(Directory.GetFiles(AppSettings.SharedHiddenFolder(), "*.date"), AddressOf File.Delete)
    End Sub

    <Fact>
    Public Sub TrialPastItsEnd_RefusesTheMenusActions_WithTheReason_OnItsNextStart()
        Editor.Start()
        ' A fresh start gives a trial licence, whose end date sets the forced day below.
        Dim trial = Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)
        Const Code = "Sub Main()" & vbCrLf & "    " & vbCrLf & "End Sub"

        ' One day past the end of the trial; the next Start uses that date.
        Licensing3.LicenseManager.Today = CDate(trial.EndDate).AddDays(1)
        Dim cm = Editor.Start(Code)
        Editor.Caret(2, 5)
        Dim question = ""
        Editor.Answer(Sub(box)
                          question = Editor.Shown(box)
                          ' The offer to buy is declined, so the menu action is refused.
                          Editor.Click(box, "No")
                      End Sub)
        Menus.Item("Code", "Insert", "Name", "Current Procedure").PerformClick()

        ' The text is unchanged: no procedure name was inserted.
        Assert.Equal(Code, Editor.Text(cm))
        Assert.False(Licensing3.LicenseManager.License.IsActive)
        Assert.Equal(Licensing3.LicenseManager.ProductName & ": You are currently not licensed: Trial expired" & vbCrLf & " Do you want to buy a license?", question)
    End Sub

    <Fact>
    Public Sub Allowed_RefusesAnUnlicensedAddOn_AndLearnVbaHoldersTheAdvancedLevel()
        Editor.Start()
        ' With no date file the legacy trial is not running, which the refusal below depends on.
        Assert.Empty(Directory.GetFiles(AppSettings.SharedHiddenFolder(), "*.date")) ' outside the legacy trial period
        Dim message = ""
        Editor.Answer(Sub(box)
                          message = String.Join(" ", box.Controls.OfType(Of System.Windows.Forms.Label)().Select(Function(l) l.Text))
                          Editor.Click(box, "Continue")
                      End Sub)
        ' Without a licence, Excel at level 2 is refused; the box shown is answered with Continue.
        Assert.False(LicManager.Allowed(LicManager.pProduct.excel, 2))
        Assert.Contains("This feature requires a license for the ", message)
        Dim learnVba = LicManager.LicenseItems(LicManager.pProduct.learnvba)
        Try
            Dim licensed = learnVba
            licensed.LicenseState = LicManager.LicenseState.lsLicensed
            ' The changed item is stored back into LicenseItems, and Finally puts back the item
            ' read before the change.
            LicManager.LicenseItems(LicManager.pProduct.learnvba) = licensed

            Assert.True(LicManager.IsOnlyLearnVBA())
            ' With only LearnVBA licensed, Excel is allowed at level 2, while level 3 is refused
            ' after a box answered with OK.
            Assert.True(LicManager.Allowed(LicManager.pProduct.excel, 2))
            Editor.Answer(Sub(box) Editor.Click(box, "OK"))
            Assert.False(LicManager.Allowed(LicManager.pProduct.excel, 3))
        Finally
            LicManager.LicenseItems(LicManager.pProduct.learnvba) = learnVba
        End Try
    End Sub

    <Fact>
    Public Sub LegacyTrial_AllowsEveryAddOn_CountingEachUse_IntoItsDateFile()
        Dim day = Convert.ToInt32(Now.ToOADate()).ToString() ' its digits stand at 3, 7, 9, 5, 1 of the name
        Dim dateFile = Path.Combine(AppSettings.SharedHiddenFolder(), $"x{day(4)}x{day(0)}x{day(3)}x{day(1)}x{day(2)}.date")
        Directory.CreateDirectory(Path.GetDirectoryName(dateFile))
        ' The count starts at 1300. One allowed use raises it to 1301, which is in the file once
        ' the editor stops.
        File.WriteAllText(dateFile, "1300")
        Editor.Start()

        Assert.True(LicManager.Allowed(LicManager.pProduct.excel, 3))
        Editor.Stop()

        Assert.Equal("1301", File.ReadAllText(dateFile))
    End Sub

    <Fact>
    Public Sub ExtendTrial_SwapsInTheDateFileOfTheCode_AndRefusesACodeThatIsNoNumber()
        Editor.Start()
        Dim hidden = AppSettings.SharedHiddenFolder()
        Directory.CreateDirectory(hidden)
        ' A date file is already present. A code that is no number leaves it in place; a numeric
        ' code replaces it with a file named after the code.
        File.WriteAllText(Path.Combine(hidden, "45000.date"), "12")
        Dim message = ""
        For Each code In {"abc", "46000"}
            Editor.Answer(Sub(box)
                              ' Only the "abc" round registers an answer for the failure box, so
                              ' its message is recorded before the dialog's OK returns.
                              If code = "abc" Then Editor.Answer(Sub(failed)
                                                                     message = Editor.Shown(failed)
                                                                     Editor.Click(failed, "OK")
                                                                 End Sub)
                              box.Controls.OfType(Of TextBox)().Single().Text = code
                              Editor.Click(box, "OK")
                          End Sub)
            Menus.Item("Code", "Help", "Extend Trial...").PerformClick()
            ' After the failed round, the original file is still the only one.
            If code = "abc" Then Assert.Equal({"45000.date"}, Directory.GetFiles(hidden, "*.date").Select(AddressOf Path.GetFileName))
        Next

        Assert.Equal(AppSettings.AppTitle & ": The operation failed!" & vbCrLf & "Probably extension code is incorrct!", message)
        Assert.Equal({"46000.date"}, Directory.GetFiles(hidden, "*.date").Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub StoredActivation_RefusedByTheLicensingClient_LeavesAnInvalidLicence()
        Editor.Start()
        Dim excel = LicManager.LicenseItems(LicManager.pProduct.excel)
        ' A stored activation is written to excellic.xml with this machine's hardware id, so that
        ' the id matches; the licensing client then refuses the keys.
        Dim settings As New LicSettings("excellic.xml")
        settings.SetProperty("LicenseKey", "ABCDEF-ABCDEF-ABCDEF-ABCDEF-ABCDEF-ABCDEF")
        settings.SetProperty("ActivationKey", "ACTIVATIONKEY")
        settings.SetProperty("ActivationHardwareId", LicManager.GetHardwareId())
        settings.Save()
        ' Validation runs on another thread. The event sets the wait handle, and Wait returns
        ' False after 10 seconds without it.
        Dim done As New Threading.ManualResetEventSlim()
        Dim completed As EventHandler = Sub(sender, e) done.Set()
        AddHandler LicManager.LicenseValidationThreadComplete, completed
        Try
            LicManager.BeginLicenseValidation(excel)

            Assert.True(done.Wait(10000))
            Assert.Equal(LicManager.LicenseState.lsInvalidLicense, LicManager.LicenseItems(LicManager.pProduct.excel).LicenseState)
        Finally
            ' Finally removes the handler, restores the Excel item and deletes the settings file.
            RemoveHandler LicManager.LicenseValidationThreadComplete, completed
            LicManager.LicenseItems(LicManager.pProduct.excel) = excel
            File.Delete(Path.Combine(AppSettings.LocalAppDataFolder(), "excellic.xml"))
        End Try
    End Sub
    <Fact>
    Public Sub LegacyActivation_OfKeysTheLicensingClientRefuses_SavesNoKey_AndSaysSo()
        Editor.Start()
        Dim message = ""
        ' Two keys are entered, one per line. The refusal box is answered by a handler registered
        ' before OK is clicked.
        Editor.Answer(Sub(keys)
                          Editor.Answer(Sub(refused)
                                            message = Editor.Shown(refused)
                                            Editor.Click(refused, "OK")
                                        End Sub)
                          keys.Controls.OfType(Of TextBox)().Single().Text = "AAAA-BBBB" & vbCrLf & "CCCC-DDDD"
                          Editor.Click(keys, "OK")
                      End Sub)

        LicManager.ActivateLicense(LicManager.LicenseItems(LicManager.pProduct.excel))

        Assert.EndsWith(": One or more licenses does not have productid, please contact product.example support", message)
        ' No *lic.xml file is left in the local app data folder.
        Assert.Empty(Directory.GetFiles(AppSettings.LocalAppDataFolder(), "*lic.xml"))
    End Sub

    ''' <summary>The validation of the welsatec licence, without its lic.xml, asks to register a trial; run here on the
    ''' test's thread (the program runs it on a thread of its own), so that the question can be answered.</summary>
    <Fact>
    Public Sub TrialRegistration_IsAskedOnce_AndDeclined_LeavesNoLicence()
        Editor.Start()
        ' The private shared validation method is called by reflection on the test's thread.
        Dim validate = GetType(LicManager).GetMethod("LicenseValidationThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim welsatec = LicManager.LicenseItems(LicManager.pProduct.welsatec)
        Dim questions As New List(Of String)
        Editor.Answer(Sub(box)
                          questions.Add(Editor.Shown(box))
                          Editor.Click(box, "No")
                      End Sub)
        ' The first call asks and is declined. The second call runs under a Using answer that is
        ' disposed afterwards; the Assert expects that call to ask nothing.
        validate.Invoke(Nothing, {welsatec, False})
        Using Editor.Answer(Sub(box)
                                questions.Add(Editor.Shown(box))
                                Editor.Click(box, "No")
                            End Sub)
            validate.Invoke(Nothing, {welsatec, False})
        End Using

        Assert.Equal({"Register the trial: Code VBA would like to register the trial on the activation server." & vbNewLine & "Do you want to allow that?"}, questions)
        Assert.Equal(LicManager.LicenseState.lsNoLicense, LicManager.LicenseItems(LicManager.pProduct.welsatec).LicenseState)
    End Sub

    <Fact>
    Public Sub KeyActivation_RefusedByTheBilling_RecordsNoUserLicence()
        Editor.Start()
        ' A subscription key that the billing does not know.
        Dim license = Licensing3.LicenseManager.SetUserLicense("sub_1NoSuchSubscription")

        license.Activate()

        ' After the refusal the licence cannot be activated and its reason holds the billing's
        ' message. license.txt, if present, holds no sub_ key, and the trial stays current.
        Assert.False(license.CanBeActivated())
        Assert.Contains("No such object", license.ReasonLicenseNotUsable)
        Dim userFile = Path.Combine(AppSettings.AppDataFolder, "license.txt")
        Assert.DoesNotContain("sub_", If(File.Exists(userFile), File.ReadAllText(userFile), ""))
        Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)
    End Sub
End Class

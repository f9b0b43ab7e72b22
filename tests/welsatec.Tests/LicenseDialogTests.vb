' The About box and the licence dialog, opened as the add-in opens them (modeless, or from the menu with their boxes
' answered). A paid key is one the test itself makes the billing stand-in hold.
Public Class LicenseDialogTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    ''' <summary>
    ''' The search covers all nested controls (True) and requires exactly one control of that name;
    ''' the cast fails if it is not a T.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub AboutBox_ShowsVersionCopyrightAndTheTrial()
        Editor.Start()
        ' The form is shown modeless, so its labels can be read while it stays open; Using
        ' disposes it even when an assertion fails.
        Using about As New Licensing3.FormAbout()
            about.Show()

            Assert.Equal("Version " & AppSettings.AppVersion, Find(Of System.Windows.Forms.Label)(about, "LabelVersion").Text)
            Assert.Equal(Diagnostics.FileVersionInfo.GetVersionInfo(GetType(welsatec.Connect).Assembly.Location).LegalCopyright,
                         Find(Of System.Windows.Forms.Label)(about, "LabelCopyright").Text)
            Assert.StartsWith("Trial license ", Find(Of System.Windows.Forms.Label)(about, "LabelLicenseInfo").Text)
            about.Close()
        End Using
    End Sub

    <Fact>
    Public Sub LicenseDialog_ShowsTheTrialStatus_AndOffersActivateOnlyForATypedKey()
        Editor.Start()
        Using dialog As New Licensing3.DialogLicense()
            dialog.Show()
            Dim key = Find(Of TextBox)(dialog, "txtLicense")
            Dim activate = Find(Of Button)(dialog, "btnActivate")

            Assert.StartsWith("Your trial license is valid until ", Find(Of System.Windows.Forms.Label)(dialog, "lblLicenseStatus").Text)
            Assert.Equal("", key.Text)
            ' Activate follows the key text: enabled for a nonblank key and disabled again for one
            ' of spaces only.
            key.Text = "sub_123"
            Assert.True(activate.Enabled)
            key.Text = "   "
            Assert.False(activate.Enabled)
            dialog.Close()
        End Using
    End Sub

    ''' <summary>
    ''' An invoice item id made for these tests; the keys below append "#1", the name of its slot.
    ''' </summary>
    Private Const PaidItem = "ii_Paid0000000000"

    Private Shared Function ThisUserAndMachine() As String
        ' The user name and the machine's hardware id, joined by a pipe, as recorded in the slot
        ' of an activated key.
        Return Licensing3.LicenseManager.GetUserName() & "|" & Licensing3.LicenseManager.GetMachineHardwareID()
    End Function

    Private Shared Function UserLicenseFile() As String
        Return File.ReadAllText(Path.Combine(AppSettings.AppDataFolder, "license.txt"))
    End Function

    <Fact>
    Public Sub PaidLifetimeKey_ActivatedInTheDialog_IsRecordedForThisUserAndMachine_AndBecomesTheLicence()
        Editor.Start()
        ' Registers the item as paid for the product, with one slot "#1" marked "empty", so
        ' activation has a free slot to take.
        StripeBilling.Unpaid.PaidInvoiceItem(PaidItem, Licensing3.LicenseManager.ProductName, New Dictionary(Of String, String) From {{"#1", "empty"}})
        Using dialog As New Licensing3.DialogLicense()
            dialog.Show()
            Find(Of TextBox)(dialog, "txtLicense").Text = PaidItem & "#1"
            Find(Of Button)(dialog, "btnActivate").PerformClick()

            ' Activation writes this user and machine into slot #1, stores the key followed by a
            ' pipe in license.txt and makes the user licence the current one.
            Assert.Equal(ThisUserAndMachine(), StripeBilling.Unpaid.Metadata(PaidItem)("#1"))
            Assert.Equal(PaidItem & "#1|", UserLicenseFile())
            Assert.IsType(Of Licensing3.UserLicense)(Licensing3.LicenseManager.License)
            Assert.Equal("License is active", Find(Of System.Windows.Forms.Label)(dialog, "lblLicenseStatus").Text)
            dialog.Close()
        End Using
    End Sub

    <Fact>
    Public Sub Deactivate_InTheAboutBox_FreesTheKeysSlot_AndTheTrialIsBack()
        Editor.Start()
        StripeBilling.Unpaid.PaidInvoiceItem(PaidItem, Licensing3.LicenseManager.ProductName, New Dictionary(Of String, String) From {{"#1", "empty"}})
        ' The key is activated directly, and the manager is initialised again so that the About
        ' box opens with the user licence in force.
        Licensing3.LicenseManager.SetUserLicense(PaidItem & "#1").Activate()
        Licensing3.LicenseManager.Initialize()
        Using about As New Licensing3.FormAbout()
            about.Show()
            Dim info = Find(Of System.Windows.Forms.Label)(about, "LabelLicenseInfo")
            Assert.StartsWith("License " & PaidItem & "#1 used by ", info.Text)

            ' Deactivating marks the slot "empty" again, empties license.txt and brings back the
            ' trial, which the same label then shows.
            Find(Of Button)(about, "btnDeactivate").PerformClick()

            Assert.Equal("empty", StripeBilling.Unpaid.Metadata(PaidItem)("#1"))
            Assert.Equal("", UserLicenseFile())
            Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)
            Assert.StartsWith("Your trial license is valid until ", info.Text)
            about.Close()
        End Using
    End Sub

    <Fact>
    Public Sub LicenseDialog_FromTheMenu_AdvisesOnAnOldKey_RefusesAKeyOfNoKnownKind_AndReportsTheBillingsRefusal()
        Editor.Start()
        Dim licence = Licensing3.LicenseManager.License
        Dim messages As New List(Of String)
        Editor.Answer(Sub(dialog)
                          ' Three keys are tried in one dialog: an old-style key, one with no
                          ' known prefix and a subscription the billing does not know. Each
                          ' refusal's answer is registered before Activate, so the messages are
                          ' recorded in order.
                          For Each key In {"BAA12345", "xyz_123", "sub_1NoSuchSubscription#1"}
                              Editor.Answer(Sub(refusal)
                                                messages.Add(Editor.Shown(refusal))
                                                Editor.Click(refusal, "OK")
                                            End Sub)
                              Find(Of TextBox)(dialog, "txtLicense").Text = key
                              Editor.Click(dialog, "Activate")
                          Next
                          dialog.Close()
                      End Sub)

        Menus.Item("Code", "Help", "License...").PerformClick()

        Dim product = Licensing3.LicenseManager.ProductName & ": "
        ' The first two messages start with ": " alone, while the third starts with the product
        ' name.
        Assert.Equal(": Version 11 uses a new licensing system. " & vbCrLf & "Please contact us for a new license and supply license email or other reference", messages(0))
        Assert.Equal(": Unknown key, please contact support.", messages(1))
        Assert.StartsWith(product & "No such object", messages(2))
        ' Refused keys leave the same licence object in force.
        Assert.Same(licence, Licensing3.LicenseManager.License)
    End Sub
End Class

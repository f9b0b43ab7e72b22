' The About box and the licence dialog, opened as the add-in opens them but modeless (Show), so that their Load runs and
' no test waits on a modal box. Every refusal of a key in the licence dialog shows a message box, so those paths are not
' reached here.
Public Class LicenseDialogTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub AboutBox_ShowsVersionCopyrightAndTheTrial()
        Editor.Start()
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
            key.Text = "sub_123"
            Assert.True(activate.Enabled)
            key.Text = "   "
            Assert.False(activate.Enabled)
            dialog.Close()
        End Using
    End Sub
End Class

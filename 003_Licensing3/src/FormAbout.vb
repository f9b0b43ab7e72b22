Public NotInheritable Class FormAbout

    Private Sub FormAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim product As String = LicenseManager.ProductName
        ' Set the title of the form.
        Me.Text = $"About {product}"

        ' Initialize all of the text displayed on the About Box.
        Me.LinkLabelSite.Text = LicenseManager.ProductName & " website"
        Me.LabelVersion.Text = $"Version {LicenseManager.ProductVersion}"
        Me.LabelCopyright.Text = LicenseManager.ProductCopyright
        Me.LabelLicenseInfo.Text = LicenseManager.LicenseInfo

    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub
    Private Sub LinkLabelSite_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelSite.LinkClicked
        Process.Start(LicenseManager.ProductUrl)
    End Sub

    Private Sub btnBuy_Click(sender As Object, e As EventArgs) Handles btnBuy.Click
        Process.Start(LicenseManager.OrderUrl)
    End Sub

    Private Sub btnActivate_Click(sender As Object, e As EventArgs) Handles btnActivate.Click
        LicenseManager.OpenLicenseDialog()
    End Sub

    Private Sub btnDeactivate_Click(sender As Object, e As EventArgs) Handles btnDeactivate.Click
        'Remove the license from this computer
        Dim l As UserLicense = LicenseManager.GetUserLicense
        If l IsNot Nothing Then
            l.DeActivate()
            l.EmptyLicenseFile()
            LicenseManager.Initialize()
            Me.LabelLicenseInfo.Text = LicenseManager.License.StatusText
        End If


    End Sub
End Class

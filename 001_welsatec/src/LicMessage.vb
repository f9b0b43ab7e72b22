Option Compare Text

Namespace Licensing2
''' <summary>
''' The licence message: a text and up to three buttons, Buy (opens the order page), Continue
''' (closes) and Uninstall (opens the list of installed programs). A button with an empty caption
''' is hidden, as is an empty note.
''' </summary>
Partial Friend Class LicMessage

    Friend Sub New(message As String, title As String, buyCaption As String, continueCaption As String,
                   uninstallCaption As String, note As String)

        ' This call is required by the designer.
        InitializeComponent()

        Text = title
        lblMessage.Text = message
        lblNote.Text = note
        lblNote.Visible = Not String.IsNullOrEmpty(note)
        Button1.Text = buyCaption
        Button2.Text = continueCaption
        Button3.Text = uninstallCaption
        Button1.Visible = Not String.IsNullOrEmpty(buyCaption)
        Button2.Visible = Not String.IsNullOrEmpty(continueCaption)
        Button3.Visible = Not String.IsNullOrEmpty(uninstallCaption)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Start(LicManager.OrderUrl)
        DialogResult = System.Windows.Forms.DialogResult.Yes
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Start("appwiz.cpl")
        DialogResult = System.Windows.Forms.DialogResult.Abort
    End Sub

    ''' <summary>
    ''' Where the page or the program list cannot be opened, the reason is shown.
    ''' </summary>
    Private Sub Start(target As String)
        Try
            System.Diagnostics.Process.Start(target)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

End Class
End Namespace

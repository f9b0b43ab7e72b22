' Stand-in for vbafragmenteditor.exe, the product's snippet editor: a program of its own, not in this tree, that the
' add-in starts from Add Snippet with the library folder and the selected code:
'   vbafragmenteditor.exe /folder "<folder>" [/text "<code>"]      (each line break of the code written as [vbCrLf])
' It shows the code, asks for the snippet's name and saves the code as <name>.vba in that folder.
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim folder = Argument(args, "/folder")
        Dim name As New TextBox With {.Dock = DockStyle.Top}
        Dim code As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
            .Font = New Font(FontFamily.GenericMonospace, 9), .Text = If(Argument(args, "/text"), "").Replace("[vbCrLf]", vbCrLf)}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
        buttons.Controls.AddRange({ok, cancel})
        Using form As New Form With {.Text = "Add Snippet - " & folder, .Width = 560, .Height = 360, .AcceptButton = ok, .CancelButton = cancel}
            form.Controls.AddRange({code, name, New Label With {.Text = "Name of the snippet:", .Dock = DockStyle.Top}, buttons})
            form.ActiveControl = name
            If form.ShowDialog() = DialogResult.OK AndAlso name.Text.Trim() <> "" Then
                File.WriteAllText(Path.Combine(folder, name.Text.Trim() & ".vba"), code.Text)
            End If
        End Using
    End Sub

    ' The value that follows the switch on the command line, or Nothing.
    Private Function Argument(args As String(), switch As String) As String
        Dim i = Array.FindIndex(args, Function(a) a.Equals(switch, StringComparison.OrdinalIgnoreCase))
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), Nothing)
    End Function
End Module

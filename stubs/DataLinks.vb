' Stand-in for the OLE DB data-link dialog (MSDASC.DataLinks) and ADO's connection (ADODB._Connection), which can't be
' had here: PromptNew asks for a connection string in a plain dialog and returns a connection holding it, or Nothing
' when the user cancels. Only the members the add-in calls.
Namespace ADODB

    Public Interface _Connection
        Property ConnectionString As String
    End Interface

    Public Class Connection
        Implements _Connection

        Public Property ConnectionString As String = "" Implements _Connection.ConnectionString
    End Class

End Namespace

Namespace MSDASC

    Public Class DataLinks
        ''' <summary>Asks for a new connection string; a connection with it, or Nothing on Cancel.</summary>
        Public Function PromptNew() As Object
            Using dialog As New Form() With {.Text = "Data Link Properties", .FormBorderStyle = FormBorderStyle.FixedDialog,
                                             .MinimizeBox = False, .MaximizeBox = False, .StartPosition = FormStartPosition.CenterScreen,
                                             .ClientSize = New Size(420, 110)},
                  label As New Label() With {.Text = "Connection string:", .Location = New Point(12, 12), .AutoSize = True},
                  box As New TextBox() With {.Location = New Point(12, 34), .Width = 396, .Text = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source="},
                  ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(252, 72)},
                  cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(333, 72)}
                dialog.Controls.AddRange({label, box, ok, cancel})
                dialog.AcceptButton = ok
                dialog.CancelButton = cancel
                If dialog.ShowDialog() <> DialogResult.OK OrElse box.Text.Trim().Length = 0 Then Return Nothing
                Return New ADODB.Connection() With {.ConnectionString = box.Text.Trim()}
            End Using
        End Function
    End Class

End Namespace

Option Compare Text

''' <summary>
''' InputBox builder (OpenBuilder "inputboxbuilder", signal "inputboxbuilder"): prompt, title,
''' default and the String variable that takes the answer. OK inserts the assignment at the
''' cursor, e.g. strInput = InputBox("Your name?", "Welcome"), and declares the variable when it
''' is not declared yet.
''' </summary>
Friend Class InputBoxBuilder

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    Private Shared Function Quote(text As String) As String
        Return """" & text.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' The assignment line; trailing empty arguments are left out.
    ''' </summary>
    Friend ReadOnly Property Code As String
        Get
            Dim arguments As New List(Of String) From {Quote(TextBoxPrompt.Text), Quote(TextBoxTitle.Text), Quote(TextBoxDefault.Text)}
            While arguments.Count > 1 AndAlso arguments.Last() = """"""
                arguments.RemoveAt(arguments.Count - 1)
            End While
            Return TextBoxVariable.Text.Trim() & " = InputBox(" & String.Join(", ", arguments) & ")"
        End Get
    End Property

    Friend Sub InsertCode()
        Dim ci As New CodeInserter With {
            .CodeBlock = New List(Of String) From {Code},
            .VariablesToDeclare = New List(Of Variable) From {New Variable With {.Name = TextBoxVariable.Text.Trim(), .Type = "String", .UseAssignment = False}}
        }
        ci.Execute()
    End Sub

    Private Sub Fields_Changed(sender As Object, e As EventArgs) Handles TextBoxPrompt.TextChanged, TextBoxVariable.TextChanged
        ButtonOK.Enabled = TextBoxPrompt.Text.Length > 0 AndAlso DialogProcedureCreator.IsLegalName(TextBoxVariable.Text)
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Me.Visible = False
        InsertCode()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub InputBoxBuilder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub InputBoxBuilder_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

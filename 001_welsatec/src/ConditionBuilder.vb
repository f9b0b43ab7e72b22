Option Compare Text

''' <summary>
''' Condition builder (OpenBuilder "conditionbuilder", the "Condition Builder..." item of a Boolean
''' value slot): a value (a variable above the cursor, or typed), an optional comparison with a
''' second value, and Not. OK inserts the condition at the cursor; with WaitReturnValue the caller
''' reads Code instead.
''' </summary>
Friend Class ConditionBuilder

    Friend WaitReturnValue As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxOperator.Items.AddRange({"", "=", "<>", "<", ">", "<=", ">=", "Like", "Is"})
        ComboBoxOperator.SelectedIndex = 0
        ComboBoxRight.Items.AddRange({"True", "False", "Nothing", """"""})
    End Sub

    ''' <summary>
    ''' The condition, e.g. "lngCount > 10" or "Not (rng Is Nothing)".
    ''' </summary>
    Friend ReadOnly Property Code As String
        Get
            Dim condition As String = ComboBoxLeft.Text.Trim()
            Dim comparison As Boolean = ComboBoxOperator.Text.Length > 0 AndAlso ComboBoxRight.Text.Trim().Length > 0
            If comparison Then condition &= " " & ComboBoxOperator.Text & " " & ComboBoxRight.Text.Trim()
            If CheckBoxNot.Checked Then condition = If(comparison, "Not (" & condition & ")", "Not " & condition)
            Return condition
        End Get
    End Property

    Friend Sub InsertCode()
        Dim ci As New CodeInserter With {.CodeBlock = New List(Of String) From {Code}}
        If Not CodeContext.CurrentLine.HasOnlySpaces Then
            ci.ExtraArguments = New List(Of String) From {CodeInserter.NoNewLine}
        End If
        ci.Execute()
    End Sub

    Private Sub ComboBoxLeft_TextChanged(sender As Object, e As EventArgs) Handles ComboBoxLeft.TextChanged
        ButtonOK.Enabled = ComboBoxLeft.Text.Trim().Length > 0
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Me.Visible = False
        If Not WaitReturnValue Then
            InsertCode()
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ConditionBuilder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim variables = CodeBuilderHelper.GetVariablesAndArgsAboveCurrentLine()
        If variables IsNot Nothing Then
            Dim names = variables.Select(Function(v) v.Name).Distinct().OrderBy(Function(n) n).ToArray()
            ComboBoxLeft.Items.AddRange(names)
            ComboBoxRight.Items.AddRange(names)
        End If
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub ConditionBuilder_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

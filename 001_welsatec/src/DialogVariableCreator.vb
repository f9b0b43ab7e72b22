Option Compare Text

''' <summary>
''' Variable builder (OpenBuilder "variable"): name, type and scope. OK writes the declaration
''' into the current line: a Dim (Public/Private at module level) on an empty line, one more
''' variable on a declaration line, or an argument in a procedure's declaration.
''' </summary>
Friend Class DialogVariableCreator

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxType.Items.AddRange(Types.GetTypeList().ToArray())
    End Sub

    ''' <summary>
    ''' The current line with the declaration; Nothing for an illegal name or outside a module.
    ''' </summary>
    Friend ReadOnly Property Code As String
        Get
            If Not DialogProcedureCreator.IsLegalName(TextBoxName.Text) Then Return Nothing
            Dim dataType As String = If(ComboBoxType.Text.Trim().Length = 0, "Variant", ComboBoxType.Text.Trim())
            Return VariableDeclarer.DeclareVariable(dataType, RadioButtonPublic.Checked, RadioButtonPrivate.Checked, TextBoxName.Text.Trim())
        End Get
    End Property

    Friend Sub InsertCode()
        Dim line As String = Code
        If Not String.IsNullOrEmpty(line) Then CodeContext.CurrentLine.ReplaceLine(line)
    End Sub

    Private Sub TextBoxName_TextChanged(sender As Object, e As EventArgs) Handles TextBoxName.TextChanged
        ButtonOK.Enabled = DialogProcedureCreator.IsLegalName(TextBoxName.Text)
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

    Private Sub DialogVariableCreator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Public and Private exist only at module level.
        Dim insideProcedure As Boolean = CodeContext.CodeContext.HasCurrentModule AndAlso
            CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimInsideProcedure
        RadioButtonPublic.Enabled = Not insideProcedure
        RadioButtonPrivate.Enabled = Not insideProcedure
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub DialogVariableCreator_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

Option Compare Text

''' <summary>
''' Variable builder (OpenBuilder "variable"): name, type and scope. OK writes the declaration:
''' a Dim (Public/Private at module level) on an empty line, or on a line of its own above a line
''' that holds code; on a procedure's declaration line, an argument.
''' </summary>
Friend Class DialogVariableCreator

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxType.Items.AddRange(Types.GetTypeList().ToArray())
    End Sub

    ''' <summary>
    ''' The current line with the declaration, or the declaration alone where it takes a line of
    ''' its own; Nothing for an illegal name or outside a module.
    ''' </summary>
    Friend ReadOnly Property Code As String
        Get
            If Not DialogProcedureCreator.IsLegalName(TextBoxName.Text) Then Return Nothing
            Dim dataType As String = If(ComboBoxType.Text.Trim().Length = 0, "Variant", ComboBoxType.Text.Trim())
            Return VariableDeclarer.DeclareVariable(dataType, RadioButtonPublic.Checked, RadioButtonPrivate.Checked, TextBoxName.Text.Trim(), addToTop:=OwnLine)
        End Get
    End Property

    ''' <summary>
    ''' The current line holds code other than a procedure's declaration.
    ''' </summary>
    Private ReadOnly Property OwnLine As Boolean
        Get
            Return CodeContext.CodeContext.HasCurrentModule AndAlso CurrentModule.HasCurrentLine AndAlso
                Not CodeContext.CurrentLine.IsNewLine AndAlso Not CodeContext.CurrentLine.IsProcedureDeclarationLine
        End Get
    End Property

    Friend Sub InsertCode()
        Dim line As String = Code
        If String.IsNullOrEmpty(line) Then Return
        If OwnLine Then
            Dim inserter As New CodeInserter With {.CodeBlock = New List(Of String) From {line}}
            inserter.InsertAboveCodeLine()
            inserter.Execute()
        Else
            CodeContext.CurrentLine.ReplaceLine(line)
        End If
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

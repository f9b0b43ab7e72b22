Option Compare Text

''' <summary>
''' Constant builder (OpenBuilder "constant", signal "constantbuilder", value menus): name, type,
''' value and scope. OK writes the Const declaration into the current line. With WaitReturnValue
''' (a value slot asked for a new constant) the declaration goes into the module's declarations
''' instead and the caller reads ConstantName, to put it in the slot, and Result.
''' </summary>
Friend Class DialogConstantCreator

    Friend WaitReturnValue As Boolean = False

    ''' <summary>
    ''' After OK with WaitReturnValue: the declaration line added to the module.
    ''' </summary>
    Friend Property Result As String = String.Empty

    ''' <summary>
    ''' After OK with WaitReturnValue: the name of the new constant, with any prefix the
    ''' declarer added.
    ''' </summary>
    Friend Property ConstantName As String = String.Empty

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxType.Items.AddRange(Types.GetTypeList().Where(Function(t) t <> "Variant").ToArray())
        ComboBoxType.Text = "String"
    End Sub

    Private ReadOnly Property DataType As String
        Get
            Return If(ComboBoxType.Text.Trim().Length = 0, "Variant", ComboBoxType.Text.Trim())
        End Get
    End Property

    ''' <summary>
    ''' The declaration: with simple, a line of its own ("Private Const x As Long = 5"), else the
    ''' current line with the declaration merged in. Nothing for an illegal name.
    ''' </summary>
    Friend Function Code(simple As Boolean) As String
        If Not DialogProcedureCreator.IsLegalName(TextBoxName.Text) Then Return Nothing
        Return ConstantDeclarer.DeclareConstant(DataType, RadioButtonPublic.Checked, RadioButtonPrivate.Checked, TextBoxName.Text.Trim(), TextBoxValue.Text, simple)
    End Function

    Friend Sub InsertCode()
        If WaitReturnValue Then
            Dim declaration As String = Code(True)
            If String.IsNullOrEmpty(declaration) Then Exit Sub
            Dim cm As CodeModule = CodeContext.CodeContext.CurrentCodeModule
            Dim startLine, startColumn, endLine, endColumn As Integer
            cm.CodePane.GetSelection(startLine, startColumn, endLine, endColumn)
            Dim declarationLine As Integer = cm.CountOfDeclarationLines + 1
            cm.InsertLines(declarationLine, declaration)
            ' The caret keeps its place in the code, which moved one line down.
            If startLine >= declarationLine Then cm.CodePane.SetSelection(startLine + 1, startColumn, endLine + 1, endColumn)
            CodeContext.CodeContext.Refresh(True, True, False, True)
            Result = declaration
            ' The declarer may put the type prefix in front of the name, so it is read back.
            ConstantName = System.Text.RegularExpressions.Regex.Match(declaration, "Const\s+(\S+)\s+As\s").Groups(1).Value
        Else
            Dim line As String = Code(False)
            If Not String.IsNullOrEmpty(line) Then CodeContext.CurrentLine.ReplaceLine(line)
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

    Private Sub DialogConstantCreator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A constant for a value slot lives at module level: Private unless Public is chosen.
        If WaitReturnValue Then
            RadioButtonPrivate.Checked = True
        ElseIf CodeContext.CodeContext.HasCurrentModule AndAlso
                CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimInsideProcedure Then
            ' Inside a procedure a constant takes no scope word.
            RadioButtonPublic.Enabled = False
            RadioButtonPrivate.Enabled = False
        End If
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub DialogConstantCreator_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

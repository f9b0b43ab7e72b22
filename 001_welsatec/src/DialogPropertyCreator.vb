Option Compare Text

''' <summary>
''' Property builder (OpenBuilder "property", signal "propertybuilder"): name, type, Get and/or
''' Let/Set, scope. OK inserts the property procedures at the end of the module (at the cursor
''' when it stands between procedures) and their private backing variable in the declarations.
''' </summary>
Friend Class DialogPropertyCreator

    ''' <summary>
    ''' Set when the dialog was opened by a typed signal word: OK first empties that line.
    ''' </summary>
    Friend Property CleanCurrentLineIfOk As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxScope.Items.AddRange({"", "Public", "Private", "Friend"})
        ComboBoxScope.SelectedIndex = 1
        ComboBoxType.Items.AddRange(Types.GetTypeList().ToArray())
        CheckBoxGet.Checked = True
        CheckBoxLet.Checked = True
    End Sub

    Private ReadOnly Property DataType As String
        Get
            Return If(ComboBoxType.Text.Trim().Length = 0, "Variant", ComboBoxType.Text.Trim())
        End Get
    End Property

    ''' <summary>
    ''' The property procedures; declaration receives the backing variable's line. Nothing for an
    ''' illegal name or when neither Get nor Let/Set is chosen.
    ''' </summary>
    Friend Function Code(ByRef declaration As String) As String
        If Not DialogProcedureCreator.IsLegalName(TextBoxName.Text) Then Return Nothing
        Return PropertyDeclarer.DeclareProperty(DataType, declaration, TextBoxName.Text.Trim(), CheckBoxGet.Checked, CheckBoxLet.Checked,
                                                ComboBoxScope.Text = "Public", ComboBoxScope.Text = "Private", ComboBoxScope.Text = "Friend",
                                                Nothing, useCurrentIndent:=False)
    End Function

    Friend Sub InsertCode()
        Dim declaration As String = String.Empty
        Dim propertyCode As String = Code(declaration)
        If propertyCode Is Nothing OrElse Not CodeContext.CodeContext.HasCurrentModule Then Exit Sub
        If CleanCurrentLineIfOk Then
            Helper.ClearCurrentLine(False, True)
        End If
        Dim cm As CodeModule = CodeContext.CodeContext.CurrentCodeModule
        If CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure OrElse
                CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimBetweenProcedures Then
            CodeContext.CurrentLine.ReplaceLine(propertyCode)
        Else
            cm.InsertLines(cm.CountOfLines + 1, propertyCode)
        End If
        ' The backing variable goes last, after the declarations, so the lines above stay put.
        If Not String.IsNullOrEmpty(declaration) Then
            cm.InsertLines(cm.CountOfDeclarationLines + 1, declaration)
        End If
        CodeContext.CodeContext.Refresh(True, True, True)
    End Sub

    Private Sub Fields_Changed(sender As Object, e As EventArgs) Handles TextBoxName.TextChanged, CheckBoxGet.CheckedChanged, CheckBoxLet.CheckedChanged
        ButtonOK.Enabled = DialogProcedureCreator.IsLegalName(TextBoxName.Text) AndAlso (CheckBoxGet.Checked OrElse CheckBoxLet.Checked)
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

    Private Sub DialogPropertyCreator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub DialogPropertyCreator_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

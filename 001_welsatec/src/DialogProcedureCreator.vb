Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Procedure builder (OpenBuilder "procedure"): name, Sub or Function with its return type, and
''' scope. OK inserts the procedure at the end of the module, or at the cursor when it stands
''' between procedures, with the caret in its body. A standard module is created first when none
''' is open.
''' </summary>
Friend Class DialogProcedureCreator

    ''' <summary>
    ''' extra preselects the kind: "Function" a Function, anything else a Sub.
    ''' </summary>
    Public Sub New(Optional extra As String = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxScope.Items.AddRange({"", "Public", "Private", "Friend"})
        ComboBoxScope.SelectedIndex = 0
        ComboBoxType.Items.AddRange(Types.GetTypeList().ToArray())
        If extra = "Function" Then RadioButtonFunction.Checked = True
    End Sub

    ''' <summary>
    ''' The procedure text, with "&lt;cursor&gt;" in its body; Nothing for an illegal name.
    ''' </summary>
    Friend ReadOnly Property Code As String
        Get
            If Not IsLegalName(TextBoxName.Text) Then Return Nothing
            Dim typeName As String = Nothing
            If RadioButtonFunction.Checked Then typeName = If(ComboBoxType.Text.Trim().Length = 0, "Variant", ComboBoxType.Text.Trim())
            Return ProcedureDeclarer.DeclareProcedure(typeName, ComboBoxScope.Text, Nothing, TextBoxName.Text.Trim())
        End Get
    End Property

    ''' <summary>
    ''' A VBA name: a letter, then letters, digits or underscores, at most 255 characters, and no
    ''' keyword.
    ''' </summary>
    Friend Shared Function IsLegalName(name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        name = name.Trim()
        Return name.Length <= 255 AndAlso Regex.IsMatch(name, "^\p{L}[\p{L}\p{Nd}_]*$") AndAlso Not VB2HTML.Keywords.Contains(name)
    End Function

    Friend Sub InsertCode()
        Dim declaration As String = Code
        If declaration Is Nothing Then Exit Sub
        If Not CodeContext.CodeContext.HasCurrentModule Then
            Dim newModuleDialog As New NewModule(Nothing)
            newModuleDialog.Create(True, 0)
            CodeContext.CodeContext.Refresh(True, True, False, True)
        End If
        If Not CodeContext.CodeContext.HasCurrentModule Then Exit Sub
        ' At the end of the module, or at the cursor between the declarations and the procedures
        ' or between two procedures.
        Dim insertAt As Integer = CodeContext.CodeContext.CurrentCodeModule.CountOfLines + 1
        If CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure OrElse
                CodeContext.CursorPosition.CursorPositionInModule = CodeContext.CodeContext.cpimCursorPositionInModule.cpimBetweenProcedures Then
            insertAt = CodeContext.CurrentLine.LineNumber
        End If
        Dim inserter As New CodeInserter With {
            .ExtraArguments = New List(Of String) From {CodeInserter.LeftAlign},
            .CodeBlock = declaration.Replace(vbCr, "").Split(ControlChars.Lf).ToList(),
            .InsertCodeBlockAtLineNumber = True,
            .CurrentLineNumber = insertAt,
            .NotAddSpace = True
        }
        inserter.Execute()
    End Sub

    Private Sub Fields_Changed(sender As Object, e As EventArgs) Handles TextBoxName.TextChanged, RadioButtonFunction.CheckedChanged
        ComboBoxType.Enabled = RadioButtonFunction.Checked
        ButtonOK.Enabled = IsLegalName(TextBoxName.Text)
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

    Private Sub DialogProcedureCreator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub DialogProcedureCreator_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

Option Compare Text

''' <summary>
''' If/Then/Else builder (OpenBuilder "ifthenelsebuilder"): a condition, picked from
''' conditions.txt or typed, and an optional Else branch. With SelectCaseBuilder set it is the
''' Select Case builder: an expression (a variable above the cursor, or typed), the cases one a
''' line, and an optional Case Else. OK inserts the block at the cursor, with the caret in the
''' first branch (or in the empty condition).
''' </summary>
Friend Class IfThenElseBuilder

    Private Const ConditionsFileName As String = "conditions.txt"
    Private Const CursorMarker As String = "<cursor>"

    Private _selectCaseBuilder As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ButtonOK.Enabled = True
        SelectCaseBuilder = False
    End Sub

    Friend Property SelectCaseBuilder As Boolean
        Get
            Return _selectCaseBuilder
        End Get
        Set(value As Boolean)
            _selectCaseBuilder = value
            LabelCases.Visible = value
            TextBoxCases.Visible = value
            If value Then
                Me.Text = "Select Case Builder"
                LabelCondition.Text = "&Expression"
                CheckBoxElse.Text = "Case &Else"
            Else
                Me.Text = "If Then Else Builder"
                LabelCondition.Text = "&Condition"
                CheckBoxElse.Text = "&Else branch"
            End If
        End Set
    End Property

    ''' <summary>
    ''' The lines of the block.
    ''' </summary>
    Friend ReadOnly Property Code As List(Of String)
        Get
            Dim head As String = ComboBoxCondition.Text.Trim()
            Dim lines As New List(Of String)
            If SelectCaseBuilder Then
                lines.Add("Select Case " & If(head.Length = 0, CursorMarker, head))
                Dim cases = TextBoxCases.Text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(c) c.Trim()).Where(Function(c) c.Length > 0).ToList()
                If cases.Count = 0 Then cases.Add(If(head.Length = 0, "", CursorMarker))
                For i As Integer = 0 To cases.Count - 1
                    lines.Add(vbTab & "Case " & cases(i))
                    lines.Add(vbTab & vbTab & If(i = 0 AndAlso Not lines.Any(Function(l) l.Contains(CursorMarker)), CursorMarker, ""))
                Next
                If CheckBoxElse.Checked Then
                    lines.Add(vbTab & "Case Else")
                    lines.Add(vbTab & vbTab)
                End If
                lines.Add("End Select")
            Else
                lines.Add("If " & If(head.Length = 0, CursorMarker, head) & " Then")
                lines.Add(vbTab & If(head.Length = 0, "", CursorMarker))
                If CheckBoxElse.Checked Then
                    lines.Add("Else")
                    lines.Add(vbTab)
                End If
                lines.Add("End If")
            End If
            Return lines
        End Get
    End Property

    Friend Sub InsertCode()
        Dim ci As New CodeInserter With {.CodeBlock = Code}
        ci.Execute()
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

    Private Sub IfThenElseBuilder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If SelectCaseBuilder Then
            ' The variables above the cursor are the likely expressions.
            Dim variables = CodeBuilderHelper.GetVariablesAndArgsAboveCurrentLine()
            If variables IsNot Nothing Then
                ComboBoxCondition.Items.AddRange(variables.Select(Function(v) v.Name).Distinct().OrderBy(Function(n) n).ToArray())
            End If
        Else
            Dim conditionsFile As String = IO.Path.Combine(AppSettings.AppDataFolder, ConditionsFileName)
            If IO.File.Exists(conditionsFile) Then
                ComboBoxCondition.Items.AddRange(IO.File.ReadAllLines(conditionsFile).Where(Function(l) l.Trim().Length > 0).ToArray())
            End If
        End If
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub IfThenElseBuilder_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

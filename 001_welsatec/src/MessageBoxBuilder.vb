Option Compare Text

''' <summary>
''' MessageBox builder (OpenBuilder "messageboxbuilder", signal "messageboxbuilder"): prompt,
''' title, buttons and icon (picked in IconSelection). OK inserts a MsgBox statement at the
''' cursor, or, for more than an OK button, a Select Case over the answer with a Case per button.
''' </summary>
Friend Class MessageBoxBuilder

    ''' <summary>
    ''' The VBA MsgBox values this builder writes.
    ''' </summary>
    Friend Class MessageBox
        ''' <summary>
        ''' The icons, with the values of VBA's constants of the same names; vbNone is no icon.
        ''' </summary>
        Friend Enum vbIcon
            vbNone = 0
            vbCritical = 16
            vbQuestion = 32
            vbExclamation = 48
            vbInformation = 64
        End Enum

        ''' <summary>
        ''' Each Buttons constant with the answers MsgBox can return for it.
        ''' </summary>
        Friend Shared ReadOnly Answers As New Dictionary(Of String, String()) From {
            {"vbOKOnly", {"vbOK"}},
            {"vbOKCancel", {"vbOK", "vbCancel"}},
            {"vbAbortRetryIgnore", {"vbAbort", "vbRetry", "vbIgnore"}},
            {"vbYesNoCancel", {"vbYes", "vbNo", "vbCancel"}},
            {"vbYesNo", {"vbYes", "vbNo"}},
            {"vbRetryCancel", {"vbRetry", "vbCancel"}}}
    End Class

    ''' <summary>
    ''' Set when the dialog was opened by a typed signal word: OK first empties that line.
    ''' </summary>
    Friend Property CleanCurrentLineIfOk As Boolean

    Friend Property SelectedIcon As MessageBox.vbIcon = MessageBox.vbIcon.vbNone

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ComboBoxButtons.Items.AddRange(MessageBox.Answers.Keys.ToArray())
        ComboBoxButtons.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The code lines: a MsgBox statement, or a Select Case with "&lt;cursor&gt;" in the first
    ''' Case.
    ''' </summary>
    Friend ReadOnly Property Code As List(Of String)
        Get
            ' The prompt's lines are joined with vbNewLine on one code line.
            Dim prompt As String = String2Code.InterpretStringAsCode(TextBoxPrompt.Text, Nothing).Replace(" & _" & vbCrLf, " & ")
            Dim buttons As String = ComboBoxButtons.Text
            Dim style As String = If(SelectedIcon = MessageBox.vbIcon.vbNone, String.Empty, SelectedIcon.ToString())
            If buttons <> "vbOKOnly" Then style = buttons & If(style.Length > 0, " + " & style, "")
            Dim arguments As New List(Of String) From {prompt}
            If TextBoxTitle.Text.Length > 0 Then
                arguments.Add(If(style.Length > 0, style, "vbOKOnly"))
                arguments.Add("""" & TextBoxTitle.Text.Replace("""", """""") & """")
            ElseIf style.Length > 0 Then
                arguments.Add(style)
            End If
            Dim lines As New List(Of String)
            If buttons = "vbOKOnly" Then
                lines.Add("MsgBox " & String.Join(", ", arguments))
            Else
                lines.Add("Select Case MsgBox(" & String.Join(", ", arguments) & ")")
                Dim answers = MessageBox.Answers(buttons)
                For i As Integer = 0 To answers.Length - 1
                    lines.Add(vbTab & "Case " & answers(i))
                    lines.Add(vbTab & vbTab & If(i = 0, "<cursor>", ""))
                Next
                lines.Add("End Select")
            End If
            Return lines
        End Get
    End Property

    Friend Sub InsertCode()
        If CleanCurrentLineIfOk Then
            Helper.ClearCurrentLine(False, True)
        End If
        Dim ci As New CodeInserter With {.CodeBlock = Code}
        ci.Execute()
    End Sub

    Private Sub ButtonIcon_Click(sender As Object, e As EventArgs) Handles ButtonIcon.Click
        Using dialog As New IconSelection()
            dialog.SelectedIcon = SelectedIcon
            dialog.ShowDialog(Me)
            SelectedIcon = dialog.SelectedIcon
        End Using
        ButtonIcon.Text = SelectedIcon.ToString()
    End Sub

    Private Sub TextBoxPrompt_TextChanged(sender As Object, e As EventArgs) Handles TextBoxPrompt.TextChanged
        ButtonOK.Enabled = TextBoxPrompt.Text.Length > 0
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

    Private Sub MessageBoxBuilder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub MessageBoxBuilder_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

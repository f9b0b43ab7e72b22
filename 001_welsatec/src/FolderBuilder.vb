Option Compare Text

''' <summary>
''' Folder builder (OpenBuilder "folderbuilder", the "Folder Builder..." item of a path value
''' slot): a base folder (the document's folder, the user's profile, temp or application data
''' folder, the current directory, or none), a subfolder and a file name. The result is a path
''' expression such as Environ("TEMP") &amp; "\Reports\Sales.xlsx"; OK inserts it at the cursor, or
''' with WaitReturnValue leaves it in Result for the caller.
''' </summary>
Friend Class FolderBuilder

    Private Const NoBase As String = "(none)"

    Friend WaitReturnValue As Boolean = False

    ''' <summary>
    ''' The path expression, kept up to date as the fields change.
    ''' </summary>
    Friend Property Result As String = """"""

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ButtonOK.Enabled = True
        ComboBoxBase.Items.Add(NoBase)
        ' The folder of the host's own document first.
        Dim documentPath As String = Nothing
        Try
            Select Case CodeContext.Office.ThisApplication.Name
                Case "Excel" : documentPath = "ThisWorkbook.Path"
                Case "Access" : documentPath = "CurrentProject.Path"
                Case "Word" : documentPath = "ThisDocument.Path"
                Case "PowerPoint" : documentPath = "ActivePresentation.Path"
            End Select
        Catch
            ' Without a host application only the general folders are offered.
        End Try
        If documentPath IsNot Nothing Then ComboBoxBase.Items.Add(documentPath)
        ComboBoxBase.Items.AddRange({"Environ(""USERPROFILE"")", "Environ(""TEMP"")", "Environ(""APPDATA"")", "CurDir"})
        ComboBoxBase.SelectedIndex = If(documentPath IsNot Nothing, 1, 0)
    End Sub

    Private Shared Function Quote(text As String) As String
        Return """" & text.Replace("""", """""") & """"
    End Function

    Private Sub UpdateResult()
        Dim parts = {TextBoxSubfolder.Text.Trim().Trim("\"c), TextBoxFile.Text.Trim().Trim("\"c)}.Where(Function(p) p.Length > 0)
        Dim path As String = String.Join("\", parts)
        If ComboBoxBase.Text = NoBase OrElse ComboBoxBase.Text.Length = 0 Then
            Result = Quote(path)
        ElseIf path.Length = 0 Then
            Result = ComboBoxBase.Text
        Else
            Result = ComboBoxBase.Text & " & " & Quote("\" & path)
        End If
        TextBoxResult.Text = Result
    End Sub

    Friend Sub InsertCode()
        Dim ci As New CodeInserter With {.CodeBlock = New List(Of String) From {Result}}
        If Not CodeContext.CurrentLine.HasOnlySpaces Then
            ci.ExtraArguments = New List(Of String) From {CodeInserter.NoNewLine}
        End If
        ci.Execute()
    End Sub

    Private Sub Fields_Changed(sender As Object, e As EventArgs) Handles ComboBoxBase.SelectedIndexChanged, TextBoxSubfolder.TextChanged, TextBoxFile.TextChanged
        UpdateResult()
    End Sub

    Private Sub ButtonBrowse_Click(sender As Object, e As EventArgs) Handles ButtonBrowse.Click
        ' A picked folder is a full path, so it needs no base.
        Dim folder As String = Helper.SelectFolder("")
        If Not String.IsNullOrEmpty(folder) Then
            ComboBoxBase.SelectedIndex = 0
            TextBoxSubfolder.Text = folder
        End If
    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Me.Visible = False
        UpdateResult()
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

    Private Sub FolderBuilder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Localizer.Instance.LocalizeControlCaptions(Me.Controls, Nothing)
    End Sub

    Private Sub FolderBuilder_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        CodeContext.CodeContext.IntellisenseIsUsed = False
    End Sub
End Class

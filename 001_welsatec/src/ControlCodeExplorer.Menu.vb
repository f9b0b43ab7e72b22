Option Compare Text

Imports System.IO
Imports Microsoft.Vbe.Interop

''' <summary>
''' The handlers of the Code Explorer's context menu (built by PopUpMenuCreate). Each works on the
''' selected node: a project, a folder, a component (module, class, form or document) or a code
''' item (a procedure, or "(Declarations)").
''' </summary>
Partial Friend Class ControlCodeExplorer

    ''' <summary>
    ''' The node tags of projects and folders, as AddProject and AddComponentNode set them.
    ''' </summary>
    Private Const Project As String = "Project"
    Private Const Folder As String = "Folder"

    Private Delegate Sub DelegateRefreshTree()

    ''' <summary>
    ''' The component of _procForErrorHandling.
    ''' </summary>
    Private _componentForErrorHandling As VBComponent = Nothing

    Private Const ErrorHandlingFolderName As String = "Error"
    Private Const ErrorHandlingFilePrefix As String = "Error handling - "
    Private Const CommentFolderName As String = "Comment"
    Private Const ProcedureHeaderFileName As String = "Procedure Header.vba"

#Region "Node helpers"

    Private Function IsProcedureNode(node As TreeNode) As Boolean
        Return node IsNot Nothing AndAlso TypeOf node.Tag Is String AndAlso node.Tag = WordCodeItem AndAlso node.Text <> WordDeclarations
    End Function

    Private Function IsModuleNode(node As TreeNode) As Boolean
        Return node IsNot Nothing AndAlso TypeOf node.Tag Is String AndAlso node.Tag = WordModule
    End Function

    ''' <summary>
    ''' Splits a code item's text, "Name" or "Name (Property Get)", into the name and its kind.
    ''' </summary>
    Private Shared Function ProcedureNameAndKind(nodeText As String, ByRef kind As vbext_ProcKind) As String
        kind = vbext_ProcKind.vbext_pk_Proc
        If nodeText.EndsWith(" (Property Get)") Then
            kind = vbext_ProcKind.vbext_pk_Get
        ElseIf nodeText.EndsWith(" (Property Let)") Then
            kind = vbext_ProcKind.vbext_pk_Let
        ElseIf nodeText.EndsWith(" (Property Set)") Then
            kind = vbext_ProcKind.vbext_pk_Set
        End If
        Return nodeText.Split(" "c)(0).Trim
    End Function

    ''' <summary>
    ''' The procedure of a code-item node, read from its module; Nothing for other nodes.
    ''' </summary>
    Private Function NodeProcedure(node As TreeNode) As Procedure
        If Not IsProcedureNode(node) Then Return Nothing
        Dim component As VBComponent = VBComponentGet(node)
        If component Is Nothing Then Return Nothing
        Dim kind As vbext_ProcKind
        Dim name As String = ProcedureNameAndKind(node.Text, kind)
        If kind = vbext_ProcKind.vbext_pk_Proc Then kind = CType(-1, vbext_ProcKind)
        Return New Procedure(component.CodeModule, name, False, kind)
    End Function

    ''' <summary>
    ''' The code of the node: a procedure's text, or a component's whole module.
    ''' </summary>
    Private Function NodeCode(node As TreeNode) As String
        If IsProcedureNode(node) Then Return NodeProcedure(node)?.Text
        Dim component As VBComponent = VBComponentGet(node)
        If component Is Nothing OrElse component.CodeModule.CountOfLines = 0 Then Return String.Empty
        Return component.CodeModule.Lines(1, component.CodeModule.CountOfLines)
    End Function

    ''' <summary>
    ''' Brings the tree of the node's project in line with the project (after a component is
    ''' added or imported) and selects the component's node.
    ''' </summary>
    Private Sub RefreshProjectNode(node As TreeNode, componentName As String)
        Dim projectNode As TreeNode = Nothing
        Dim vbProject As VBProject = VBProjectGet(node, projectNode)
        If vbProject Is Nothing OrElse projectNode Is Nothing Then Return
        ComponentsInvestigate(projectNode, vbProject, Nothing)
        Dim found As TreeNode() = projectNode.Nodes.Find(projectNode.Name & KeyDelimiter & componentName, True)
        If found.Length > 0 Then
            tvCodeExplorer.SelectedNode = found(0)
            found(0).EnsureVisible()
        End If
    End Sub

#End Region

#Region "Popup menu"

    Private Sub mnuPopUp_Opened(sender As Object, e As EventArgs) Handles mnuPopUp.Opened
        ' The tree is not refreshed while the menu is open.
        TimerEnable(False)
    End Sub

    Private Sub mnuPopUp_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles mnuPopUp.Closed
        TimerEnable(True)
    End Sub

    Private Sub mnuRun_Click(sender As Object, e As EventArgs) Handles mnuRun.Click
        ' The editor's Run command (186) runs the procedure holding the caret.
        PositionSet(tvCodeExplorer.SelectedNode, True, False, True)
        CodeContext.CodeContext.CurrentVBE.CommandBars.FindControl(, 186).Execute()
    End Sub

    ''' <summary>
    ''' Puts a call of the procedure in the Immediate window: "? Name(" for a function or property
    ''' Get, "Name " for a sub, with the caret where the arguments go.
    ''' </summary>
    Private Sub mnuImmediate_Click(sender As Object, e As EventArgs) Handles mnuImmediate.Click
        Dim procedure As Procedure = NodeProcedure(tvCodeExplorer.SelectedNode)
        If procedure Is Nothing Then Return
        Dim hasArguments As Boolean = procedure.Arguments IsNot Nothing AndAlso procedure.Arguments.Count > 0
        Dim callText As String
        If procedure.Kind = CodeContext.ptProcedureType.ptFunction OrElse procedure.IsGet Then
            callText = "? " & procedure.Name & If(hasArguments, "(<cursor>)", "")
        Else
            callText = procedure.Name & If(hasArguments, " <cursor>", "")
        End If
        CodeInserter.ProcedureToImmediateWindow(callText)
    End Sub

    Private Sub mnuGoTo_Click(sender As Object, e As EventArgs) Handles mnuGoTo.Click
        PositionSet(tvCodeExplorer.SelectedNode, True, False, True)
    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
        PositionSet(tvCodeExplorer.SelectedNode, True, True, True)
    End Sub

    ''' <summary>
    ''' Inserts at the caret of the code window a call of the procedure, or on a class's "New
    ''' Variable..." node a new object variable of that class.
    ''' </summary>
    Private Sub mnuInsert_Click(sender As Object, e As EventArgs) Handles mnuInsert.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        If node Is Nothing Then Return
        CodeContext.CodeContext.Refresh(True, True, False, True)
        If Not CodeContext.CodeContext.HasCurrentModule Then Return
        Dim inserter As New CodeInserter
        If TypeOf node.Tag Is String AndAlso node.Tag = NewItem Then
            Dim component As VBComponent = VBComponentGet(node.Parent)
            If component Is Nothing Then Return
            Dim className As String = component.Name
            Dim variableName As String = New NewItemVariable With {
                .TypeName = className,
                .DeclaredVariables = CodeBuilderHelper.GetExistingVariables(False).Select(Function(v) v.Name).ToList}.Name(False)
            If String.IsNullOrEmpty(variableName) Then variableName = "o" & className
            inserter.VariablesToDeclare = New List(Of Variable) From {New Variable(variableName, className)}
            inserter.CodeBlock = New List(Of String) From {"Set " & variableName & " = New " & className & "<cursor>"}
        ElseIf IsProcedureNode(node) Then
            Dim procedure As Procedure = NodeProcedure(node)
            If procedure Is Nothing Then Return
            inserter.CodeBlock = New List(Of String) From {procedure.Name & If(procedure.Arguments IsNot Nothing AndAlso procedure.Arguments.Count > 0, " <cursor>", "<cursor>")}
            If Not CodeContext.CurrentLine.HasOnlySpaces Then inserter.ExtraArguments = New List(Of String) From {CodeInserter.NoNewLine}
        Else
            Return
        End If
        inserter.Execute()
    End Sub

    Private Sub mnuViewCode_Click(sender As Object, e As EventArgs) Handles mnuViewCode.Click
        PositionSet(tvCodeExplorer.SelectedNode, True, False, True)
    End Sub

    ''' <summary>
    ''' Shows the component's object: the designer of a form, the document of a document module.
    ''' </summary>
    Private Sub mnuViewObject_Click(sender As Object, e As EventArgs) Handles mnuViewObject.Click
        Dim component As VBComponent = VBComponentGet(tvCodeExplorer.SelectedNode)
        If component Is Nothing Then Return
        component.Activate()
    End Sub

    Private Sub mnuProperties_Click(sender As Object, e As EventArgs) Handles mnuProperties.Click
        PositionSet(tvCodeExplorer.SelectedNode, False, False, False)
        For Each window As Window In CodeContext.CodeContext.CurrentVBE.Windows
            If window.Type = vbext_WindowType.vbext_wt_PropertyWindow Then
                window.Visible = True
                window.SetFocus()
                Exit For
            End If
        Next
    End Sub

    Private Sub AddComponent(componentType As vbext_ComponentType)
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        If node Is Nothing Then Return
        Dim vbProject As VBProject = VBProjectGet(node)
        If vbProject Is Nothing Then Return
        Dim component As VBComponent = vbProject.VBComponents.Add(componentType)
        RefreshProjectNode(node, component.Name)
        component.Activate()
    End Sub

    Private Sub mnuAddModule_Click(sender As Object, e As EventArgs) Handles mnuAddModule.Click
        AddComponent(vbext_ComponentType.vbext_ct_StdModule)
    End Sub

    Private Sub mnuAddClassModule_Click(sender As Object, e As EventArgs) Handles mnuAddClassModule.Click
        AddComponent(vbext_ComponentType.vbext_ct_ClassModule)
    End Sub

    Private Sub mnuAddUserForm_Click(sender As Object, e As EventArgs) Handles mnuAddUserForm.Click
        AddComponent(vbext_ComponentType.vbext_ct_MSForm)
    End Sub

    ''' <summary>
    ''' Opens the procedure (or property) builder on the node's module.
    ''' </summary>
    Private Sub mnuAddProcedure_Click(sender As Object, e As EventArgs) Handles mnuAddProcedure.Click
        PositionSet(tvCodeExplorer.SelectedNode, True, False, True)
        Call New Commands().OpenBuilder("Procedure")
    End Sub

    Private Sub mnuAddProperty_Click(sender As Object, e As EventArgs) Handles mnuAddProperty.Click
        PositionSet(tvCodeExplorer.SelectedNode, True, False, True)
        Call New Commands().OpenBuilder("Property")
    End Sub

    Private Sub mnuRename_Click(sender As Object, e As EventArgs) Handles mnuRename.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        If Not (IsModuleNode(node) OrElse IsProcedureNode(node)) Then Return
        ' AfterLabelEdit renames and switches label editing off again.
        tvCodeExplorer.LabelEdit = True
        node.BeginEdit()
    End Sub

    ''' <summary>
    ''' Deletes the procedure of a code item, or removes a component from its project, each after a
    ''' question.
    ''' </summary>
    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        If IsProcedureNode(node) Then
            ProcedureDelete(node)
            ' ProcedureDelete asks first; the node goes only when the procedure has gone.
            Dim component As VBComponent = VBComponentGet(node)
            If component IsNot Nothing AndAlso Not GetProceduresNames(component.CodeModule).Contains(node.Text) Then node.Remove()
        ElseIf IsModuleNode(node) Then
            Dim component As VBComponent = VBComponentGet(node)
            If component Is Nothing Then Return
            If MessageBox.Show("Remove " & component.Name & " from the project?", AppSettings.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
            component.Collection.Remove(component)
            node.Remove()
        End If
    End Sub

    ''' <summary>
    ''' Imports a module, class or form file into the node's project.
    ''' </summary>
    Private Sub mnuImport_Click(sender As Object, e As EventArgs) Handles mnuImport.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim vbProject As VBProject = VBProjectGet(node)
        If vbProject Is Nothing Then Return
        Using dialog As New System.Windows.Forms.OpenFileDialog With {.Filter = "VBA files (*.bas;*.cls;*.frm)|*.bas;*.cls;*.frm|All files (*.*)|*.*"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim component As VBComponent = vbProject.VBComponents.Import(dialog.FileName)
            RefreshProjectNode(node, component.Name)
        End Using
    End Sub

    ''' <summary>
    ''' Exports the node's component to a .bas, .cls or .frm file.
    ''' </summary>
    Private Sub mnuExport_Click(sender As Object, e As EventArgs) Handles mnuExport.Click
        Dim component As VBComponent = VBComponentGet(tvCodeExplorer.SelectedNode)
        If component Is Nothing Then Return
        Dim extension As String = ".bas"
        Select Case component.Type
            Case vbext_ComponentType.vbext_ct_ClassModule, vbext_ComponentType.vbext_ct_Document
                extension = ".cls"
            Case vbext_ComponentType.vbext_ct_MSForm
                extension = ".frm"
        End Select
        Using dialog As New System.Windows.Forms.SaveFileDialog With {.FileName = component.Name & extension, .DefaultExt = extension,
                                                                      .Filter = "VBA files (*" & extension & ")|*" & extension}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            component.Export(dialog.FileName)
        End Using
    End Sub

    Private Sub mnuIndent_Click(sender As Object, e As EventArgs) Handles mnuIndent.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim component As VBComponent = VBComponentGet(node)
        If component Is Nothing Then Return
        Indenter.Execute(component.Collection.Parent, component, NodeProcedure(node), True)
    End Sub

    Private Sub mnuLineNumbersAdd_Click(sender As Object, e As EventArgs) Handles mnuLineNumbersAdd.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim component As VBComponent = VBComponentGet(node)
        If component Is Nothing Then Return
        NumberLines.NumberLinesAdd(component.CodeModule, If(IsProcedureNode(node), node.Text, Nothing))
    End Sub

    Private Sub mnuLineNumbersRemove_Click(sender As Object, e As EventArgs) Handles mnuLineNumbersRemove.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim component As VBComponent = VBComponentGet(node)
        If component Is Nothing Then Return
        NumberLines.NumberLinesRemove(component.CodeModule, If(IsProcedureNode(node), node.Text, Nothing))
    End Sub

    ''' <summary>
    ''' Writes the procedure or module as coloured HTML to %TEMP%\welsatec.html and opens it, as
    ''' Commands.PrintAsHTML does for the code window.
    ''' </summary>
    Private Sub mnuConvert2HTML_Click(sender As Object, e As EventArgs) Handles mnuConvert2HTML.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim code As String = NodeCode(node)
        If String.IsNullOrEmpty(code) Then Return
        Dim component As VBComponent = VBComponentGet(node)
        Dim codeFile As String = Path.Combine(Path.GetTempPath(), "welsatec.html")
        Dim template = "<html><head><title>{0}</title></head><body>" & vbCrLf & "<pre><code>{1}</code></pre>" & vbCrLf & "</body></html>"
        File.WriteAllText(codeFile, template.Replace("{0}", component?.Name).Replace("{1}", VB2HTML.ColorizeVB2(code)))
        Process.Start(codeFile)
    End Sub

    ''' <summary>
    ''' Saves the procedure (or module) as a snippet, &lt;name&gt;.vba in the library's Samples
    ''' folder, asking before a snippet of that name is replaced.
    ''' </summary>
    Private Sub mnuAddToLibrary_Click(sender As Object, e As EventArgs) Handles mnuAddToLibrary.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim code As String = NodeCode(node)
        If String.IsNullOrEmpty(code) Then Return
        Dim kind As vbext_ProcKind
        Dim name As String = ProcedureNameAndKind(node.Text, kind)
        Dim folder As String = AppSettings.SamplesFolder()
        Directory.CreateDirectory(folder)
        Dim fragmentFile As String = Path.Combine(folder, name & ClassFragments.FragmentExtension)
        If File.Exists(fragmentFile) AndAlso
            MessageBox.Show("Replace the snippet '" & fragmentFile & "'?", AppSettings.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        File.WriteAllText(fragmentFile, code)
    End Sub

    ''' <summary>
    ''' Puts the comment header of Comment\Procedure Header.vba above the procedure, with the
    ''' caret at its &lt;cursor&gt;.
    ''' </summary>
    Private Sub mnuCommentProcedure_Click(sender As Object, e As EventArgs) Handles mnuCommentProcedure.Click
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim procedure As Procedure = NodeProcedure(node)
        Dim headerFile As String = Path.Combine(AppSettings.FragmentsFolder, CommentFolderName, ProcedureHeaderFileName)
        If procedure Is Nothing OrElse Not File.Exists(headerFile) Then Return
        Dim component As VBComponent = VBComponentGet(node)
        Dim builder As FragmentCodeBuilder = BuildFragment(File.ReadAllText(headerFile), procedure, component)
        Dim lines As List(Of String) = builder.CodeBlock
        While lines.Count > 0 AndAlso lines.Last.Trim.Length = 0
            lines.RemoveAt(lines.Count - 1)
        End While
        If lines.Count = 0 Then Return
        Dim cursorLine As Integer = lines.FindIndex(Function(l) l.Contains("<cursor>"))
        Dim cursorColumn As Integer = If(cursorLine >= 0, lines(cursorLine).IndexOf("<cursor>") + 1, 1)
        Dim codeModule As CodeModule = component.CodeModule
        Dim atLine As Integer = procedure.ProcBodyStartLine
        codeModule.InsertLines(atLine, String.Join(vbCrLf, lines).Replace("<cursor>", ""))
        If cursorLine >= 0 Then
            codeModule.CodePane.SetSelection(atLine + cursorLine, cursorColumn, atLine + cursorLine, cursorColumn)
            SetFocusInCode(codeModule.CodePane)
        End If
    End Sub

    ''' <summary>
    ''' Lists the Error\Error handling - *.vba fragments of the library; the item's text is the
    ''' part after "Error handling - ".
    ''' </summary>
    Private Sub mnuAddErrorHandling_DropDownOpening(sender As Object, e As EventArgs) Handles mnuAddErrorHandling.DropDownOpening
        mnuAddErrorHandling.DropDownItems.Clear()
        Dim folder As String = Path.Combine(AppSettings.FragmentsFolder, ErrorHandlingFolderName)
        If Directory.Exists(folder) Then
            For Each fragmentFile As String In Directory.GetFiles(folder, ErrorHandlingFilePrefix & "*" & ClassFragments.FragmentExtension).OrderBy(Function(f) f)
                Dim item As New ToolStripMenuItem(Path.GetFileNameWithoutExtension(fragmentFile).Substring(ErrorHandlingFilePrefix.Length)) With {.Tag = fragmentFile}
                mnuAddErrorHandling.DropDownItems.Add(item)
            Next
        End If
        If mnuAddErrorHandling.DropDownItems.Count = 0 Then
            mnuAddErrorHandling.DropDownItems.Add(New ToolStripMenuItem("(none in " & folder & ")") With {.Enabled = False})
        End If
    End Sub

    ''' <summary>
    ''' Notes the procedure and the chosen fragment; the next timer tick adds the error handling,
    ''' once the menu has closed.
    ''' </summary>
    Private Sub mnuAddErrorHandling_DropDownItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles mnuAddErrorHandling.DropDownItemClicked
        If TypeOf e.ClickedItem.Tag IsNot String Then Return
        _errorHandlingFile = CStr(e.ClickedItem.Tag)
        _componentForErrorHandling = VBComponentGet(tvCodeExplorer.SelectedNode)
        _procForErrorHandling = NodeProcedure(tvCodeExplorer.SelectedNode)
    End Sub

#End Region

#Region "Fragments"

    ''' <summary>
    ''' Runs a fragment through FragmentCodeBuilder for a procedure of a component: the name tags
    ''' take the procedure's and module's names, and no variable dialog is shown.
    ''' </summary>
    Private Shared Function BuildFragment(fragment As String, procedure As Procedure, component As VBComponent) As FragmentCodeBuilder
        Dim builder As New FragmentCodeBuilder With {.UseInsertionController = False}
        fragment = System.Text.RegularExpressions.Regex.Replace(fragment, "<modulename>", component.Name, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        builder.Execute(fragment, procedure.Name, procedure.KindName, New List(Of Variable), True, False, Nothing)
        Return builder
    End Function

    ''' <summary>
    ''' Adds error handling from an Error handling - *.vba fragment to a procedure: the lines above
    ''' the fragment's &lt;top&gt; go after the procedure's declarations and Dim lines, those below
    ''' &lt;bottom&gt; before its End line. A procedure that has "On Error" already is left alone.
    ''' </summary>
    Private Sub AddErrorHandling(procedure As Procedure, fragmentFile As String)
        If procedure Is Nothing OrElse String.IsNullOrEmpty(fragmentFile) OrElse Not File.Exists(fragmentFile) Then Return
        If procedure.Text IsNot Nothing AndAlso procedure.Text.IndexOf("On Error ", StringComparison.OrdinalIgnoreCase) >= 0 Then Return
        Dim component As VBComponent = _componentForErrorHandling
        If component Is Nothing Then Return
        Dim fragment As String = File.ReadAllText(fragmentFile)
        ' A module the handler calls comes with it, as when the fragment is inserted from the
        ' library.
        For Each include As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(fragment, CommandBarButtonInsertFragment.IncludeLabel & "[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not ClassFragments.ProcessInclude(include.Value, fragmentFile) Then Return
        Next
        Dim builder As FragmentCodeBuilder = BuildFragment(fragment, procedure, component)
        Dim block As List(Of String) = builder.CodeBlock
        If block.Count = 0 Then Return
        Dim topLines As List(Of String) = block.GetRange(0, If(builder.TopLine > 0, builder.TopLine, block.Count))
        Dim bottomLines As New List(Of String)
        If builder.BottomLine > 0 Then bottomLines = block.GetRange(builder.BottomLine - 1, block.Count - builder.BottomLine + 1)
        For Each part As List(Of String) In {topLines, bottomLines}
            While part.Count > 0 AndAlso part.Last.Trim.Length = 0
                part.RemoveAt(part.Count - 1)
            End While
        Next
        Dim codeModule As CodeModule = component.CodeModule
        ' The bottom part goes in first, so the line numbers of the top part stay valid.
        If bottomLines.Count > 0 Then codeModule.InsertLines(procedure.ProcBodyEndLine, String.Join(vbCrLf, bottomLines).Replace("<cursor>", ""))
        Dim topAt As Integer = If(procedure.ProcTopEndLine > 0, procedure.ProcTopEndLine, procedure.ProcBodyStartLine + procedure.DeclarationLines)
        If topLines.Count > 0 Then codeModule.InsertLines(topAt, String.Join(vbCrLf, topLines).Replace("<cursor>", ""))
        _procForErrorHandling = Nothing
    End Sub

#End Region

End Class

Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' The Code Explorer's context menu (built by PopUpMenuCreate) and the deletion of a procedure
''' node's procedure from its module.
''' </summary>
Partial Friend Class ControlCodeExplorer

    ''' <summary>
    ''' Deletes the procedure of a code-item node ("Name" or "Name (Property Get)") from its
    ''' module, after asking unless noQuestion. The node itself is left to the caller.
    ''' </summary>
    Private Sub ProcedureDelete(node As TreeNode, Optional noQuestion As Boolean = False)
        ' Only code-item nodes other than "(Declarations)" get past this check. A Nothing node, a
        ' project, a folder or a module returns without asking. Under Option Compare Text the tag
        ' comparison ignores case.
        If node Is Nothing OrElse Not (TypeOf node.Tag Is String AndAlso node.Tag = WordCodeItem) OrElse node.Text = WordDeclarations Then Return
        Dim name As String = node.Text
        ' The kind comes from the suffix on the node text. For example, "Total (Property Let)"
        ' gives kind Let and name "Total". Text without one of the three suffixes keeps its full
        ' text as the name and kind Proc.
        Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
        If name.EndsWith(" (Property Get)") Then
            kind = vbext_ProcKind.vbext_pk_Get
        ElseIf name.EndsWith(" (Property Let)") Then
            kind = vbext_ProcKind.vbext_pk_Let
        ElseIf name.EndsWith(" (Property Set)") Then
            kind = vbext_ProcKind.vbext_pk_Set
        End If
        ' IndexOf finds the first " (", so everything from the suffix on is cut off.
        If kind <> vbext_ProcKind.vbext_pk_Proc Then name = name.Substring(0, name.IndexOf(" ("))
        ' The question shows the node text with its suffix. Cancel returns before any COM object
        ' is obtained.
        If Not noQuestion AndAlso
            MsgBox($"Delete the procedure ""{node.Text}""?", MsgBoxStyle.Question Or MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Return

        ' A Nothing component makes the Return inside Try run the Finally, which then has nothing
        ' to release.
        Dim component As VBComponent = VBComponentGet(node)
        Dim codeModule As CodeModule = Nothing
        Try
            If component Is Nothing Then Return
            codeModule = component.CodeModule
            ' The start line and the line count are both looked up by the same name and kind. For
            ' a property, only the accessor of that kind is deleted and its other accessors stay.
            codeModule.DeleteLines(codeModule.ProcStartLine(name, kind), codeModule.ProcCountLines(name, kind))
            ' A trace entry is written only in trace mode and only once DeleteLines has returned.
            ' It records the node text, suffix included.
            If _isTraceMode AndAlso _traceXDocument?.Root IsNot Nothing Then
                _traceXDocument.Root.Add(New XElement(TraceXElementProcedureDelete,
                    New XAttribute(TraceXAttributeName, node.Text),
                    New XAttribute("Time", Now.ToString(TraceTimeFormat))))
            End If
        Finally
            ' The code module is released before the component it was read from.
            If codeModule IsNot Nothing Then Helper.MarshalReleaseComObject(codeModule)
            If component IsNot Nothing Then Helper.MarshalReleaseComObject(component)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the context menu once, then shows the items that apply to the selected node: the
    ''' project and folders get Add, Import and Properties; a module also View Code/Object, Remove,
    ''' Export, Rename, Indent, line numbers, HTML and Add to Library; a procedure also Run, Go To,
    ''' Select, Insert, Immediate, comment header and error handling.
    ''' </summary>
    Private Sub PopUpMenuCreate()
        ' The menu and its items are created on the first call only. Later calls reuse them and
        ' only set which items are visible.
        If mnuPopUp Is Nothing Then
            mnuPopUp = New ContextMenuStrip()
            mnuRun = New ToolStripMenuItem("&Run")
            mnuGoTo = New ToolStripMenuItem("&Go To")
            mnuSelect = New ToolStripMenuItem("&Select")
            mnuInsert = New ToolStripMenuItem("&Insert")
            mnuImmediate = New ToolStripMenuItem("I&mmediate")
            mnuViewCode = New ToolStripMenuItem("View &Code")
            mnuViewObject = New ToolStripMenuItem("View O&bject")
            mnuAdd = New ToolStripMenuItem("&Add")
            mnuAddProcedure = New ToolStripMenuItem("&Procedure...")
            mnuAddProperty = New ToolStripMenuItem("P&roperty...")
            mnuAddModule = New ToolStripMenuItem("&Module")
            mnuAddClassModule = New ToolStripMenuItem("&Class Module")
            mnuAddUserForm = New ToolStripMenuItem("&UserForm")
            mnuAdd.DropDownItems.AddRange({mnuAddProcedure, mnuAddProperty, New ToolStripSeparator(), mnuAddModule, mnuAddClassModule, mnuAddUserForm})
            mnuRename = New ToolStripMenuItem("Re&name")
            mnuRemove = New ToolStripMenuItem("R&emove")
            mnuImport = New ToolStripMenuItem("Im&port File...")
            mnuExport = New ToolStripMenuItem("E&xport File...")
            mnuProperties = New ToolStripMenuItem("Propert&ies...")
            mnuIndent = New ToolStripMenuItem("In&dent")
            mnuCommentProcedure = New ToolStripMenuItem("Comment &Header")
            mnuAddErrorHandling = New ToolStripMenuItem("Error &Handling")
            ' A placeholder keeps the drop-down arrow; DropDownOpening lists the fragments.
            mnuAddErrorHandling.DropDownItems.Add(New ToolStripMenuItem("..."))
            mnuLineNumbersAdd = New ToolStripMenuItem("Add &Line Numbers")
            mnuLineNumbersRemove = New ToolStripMenuItem("Remove Line N&umbers")
            mnuAddToLibrary = New ToolStripMenuItem("Add to &Library")
            mnuConvert2HTML = New ToolStripMenuItem("Convert to &HTML")
            mnuPopUp.Items.AddRange({mnuRun, mnuGoTo, mnuSelect, mnuInsert, mnuImmediate, New ToolStripSeparator(),
                                     mnuViewCode, mnuViewObject, New ToolStripSeparator(),
                                     mnuAdd, mnuRename, mnuRemove, mnuImport, mnuExport, mnuProperties, New ToolStripSeparator(),
                                     mnuIndent, mnuCommentProcedure, mnuAddErrorHandling,
                                     mnuSeparatorBeforeLineNumbersAdd, mnuLineNumbersAdd, mnuLineNumbersRemove,
                                     mnuSeparatorBeforeAddToLibraryOrConvert2HTML, mnuAddToLibrary, mnuConvert2HTML})
        End If

        ' With no node selected the tag is empty, so both flags are False.
        Dim node As TreeNode = tvCodeExplorer.SelectedNode
        Dim tag As String = If(TypeOf node?.Tag Is String, CStr(node.Tag), String.Empty)
        Dim isProcedure As Boolean = tag = WordCodeItem
        Dim isModule As Boolean = tag = WordModule
        ' Every item is made visible first, so visibility left over from the previous opening does
        ' not carry over. The loops below then hide what does not apply.
        For Each item As ToolStripItem In mnuPopUp.Items
            item.Visible = True
        Next
        ' isProcedure looks only at the tag, so a "(Declarations)" node also shows these procedure
        ' items.
        For Each item As ToolStripItem In {mnuRun, mnuGoTo, mnuSelect, mnuInsert, mnuImmediate, mnuCommentProcedure, mnuAddErrorHandling}
            item.Visible = isProcedure
        Next
        For Each item As ToolStripItem In {mnuViewCode, mnuViewObject, mnuRemove, mnuExport, mnuRename, mnuIndent,
                                           mnuLineNumbersAdd, mnuLineNumbersRemove, mnuAddToLibrary, mnuConvert2HTML,
                                           mnuSeparatorBeforeLineNumbersAdd, mnuSeparatorBeforeAddToLibraryOrConvert2HTML}
            ' A module node shows this group but not Run, Go To and the other items of the loop
            ' above. A project or folder node hides both groups, leaving Add, Import, Properties
            ' and the unnamed separators.
            item.Visible = isModule OrElse isProcedure
        Next
        ' Drop-down entries are not in mnuPopUp.Items, so the reset loop never touches them and
        ' they are set here on each opening. Module, Class Module and UserForm stay visible for
        ' every node.
        mnuAddProcedure.Visible = isModule OrElse isProcedure
        mnuAddProperty.Visible = isModule OrElse isProcedure
    End Sub

End Class

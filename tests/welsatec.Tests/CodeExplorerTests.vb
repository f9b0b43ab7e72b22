Imports System.Reflection

' The Code Explorer tool window (created at start, preference ShowCodeExplorer) on the stand-in's project: the tree
' filled by its own timer, a node selected, its context menu opened as Shift+F10 opens it and an item clicked; then
' the module text and the tree. Where a handler asks first (message box, file dialog), the test answers the box as
' the user does.
Public Class CodeExplorerTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Option Explicit",
        "",
        "Sub Main()",
        "    Dim total As Long",
        "    total = Twice(2)",
        "End Sub",
        "",
        "Function Twice(value As Long) As Long",
        "    Twice = value * 2",
        "End Function")

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    Private Shared ReadOnly Property Explorer As ControlCodeExplorer
        Get
            Return Connect.CodeExplorer
        End Get
    End Property

    ''' <summary>Module1 holding Code in a saved project (the explorer shows projects by their file), the tree
    ''' filled.</summary>
    Private Shared Function StartExplorer() As CodeModule
        Dim cm = Editor.Start(Code)
        Editor.Vbe.VBProjects.Item(1).FileName = Path.Combine(Path.GetTempPath(), "Book1.xlsm")
        Tick(Function() Node("Module1") IsNot Nothing)
        Return cm
    End Function

    ''' <summary>Lets the explorer's timer run (every 0.5 s, or 5 s while another window is in front) until done
    ''' holds, at most 15 s.</summary>
    Private Shared Sub Tick(done As Func(Of Boolean))
        Dim until = DateTime.Now.AddSeconds(15)
        While DateTime.Now < until AndAlso Not done()
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function AllNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Return nodes.Cast(Of TreeNode).SelectMany(Function(n) {n}.Concat(AllNodes(n.Nodes)))
    End Function

    Private Shared Function Node(text As String) As TreeNode
        Return AllNodes(Explorer.tvCodeExplorer.Nodes).FirstOrDefault(Function(n) n.Text.Trim = text)
    End Function

    ''' <summary>A procedure's node, its module's node expanded first (expanding rebuilds the procedure nodes).</summary>
    Private Shared Function ProcedureNode(moduleName As String, name As String) As TreeNode
        Node(moduleName).Expand()
        Return Node(moduleName).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = name)
    End Function

    ''' <summary>Protected and private members: the tree's events are raised through its On... methods, as the tree
    ''' raises them; the explorer's menu and ProcedureDelete are private.</summary>
    Private Const NonPublic As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>Raises the tree's event as the tree does, through its On... method.</summary>
    Private Shared Sub Raise(method As String, e As EventArgs)
        GetType(TreeView).GetMethod(method, NonPublic).Invoke(Explorer.tvCodeExplorer, {e})
    End Sub

    Private Shared ReadOnly Property Popup As ContextMenuStrip
        Get
            Return DirectCast(GetType(ControlCodeExplorer).GetProperty("mnuPopUp", NonPublic).GetValue(Explorer), ContextMenuStrip)
        End Get
    End Property

    ''' <summary>Selects the node, opens its context menu with Shift+F10 and clicks the item at the path.</summary>
    Private Shared Function ClickMenu(node As TreeNode, ParamArray path As String()) As ToolStripMenuItem
        Explorer.tvCodeExplorer.SelectedNode = node
        Raise("OnKeyDown", New KeyEventArgs(Keys.F10 Or Keys.Shift))
        Dim popup = CodeExplorerTests.Popup
        Dim items = popup.Items
        Dim item As ToolStripMenuItem = Nothing
        For Each caption As String In path
            item = items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text.Replace("&", "") = caption)
            items = item.DropDownItems
        Next
        item.PerformClick()
        popup.Close()
        Return item
    End Function

    <Fact>
    Public Sub AddModule_OnTheProjectNode_AddsAModuleAndItsNode()
        StartExplorer()

        ClickMenu(Node("VBAProject (Book1.xlsm)"), "Add", "Module")
        Tick(Function() Node("Module2") IsNot Nothing)

        Assert.NotNull(Editor.Vbe.VBProjects.Item(1).VBComponents.Item("Module2"))
        Assert.Equal("Modules", Node("Module2")?.Parent.Text)
    End Sub

    <Fact>
    Public Sub Rename_OfAModule_ThroughTheLabelEdit_RenamesTheComponentAndItsNode()
        Dim cm = StartExplorer()

        ClickMenu(Node("Module1"), "Rename")
        Assert.True(Explorer.tvCodeExplorer.LabelEdit)
        ' The user's typing ends the label edit: the tree raises AfterLabelEdit with the new text.
        Raise("OnAfterLabelEdit", New NodeLabelEditEventArgs(Node("Module1"), "Tools"))

        Assert.Equal("Tools", cm.Parent.Name)
        Assert.NotNull(Node("Tools"))
        Assert.False(Explorer.tvCodeExplorer.LabelEdit)
    End Sub

    ''' <summary>Renaming a procedure asks whether to apply the name to all calls; on Yes every component of the
    ''' active project has it replaced.</summary>
    <Fact>
    Public Sub Rename_OfAProcedure_OnYes_ReplacesItsNameInTheDeclarationAndTheCalls_NotInStringsOrComments()
        Dim cm = StartExplorer()
        cm.InsertLines(6, "    Debug.Print ""Twice"" ' calls Twice")

        Dim twice = ProcedureNode("Module1", "Twice")
        ClickMenu(twice, "Rename")
        Editor.Answer(Sub(box) Editor.Click(box, "Yes"))
        Raise("OnAfterLabelEdit", New NodeLabelEditEventArgs(twice, "Double"))

        Assert.Equal({"    total = Double(2)", "    Debug.Print ""Twice"" ' calls Twice", "End Sub", "",
                      "Function Double(value As Long) As Long", "    Double = value * 2"}, Lines(cm).Skip(4).Take(6))
    End Sub

    ''' <summary>A name must start with a letter: "1x" is refused before anything is asked or renamed.</summary>
    <Fact>
    Public Sub Rename_ToANameStartingWithADigit_IsRefused()
        Dim cm = StartExplorer()
        Dim twice = ProcedureNode("Module1", "Twice")
        ClickMenu(twice, "Rename")
        Dim shown As String = Nothing
        Editor.Answer(Sub(box)
                          shown = Editor.Shown(box)
                          box.Close()
                      End Sub)

        Raise("OnAfterLabelEdit", New NodeLabelEditEventArgs(twice, "1x"))

        Assert.Equal(AppSettings.AppTitle & ": Not a legal name", shown)
        Assert.Equal(Code, Editor.Text(cm))
    End Sub

    ''' <summary>A right click as Mono's tree raises it: MouseDown, MouseClick, then NodeMouseClick.</summary>
    <Fact>
    Public Sub RightClick_OnAProcedureNode_OpensItsContextMenu()
        StartExplorer()
        Dim twice = ProcedureNode("Module1", "Twice")
        Dim at = twice.Bounds.Location + New Drawing.Size(5, 5)

        Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, at.X, at.Y, 0))
        Raise("OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, at.X, at.Y, 0))
        Raise("OnNodeMouseClick", New TreeNodeMouseClickEventArgs(twice, MouseButtons.Right, 1, at.X, at.Y))
        Dim menu = Popup
        Dim shown = menu IsNot Nothing AndAlso menu.Visible
        menu?.Close()

        Assert.True(shown)
        Assert.Same(twice, Explorer.tvCodeExplorer.SelectedNode)
    End Sub

    ''' <summary>With the caret in Module1's declarations (no node to follow), a click on a node of a class module: the
    ''' tree's next refreshes keep that module's nodes.</summary>
    <Fact>
    Public Sub Click_OnANodeOfAnotherModule_KeepsThatModulesNodes()
        StartExplorer()
        Dim customer = Editor.Vbe.VBProjects.Item(1).VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule)
        customer.Name = "Customer"
        customer.CodeModule.AddFromString(String.Join(vbCrLf, "Private mName As String", "",
            "Public Property Get Name() As String", "    Name = mName", "End Property", "",
            "Public Property Let Name(ByVal value As String)", "    mName = value", "End Property"))
        Tick(Function() Node("Customer") IsNot Nothing)

        Raise("OnNodeMouseClick", New TreeNodeMouseClickEventArgs(ProcedureNode("Customer", "Name (Property Get)"), MouseButtons.Left, 1, 0, 0))
        Dim until = DateTime.Now.AddSeconds(2)
        Tick(Function() DateTime.Now > until)

        Assert.Equal({"New Variable...", "(Declarations)", "Name (Property Get)", "Name (Property Let)"},
                     Node("Customer").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
    End Sub

    ''' <summary>Run puts the caret into the procedure and executes the editor's Run Sub/UserForm: the host application
    ''' (the Excel stand-in, its workbook holding the project) runs the macro.</summary>
    <Fact>
    Public Sub Run_OfAMacro_IsRunByTheHostApplication()
        StartExplorer()
        Dim excel = OfficeApps.OfficeApplication.Start("Excel", Nothing)
        excel.CodeDocuments()(0).VBProject = Editor.Vbe.VBProjects.Item(1)
        Dim ran As New List(Of String)
        AddHandler excel.MacroRun, Sub(macro) ran.Add(macro)
        Try
            Using Editor.Answer(Sub(box) box.Close()) ' the Macros dialog, shown when the caret is in no macro
                ClickMenu(ProcedureNode("Module1", "Main"), "Run")
            End Using
        Finally
            excel.Quit()
        End Try

        Assert.Equal({"'Book1.xlsm'!Module1.Main"}, ran)
    End Sub

    <Fact>
    Public Sub Remove_OfAProcedure_DeletesItFromTheModule()
        Dim cm = StartExplorer()

        Editor.Answer(Sub(box) Editor.Click(box, "OK"))
        ClickMenu(ProcedureNode("Module1", "Twice"), "Remove")

        Assert.Equal(Code.Split({vbCrLf}, StringSplitOptions.None).Take(6), Lines(cm))
        Assert.Null(Node("Twice"))
    End Sub

    ''' <summary>Types the path into a file dialog's file name box and clicks its Save or Open button.</summary>
    Private Shared Sub ChooseFile(box As Form, file As String, button As String)
        box.Controls.OfType(Of ComboBox).Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        Editor.Click(box, button)
    End Sub

    <Fact>
    Public Sub Module_ExportedAndImportedIntoAnotherProject_ThroughTheFileDialogs()
        StartExplorer().Parent.Name = "Tools"
        Dim other = Editor.Vbe.VBProjects.Add("Other", Path.Combine(Path.GetTempPath(), "Book2.xlsm"))
        Tick(Function() Node("Tools") IsNot Nothing AndAlso Node("Other (Book2.xlsm)") IsNot Nothing)
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bas")

        Editor.Answer(Sub(box) ChooseFile(box, file, "Save"))
        ClickMenu(Node("Tools"), "Export File...")
        Editor.Answer(Sub(box) ChooseFile(box, file, "Open"))
        ClickMenu(Node("Other (Book2.xlsm)"), "Import File...")
        IO.File.Delete(file)

        Assert.Equal(Code, Editor.Text(other.VBComponents.Item("Tools").CodeModule))
        Assert.Equal({"VBAProject (Book1.xlsm)", "Other (Book2.xlsm)"}, AllNodes(Explorer.tvCodeExplorer.Nodes).Where(Function(n) n.Text = "Tools").Select(Function(n) n.Parent.Parent.Text.Trim()))
    End Sub

    ''' <summary>A module dragged to another project is exported to a temporary folder and imported there by the
    ''' program's own code, without a dialog.</summary>
    <Fact>
    Public Sub Module_DraggedToAnotherProject_IsExportedAndImportedThere()
        Dim cm = Editor.Start(Code)
        Editor.Vbe.VBProjects.Item(1).FileName = Path.Combine(Path.GetTempPath(), "Book1.xlsm")
        cm.Parent.Name = "Tools"
        Dim other = Editor.Vbe.VBProjects.Add("Other", Path.Combine(Path.GetTempPath(), "Book2.xlsm"))
        Tick(Function() Node("Tools") IsNot Nothing AndAlso Node("Other (Book2.xlsm)") IsNot Nothing)

        Explorer.tvCodeExplorer.SelectedNode = Node("Other (Book2.xlsm)")
        Raise("OnDragDrop", New DragEventArgs(New DataObject(Node("Tools")), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Tick(Function() AllNodes(Explorer.tvCodeExplorer.Nodes).Count(Function(n) n.Text = "Tools") = 2)

        Assert.Equal(Code, Editor.Text(other.VBComponents.Item("Tools").CodeModule))
        Assert.Equal({"VBAProject (Book1.xlsm)", "Other (Book2.xlsm)"}, AllNodes(Explorer.tvCodeExplorer.Nodes).Where(Function(n) n.Text = "Tools").Select(Function(n) n.Parent.Parent.Text.Trim()))
    End Sub

    <Fact>
    Public Sub AddLineNumbers_ToAProcedure_NumbersItsStatements()
        Dim cm = StartExplorer()

        ClickMenu(ProcedureNode("Module1", "Main"), "Add Line Numbers")

        Assert.Equal({"Sub Main()", "1   Dim total As Long", "2   total = Twice(2)", "End Sub", "",
                      "Function Twice(value As Long) As Long", "    Twice = value * 2"}, Lines(cm).Skip(2).Take(7))
    End Sub

    <Fact>
    Public Sub ErrorHandling_FromTheLibrary_WrapsTheProcedureBody_OnTheNextTick()
        Dim cm = StartExplorer()

        Dim menu = ClickMenu(ProcedureNode("Module1", "Main"), "Error Handling")
        menu.ShowDropDown()
        menu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "MsgBox").PerformClick()
        menu.HideDropDown()
        Tick(Function() Editor.Text(cm).Contains("On Error"))

        Assert.Equal({"Sub Main()", "    Dim total As Long", "    On Error GoTo HandleError", "    total = Twice(2)",
                      "HandleExit:", "    Exit Sub", "HandleError:", "    MsgBox Err.Description, vbExclamation, ""Main""",
                      "    Resume HandleExit", "End Sub"}, Lines(cm).Skip(2).Take(10))
    End Sub

    ''' <summary>Add > Property... on a class module's node, the caret in Module1: the builder writes into the class.</summary>
    <Fact>
    Public Sub AddProperty_OnAClassModuleNode_WritesTheProperty_IntoThatClass()
        Dim cm = StartExplorer()
        Dim customer = Editor.Vbe.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule)
        customer.Name = "Customer"
        cm.CodePane.Show()
        Editor.Caret(5, 5)
        Tick(Function() Node("Customer") IsNot Nothing)
        Editor.Answer(Sub(box)
                          Dim dialog = DirectCast(box, DialogPropertyCreator)
                          dialog.TextBoxName.Text = "Age"
                          dialog.ComboBoxType.Text = "Long"
                          Editor.Click(dialog, "OK")
                      End Sub)

        ClickMenu(Node("Customer"), "Add", "Property...")

        Assert.Contains("Public Property Get Age() As Long", Editor.Text(customer.CodeModule))
        Assert.Equal(Code, Editor.Text(cm))
    End Sub
End Class

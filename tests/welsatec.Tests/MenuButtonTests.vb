Imports Microsoft.Vbe.Interop

' The code-window menu buttons, class menus and value menus, clicked in the menus of the started editor, and the
' code they write into the module.
Public Class MenuButtonTests
    Implements IDisposable

    Friend Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Sub Main()",
        "    Dim total As Long",
        "    Dim items As Collection",
        "    Set items = New Collection",
        "    ",
        "End Sub",
        "")

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so the editor is
    ''' stopped after every test and each test starts its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    ''' <summary>The editor holding Code, the caret on the empty line of Main.</summary>
    Friend Shared Function StartInMain() As CodeModule
        Dim cm = Editor.Start(Code)
        Editor.Caret(5, 5)
        Return cm
    End Function

    ''' <summary>Empties the line again and puts the caret back on it.</summary>
    Private Shared Sub ClearLine(cm As CodeModule, Optional line As Integer = 5)
        ' This puts back the same four-space line that StartInMain gives, so the next click in a
        ' loop starts from the same empty line and does not extend the previous result.
        cm.ReplaceLine(line, "    ")
        Editor.Caret(line, 5)
    End Sub

    Private Shared Function Lines(cm As CodeModule, first As Integer, count As Integer) As String()
        ' Splitting without removing empty entries keeps blank lines as "" in the array, so
        ' Lines(cm, 5, 4) always yields four strings that compare position by position.
        Return cm.Lines(first, count).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub DeclareVariableArrayConstant_ReplaceTheLineWithTheDeclaration()
        Dim cm = StartInMain()
        Dim declared As New List(Of String)

        For Each kind In {"Variable", "Array", "Constant"}
            Item("Code", "Declare", kind).PerformClick()
            declared.Add(cm.Lines(5, 1))
            ClearLine(cm)
        Next

        Assert.Equal({"    Dim str As String", "    Dim lng() As Long", "    Const cstr As String = """""}, declared)
    End Sub

    <Fact>
    Public Sub DeclareConstant_OnALineOfOnlyASignal_WithTheCaretBeforeIt_ReplacesTheSignal()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Main()", "    dim", "End Sub", ""))
        ' The caret is at column 5, before the lowercase "dim", so the whole signal word is
        ' replaced rather than followed by the declaration.
        Editor.Caret(2, 5)

        Item("Code", "Declare", "Constant").PerformClick()

        Assert.Equal("    Const cstr As String = """"", cm.Lines(2, 1))
    End Sub

    <Fact>
    Public Sub DeclareConstant_OnAConstantLine_KeepsTheSpacesInsideItsString()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Main()", "    Const cstrGap As String = ""a  b""", "End Sub", ""))
        ' The line is 36 characters long: four spaces plus the 32 of "Const cstrGap As String = "a
        ' b"". Column 37 is therefore just past its end, and the new constant is appended after a
        ' comma while the two spaces inside "a  b" stay as they are.
        Editor.Caret(2, 37)

        Item("Code", "Declare", "Constant").PerformClick()

        Assert.Equal("    Const cstrGap As String = ""a  b"", cstr As String = """"", cm.Lines(2, 1))
    End Sub

    <Fact>
    Public Sub DeclareProcedure_BelowAProcedure_InsertsASubThere()
        Dim cm = Editor.Start(Code)
        Preferences.SetPreference("QuickProcedureSkipNameInputbox", True)
        Editor.Caret(7, 1)

        Item("Code", "Declare", "Sub").PerformClick()
        Preferences.SetPreference("QuickProcedureSkipNameInputbox", False)

        Assert.Equal({"End Sub", "Public Sub ()", "    ", "End Sub"}, Lines(cm, 6, 4))
    End Sub

    <Fact>
    Public Sub DeclareProperty_GivesTheGetLetPair_AndItsBackingVariable()
        Editor.Start()
        ' A class module is added to the project and activated, so the Property item writes into
        ' it rather than into Module1.
        Dim cm = Editor.Vbe.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule).CodeModule
        cm.Parent.Activate()
        ' The answer is registered before the click below, because that click is what shows the
        ' FormDeclareProperty box.
        Editor.Answer(Sub(box)
                          Dim dialog = DirectCast(box, FormDeclareProperty)
                          dialog.TextBoxName.Text = "Name"
                          dialog.rbtnPublic.Checked = True
                          Editor.Click(dialog, "OK")
                      End Sub)

        Editor.AsInTheEditor(Sub()
                          Editor.Caret(1, 1)
                          Item("Code", "Declare", "Property...").PerformClick()
                      End Sub)

        ' The whole module is compared: a backing field made of m, str for String and the name.
        ' Get returns it and Let assigns rData, with tab-indented bodies.
        Assert.Equal({"Private mstrName As String", "Public Property Get Name() As String", vbTab & "Name = mstrName", "End Property",
                      "Public Property Let Name(rData As String)", vbTab & "mstrName = rData", "End Property"},
                     Editor.Text(cm).Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub InsertWith_OnAnEmptyLine_WrapsTheLastObjectVariable_NotOfferedElsewhere()
        Dim cm = StartInMain()

        ' Of the three variables, only items is an object (a Collection), so it is the one
        ' wrapped. The With block replaces the empty line and keeps its indent.
        Item("Code", "Insert", "With").PerformClick()

        Assert.Equal({"    With items", "        ", "    End With", "End Sub"}, Lines(cm, 5, 4))

        Editor.Caret(4, 5)

        Assert.DoesNotContain("With", Captions(Item("Code", "Insert").DropDownItems))
    End Sub

    <Fact>
    Public Sub InsertWith_InAProcedureWithoutAnObject_InsertsNothing()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Main()", "    Dim total As Long", "    ", "End Sub", ""))
        Editor.Caret(3, 5)

        Item("Code", "Insert", "With").PerformClick()

        Assert.Equal({"    Dim total As Long", "    ", "End Sub"}, Lines(cm, 2, 3))
    End Sub

    <Fact>
    Public Sub InsertName_CurrentProcedureAndModule_GoInQuoted()
        Dim cm = StartInMain()

        Item("Code", "Insert", "Name", "Current Procedure").PerformClick()
        Dim procedureName = cm.Lines(5, 1)
        ClearLine(cm)
        ' Module1 is the name the started editor gives its module. Both names go in as string
        ' literals, quotes included.
        Item("Code", "Insert", "Name", "Current Module").PerformClick()

        Assert.Equal("    ""Main""", procedureName)
        Assert.Equal("    ""Module1""", cm.Lines(5, 1))
    End Sub

    ''' <summary>The Connection String item asks for its string only when clicked: hovering it previews no code.</summary>
    <Fact>
    Public Sub InsertName_HoveringConnectionString_PreviewsNoCode()
        StartInMain()

        ' OnMouseHover is protected on ToolStripItem, so it is reached through reflection to raise
        ' the hover without a real mouse.
        GetType(ToolStripItem).GetMethod("OnMouseHover", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(Item("Code", "Insert", "Name", "Connection String..."), {EventArgs.Empty}) ' the mouse rests on the item

        Assert.Equal("", AppToolbar.MenuToolTip.Code)
    End Sub

    <Fact>
    Public Sub DynamicList_OfTheVariablesAbove_InsertsThePickedName()
        Dim cm = StartInMain()

        ' The Variable Name menu lists the variables declared above the caret. Picking total
        ' inserts the bare name at the indent.
        Item("Code", "Insert", "Variable Name", "total").PerformClick()

        Assert.Equal("    total", cm.Lines(5, 1))
    End Sub

    ' An argument whose name begins with a keyword's letters keeps its whole name: not ByVal "ue" nor Optional "Note".
    <Fact>
    Public Sub DynamicList_OfTheArguments_NamesBeginningWithAKeyword_InsertTheWholeName()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Report(ByValue As Long, OptionalNote As String)", "    ", "End Sub", ""))
        Editor.Caret(2, 5)

        ' The caption is the whole argument name, so the menu must have read OptionalNote as one
        ' name, not as the keyword Optional plus a name.
        Item("Code", "Insert", "Variable Name", "OptionalNote").PerformClick()

        Assert.Equal("    OptionalNote", cm.Lines(2, 1))
    End Sub

    <Fact>
    Public Sub CollectionPattern_ForEach_LoopsOverTheLastCollection()
        Dim cm = StartInMain()

        ' A Variant loop variable var is declared first. The loop runs over items, the collection
        ' declared in Main, with an indented empty body line.
        Item("Code", "Insert", "Loop over a Collection").PerformClick()

        Assert.Equal({"    Dim var As Variant", "    For Each var In items", "        ", "    Next var", "End Sub"}, Lines(cm, 5, 5))
    End Sub

    <Fact>
    Public Sub CallProcedure_MsgBox_InsertsTheCallWithItsReturnVariable()
        Dim cm = StartInMain()

        Item("Code", "Insert", "MsgBox").PerformClick()

        ' MsgBox's optional arguments make the call name its arguments (preference ExplicitArguments).
        Assert.Equal({"    Dim answer As VbMsgBoxResult", "    answer = MsgBox(Prompt:=)", "End Sub"}, Lines(cm, 5, 3))
    End Sub

    ''' <summary>Clicks Class Module..., types the name into the name box and clicks OK; a name to be refused shows a
    ''' message, whose title is added to refusals and which is closed with OK.</summary>
    Private Shared Sub InsertClassModule(name As String, Optional refusals As List(Of String) = Nothing)
        ' The name box is answered by typing into its only TextBox. The refusal message's answer
        ' is registered before OK is clicked, because OK is what shows that message.
        Editor.Answer(Sub(box)
                          box.Controls.OfType(Of TextBox).Single().Text = name
                          ' Without a refusals list, no message is expected, so the name must be
                          ' accepted.
                          If refusals IsNot Nothing Then Editor.Answer(Sub(message)
                                                                           refusals.Add(message.Text)
                                                                           Editor.Click(message, "OK")
                                                                       End Sub)
                          Editor.Click(box, "OK")
                      End Sub)
        Item("Code", "Insert", "Class Module...").PerformClick()
    End Sub

    <Fact>
    Public Sub AddClassModule_AddsAndActivatesIt_RefusingLongOrClashingNames()
        StartInMain()
        Dim components = Editor.Vbe.ActiveVBProject.VBComponents
        Dim refusals As New List(Of String)

        InsertClassModule("Customer")
        ' A 32-character name is refused. "module1" differs from the existing Module1 only in case
        ' and is refused as well.
        InsertClassModule(New String("a"c, 32), refusals)
        InsertClassModule("module1", refusals)

        Assert.Equal(vbext_ComponentType.vbext_ct_ClassModule, components.Item("Customer").Type)
        Assert.Equal("Customer", Editor.Vbe.ActiveCodePane.CodeModule.Parent.Name)
        Assert.Equal({"Incorrect class name", "Incorrect class name"}, refusals)
        ' The count of 2 is Module1 plus Customer, which shows that neither refused name added a
        ' component.
        Assert.Equal(2, components.Count)
    End Sub

    <Fact>
    Public Sub InsertNewInstance_ReplacesTheLineWithTheDeclaration()
        Dim cm = StartInMain()

        Item("Code", "Insert", "New Collection").PerformClick()

        ' The declaration and the Set are joined on one line with a colon, with col as the name
        ' prefix for Collection.
        Assert.Equal("    Dim col As Collection: Set col = New Collection", cm.Lines(5, 1))
    End Sub

    ''' <summary>The editor holding a Range variable, the caret on the empty line below it.</summary>
    Private Shared Function StartWithRange() As CodeModule
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Main()", "    Dim rng As Range", "    Set rng = ActiveCell", "    ", "End Sub", ""))
        Editor.Caret(4, 5)
        Return cm
    End Function

    <Fact>
    Public Sub ClassMenuMethod_OfAVariable_ItsMember_OrAnActiveObject_InsertsTheCallDirectly()
        Dim cm = StartWithRange()
        Dim calls As New List(Of String)

        For Each path In {({"Range", "Methods", "UnMerge"}), ({"Range", "Cells", "Methods", "UnMerge"}), ({"ActiveSheet", "Activate"})}
            Item({"Code", "Insert", "Variables"}.Concat(path).ToArray()).PerformClick()
            calls.Add(cm.Lines(4, 1))
            ClearLine(cm, 4)
        Next

        Assert.Equal({"    rng.UnMerge", "    rng.Cells.UnMerge", "    ActiveSheet.Activate"}, calls)
    End Sub

    <Fact>
    Public Sub ValueMenu_OfAnArgument_InsertsTheCallWithThePickedLiteral()
        Dim cm = StartWithRange()

        ' Merge's argument Across gets the picked literal True, written as a named argument.
        Item("Code", "Insert", "Variables", "Range", "Methods", "Merge", "True").PerformClick()

        Assert.Equal("    rng.Merge Across:=True", cm.Lines(4, 1))
    End Sub

    <Fact>
    Public Sub VariablesMenu_WithAWordSelectedOnALineWithAString_ListsTheVariables()
        Editor.Start(String.Join(vbCrLf, "Sub Main()", "    Dim rng As Range", "    MsgBox ""Total""", "End Sub", ""))
        Editor.Vbe.ActiveCodePane.SetSelection(3, 5, 3, 11)

        Assert.Contains("Range", Captions(Item("Code", "Insert", "Variables").DropDownItems))
    End Sub

    <Fact>
    Public Sub ForEach_OverACollection_LoopsWithAVariableOfItsItemType()
        Dim cm = StartInMain()

        ' The loop variable ws is taken from the Worksheet class, and the picked property Name
        ' becomes the Debug.Print line in the body.
        Item("Code", "Insert", "For Each Worksheet In ActiveWorkbook.Worksheets", "Name").PerformClick()

        Assert.Equal({"    Dim ws As Worksheet", "    For Each ws In ActiveWorkbook.Worksheets", "        Debug.Print ws.Name", "    Next ws", "End Sub"},
                     Lines(cm, 5, 5))
    End Sub

    <Fact>
    Public Sub ForEach_InAWithBlock_KeepsALoopVariableNamedLikeTheWithVariable()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Main()", "    Dim ws As Worksheet", "    With ws", "        ", "    End With", "End Sub", ""))
        ' Column 9 is inside the With ws block. Because ws is already declared and used by the
        ' With, the loop variable becomes ws1 and every line is indented by eight spaces.
        Editor.Caret(4, 9)

        Item("Code", "Insert", "For Each Worksheet In ActiveWorkbook.Worksheets", "Name").PerformClick()

        Assert.Equal({"        Dim ws1 As Worksheet", "        For Each ws1 In ActiveWorkbook.Worksheets", "            Debug.Print ws1.Name", "        Next ws1", "    End With"},
                     Lines(cm, 4, 5))
    End Sub

    <Fact>
    Public Sub ProjectMenu_ListsTheProjectsProcedures_AndInsertsTheCall()
        Dim cm = Editor.Start(Code & String.Join(vbCrLf, "", "Sub Other()", "    ", "End Sub", ""))
        Editor.Caret(9, 5)

        Item("Code", "Insert", "Project", "Module1", "Main").PerformClick()

        ' Picking Main under Project and Module1 writes the bare call "Main" at the indent of
        ' Other's empty line.
        Assert.Equal("    Main", cm.Lines(9, 1))
    End Sub
End Class

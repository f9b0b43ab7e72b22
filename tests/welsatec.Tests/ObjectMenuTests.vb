' Object-model (class) menus of the toolbar's Excel button and the Code menu, and the menus raised by typing: clicked as
' the user clicks them, and the code they write into the module.
Public Class ObjectMenuTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Option Explicit",
        "",
        "Public Sub Main()",
        "    Dim wb As Workbook",
        "    Dim ws As Worksheet",
        "    Dim total As Long",
        "    Set wb = ActiveWorkbook",
        "    ",
        "End Sub")

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    ''' <summary>The editor holding Code, the caret on the empty line of Main.</summary>
    Private Shared Function StartOnTheEmptyLine() As CodeModule
        Dim cm = Editor.Start(Code)
        Editor.Caret(8, 5)
        Return cm
    End Function

    ''' <summary>The editor's message loop runs for a while (timers, posted calls).</summary>
    Private Shared Sub Pump(milliseconds As Integer, Optional done As Func(Of Boolean) = Nothing)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        While DateTime.Now < until AndAlso (done Is Nothing OrElse Not done())
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Clicks the item as a click of the user arrives: through the message queue of the menu that shows it.</summary>
    Private Shared Sub UserClick(item As ToolStripItem)
        Dim clicked = False
        item.Owner.BeginInvoke(New Action(Sub()
                                              item.PerformClick()
                                              clicked = True
                                          End Sub))
        Pump(3000, Function() clicked)
    End Sub

    ''' <summary>Opens the item's menu as the user does, one menu after the other: each selects its first entry when it opens
    ''' (a menu whose entries don't show closes instead).</summary>
    Private Shared Function Open(items As ToolStripItemCollection, caption As String) As ToolStripMenuItem
        Dim item = Find(items, caption)
        item.ShowDropDown()
        Pump(200)
        Return item
    End Function

    ''' <summary>The Excel button's class menu (Workbook, Range ...), opened once the class menus of the start are built.</summary>
    Private Shared Function ClassMenu(Optional className As String = "Workbook") As ToolStripItemCollection
        Pump(5000, Function() welsatec.CodeContext.Office.ThisApplication.TopLevelMenu.ContainsKey(className))
        Menus.Item("Excel", className) ' the class menu takes the place of the item that opens
        Dim classItem = Find(QuickMenu.LastButtonMenu.MenuStrip.Items, className)
        classItem.ShowDropDown()
        Return classItem.DropDownItems
    End Function

    ''' <summary>What the user does in the next box: fill it in, then OK.</summary>
    Private Shared Sub AnswerOk(fill As Action(Of Form))
        Editor.Answer(Sub(box)
                          fill(box)
                          Editor.Click(box, "OK")
                      End Sub)
    End Sub

    ''' <summary>
    ''' Types text, clicks the item of the menu that opens and, in the box that asks for a name, gives it once the closed
    ''' menu's strip is disposed. True when the keys typed then went to a menu instead of the box.
    ''' </summary>
    Private Shared Function PickAndName(typed As String, item As String, name As Action(Of Form)) As Boolean
        Dim keysToMenu = True
        AnswerOk(Sub(box)
                     Pump(300)
                     keysToMenu = KeyboardMenu() IsNot Nothing
                     name(box)
                 End Sub)
        TypingMenuTests.Type(typed)
        Find(AppToolbar.OpenedContextMenu.Single().Items, item).PerformClick()
        Return keysToMenu
    End Function

    ''' <summary>The menu strip that now has the keyboard: Mono's message loop sends it the keys typed.</summary>
    Private Shared Function KeyboardMenu() As ToolStrip
        Return DirectCast(GetType(Application).GetField("keyboard_capture", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), ToolStrip)
    End Function

    <Fact>
    Public Sub ExcelButton_Method_TakesTheUsersClick_AndInsertsTheCall()
        Dim cm = StartOnTheEmptyLine()

        UserClick(Find(ClassMenu(), "Save"))
        cm.InsertLines(9, "    ")
        Editor.Caret(9, 5)
        UserClick(Find(Open(ClassMenu("Range"), "Methods").DropDownItems, "ClearContents"))

        Assert.Equal({"    ActiveWorkbook.Save", "    ActiveCell.ClearContents"}, cm.Lines(8, 2).Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub ExcelButton_MethodBuilder_ShowsThePickedMethod_TheCallGoesOnTheChosenVariable()
        Dim cm = StartOnTheEmptyLine()
        Dim title As String = Nothing
        Dim items = ClassMenu()
        For Each hovered In {"SaveAs...", "Close..."} ' their tooltips show in turn
            DirectCast(Find(items, hovered), welsatec.MenuItem).ShowToolTip()
        Next
        AnswerOk(Sub(box)
                     title = box.Text
                     DirectCast(box, DialogProcedureBuilder).ComboBoxClassVariable.Text = "wb"
                 End Sub)

        UserClick(Find(items, "Close..."))

        Assert.EndsWith("Workbook.Close", title)
        Assert.Equal("    wb.Close", cm.Lines(8, 1))
    End Sub

    <Fact>
    Public Sub VariableClassMenu_StaysOpen_ItsSetEntry_SetsTheVariable()
        Dim cm = StartOnTheEmptyLine()

        Dim classMenu = Open(Open(Menus.Item("Code", "Insert").DropDownItems, "Variables").DropDownItems, "Workbook")

        Assert.True(classMenu.DropDown.Visible)
        UserClick(Find(Open(classMenu.DropDownItems, "Set").DropDownItems, "ThisWorkbook"))

        Assert.Equal("    Set wb = ThisWorkbook", cm.Lines(8, 1))
    End Sub

    <Fact>
    Public Sub ExcelButton_SetEntryOfAReadOnlyProperty_SetsANewVariable()
        Dim cm = StartOnTheEmptyLine()

        UserClick(Find(Open(ClassMenu(), "Set").DropDownItems, "Application.ActiveWorkbook"))

        Assert.Equal({"    Dim wbActiveWorkbook As Workbook", "    Set wbActiveWorkbook = ActiveWorkbook"}, cm.Lines(8, 2).Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub TypingDot_OffersTheMethodsToo_APickInsertsTheCall_AndTheMenuLetsGoOfTheKeyboard()
        Dim cm = StartOnTheEmptyLine()

        TypingMenuTests.Type("ws.")
        Dim menu = AppToolbar.OpenedContextMenu.Single()
        Find(menu.Items, "Activate").PerformClick()
        Pump(1000, Function() menu.IsDisposed)

        Assert.Equal("    ws.Activate", cm.Lines(8, 1))
        Assert.True(menu.IsDisposed)
        Assert.Null(KeyboardMenu())
    End Sub

    <Fact>
    Public Sub TypingP_Sub_TheNameGoesIntoItsBox_AndTheSubIsDeclared()
        Dim cm = Editor.Start(Code)
        Editor.Caret(2, 1)

        Dim keysToMenu = PickAndName("P", "Sub", Sub(box) box.Controls.OfType(Of TextBox).Single().Text = "Tidy")

        Assert.False(keysToMenu)
        Assert.Equal({"Sub Tidy()", "    ", "End Sub"}, cm.Lines(2, 3).Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub ValueMenu_NewNumericFunction_AssignsItsCall_AndCreatesTheFunction()
        Dim cm = StartOnTheEmptyLine()

        Dim keysToMenu = PickAndName("total =", "New Numeric Function...", Sub(box) DirectCast(box, NewType).txtName.Text = "GetTotal")

        Assert.False(keysToMenu)
        Assert.Equal("    total =GetTotal()", cm.Lines(8, 1))
        Assert.Contains("Function GetTotal() As Integer", Editor.Text(cm))
    End Sub
End Class

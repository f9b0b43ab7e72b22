Imports welsatec.CodeContext

' The commands of the menu XML (<ExecuteCommand Command=...>), called as CommandBarButtonExecuteCommand calls them on a
' new Commands, and the module text the stand-in editor holds afterwards.
Public Class CommandTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Option Explicit",
        "",
        "Sub Main()",
        "    Dim i As Long",
        "    i = 1",
        "    Debug.Print i ' total",
        "End Sub",
        "",
        "Function Twice(x As Long) As Long",
        "    Twice = x * 2",
        "End Function")

    ''' <summary>
    ''' Dispose runs after each test. It removes both numbering preferences so that a later test
    ''' finds them unset, then stops the editor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Preferences.BooleanPreferences.Remove("StartLineNumbersAt100")
        Preferences.BooleanPreferences.Remove("IncrementLineNumbers10")
        Editor.Stop()
    End Sub

    Private Shared Sub SelectLines(firstLine As Integer, lineAfterLast As Integer)
        Editor.Vbe.ActiveCodePane.SetSelection(firstLine, 1, lineAfterLast, 1)
    End Sub

    <Fact>
    Public Sub CommentLinesAdd_CommentsTheSelectedLines_AndCommentLinesRemove_TakesTheQuotesOff()
        Dim cm = Editor.Start(Code)
        SelectLines(4, 6)

        ' The button runs the command from the menu bar, as a click on it does.
        Menus.Bar().Controls("Comment").Execute()

        Assert.Equal({"'    Dim i As Long", "'    i = 1", "    Debug.Print i ' total"}, Lines(cm).Skip(3).Take(3))
        Dim startLine, startColumn, endLine, endColumn As Integer
        Editor.Vbe.ActiveCodePane.GetSelection(startLine, startColumn, endLine, endColumn)
        Assert.Equal({4, 6}, {startLine, endLine})

        SelectLines(4, 7)
        Menus.Bar().Controls("Uncomment").Execute()

        ' The comment after the code on line 6 stays: only a leading quote is taken off.
        Assert.Equal(Code, Editor.Text(cm))
    End Sub

    <Fact>
    Public Sub CommentLinesAdd_WithOnlyACaret_CommentsTheCurrentLine()
        Dim cm = Editor.Start(Code)
        Editor.Caret(5, 6)

        Call New Commands().CommentLinesAdd()

        Assert.Equal("'    i = 1", cm.Lines(5, 1))
        Assert.Equal("    Dim i As Long", cm.Lines(4, 1))
    End Sub

    <Fact>
    Public Sub NumberLinesAdd_InTheDeclarations_NumbersEachProcedureFromOne_KeepingTheColumns()
        Dim cm = Editor.Start(Code)
        Editor.Caret(1, 1)

        Call New Commands().NumberLinesAdd()

        Assert.Equal({"Option Explicit", "", "Sub Main()", "1   Dim i As Long", "2   i = 1", "3   Debug.Print i ' total", "End Sub",
                      "", "Function Twice(x As Long) As Long", "1   Twice = x * 2", "End Function"}, Lines(cm))
    End Sub

    <Fact>
    Public Sub NumberLinesAdd_WithTheNumberingPreferences_NumbersTheProcedureAtTheCaretFrom100By10_AndRemoveTakesThemOff()
        Dim cm = Editor.Start(Code)
        ' Both numbering preferences are turned on; Dispose removes them again.
        Preferences.SetPreference("StartLineNumbersAt100", True, False)
        Preferences.SetPreference("IncrementLineNumbers10", True, False)
        Editor.Caret(5, 5)

        Call New Commands().NumberLinesAdd()

        Assert.Equal({"100 Dim i As Long", "110 i = 1", "120 Debug.Print i ' total", "End Sub"}, Lines(cm).Skip(3).Take(4))
        Assert.Equal("    Twice = x * 2", cm.Lines(10, 1))

        ' Removing the numbers brings the indent back, so the text equals Code again.
        Call New Commands().NumberLinesRemove()

        Assert.Equal(Code, Editor.Text(cm))
    End Sub

    <Fact>
    Public Sub PrintAsHTML_WritesTheProcedureAtTheCaret_AsColouredHtml_ToTheTempFile()
        ' The file is deleted first, so the read below can only see what this run wrote.
        Dim file = Path.Combine(Path.GetTempPath(), "welsatec.html")
        IO.File.Delete(file)
        Editor.Start(Code)
        Editor.Caret(5, 5)

        ' Opening the page fails here (no program is registered for .html, so Mono tries to run the file): reported.
        Menus.Item("Code", "Tools", "Print as HTML").PerformClick()

        ' The page title is the module name. Keywords are coloured #00007F, the comment #007F00,
        ' and its quote is written as &#39;. Only Main is written, so Option Explicit and Twice
        ' are absent.
        Dim html = IO.File.ReadAllText(file)
        Assert.StartsWith("<html><head><title>Module1</title></head><body>", html)
        Assert.Contains("<span style=""color:#00007F"">Dim</span> i <span style=""color:#00007F"">As</span> <span style=""color:#00007F"">Long</span>", html)
        Assert.Contains("<span style=""color:#007F00"">&#39; total</span>", html)
        Assert.DoesNotContain("Explicit", html)
        Assert.DoesNotContain("Twice", html)
    End Sub

    <Fact>
    Public Sub PrintAsHTML_ForTheWholeModule_WritesEveryLine()
        Dim file = Path.Combine(Path.GetTempPath(), "welsatec.html")
        IO.File.Delete(file)
        Editor.Start(Code)
        Editor.Caret(5, 5)

        Try
            ' True asks for the whole module. The Win32Exception from opening the page is
            ' swallowed so the test can read the file written before it.
            Call New Commands().PrintAsHTML(True)
        Catch ex As ComponentModel.Win32Exception
        End Try

        Dim html = IO.File.ReadAllText(file)
        Assert.Contains("<span style=""color:#00007F"">Option</span> <span style=""color:#00007F"">Explicit</span>", html)
        Assert.Contains("Twice = x * 2", html)
    End Sub

    Private Shared ReadOnly EnumCode As String = String.Join(vbCrLf,
        "Option Explicit",
        "Public Enum Colour",
        "    Red",
        "    Green = 5",
        "End Enum",
        "",
        "Sub Paint()",
        "    ",
        "End Sub")

    <Fact>
    Public Sub EnumToString_StringToEnum_IsValueInEnum_AppendTheirFunctionsAtTheEndOfTheModule()
        Dim cm = Editor.Start(EnumCode)
        Editor.Caret(8, 5)

        ' StringToEnum is given "colour" in lower case, yet the expected text uses the declared
        ' name Colour, so the enum is looked up regardless of case.
        Call New Commands().EnumToString("Colour")
        Call New Commands().StringToEnum("colour")
        Call New Commands().IsValueInEnum("Colour")

        Dim text = Editor.Text(cm)
        Assert.StartsWith(EnumCode, text)
        ' The text after the original module is split into lines, each is trimmed, and blank lines
        ' are dropped. Only the content and order of the appended functions are compared, in the
        ' order the three commands were called.
        Dim added = text.Substring(EnumCode.Length).Split({vbCrLf}, StringSplitOptions.None).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToList()
        Assert.Equal({
            "Public Function Colour_ToString(ByVal value As Colour) As String",
            "Select Case value",
            "Case Red: Colour_ToString = ""Red""",
            "Case Green: Colour_ToString = ""Green""",
            "End Select",
            "End Function",
            "Public Function String_ToColour(ByVal value As String) As Colour",
            "Select Case value",
            "Case ""Red"": String_ToColour = Red",
            "Case ""Green"": String_ToColour = Green",
            "Case Else: Err.Raise 5, ""String_ToColour"", ""Not a member of Colour: "" & value",
            "End Select",
            "End Function",
            "Public Function IsValueInColour(ByVal value As Long) As Boolean",
            "Select Case value",
            "Case Red, Green: IsValueInColour = True",
            "End Select",
            "End Function"}, added)
    End Sub

    <Fact>
    Public Sub IterateOverEnum_PutsALoopOverTheMembersAtTheCaret()
        Dim cm = Editor.Start(EnumCode)
        Editor.Caret(8, 5)

        Menus.Item("Code", "Enum Helpers", "Loop over Enum", "Colour").PerformClick()

        ' Trailing spaces are trimmed, so the empty loop body compares as "". The members are
        ' listed in Array, and the loop variable is a Variant.
        Assert.Equal({"Sub Paint()", "    Dim value As Variant", "    For Each value In Array(Red, Green)", "", "    Next value"},
                     Lines(cm).Skip(6).Take(5).Select(Function(l) l.TrimEnd()))
        ' End Sub stays the last non-blank line, so nothing is appended after the procedure.
        Assert.Equal("End Sub", Lines(cm).Last(Function(l) l.Trim() <> ""))
    End Sub

    <Fact>
    Public Sub GoToBuilder_OutsideAProcedure_IsRefused_AndChangesNothing()
        Dim cm = Editor.Start(Code)
        Editor.Caret(2, 1)

        ' The check the command makes first; when it refuses, no dialog opens.
        Menus.Item("Code", "Builders", "GoTo...").PerformClick()
        ' The GoSub builder is refused at the same place, and the text must still equal Code.
        Menus.Item("Code", "Builders", "GoSub...").PerformClick()

        Assert.Equal(Code, Editor.Text(cm))
    End Sub

    <Fact>
    Public Sub SharedFolderLocation_WritesThePickedFolder_AsTheSharedFolderFilesLine()
        Editor.Start(Code)
        ' The file is removed so its content can only come from this command.
        File.Delete(AppSettings.SharedFolderFile)
        ' The reply is registered before the click because the picker is modal and PerformClick
        ' does not return until it closes. The reply selects the first root node of the picker's
        ' only TreeView and presses OK.
        Editor.Answer(Sub(picker)
                          Dim folders = picker.Controls.OfType(Of TreeView)().Single()
                          folders.SelectedNode = folders.Nodes(0)
                          Editor.Click(picker, "OK")
                      End Sub)

        Menus.Item("Code", "Library Folder", "Shared Folder...").PerformClick()

        Assert.Equal({Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)}, File.ReadAllLines(AppSettings.SharedFolderFile))
    End Sub

    <Fact>
    Public Sub ErrorTrapping_EachChoice_IsSetInTheEditorsOptionsDialog_AndCheckedInTheMenu()
        Editor.Start(Code)
        ' The editor's common options key, where both trapping values are read.
        Dim key = "HKEY_CURRENT_USER\Software\Microsoft\VBA\7.1\Common"
        For Each choice In {"Break in Class Module", "Break on All Errors", "Break on Unhandled Errors"}
            Menus.Item("Code", "Tools", "Error Trapping", choice).PerformClick()

            ' All Errors gives (1, 0), Class Module gives (0, 1), and Unhandled Errors gives (0,
            ' 0). A value name missing under an existing key reads as -1 and fails the assert.
            Assert.Equal({If(choice = "Break on All Errors", 1, 0), If(choice = "Break in Class Module", 1, 0)},
                         {CInt(Microsoft.Win32.Registry.GetValue(key, "BreakOnAllErrors", -1)), CInt(Microsoft.Win32.Registry.GetValue(key, "BreakOnServerErrors", -1))})
            Dim items = Menus.Item("Code", "Tools", "Error Trapping").DropDownItems.OfType(Of ToolStripMenuItem)()
            ' Exactly one submenu item is checked, compared by its text without the & accelerator.
            Assert.Equal({choice}, items.Where(Function(i) i.Checked).Select(Function(i) i.Text.Replace("&", "")))
        Next
    End Sub
End Class

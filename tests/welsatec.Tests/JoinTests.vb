' The parts that the program starts, each reached from its toolbar item or its start: the argument menu, the
' code builder dialog, the Select Case from Enum builder, the preferences and experience-level dialogs, localised and
' configurable toolbar buttons, indenter tests, the module added to a document's project; and the menu items for
' lists, fragment files, collection patterns and procedure calls.
Public Class JoinTests
    Implements IDisposable

    '''<summary>Module1 of the menu button tests: Main with a Collection variable and an empty line (5).</summary>
    Private Shared ReadOnly Code As String = MenuButtonTests.Code

    ''' <summary>
    ''' xUnit disposes the class instance after each Fact, so Editor.Stop runs after every test in
    ''' this class and no editor state carries into the next one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    ''' <summary>The menus open on the screen (Mono's ToolStripManager keeps every strip).</summary>
    Private Shared Function OpenMenus() As IEnumerable(Of ToolStripDropDown)
        ' Reads the non-public static field "toolstrips" of ToolStripManager by reflection. The
        ' DirectCast holds only where the runtime keeps that field as a List(Of WeakReference),
        ' and GetField gives Nothing where no such field exists.
        Dim strips = DirectCast(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), List(Of WeakReference))
        ' Strips already collected give Nothing from Target, and strips of other kinds give
        ' Nothing from TryCast; these and hidden strips are dropped. ToList takes a snapshot, so
        ' clicking an item afterwards cannot change the sequence being read.
        Return strips.Select(Function(w) TryCast(w.Target, ToolStripDropDown)).Where(Function(s) s IsNot Nothing AndAlso s.Visible).ToList()
    End Function

    <Fact>
    Public Sub InsertArgument_AfterACall_ShowsItsArgumentsAtTheCaret_AndInsertsThePickedName()
        Dim cm = MenuButtonTests.StartInMain()
        Item("Code", "Insert", "MsgBox").PerformClick()
        ' IndexOf is zero-based and columns are one-based, so adding 2 puts the caret just inside
        ' the parentheses: a parenthesis at index 10 gives column 12.
        Editor.Caret(6, cm.Lines(6, 1).IndexOf("(") + 2)

        Item("Code", "Insert", "Argument...").PerformClick()
        ' Single requires exactly one visible context menu that lists Buttons, so a second such
        ' strip still open would fail the test.
        Dim arguments = OpenMenus().Single(Function(m) TypeOf m Is ContextMenuStrip AndAlso Captions(m.Items).Contains("Buttons"))
        Find(arguments.Items, "Buttons").PerformClick()

        ' The picked name is written as a named argument, followed by ":=".
        Assert.Contains("MsgBox(Buttons:=", cm.Lines(6, 1))
    End Sub

    '''<summary>Opens Code Builder > Procedure... and, in the dialog, names the procedure and clicks Insert.</summary>
    Private Shared Sub BuildProcedure(name As String)
        ' The answer is registered before the menu click that opens the dialog; it fills the name
        ' and clicks Insert.
        Editor.Answer(Sub(box)
                          Dim pane = DirectCast(box, DialogCodeBuilder).PaneCodeBuilder
                          pane.txtName.Text = name
                          pane.cmdInsert.PerformClick()
                      End Sub)
        Item("Code", "Builders", "Code Builder", "Procedure...").PerformClick()
    End Sub

    <Fact>
    Public Sub CodeBuilderDialog_FromTheBuildersMenu_InsertsTheProcedure()
        Dim cm = Editor.Start(Code)
        Editor.Caret(7, 1)

        BuildProcedure("Greet")

        Assert.Equal({"End Sub", "Sub Greet()", "", "End Sub"}, Lines(cm).Skip(5).Take(4))
    End Sub

    ' Code Builder > Variable... on a procedure's header, Optional ticked: after an argument it follows the comma; after
    ' the parentheses of a Function whose arguments are Optional (the box then stays ticked), the return type has none.
    <Fact>
    Public Sub CodeBuilderDialog_AnOptionalArgument_GoesAfterTheComma_AndNotBeforeTheReturnType()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Sub Main(a As Long)", "End Sub", "Function Twice(Optional a As Long)", "End Function", ""))
        ' Column 19 is the closing parenthesis of Main's header, and column 35 is just past the
        ' closing parenthesis of Twice, at the end of its line.
        For Each column In {19, 35}
            Editor.Caret(If(column = 19, 1, 3), column)
            Editor.Answer(Sub(box)
                              Dim pane = DirectCast(box, DialogCodeBuilder).PaneCodeBuilder
                              ' Optional is ticked in both rounds. In Main this gives ", Optional
                              ' b As Long" inside the parentheses, while after Twice's parentheses
                              ' the expected result is only " As Long", with no comma and no
                              ' Optional.
                              pane.chkOptional.Checked = True
                              pane.txtName.Text = "b"
                              pane.lbxTypes.Text = "Long"
                              ' Insert and close, because the loop opens the dialog again for each
                              ' column.
                              pane.btnInsertClose.PerformClick()
                          End Sub)
            Item("Code", "Builders", "Code Builder", "Variable...").PerformClick()
        Next

        Assert.Equal({"Sub Main(a As Long, Optional b As Long)", "Function Twice(Optional a As Long) As Long"}, {cm.Lines(1, 1), cm.Lines(3, 1)})
    End Sub

    <Fact>
    Public Sub IndentTestFlag_WritesAnIndenterTestOfEachIndenting()
        ' The flag is the existence of this empty file in the app data folder; with it present,
        ' indenting writes a test file into UnitTestFolder.
        Dim flag = Path.Combine(AppSettings.AppDataFolder, AppSettings.IndentUnitTestFileName)
        File.WriteAllText(flag, "")
        Try
            Editor.Start(Code)
            Editor.Caret(7, 1)

            BuildProcedure("Greet")

            ' After one indenting, the file numbered 1 is expected. Its second line (index 1) is
            ' the tab-indented test header, and one of its lines holds the built header after an
            ' "<s>" marker.
            Dim test = File.ReadAllLines(Path.Combine(AppSettings.UnitTestFolder, "indenter_Test_1.txt"))
            Assert.Equal(vbTab & "Public Sub Test_1()", test(1))
            Assert.Contains("<s>Sub Greet()", test)
        Finally
            File.Delete(flag)
            Directory.Delete(AppSettings.UnitTestFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SelectCaseFromEnum_InAFunction_ReturnsAValueForEachMember()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Public Enum Weekday", "    wdMonday = 1", "    wdFriday = 5", "End Enum", "",
                                          "Function DayName(ByVal day As Weekday) As String", "    ", "End Function", ""))
        Editor.Caret(7, 5)

        ' ReturnValues makes each Case assign to the function's name, and Compact puts that
        ' assignment on the Case line after a colon, as the expected lines show.
        Build(Of DialogSelectFromEnum)({"Code", "Enum Helpers", "Select Case from Enum..."},
                                       Sub(dialog)
                                           dialog.ReturnValues = True
                                           dialog.Compact = True
                                       End Sub)

        Assert.Equal({"    Select Case day", "        Case wdMonday: DayName =", "        Case wdFriday: DayName =",
                      "        Case Else: MsgBox ""Missing Case""", "    End Select"}, Lines(cm).Skip(6).Take(5).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub PreferencesAndExperienceLevel_FromTheSettingsMenu_SaveWhatIsChosen()
        Editor.Start(Code)
        ' Each answer is registered just before the menu click that opens its dialog. The first
        ' ticks the fragment-title preference, found by its control name; the second picks level
        ' 1.
        Editor.Answer(Sub(box)
                          DirectCast(box.Controls.Find(Preferences.AddFragmentTitle, True).Single(), CheckBox).Checked = True
                          Editor.Click(box, "OK")
                      End Sub)
        Item("Code", "Settings", "Preferences...").PerformClick()
        Editor.Answer(Sub(box)
                          DirectCast(box, DialogExperienceLevel).rb1.Checked = True
                          Editor.Click(box, "OK")
                      End Sub)
        Item("Code", "Settings", "Experience Level...").PerformClick()
        ' The saved values are read first and the preferences reset before the assertions, so a
        ' failing assertion still leaves the settings put back.
        Dim saved = {Preferences.PreferenceIsTrue(Preferences.AddFragmentTitle).ToString(), Preferences.GetPreferenceValue("Level")}
        Preferences.SetPreference(Preferences.AddFragmentTitle, False)
        Preferences.SetPreference("Level", "3")

        Assert.Equal({"True", "1"}, saved)
    End Sub

    <Fact>
    Public Sub ToolbarCaptions_AreLocalisedForTheEditorsLanguage()
        Dim language = Localizer.Instance.LanguageCode
        ' The captions checked below are those made by Start while German was set. Finally
        ' restores the previous language even if Start throws.
        Localizer.Instance.LanguageCode = "DE"
        Try
            Editor.Start(Code)
        Finally
            Localizer.Instance.LanguageCode = language
        End Try

        ' Ampersands mark the access keys.
        Assert.Equal({"C&omment", "&Uncomment", "&Code", "Excel", "&Recent"},
                     Bar().Controls.Cast(Of Microsoft.Office.Core.CommandBarControl).Select(Function(c) c.Caption))
    End Sub

    <Fact>
    Public Sub ToolbarConfiguration_ListsTheMenuButtonsToo_AndHidesOrRenamesThem()
        Editor.Start(Code)
        ' This is filled inside the answer handler; it stays Nothing if the dialog never opens,
        ' and the final Assert then fails.
        Dim features As List(Of String) = Nothing
        Editor.Answer(Sub(box)
                          ' As the edits below show, column 0 holds the feature name, column 1 its
                          ' visibility and column 2 its caption.
                          Dim rows = DirectCast(box, DialogToolbarConfiguration).grdToolbar.Rows.Cast(Of DataGridViewRow)()
                          features = rows.Select(Function(r) CStr(r.Cells(0).Value)).ToList()
                          rows.Single(Function(r) CStr(r.Cells(0).Value) = "Recent").Cells(1).Value = "Hide"
                          rows.Single(Function(r) CStr(r.Cells(0).Value) = "Code").Cells(2).Value = "&Kode"
                          ' A box asking for a restart follows the dialog's OK, so its answer is
                          ' registered before OK is clicked.
                          Editor.Answer(Sub(restart) Editor.Click(restart, "OK"))
                          Editor.Click(box, "OK")
                      End Sub)
        Item("Code", "Settings", "Toolbar...").PerformClick()
        ' Starting again builds the toolbar from the saved settings: Recent is hidden and Code
        ' shows its new caption.
        Editor.Start(Code)
        Dim captions = Bar().Controls.Cast(Of Microsoft.Office.Core.CommandBarControl).Select(Function(c) c.Caption).ToList()
        ' The two features' settings are cleared before the assertions, so a failure still leaves
        ' them reset.
        Preferences.SetPreference("Recent", "")
        Preferences.SetPreference("Code", "")

        ' The grid lists Comment, Uncomment and the menu buttons Code and Recent; Excel, though on
        ' the bar, is not in it.
        Assert.Equal({"Comment", "Uncomment", "Code", "Recent"}, features)
        Assert.Equal({"C&omment", "&Uncomment", "&Kode", "&Excel"}, captions)
    End Sub

    <Fact>
    Public Sub DocumentsProjectOpened_WithoutAStandardOrClassModule_GetsModule1()
        Editor.Start(Code)

        ' The new project has only a document module, ThisWorkbook; the add-in adds Module1 as its
        ' second component.
        Dim opened = Editor.Vbe.VBProjects.Add("Book2", "", Sub(project) project.VBComponents.Add(vbext_ComponentType.vbext_ct_Document).Name = "ThisWorkbook")

        Assert.Equal({"ThisWorkbook", "Module1"}, opened.VBComponents.Cast(Of VBComponent).Select(Function(c) c.Name))
    End Sub

    <Fact>
    Public Sub ListItems_InsertTheObjectVariable_TheLabel_TheListedWord_AndTheClassName()
        ' The Retry label gives the GoTo Label menu a label to list.
        Dim cm = Editor.Start(Code.Replace("    Set items", "Retry:" & vbCrLf & "    Set items"))
        ' A class module named Customer gives Name > Class an entry to pick.
        Editor.Vbe.ActiveVBProject.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule).Name = "Customer"
        Dim inserted As New List(Of String)

        ' Each path is appended to Code > Insert, and its last element is the item picked.
        For Each path In {({"Object Variable Name", "items"}), ({"GoTo Label", "Retry"}), ({"Special Character", "vbTab"}), ({"Name", "Class", "Customer"})}
            Editor.Caret(6, 5)
            Item({"Code", "Insert"}.Concat(path).ToArray()).PerformClick()
            inserted.Add(cm.Lines(6, 1))
            cm.ReplaceLine(6, "    ")
        Next

        ' The class name is inserted as a quoted string.
        Assert.Equal({"    items", "    GoTo Retry", "    vbTab", "    ""Customer"""}, inserted)
    End Sub

    <Fact>
    Public Sub FragmentFileWithSeveralMarkers_OpensTheFragmentInserter_AndInsertsTheBoundCode()
        Dim cm = MenuButtonTests.StartInMain()
        ' The OK answers the fragment inserter that the menu item opens.
        Editor.Answer(Sub(box) Editor.Click(box, "OK"))

        Item("Code", "Insert", "Read Text File...").PerformClick()

        ' SkipWhile stops at the first line naming fileNumber. The three lines from there declare
        ' the file number, get a free one and open the file.
        Assert.Equal({"    Dim fileNumber As Integer", "    fileNumber = FreeFile", "    Open fileName For Input As #fileNumber"},
                     Lines(cm).SkipWhile(Function(l) Not l.Contains("fileNumber")).Take(3))
        ' The read loop's body is indented one level deeper than the Open line.
        Assert.Contains("        Line Input #fileNumber, textLine", Lines(cm))
    End Sub

    <Fact>
    Public Sub CollectionPatterns_LoopByIndex_AndItemByNumber_DeclareTheirVariables()
        Dim cm = MenuButtonTests.StartInMain()

        Item("Code", "Insert", "Collection", "Loop by Index").PerformClick()
        Dim loopLines = Lines(cm).Skip(4).Take(6).ToList()
        cm.DeleteLines(6, 5)
        cm.ReplaceLine(5, "    ")
        Editor.Caret(5, 5)
        Item("Code", "Insert", "Collection", "Item by Number").PerformClick()

        ' The pattern declares i and var first, then loops from 0 to Count - 1.
        Assert.Equal({"    Dim i As Long", "    Dim var As Variant", "    For i = 0 To items.Count - 1", "        Set var = items(i)", "        ", "    Next i"}, loopLines)
        ' Item by Number leaves "i =" open for the number, so trailing spaces are trimmed before
        ' comparing.
        Assert.Equal({"    Dim i As Long: i =", "    Dim var As Variant", "    Set var = items(i)"}, Lines(cm).Skip(4).Take(3).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub CallProcedure_SetsAPropertyToTheValuePicked_AndCallsAProcedureOfAModuleFile()
        Dim cm = MenuButtonTests.StartInMain()

        Item("Excel", "Screen Updating", "False").PerformClick()
        Dim setLine = cm.Lines(5, 1)
        cm.ReplaceLine(5, "    ")
        Editor.Caret(5, 5)
        ' The call's procedure belongs to an ErrorLog module, which the insertion adds to the
        ' project with LogError in it, as the last Assert checks.
        Item("Code", "Insert", "Log Error (ErrorLog Module)").PerformClick()

        Assert.Equal("    Application.ScreenUpdating = False", setLine)
        Assert.StartsWith("    LogError", cm.Lines(5, 1))
        Assert.Contains("Public Sub LogError(", Editor.Text(Editor.Vbe.ActiveVBProject.VBComponents.Item("ErrorLog").CodeModule))
    End Sub
End Class

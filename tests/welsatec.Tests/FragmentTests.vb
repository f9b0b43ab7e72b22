Imports System.Reflection

' The code library (fragments) and the Learn VBA pane: fragments inserted as their menu items insert them
' (ClassFragments.InsertFragmentCode) or from the Library menu, a snippet added, and a lesson module imported from the pane.
Public Class FragmentTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Sub Main()",
        "    ",
        "End Sub",
        "")

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub FragmentWithATypedMarker_DeclaresItsVariable_AndPutsTheCaretAtTheCursorMarker()
        Dim cm = Editor.Start(Code)
        Menus.CaretAndCodeMenu(2, 5)
        Dim item As New MenuItem("Greeting") With {.Type = MenuItem.MenuItemType.FragmentCode,
            .Fragment = "<String:Message> = ""Hello""" & vbCrLf & "Debug.Print <String:Message><cursor>"}

        Editor.AsInTheEditor(Sub() ClassFragments.InsertFragmentCode(item.Fragment, item, Nothing, False))

        Assert.Equal({"Sub Main()", "    Dim strMessage As String", "    strMessage = ""Hello""", "    Debug.Print strMessage", "    ", "End Sub", ""}, Lines(cm))
        Dim startLine, startColumn, endLine, endColumn As Integer
        Editor.Vbe.ActiveCodePane.GetSelection(startLine, startColumn, endLine, endColumn)
        Assert.Equal({4, 27}, {startLine, startColumn})
    End Sub

    ' A call on the host's root class (<Excel.Application>.Union) whose arguments go on past a line continuation: the call
    ' is written bare, as on one line.
    <Fact>
    Public Sub FragmentCallingTheRootClassOverTwoLines_WritesTheCallBare()
        Dim cm = Editor.Start(Code)
        Menus.CaretAndCodeMenu(2, 5)
        Dim item As New MenuItem("Union") With {.Type = MenuItem.MenuItemType.FragmentCode,
            .Fragment = "Set rngAll = <Excel.Application>.Union(rngA, _" & vbCrLf & "    rngB)<cursor>"}

        Editor.AsInTheEditor(Sub() ClassFragments.InsertFragmentCode(item.Fragment, item, Nothing, False))

        Assert.Equal({"Sub Main()", "    Set rngAll = Union(rngA, _", "        rngB)"}, Lines(cm).Take(3))
    End Sub

    <Fact>
    Public Sub LibraryFragmentWithAnInclude_ImportsTheIncludedModuleOnce_AndWrapsTheProcedure()
        Dim cm = Editor.Start(Code & String.Join(vbCrLf, "Sub Other()", "    ", "End Sub", ""))
        Dim components = Editor.Vbe.ActiveVBProject.VBComponents
        Editor.Caret(2, 5)

        Item("Code", "Library", "Error", "Error handling - Log to File").PerformClick()

        Dim main = Lines(cm).TakeWhile(Function(l) l <> "End Sub").ToList()
        Assert.Equal("    On Error GoTo HandleError", main(1))
        Assert.Contains("        LogError ""Module1.Main"", Err.Number, Err.Description", main)
        Assert.Contains("Public Sub LogError(", Editor.Text(components.Item("ErrorLog").CodeModule))

        Editor.Caret(Array.IndexOf(Lines(cm), "Sub Other()") + 2, 5)
        Item("Code", "Library", "Error", "Error handling - Log to File").PerformClick()

        Assert.Contains("        LogError ""Module1.Other"", Err.Number, Err.Description", Lines(cm))
        Assert.Equal({"Module1", "ErrorLog"}, Enumerable.Range(1, components.Count).Select(Function(i) components.Item(i).Name))
    End Sub

    ' A fragment with <top> and <bottom>: its lines between them go in at the caret, and its variable is declared.
    <Fact>
    Public Sub FragmentWithTopAndBottom_InsertsTheMiddleAtTheCaret_AndDeclaresItsVariable()
        Dim cm = Editor.Start(Code)
        Menus.CaretAndCodeMenu(2, 5)
        Dim item As New MenuItem("Timing") With {.Type = MenuItem.MenuItemType.FragmentCode,
            .Fragment = String.Join(vbCrLf, "<Double:Started> = Timer", "<top>", "Debug.Print ""Working""<cursor>", "<bottom>", "Debug.Print Timer - <Double:Started>")}

        Editor.AsInTheEditor(Sub() ClassFragments.InsertFragmentCode(item.Fragment, item, Nothing, False))

        Assert.Equal({"Sub Main()", "    Dim dblStarted As Double", "    dblStarted = Timer", "    Debug.Print ""Working""", "    Debug.Print Timer - dblStarted", "End Sub"},
                     Lines(cm).Where(Function(l) l.Trim().Length > 0))
    End Sub

    ''' <summary>The shipped lessons where the installer unpacks vbalearn.zip: Documents\VBA Learn, returned.</summary>
    Private Shared Function InstallLessons() As String
        Dim lessons = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "VBA Learn")
        Dim shipped = Path.Combine(AppSettings.AppPath, "VBA Learn")
        For Each file In Directory.GetFiles(shipped, "*", SearchOption.AllDirectories)
            Dim target = lessons & file.Substring(shipped.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target, True)
        Next
        Return lessons
    End Function

    ' A double-click on a lesson in the pane's tree (the user's mouse raises NodeMouseDoubleClick).
    <Fact>
    Public Sub LearnVBA_DoubleClickOnALesson_ImportsItsModuleIntoTheProject_AndActivatesIt()
        Dim lessons = InstallLessons()
        Editor.Start(Code)
        Dim shown = Preferences.PreferenceIsTrue(Preferences.ShowLearnVBA)
        Try
            Preferences.SetPreference(Preferences.ShowLearnVBA, True)
            Dim tree = Connect.LearnVBA.TreeViewContentsExplorer
            Dim lesson = tree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "01 First Macro").
                Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "First Macro")

            GetType(TreeView).GetMethod("OnNodeMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(
                tree, {New TreeNodeMouseClickEventArgs(lesson, MouseButtons.Left, 2, 0, 0)})

            Dim active = Editor.Vbe.ActiveCodePane.CodeModule
            Assert.Equal("FirstMacro", active.Parent.Name)
            Assert.Contains("Public Sub HelloWorld()", Editor.Text(active))
            Assert.Equal(2, Editor.Vbe.ActiveVBProject.VBComponents.Count)
        Finally
            Preferences.SetPreference(Preferences.ShowLearnVBA, shown)
            Directory.Delete(lessons, True)
        End Try
    End Sub

    ' A lesson in a folder selected, then a lesson placed at the top of the lessons folder: Exercises imports the one
    ' selected last.
    <Fact>
    Public Sub LearnVBA_ExercisesOfALessonAtTheTop_AfterOneInAFolder_ImportsTheLessonSelectedLast()
        Dim lessons = InstallLessons()
        IO.File.WriteAllText(Path.Combine(lessons, "Extra Lesson.bas"), String.Join(vbCrLf, "Attribute VB_Name = ""ExtraLesson""",
            "Option Explicit", "", "Public Sub Extra()", "End Sub", ""))
        Editor.Start(Code)
        Dim shown = Preferences.PreferenceIsTrue(Preferences.ShowLearnVBA)
        Try
            Preferences.SetPreference(Preferences.ShowLearnVBA, True)
            Dim pane = Connect.LearnVBA
            Dim tree = pane.TreeViewContentsExplorer
            ' The user's clicks (the pane is not on screen here): the tree's AfterSelect and the button's Click raised as
            ' they raise them.
            Dim selectNode = Sub(node As TreeNode) GetType(TreeView).GetMethod("OnAfterSelect", BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(tree, {New TreeViewEventArgs(node, TreeViewAction.ByMouse)})
            selectNode(tree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "01 First Macro").
                Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "First Macro"))
            selectNode(tree.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Extra Lesson"))

            GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pane.ButtonExcercises, {EventArgs.Empty})

            Assert.Equal("ExtraLesson", Editor.Vbe.ActiveCodePane.CodeModule.Parent.Name)
            Assert.Equal({"Module1", "ExtraLesson"}, Editor.Vbe.ActiveVBProject.VBComponents.Cast(Of VBComponent).Select(Function(c) c.Name))
        Finally
            Preferences.SetPreference(Preferences.ShowLearnVBA, shown)
            Directory.Delete(lessons, True)
        End Try
    End Sub

    ' Library > VBA > String > Loop Characters on an empty line: its string marker is bound (a new String, declared), and
    ' its counter is named by the command the fragment calls (@GetPrefix(Long)).
    <Fact>
    Public Sub LibraryFragment_GoesInAtTheCaret_ItsMarkerBound_AndItsCounterNamedByGetPrefix()
        Dim cm = Editor.Start(Code)
        Editor.Caret(2, 5)

        Item("Code", "Library", "VBA", "String", "Loop Characters").PerformClick()

        Assert.Equal({"Sub Main()", "    Dim strText As String: strText = ", "    Dim lngPosition As Long", "    For lngPosition = 1 To Len(strText)",
                      "        Debug.Print Mid$(strText, lngPosition, 1)", "    Next lngPosition", "    ", "End Sub", ""}, Lines(cm))
    End Sub

    ' Create Dictionary adds the reference it needs (<reference Scripting>) as it goes in, so no binding is asked (were it
    ' asked, late binding is answered); it assigns its Dictionary itself: the declaration adds no default instance.
    <Fact>
    Public Sub CreateDictionary_FromTheLibraryMenu_AddsTheScriptingReference_AndCreatesTheDictionaryOnce()
        Dim cm = Editor.Start(Code)
        Editor.Caret(2, 5)
        Dim ask = Preferences.PreferenceIsTrue(Preferences.ChoseEarlyLateBinding)
        Preferences.SetPreference(Preferences.ChoseEarlyLateBinding, True)
        Try
            Using Editor.Answer(Sub(box) Editor.Click(box, "Late Binding"))
                Editor.AsInTheEditor(Sub() Item("Code", "Library", "Scripting", "Create Dictionary").PerformClick())
            End Using
        Finally
            Preferences.SetPreference(Preferences.ChoseEarlyLateBinding, ask)
            Automation.LateBindings.Clear()
        End Try

        Assert.Equal("Scripting", Editor.Vbe.ActiveVBProject.References.Item("Scripting").Name)
        Assert.Equal({"Sub Main()", "    Dim dict As Scripting.Dictionary", "    Set dict = New Scripting.Dictionary"}, Lines(cm).Take(3))
        Assert.Single(Lines(cm), Function(l) l.Contains("New Scripting.Dictionary"))
    End Sub

    ' Library Folder > Add Snippet... starts the snippet editor on the library's own folder with the selected lines, as the
    ' editor receives them (its name is asked there).
    <Fact>
    Public Sub AddSnippet_StartsTheSnippetEditor_OnTheLibraryFolder_WithTheSelectedLines()
        Editor.Start(String.Join(vbCrLf, "Sub Main()", "    MsgBox ""Hi""", "    Beep", "End Sub", ""))
        Editor.Vbe.ActiveCodePane.SetSelection(2, 1, 3, 9)

        Item("Code", "Library Folder", "Add Snippet...").PerformClick()

        Assert.Equal({"/folder", AppSettings.FragmentsFolder, "/text", "    MsgBox ""Hi""[vbCrLf]    Beep"}, SnippetEditorArguments())
    End Sub

    ' The arguments of the snippet editor this process started, as the system hands them to it; the editor is then closed.
    Private Shared Function SnippetEditorArguments() As String()
        Dim parent = "PPid:" & vbTab & Diagnostics.Process.GetCurrentProcess().Id
        Dim until = DateTime.Now.AddSeconds(10)
        Do
            For Each folder In Directory.GetDirectories("/proc")
                Try
                    Dim argv = File.ReadAllText(Path.Combine(folder, "cmdline")).Split(ChrW(0))
                    Dim program = Array.FindIndex(argv, Function(a) a.EndsWith("vbafragmenteditor.exe"))
                    If program < 0 OrElse Not File.ReadAllLines(Path.Combine(folder, "status")).Contains(parent) Then Continue For
                    Diagnostics.Process.GetProcessById(CInt(Path.GetFileName(folder))).Kill()
                    Return argv.Skip(program + 1).Where(Function(a) a <> "").ToArray()
                Catch ex As IOException ' a process that ended meanwhile
                End Try
            Next
            Threading.Thread.Sleep(100)
        Loop While DateTime.Now < until
        Return Nothing
    End Function
End Class

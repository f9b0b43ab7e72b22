Imports System.Reflection
Imports System.Xml.Linq

' The macro commands of the menu XML (Code > Tools > Macros), run on the host application's own controls
' (RibbonHelper.ExecuteOfficeButton), and the Macro Creator (Code > Builders): the Excel or Word stand-in is the running
' application, as in OfficeApplicationTests.
Public Class MacroTests
    Implements IDisposable

    Private Shared ReadOnly Instance As FieldInfo = GetType(ApplicationExt).GetField("_instance", BindingFlags.NonPublic Or BindingFlags.Static)
    Private _previousInstance As Object
    Private _previousApplication As ApplicationExt
    Private ReadOnly _dataFile As String = Path.GetTempFileName()
    Private _application As OfficeApps.OfficeApplication

    ''' <summary>
    ''' The application with its documents (registered as running), the editor with their projects and the add-in; then
    ''' the add-in's ApplicationExt made as outside a test runner, where it attaches the running application.
    ''' </summary>
    Private Function Start(appName As String, contents As XElement, Optional code As String = "") As CodeModule
        If CodeContext.Office.ThisApplication Is Nothing Then Editor.Start()
        _previousInstance = Instance.GetValue(Nothing)
        _previousApplication = CodeContext.Office.ThisApplication
        Call New XDocument(New XElement("Office", contents)).Save(_dataFile)
        _application = OfficeApps.OfficeApplication.Start(appName, _dataFile)
        Instance.SetValue(Nothing, Nothing)
        CodeContext.Office.ThisApplication = Nothing
        Dim cm = Editor.Start(code, appName)
        ' The documents' projects with their document modules as the host opens them; the editor's project is the active document's.
        For Each document In _application.CodeDocuments()
            document.VBProject = If(document Is _application.ActiveCodeDocument, Editor.Vbe.ActiveVBProject, Editor.Vbe.VBProjects.Add(document.ProjectName))
            document.VBProject.FileName = document.FullName
            For Each docModule In document.DocumentModules()
                Dim component = DirectCast(document.VBProject, VBProject).VBComponents.Add(vbext_ComponentType.vbext_ct_Document)
                component.Name = docModule.CodeName
                For Each prop In docModule.Properties
                    component.Properties.Add(prop.Key, prop.Value)
                Next
            Next
        Next
        Instance.SetValue(Nothing, Nothing)
        Editor.AsInTheEditor(Sub() CodeContext.Office.ThisApplication = ApplicationExt.GetInstance())
        Return cm
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
        _application?.Quit()
        Instance.SetValue(Nothing, _previousInstance)
        CodeContext.Office.ThisApplication = _previousApplication
        File.Delete(_dataFile)
    End Sub

    Private Shared Function Modules() As IEnumerable(Of String)
        Return From c In Editor.Vbe.ActiveVBProject.VBComponents.Cast(Of VBComponent)() Select Editor.Text(c.CodeModule)
    End Function

    <Fact>
    Public Sub RecordMacro_StartsTheHostsRecorder_AndStopRecording_EndsIt()
        Start("Excel", <Excel><Workbook Name="Book1.xlsm"/></Excel>)

        Item("Code", "Tools", "Macros", "Record Macro").PerformClick()

        Assert.True(_application.Recording)
        Assert.Contains("Sub Macro1()" & vbCrLf & "'" & vbCrLf & "' Macro1 Macro" & vbCrLf & "'" & vbCrLf & vbCrLf & "End Sub", Modules())
        Assert.True(RibbonHelper.StopRecordingAllowed())

        Item("Code", "Tools", "Macros", "Stop Recording").PerformClick()

        Assert.False(_application.Recording)
        Assert.True(RibbonHelper.StartRecordingAllowed())
    End Sub

    ''' <summary>View Macros opens the host's Macros dialog; its Run runs the macro chosen there.</summary>
    <Fact>
    Public Sub ViewMacros_OpensTheHostsMacrosDialog_WhoseRunRunsTheChosenMacro()
        Start("Excel", <Excel><Workbook Name="Book1.xlsm"/></Excel>, "Sub Totals()" & vbCrLf & "End Sub")
        Dim ran As String = Nothing
        AddHandler _application.MacroRun, Sub(macro) ran = macro
        Editor.Answer(Sub(box) Editor.Click(box, "Run"))

        Item("Code", "Tools", "Macros", "View Macros").PerformClick()

        Assert.Equal("'Book1.xlsm'!Module1.Totals", ran)
    End Sub

    <Fact>
    Public Sub MacroCreator_Word_RefusesAnIllegalName_ThenWritesTheMacroIntoTheDocument_BindsItsKeyThere_AndAddsItsButton()
        Start("Word", <Word><Document Name="Report.docm"/></Word>)
        AnswerMacroCreator("Grand Total", Sub(d)
                                              d.TextBoxName.Text = "Totals"
                                              d.TextBoxDescription.Text = "Sums the columns"
                                              KeyDown(d.TextBoxKey, Keys.Control Or Keys.Shift Or Keys.K)
                                              d.TextBoxButton.Text = "Sum up"
                                          End Sub)

        Item("Code", "Builders", "Macro Creator...").PerformClick()

        Assert.Equal(("Normal Template|This Document|New Document", "This Document", "Macro Creator: Name is not valid!", True, ""), Offered())
        Assert.Equal(String.Join(vbCrLf, "Sub Totals()", "'", "' Totals Macro", "' Sums the columns", "'", "' Keyboard Shortcut: Ctrl+Shift+K", "'", vbTab, "End Sub"),
                     Editor.Text(Editor.Vbe.ActiveVBProject.VBComponents.Item("Module1").CodeModule))
        Dim document = DirectCast(_application, OfficeApps.Word.Application).Documents("Report.docm")
        Dim binding = Assert.Single(document.KeyBindings.Cast(Of OfficeApps.Word.KeyBinding)())
        Assert.Equal(("Totals", 512 + 256 + AscW("K"c)), (binding.Command, binding.KeyCode))
        Dim button = Assert.Single(document.InlineShapes.Cast(Of OfficeApps.Word.InlineShape)()).OLEFormat.Object
        Assert.Equal(("Sum up", "btnSum_Up"), (button.Caption, button.Name))
        Assert.Equal(String.Join(vbCrLf, "Private Sub btnSum_Up_Click()", "   Totals", "End Sub"),
                     Editor.Text(Editor.Vbe.ActiveVBProject.VBComponents.Item("ThisDocument").CodeModule))
    End Sub

    ''' <summary>The Normal template chosen as the store: the macro goes into a module of the template.</summary>
    <Fact>
    Public Sub MacroCreator_Word_NormalTemplate_WritesTheMacroIntoTheTemplate()
        Start("Word", <Word><Document Name="Report.docm"/></Word>)
        Dim warning As IDisposable = Nothing

        CreateTotals(Sub(d)
                         d.ComboBoxStore.SelectedIndex = 0
                         warning = Editor.Answer(Sub(message) message.Close()) ' the "Can't get VBProject" warning, were it shown
                     End Sub)
        warning.Dispose()

        Dim normal = Editor.Vbe.VBProjects.Cast(Of VBProject)().Single(Function(p) p.Name = "Normal")
        Assert.Contains(normal.VBComponents.Cast(Of VBComponent)(), Function(c) Editor.Text(c.CodeModule).StartsWith("Sub Totals()"))
    End Sub

    ''' <summary>Two documents open, each offered by its file name: the key is bound in the one chosen.</summary>
    <Fact>
    Public Sub MacroCreator_Word_TwoDocuments_BindsTheKeyInTheChosenOne()
        Start("Word", <Word><Document Name="A.docm"/><Document Name="B.docm"/></Word>)

        CreateTotals(Sub(d)
                         d.ComboBoxStore.Text = "A.docm"
                         KeyDown(d.TextBoxKey, Keys.Control Or Keys.Shift Or Keys.K)
                     End Sub)

        Dim document = DirectCast(_application, OfficeApps.Word.Application).Documents("A.docm")
        Assert.Equal("Totals", Assert.Single(document.KeyBindings.Cast(Of OfficeApps.Word.KeyBinding)()).Command)
    End Sub

    ''' <summary>Ctrl+Shift or Alt+Ctrl with a letter, as the keyboard sends them: the key, then its control character.</summary>
    <Fact>
    Public Sub MacroCreator_Word_CtrlShiftOrAltCtrlWithALetter_ShowsTheseModifiers()
        Start("Word", <Word><Document Name="Report.docm"/></Word>)
        Dim shown As New List(Of String)
        Editor.Answer(Sub(box)
                          Dim d = DirectCast(box, DialogMacroCreator)
                          For Each modifiers In {Keys.Control Or Keys.Shift, Keys.Alt Or Keys.Control}
                              KeyDown(d.TextBoxKey, modifiers Or Keys.K)
                              KeyPress(d.TextBoxKey, ChrW(11))
                              shown.Add(d.LabelCtrlKey.Text & d.TextBoxKey.Text)
                          Next
                          Editor.Click(d, "Cancel")
                      End Sub)

        Item("Code", "Builders", "Macro Creator...").PerformClick()

        Assert.Equal({"Ctrl+Shift+K", "Alt+Ctrl+K"}, shown)
    End Sub

    ''' <summary>A letter typed alone is shown as Ctrl and the letter, and bound so.</summary>
    <Fact>
    Public Sub MacroCreator_Word_ALetterTypedAlone_IsBoundWithCtrl_AsTheLabelShows()
        Start("Word", <Word><Document Name="Report.docm"/></Word>)
        Dim shown As String = Nothing

        CreateTotals(Sub(d)
                         KeyDown(d.TextBoxKey, Keys.K)
                         KeyPress(d.TextBoxKey, "k"c)
                         d.TextBoxKey.Text = "k"
                         shown = d.LabelCtrlKey.Text & d.TextBoxKey.Text
                     End Sub)

        Dim binding = Assert.Single(DirectCast(_application, OfficeApps.Word.Application).Documents("Report.docm").KeyBindings.Cast(Of OfficeApps.Word.KeyBinding)())
        Assert.Equal(("Ctrl+k", "Totals", 512 + AscW("K"c)), (shown, binding.Command, binding.KeyCode))
    End Sub

    <Fact>
    Public Sub MacroCreator_Excel_RefusesANameInUse_ThenWritesTheMacroIntoThisWorkbook_ExcelKeepsItsShortcut_AndTheSheetItsButton()
        Const Code = "Sub Totals()" & vbCrLf & "End Sub"
        Dim cm = Start("Excel", <Excel><Workbook Name="Book1.xlsm"/></Excel>, Code)
        AnswerMacroCreator("Totals", Sub(d)
                                         d.TextBoxName.Text = "GrandTotals"
                                         d.TextBoxKey.Text = "k"
                                         d.TextBoxButton.Text = "Total"
                                     End Sub)

        Item("Code", "Builders", "Macro Creator...").PerformClick()

        Assert.Equal(("Personal Macro Workbook|This Workbook|New Workbook", "This Workbook", "Macro Creator: Name already in use!", True, Code), Offered())
        Assert.Equal(Code & vbCrLf & String.Join(vbCrLf, "Sub GrandTotals()", "'", "' GrandTotals Macro", "'", "' Keyboard Shortcut: Ctrl+k", "'", vbTab, "End Sub"),
                     Editor.Text(cm))
        Dim excel = DirectCast(_application, OfficeApps.Excel.Application)
        Assert.Equal("'Book1.xlsm'!GrandTotals", excel.ShortcutKeys("k"))
        Dim button = Assert.Single(excel.ActiveSheet.OLEObjects.Cast(Of OfficeApps.Excel.OLEObject)())
        Assert.Equal(("Forms.CommandButton.1", "Total", "btnTotal"), (button.ProgID, button.Caption, button.Name))
        Assert.Equal(String.Join(vbCrLf, "Private Sub btnTotal_Click()", "   GrandTotals", "End Sub"),
                     Editor.Text(Editor.Vbe.ActiveVBProject.VBComponents.Item("Sheet1").CodeModule))
    End Sub

    ''' <summary>A key typed in uppercase, then replaced by its lowercase letter: Ctrl alone, as the label shows.</summary>
    <Fact>
    Public Sub MacroCreator_Excel_AKeyChangedToLowercase_IsCtrlAndTheKey()
        Dim cm = Start("Excel", <Excel><Workbook Name="Book1.xlsm"/></Excel>)

        CreateTotals(Sub(d)
                         d.TextBoxKey.Text = "K"
                         d.TextBoxKey.Text = "k"
                     End Sub)

        Assert.Contains("' Keyboard Shortcut: Ctrl+k" & vbCrLf, Editor.Text(cm))
    End Sub

    Private _stores As String(), _store, _refused, _textAfterRefusal As String, _stillOpen As Boolean

    ''' <summary>The stores offered, the one chosen, the refusal shown, the dialog still open then, the code then.</summary>
    Private Function Offered() As (String, String, String, Boolean, String)
        Return (String.Join("|", _stores), _store, _refused, _stillOpen, _textAfterRefusal)
    End Function

    ''' <summary>
    ''' What the user does in the Macro Creator: a name that is refused first (its message box answered), then the
    ''' macro's entries, and OK. What the dialog offered and showed is kept in the fields above.
    ''' </summary>
    Private Sub AnswerMacroCreator(refusedName As String, fill As Action(Of DialogMacroCreator))
        Editor.Answer(Sub(box)
                          Dim d = DirectCast(box, DialogMacroCreator)
                          _stores = d.ComboBoxStore.Items.Cast(Of String)().ToArray()
                          _store = d.MacroStore
                          d.TextBoxName.Text = refusedName
                          Editor.Answer(Sub(message)
                                            _refused = Editor.Shown(message)
                                            Editor.Click(message, "OK")
                                        End Sub)
                          Editor.Click(d, "OK")
                          _stillOpen = d.Visible AndAlso d.DialogResult = DialogResult.None
                          _textAfterRefusal = String.Join("", Modules())
                          fill(d)
                          Editor.Click(d, "OK")
                      End Sub)
    End Sub

    ''' <summary>The Macro Creator run and answered: the name Totals, the entries that fill makes, and OK.</summary>
    Private Sub CreateTotals(fill As Action(Of DialogMacroCreator))
        Editor.Answer(Sub(box)
                          Dim d = DirectCast(box, DialogMacroCreator)
                          d.TextBoxName.Text = "Totals"
                          fill(d)
                          Editor.Click(d, "OK")
                      End Sub)
        Item("Code", "Builders", "Macro Creator...").PerformClick()
    End Sub

    ''' <summary>A key pressed in the control, as the user presses it.</summary>
    Private Shared Sub KeyDown(control As Control, keyData As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {New KeyEventArgs(keyData)})
    End Sub

    ''' <summary>The character that a key pressed in the control gives.</summary>
    Private Shared Sub KeyPress(control As Control, keyChar As Char)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {New KeyPressEventArgs(keyChar)})
    End Sub
End Class

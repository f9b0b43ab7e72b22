' The Code Builder tool window (Connect.CodeBuilderToolWindowCreate, as the ShowCodeBuilder preference creates it),
' shown in the editor's window as the host shows it: a tab's fields filled in code, the button the tab's insert hangs on clicked,
' and the module text the stand-in editor holds afterwards.
Public Class CodeBuilderTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Option Explicit",
        "",
        "Sub Main()",
        "    Dim strName As String",
        "    ",
        "End Sub")

    ''' <summary>
    ''' Set only by StartBuilder, so Dispose uses ?. for a test that never created it.
    ''' </summary>
    Private _form As Form

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The editor is stopped before the host form is disposed; xUnit calls Dispose once for
        ' each test instance.
        Editor.Stop()
        _form?.Dispose()
    End Sub

    ''' <summary>Module1 holding Code; the Code Builder window created and shown on the given tab; the caret at
    ''' line/column, read by the window's 400 ms timer.</summary>
    Private Function StartBuilder(tab As ControlCodeBuilder.TabPageIndex, line As Integer, column As Integer) As ControlCodeBuilder
        Editor.Start(Code)
        Connect.CodeBuilderToolWindowCreate()
        _form = New Form()
        ' The tool window's control is hosted on a plain form, which the next line registers as
        ' the editor's main window.
        _form.Controls.Add(Connect.CodeBuilderToolWindow.Control)
        Editor.Vbe.MainWindow.Control = _form ' the editor's window, as the host makes it
        _form.Show()
        _form.Activate()
        ' The tab is chosen before the caret is placed, so the timer ticks in CaretRead read the
        ' caret with that tab already showing.
        Connect.CodeBuilder.SelectTab(tab)
        CaretRead(line, column)
        Return Connect.CodeBuilder
    End Function

    ''' <summary>The caret put as a click puts it; the window's timer ticks meanwhile.</summary>
    Private Shared Sub CaretRead(line As Integer, column As Integer)
        Editor.Caret(line, column)
        ' 900 ms leaves room for at least two ticks of the window's 400 ms timer after the caret
        ' moves.
        Dim until = DateTime.Now.AddMilliseconds(900)
        While DateTime.Now < until
            ' DoEvents pumps the message queue so the WinForms timer can fire on this thread; the
            ' 20 ms sleep keeps the loop from spinning.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function Caret() As Integer()
        Dim sl, sc, el, ec As Integer
        ' Only the selection's start line and column are returned; the end values are discarded,
        ' and the tests check just the line.
        Editor.Vbe.ActiveCodePane.GetSelection(sl, sc, el, ec)
        Return {sl, sc}
    End Function

    ''' <summary>
    ''' The rule line of the comment header, compared against lines trimmed at the end only, so its
    ''' four-space indent counts.
    ''' </summary>
    Private Shared ReadOnly Dashes As String = "    '" & New String("-"c, 78)

    <Fact>
    Public Sub SubTab_InsertsAFunction_WithCommentHeader_ErrorHandler_AndReturnStatement()
        Dim pane = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageProcedure, 6, 1).PaneCodeBuilder
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule

        pane.txtName.Text = "Twice"
        pane.lbxTypes.Text = "Long"
        pane.chkComments.Checked = True
        pane.cboErrorHandler.Text = "MsgBox"
        pane.chkAddReturnStatement.Checked = True
        pane.RefreshPane()
        pane.cmdInsert.PerformClick()

        Assert.Equal({"End Sub", "Function Twice() As Long", Dashes, "    ' Purpose   :", Dashes,
                      "    On Error GoTo HandleError", "", "HandleExit:", "    Twice =", "    Exit Function",
                      "HandleError:", "    MsgBox Err.Description, vbExclamation, ""Twice""", "    Resume HandleExit", "End Function"},
                     Lines(cm).Skip(5).Select(Function(l) l.TrimEnd()))
        Assert.Equal(14, Caret()(0))
    End Sub

    <Fact>
    Public Sub SubTab_InsertsASubWithAnErrorHandler_TheCaretInItsBody()
        Dim pane = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageProcedure, 6, 1).PaneCodeBuilder
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule

        pane.txtName.Text = "Tidy"
        pane.cboErrorHandler.Text = "Debug.Print"
        pane.RefreshPane()
        pane.cmdInsert.PerformClick()

        Assert.Equal({"Sub Tidy()", "    On Error GoTo HandleError", "", "HandleExit:", "    Exit Sub", "HandleError:",
                      "    Debug.Print ""Module1.Tidy: "" & Err.Number & "" "" & Err.Description", "    Resume HandleExit", "End Sub"},
                     Lines(cm).Skip(6).Select(Function(l) l.TrimEnd()))
        Assert.Equal(9, Caret()(0))
    End Sub

    <Fact>
    Public Sub PropertyTab_InsertsGetAndLet_AndTheBackingVariable()
        Dim pane = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageProperty, 6, 1).PaneCodeBuilder
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule

        pane.txtName.Text = "Total"
        pane.lbxTypes.Text = "Long"
        pane.RefreshPane()
        pane.btnInsert.PerformClick()

        ' The backing variable goes in right after Option Explicit, pushing every later line down
        ' by one.
        Assert.Equal({"Option Explicit", "Private mlngTotal As Long", ""}, Lines(cm).Take(3))
        Assert.Equal({"End Sub", "Property Get Total() As Long", "Total = mlngTotal", "End Property",
                      "Property Let Total(rData As Long)", "mlngTotal = rData", "End Property"},
                     Lines(cm).Skip(6).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub VariableTab_DeclaresTheVariableAtTheTopOfTheProcedure()
        Dim pane = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageVariable, 5, 5).PaneCodeBuilder
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule
        ' Main now holds a declaration, an assignment and a blank line at 6; the caret is read
        ' again because the lines changed after StartBuilder.
        cm.ReplaceLine(5, "    strName = ""x""")
        cm.InsertLines(6, "    ")
        CaretRead(6, 5)

        pane.txtName.Text = "count"
        pane.lbxTypes.Text = "Long"
        Assert.True(pane.chkAddToTop.Checked)
        pane.RefreshPane()
        pane.btnInsert.PerformClick()

        ' "Top" here means below the existing Dim, ahead of the first statement; the new Dim
        ' carries its own zero assignment.
        Assert.Equal({"Sub Main()", "    Dim strName As String", "    Dim count As Long: count = 0", "    strName = ""x""", "    ", "End Sub"},
                     Lines(cm).Skip(2))
    End Sub

    ' A Collection with no name, added at the end of a declaration line: its Set statement names the new variable. On a
    ' line of only "Friend" (a scope word the tab takes, but no line it declares on) it writes nothing.
    <Fact>
    Public Sub VariableTab_ACollection_IsTheVariableItsSetNames_AndLeavesALineItCannotDeclareOn()
        Dim pane = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageVariable, 5, 5).PaneCodeBuilder
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule
        cm.ReplaceLine(5, "    Friend")

        For Each line In {4, 5}
            ' Length + 1 puts the caret just past the last character, at the end of the line.
            CaretRead(line, cm.Lines(line, 1).Length + 1)
            pane.txtName.Text = If(line = 4, "", "items")
            pane.txtType.Text = "Collection"
            pane.chkAddToTop.Checked = False
            pane.RefreshPane()
            pane.btnInsert.PerformClick()
        Next

        Assert.Equal({"    Dim strName As String, col As Collection: Set col= New Collection", "    Friend"}, Lines(cm).Skip(3).Take(2))
    End Sub

    <Fact>
    Public Sub IfTab_InsertsAnIfElseIfBlock_WithTheConditionFromTheList()
        Dim builder = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageIf, 5, 5)
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule

        builder.lstConditions.SelectedItem = "IsNumeric()"
        builder.btn2.PerformClick()

        Assert.Equal({"    Dim strName As String", "    If IsNumeric() Then", "", "    ElseIf Then", "", "    End If", "End Sub"},
                     Lines(cm).Skip(3).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub SubTab_RefusesAnEmptyName()
        Dim pane = StartBuilder(ControlCodeBuilder.TabPageIndex.TabPageProcedure, 6, 1).PaneCodeBuilder
        Dim cm = Editor.Vbe.ActiveCodePane.CodeModule

        pane.txtName.Text = ""
        pane.lbxTypes.Text = "Long"
        pane.RefreshPane()
        pane.cmdInsert.PerformClick()

        ' With an empty name, RefreshPane leaves the insert button disabled, and the module text
        ' matches Code exactly.
        Assert.False(pane.cmdInsert.Enabled)
        Assert.Equal(Code, Editor.Text(cm))
    End Sub
End Class

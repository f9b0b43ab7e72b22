' Menus raised by typing: keys typed into the stand-in editor's code pane go through the message filters of the
' application's message loop (Application.FilterMessage), where Connect's key handler watches them.
Public Class TypingMenuTests
    Implements IDisposable

    Private Const WM_KEYDOWN As Integer = &H100, WM_KEYUP As Integer = &H101, WM_CHAR As Integer = &H102

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Sub Main()",
        "    Dim ws As Worksheet",
        "    Dim x As Boolean",
        "    ",
        "End Sub")

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each menu In AppToolbar.OpenedContextMenu.ToList()
            menu.Close()
        Next
        Editor.Stop()
    End Sub

    ''' <summary>
    ''' Types text as the user does: key down, its character (into the code pane, or into the text box that shows
    ''' the active window), key up. While a menu is open, it takes the keys.
    ''' </summary>
    Friend Shared Sub Type(text As String, Optional box As TextBox = Nothing)
        For Each c In text
            If AppToolbar.OpenedContextMenu.Count > 0 Then Continue For
            Dim key As Keys = If(c = "."c, Keys.OemPeriod, If(c = "="c, Keys.Oemplus, CType(AscW(Char.ToUpper(c)), Keys)))
            Dim hwnd As New IntPtr(Editor.Vbe.ActiveWindow.HWnd)
            If Application.FilterMessage(Message.Create(hwnd, WM_KEYDOWN, New IntPtr(key), IntPtr.Zero)) Then Continue For
            If Not Application.FilterMessage(Message.Create(hwnd, WM_CHAR, New IntPtr(AscW(c)), IntPtr.Zero)) Then
                If box Is Nothing Then Editor.Vbe.ActiveCodePane.ReplaceSelection(c) Else box.SelectedText = c
            End If
            Application.FilterMessage(Message.Create(hwnd, WM_KEYUP, New IntPtr(key), IntPtr.Zero))
        Next
    End Sub

    ''' <summary>The captions of the menu that typing opened.</summary>
    Private Shared Function ShownMenu() As List(Of String)
        Dim menu = Assert.Single(AppToolbar.OpenedContextMenu)
        Assert.True(menu.Visible)
        Return menu.Items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text.Replace("&", "")).ToList()
    End Function

    <Fact>
    Public Sub TypingDot_AfterAWorksheetVariable_ShowsTheMembersOfWorksheet()
        Editor.Start(Code)
        Editor.Caret(4, 5)

        Type("ws.")

        ' At the start of a statement: the properties of Worksheet that can be set.
        Dim items = ShownMenu()
        Assert.Contains("Name", items)
        Assert.Contains("Visible", items)
        Assert.DoesNotContain("Index", items)
    End Sub

    <Fact>
    Public Sub TypingEquals_AfterABooleanVariable_OffersTrueAndFalse_APickGoesIn()
        Dim cm = Editor.Start(Code)
        Editor.Caret(4, 5)

        Type("x = ")

        Dim items = ShownMenu()
        Assert.Contains("True", items)
        Assert.Contains("False", items)
        AppToolbar.OpenedContextMenu.Single().Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text.Replace("&", "") = "False").PerformClick()
        Assert.Equal("x =False", cm.Lines(4, 1).Trim())
    End Sub

    <Fact>
    Public Sub TypingEquals_AfterANamedArgumentOfAVariablePropertyMethodCall_OffersTheArgumentsValues()
        Dim cm = Editor.Start(Code)
        cm.ReplaceLine(4, "    ws.UsedRange.Find MatchCase:")
        Editor.Caret(4, 33)

        Type("=")

        ' MatchCase is a Boolean argument of Range.Find, the class that UsedRange of the Worksheet returns.
        Dim items = ShownMenu()
        Assert.Contains("True", items)
        Assert.Contains("False", items)
    End Sub

    <Fact>
    Public Sub TypingEquals_AfterABooleanVariable_WhenTheVariablesEndTheMenu_ShowsNotAfterThem()
        ' PowerPoint's active objects offer no Boolean member here, so the Boolean variables are the menu's last items.
        Editor.Start(String.Join(vbCrLf, "Sub Main()", "    Dim b As Boolean", "    Dim c As Boolean", "    ", "End Sub"), "PowerPoint")
        Dim previousApplication = CodeContext.Office.ThisApplication
        CodeContext.Office.ThisApplication = New PowerPointApplicationExt()
        Try
            Editor.Caret(4, 5)

            Type("b = ")

            Dim items = ShownMenu()
            Assert.Equal({"b", "c", "Not"}, items.SkipWhile(Function(i) i <> "b").Take(3))
        Finally
            CodeContext.Office.ThisApplication = previousApplication
        End Try
    End Sub

    <Fact>
    Public Sub TypingASignalWordAloneOnALine_OpensItsMenu()
        Editor.Start(Code)
        Editor.Caret(4, 5)

        Type("Dim ")

        Dim items = ShownMenu()
        Assert.Contains("String", items)
        Assert.Contains("Boolean", items)
    End Sub

    <Fact>
    Public Sub TypingP_OnAnEmptyLineOutsideProcedures_ShowsTheProcedureMenu_ClosingItTypesTheLetterBack()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Option Explicit", "", "Sub Main()", "End Sub"))
        Editor.Caret(2, 1)

        Type("P")

        Dim items = ShownMenu()
        Assert.Contains("Sub", items)
        Assert.Contains("Function", items)
        Assert.Equal("", cm.Lines(2, 1))
        AppToolbar.OpenedContextMenu.Single().Close()
        Assert.Equal("P", cm.Lines(2, 1))
    End Sub

    <Fact>
    Public Sub TypingDot_InTheImmediateWindow_ShowsTheMembersOfTheActiveObject()
        Editor.Start(Code)
        Using form As New Form(), box As New TextBox()
            form.Controls.Add(box)
            form.Show()
            Dim immediate = Editor.Vbe.Windows.Item("Immediate")
            immediate.Control = box
            immediate.SetFocus()

            Type("?ActiveSheet.", box)

            Dim items = ShownMenu()
            Assert.Contains("Activate", items)
            Assert.Contains("Calculate", items)
            AppToolbar.OpenedContextMenu.Single().Close()
        End Using
    End Sub

    <Fact>
    Public Sub WithDisableHotkeys_TypingOpensNoMenu()
        Editor.Start(Code)
        Preferences.SetPreference(Preferences.DisableHotkeys, True, True, True)
        Try
            Editor.Start(Code)
            Editor.Caret(4, 5)

            Type("ws.")

            Assert.Empty(AppToolbar.OpenedContextMenu)
            Assert.Equal("    ws.", Editor.Vbe.ActiveCodePane.CodeModule.Lines(4, 1))
        Finally
            Preferences.SetPreference(Preferences.DisableHotkeys, False, True, True)
        End Try
    End Sub
End Class

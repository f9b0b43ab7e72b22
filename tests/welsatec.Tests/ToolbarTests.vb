Imports System.Xml.Linq

''' <summary>
''' Opens the add-in's menus as a user does: a click on a toolbar button of the stand-in editor, then on each popup
''' along the path; and finds the button behind a menu item.
''' </summary>
Friend Module Menus
    Friend Function ToolbarXml() As XElement
        Return XDocument.Load(Path.Combine(AppSettings.AppPath, "welsatec.xml")).Root
    End Function

    Friend Function Bar() As Microsoft.Office.Core.CommandBar
        Return Editor.Vbe.CommandBars(ToolbarXml().@n)
    End Function

    ''' <summary>Clicks the toolbar button path(0), then opens each item along the path (the last one too).</summary>
    Friend Function Item(ParamArray path As String()) As ToolStripMenuItem
        QuickMenu.LastButtonMenu?.MenuStrip?.Close() ' a menu left open would not be built again
        Bar().Controls(path(0)).Execute()
        Dim items As ToolStripItemCollection = QuickMenu.LastButtonMenu.MenuStrip.Items
        Dim found As ToolStripMenuItem = Nothing
        For i = 1 To path.Length - 1
            found = Find(items, path(i))
            found.ShowDropDown()
            items = found.DropDownItems
        Next
        Return found
    End Function

    ''' <summary>Clicks the menu item along path; in the box it opens, fill does what the user does, then OK is clicked.</summary>
    Friend Sub Build(Of T As Form)(path As String(), fill As Action(Of T))
        Editor.Answer(Sub(box)
                          fill(DirectCast(box, T))
                          Editor.Click(box, "OK")
                      End Sub)
        Item(path).PerformClick()
    End Sub

    ''' <summary>Puts the caret as a click in the code pane does, then opens the toolbar's Code menu, which reads it.</summary>
    Friend Sub CaretAndCodeMenu(line As Integer, column As Integer)
        Editor.Caret(line, column)
        Item("Code")
    End Sub

    Friend Function Find(items As ToolStripItemCollection, caption As String) As ToolStripMenuItem
        Dim found = items.OfType(Of ToolStripMenuItem).FirstOrDefault(Function(m) m.Text.Replace("&", "") = caption)
        Assert.True(found IsNot Nothing, "no menu item " & caption & " among: " & String.Join(", ", items.OfType(Of ToolStripItem).Select(Function(m) m.Text)))
        Return found
    End Function

    Friend Function Captions(items As ToolStripItemCollection) As List(Of String)
        Return items.OfType(Of ToolStripMenuItem).Where(Function(m) m.Available).Select(Function(m) m.Text.Replace("&", "")).ToList()
    End Function
End Module

' The add-in's toolbar built from welsatec.xml on the stand-in editor, its menus and the recently used items.
Public Class ToolbarTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Sub Main()",
        "    Dim total As Long",
        "    ",
        "    total = 1",
        "End Sub",
        "",
        "Sub Other()",
        "End Sub")

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub Bar_HoldsOneControlPerTopLevelElement_ItsMenuButtonsOpenTheirMenus()
        Editor.Start(Code)
        Editor.Caret(3, 5)

        Dim controls = Bar().Controls.Cast(Of Microsoft.Office.Core.CommandBarControl).Select(Function(c) c.Caption).ToList()

        Assert.Equal(ToolbarXml().Elements.Count, controls.Count)
        Assert.Equal({"C&omment", "&Uncomment", "&Code", "&Excel", "&Recent"}, controls)
        For Each menuButton In {"Code", "Excel"}
            Bar().Controls(menuButton).Execute()
            Assert.NotEmpty(Captions(QuickMenu.LastButtonMenu.MenuStrip.Items))
        Next
    End Sub

    <Fact>
    Public Sub OpeningAMenu_BuildsItsItemsFromTheXml_HidingThoseWhoseRuleFails()
        Editor.Start(Code)
        Editor.Caret(3, 5)

        Dim declareMenu = Item("Code", "Declare")
        Dim xmlCaptions = ToolbarXml().Elements("cbp").Single(Function(e) e.@cap = "&Code").Elements.
            Where(Function(e) e.@cap IsNot Nothing).Select(Function(e) e.@cap.Replace("&", "")).ToList()
        Dim menu = QuickMenu.LastButtonMenu.MenuStrip.Items

        Assert.Equal(xmlCaptions, menu.OfType(Of ToolStripMenuItem).Select(Function(m) m.Text.Replace("&", "")).ToList())
        Assert.False(Find(menu, "Last Position").Available) ' no recently used item yet
        ' inside a procedure: variables, no Sub
        Assert.Equal({"Variable", "Array", "Constant"}, Captions(declareMenu.DropDownItems).Take(3))
        Assert.DoesNotContain("Sub", Captions(declareMenu.DropDownItems))

        Editor.Caret(6, 1) ' between the procedures
        declareMenu = Item("Code", "Declare")

        Assert.Contains("Sub", Captions(declareMenu.DropDownItems))
    End Sub

    <Fact>
    Public Sub ExecuteCommandButton_CallsItsCommand_CommentingAndUncommentingTheSelectedLines()
        Dim cm = Editor.Start(Code)
        Editor.Vbe.ActiveCodePane.SetSelection(2, 1, 4, 14)

        Bar().Controls("Comment").Execute()

        Assert.Equal({"'    Dim total As Long", "'    ", "'    total = 1"}, cm.Lines(2, 3).Split({vbCrLf}, StringSplitOptions.None))

        Bar().Controls("Uncomment").Execute()

        Assert.Equal(Code.TrimEnd(), Editor.Text(cm).TrimEnd())
    End Sub

    <Fact>
    Public Sub RecentItem_ReopensItsMenuPath_AndSelectsTheItemWithoutRunningIt()
        Dim cm = Editor.Start(Code)
        Editor.Caret(3, 5)
        Item("Code", "Declare", "Variable").PerformClick()
        Dim afterClick = Editor.Text(cm)
        QuickMenu.LastButtonMenu.MenuStrip.Close()

        Assert.Equal(1, AppToolbar.QuickMenu.Items.Count)
        AppToolbar.QuickMenu.LastPosition(AppToolbar.QuickMenu.Items(0))

        Dim declareMenu = Find(QuickMenu.LastButtonMenu.MenuStrip.Items, "Declare")
        Assert.True(Find(declareMenu.DropDownItems, "Variable").Selected)
        Assert.Equal(afterClick, Editor.Text(cm))
        Assert.True(Find(QuickMenu.LastButtonMenu.MenuStrip.Items, "Last Position").Available)
    End Sub

    <Fact>
    Public Sub HoveringItems_ShowsTheCodeOfEachInTheTooltip_TimeAfterTime()
        Editor.Start(Code)
        Editor.Caret(3, 5)
        Dim insertMenu = Item("Code", "Insert")
        Dim tip = AppToolbar.MenuToolTip

        For Each caption In {"Error Handler", "MsgBox", "Error Handler"}
            Dim menuItem = Find(insertMenu.DropDownItems, caption)
            GetType(ToolStripItem).GetMethod("OnMouseHover", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(menuItem, {EventArgs.Empty}) ' the mouse rests on the item
            Application.DoEvents()

            Assert.True(tip.Visible AndAlso tip.Content.Visible, caption)
            Assert.Contains(If(caption = "MsgBox", "MsgBox(", "On Error GoTo"), tip.Content.rtb.Text)
            Assert.True(tip.Content.rtb.Visible AndAlso tip.Content.Height > tip.Content.rtb.Top, caption) ' the code is in what shows
        Next
    End Sub
End Class

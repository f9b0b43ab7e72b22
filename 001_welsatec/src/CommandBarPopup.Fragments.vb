Option Compare Text
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The rest of CommandBarPopup: the snippet folder shown in the popup, the lists of buttons made
''' from a cbbList element, and the keyboard and tooltip handling of its drop-down.
''' </summary>
Partial Class CommandBarPopup

    ''' <summary>
    ''' Set when the tooltip was showing for this popup, so MenuItem_Opened shows it again.
    ''' </summary>
    Private _isToolTipShown As Boolean = False
    Private ReadOnly _fragmentItems As New List(Of ToolStripItem)

    ''' <summary>
    ''' A folder under the library folder (FragmentsFolder) whose snippets are listed in the popup;
    ''' its first part names the library, e.g. "Excel\Workbook".
    ''' </summary>
    Friend Property FragmentFolder As String = Nothing
    ''' <summary>
    ''' "top" lists the snippets above the popup's items, anything else below them; "mini" also
    ''' asks class menus for their compact form.
    ''' </summary>
    Friend Property FragmentsPlacement As String = Nothing
    ''' <summary>
    ''' True when the popup's only content is a list that came back empty.
    ''' </summary>
    Friend Property IsEmpty As Boolean = False

    ''' <summary>
    ''' One button per entry of the list named by the List attribute (see CommandBarButtonList).
    ''' The cbbList's child element is the action each button gets, with the entry as its "n"
    ''' attribute (its Value for ExecuteCommand); without one the button inserts the entry's name.
    ''' </summary>
    Friend Sub PrepareButtonList(listElement As XElement, items As ToolStripItemCollection)
        If listElement.Attribute(Attributes.AttributeList) Is Nothing Then Exit Sub
        Dim listName As String = listElement.Attribute(Attributes.AttributeList).Value
        Dim addItemToBeSpecified As Boolean = listElement.Attribute(Attributes.AttributeAddItemToBeSpecified) IsNot Nothing AndAlso
            listElement.Attribute(Attributes.AttributeAddItemToBeSpecified).Value = "True"
        Dim template As XElement = listElement.Elements.Where(Function(x) x.Name <> "vis" AndAlso x.Name <> "eis").FirstOrDefault
        For Each entry As CommandBarButtonList.PopListItem In CommandBarButtonList.CreateList(listName, addItemToBeSpecified)
            Dim action As XElement
            If template IsNot Nothing Then
                action = New XElement(template)
            Else
                action = New XElement(CommandBarButton.InsertName)
            End If
            ' The entry goes where the action reads its value: ExecuteCommand passes Value to its
            ' command, the others take n.
            If action.Name = CommandBarButton.ExecuteCommand Then
                action.SetAttributeValue(Attributes.AttributeValue, entry.Name)
            Else
                action.SetAttributeValue("n", entry.Name)
            End If
            If action.Name = CommandBarButton.InsertName Then action.SetAttributeValue(Attributes.AttributeListName, listName)
            Dim button As New XElement("cbb",
                                       New XAttribute("cap", CommandBarButtonList.Caption(entry)),
                                       New XAttribute("if", If(String.IsNullOrEmpty(entry.IconFile), "-", entry.IconFile)),
                                       action)
            Dim control As New CommandBarControl(button, Me, items.Count)
            If Not control.Skip Then Me.Controls.Add(control)
        Next
    End Sub

    ''' <summary>
    ''' Lists the snippets of FragmentFolder in the popup, replacing those listed before.
    ''' </summary>
    Friend Sub ReflectFragmentsNew()
        If Me.MenuItem Is Nothing Then Exit Sub
        For Each item As ToolStripItem In _fragmentItems
            Me.MenuItem.DropDownItems.Remove(item)
        Next
        _fragmentItems.Clear()
        If String.IsNullOrEmpty(Me.FragmentFolder) Then Exit Sub
        Dim folder As String = Path.Combine(AppSettings.FragmentsFolder, Me.FragmentFolder)
        If Not Directory.Exists(folder) Then Exit Sub

        Dim libraryName As String = Me.FragmentFolder.Split("\"c).First
        Dim fragments = ClassFragments.ReflectFragments(New DirectoryInfo(folder), Me.ParentClass, Nothing, libraryName, False)
        If fragments Is Nothing OrElse fragments.Count = 0 Then Exit Sub

        Dim placeOnTop As Boolean = String.Equals(Me.FragmentsPlacement, "top", StringComparison.OrdinalIgnoreCase)
        If Me.MenuItem.DropDownItems.Count > 0 Then
            If placeOnTop Then
                _fragmentItems.AddRange(fragments)
                _fragmentItems.Add(New ToolStripSeparator())
            Else
                _fragmentItems.Add(New ToolStripSeparator())
                _fragmentItems.AddRange(fragments)
            End If
        Else
            _fragmentItems.AddRange(fragments)
        End If
        For i As Integer = 0 To _fragmentItems.Count - 1
            If placeOnTop Then
                Me.MenuItem.DropDownItems.Insert(i, _fragmentItems(i))
            Else
                Me.MenuItem.DropDownItems.Add(_fragmentItems(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A popup's tooltip that had something to show is shown again once its drop-down is open.
    ''' </summary>
    Friend Overrides Sub ShowToolTip(show As Boolean)
        MyBase.ShowToolTip(show)
        _isToolTipShown = show AndAlso AppToolbar.MenuToolTip.HasData
    End Sub

    ''' <summary>
    ''' As in MenuItem, only every second PreviewKeyDown of the drop-down is handled.
    ''' </summary>
    Protected Overrides Sub DropDown_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If Not _previewKeyDownFlag Then
            _previewKeyDownFlag = True
            Exit Sub
        End If
        _previewKeyDownFlag = False
        MyBase.DropDown_PreviewKeyDown(sender, e)
    End Sub

    Protected Overrides Sub DropDown_KeyDown(sender As Object, e As KeyEventArgs)
        MyBase.DropDown_KeyDown(sender, e)
    End Sub

    Protected Overrides Sub DropDown_KeyUp(sender As Object, e As KeyEventArgs)
        ' Leaving the drop-down with Escape or Left takes its tooltip away.
        If e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Left Then
            AppToolbar.MenuToolTip.Hide()
            _isToolTipShown = False
        End If
        MyBase.DropDown_KeyUp(sender, e)
    End Sub
End Class

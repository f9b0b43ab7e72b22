Option Compare Text
Imports System.Windows.Forms

''' <summary>
''' Common base of the menu controls: the controls built from the menu XML (CommandBarControl),
''' the toolbar buttons (CommandBarControlMSO) and the menus raised by typing (VariableMenu).
''' Parent is an Object because a control can hang under another control, a ToolStripMenuItem or
''' nothing at all.
''' </summary>
Friend Class MenuControl

    ''' <summary>
    ''' The values of Office's MsoButtonStyle, so a style read from the XML can be handed to an
    ''' Office button unchanged.
    ''' </summary>
    Friend Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
        msoButtonIconAndWrapCaption = 7
        msoButtonIconAndCaptionBelow = 11
        msoButtonWrapCaption = 14
        msoButtonIconAndWrapCaptionBelow = 15
    End Enum

    Friend Property Parent As Object = Nothing
    Friend Property Caption As String = ""
    Friend Property Style As MsoButtonStyle = MsoButtonStyle.msoButtonIconAndCaption

    ''' <summary>
    ''' Lists the standard modules of the active project in items. Without possibleReturnTypes each
    ''' module is a group item filled with its procedures when it opens; with them only the
    ''' procedures returning one of those types are offered, grouped by module, and modules without
    ''' such a procedure are left out. isValueMenu marks the procedure items as values picked for a
    ''' slot of an other call.
    ''' </summary>
    Friend Shared Sub ParseProject(items As ToolStripItemCollection,
                                   possibleReturnTypes As List(Of String),
                                   returnTypeIsArray As Boolean,
                                   fragment As String,
                                   variableMarker As String,
                                   fragmentFile As String,
                                   returnValue As String,
                                   useWith As Boolean,
                                   useNewSet As Boolean,
                                   isValueMenu As Boolean,
                                   simpleFragment As Boolean)
        items.Clear()
        Dim project = CodeContext.CodeContext.CurrentVBE.ActiveVBProject
        If project Is Nothing Then Exit Sub
        Dim moduleNames As New List(Of String)
        For Each component As Microsoft.Vbe.Interop.VBComponent In project.VBComponents
            If component.Type = Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule Then moduleNames.Add(component.Name)
        Next
        moduleNames.Sort()
        For Each moduleName As String In moduleNames
            Dim moduleControl As New MenuControlModule(moduleName, possibleReturnTypes, returnTypeIsArray, fragment, fragmentFile,
                                                       variableMarker, returnValue, useWith, useNewSet, simpleFragment)
            If possibleReturnTypes Is Nothing Then
                items.Add(moduleControl.MenuItem)
            ElseIf moduleControl.ProcMenuItems.Count > 0 Then
                Dim groupItem As New MenuItem("&" & moduleName, IconHandling.IconSelector.Icon(Nothing, "Module")) With {.Type = MenuItem.MenuItemType.Group}
                ' The module lists its procedures in descending order, so they are put back in
                ' ascending order here.
                For i As Integer = moduleControl.ProcMenuItems.Count - 1 To 0 Step -1
                    moduleControl.ProcMenuItems(i).IsValueMenuItem = isValueMenu
                    groupItem.DropDownItems.Add(moduleControl.ProcMenuItems(i))
                Next
                items.Add(groupItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' F1 opens the help page of the selected item.
    ''' </summary>
    Protected Overridable Sub DropDown_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If e.KeyCode = Keys.F1 Then
            Dim selected As MenuItem = MenuItem.GetDropDownMenuItemSelected(GetItems(sender), Nothing, Nothing)
            If selected IsNot Nothing Then selected.ShowToolTip(True)
            If Not String.IsNullOrEmpty(AppToolbar.MenuToolTip.HelpUrl) Then
                Try
                    Process.Start(AppToolbar.MenuToolTip.HelpUrl)
                Catch ex As Exception
                    Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", AppToolbar.MenuToolTip.HelpUrl)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' F1 is kept from the editor, which would open its own help.
    ''' </summary>
    Protected Overridable Sub DropDown_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F1 Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Moving the selection with the keyboard shows the tooltip of the newly selected item.
    ''' </summary>
    Protected Overridable Sub DropDown_KeyUp(sender As Object, e As KeyEventArgs)
        MenuItem.KeyUpProcessing(e.KeyCode, GetItems(sender))
    End Sub

    Private Shared Function GetItems(sender As Object) As ToolStripItemCollection
        If TypeOf sender Is ToolStrip Then Return DirectCast(sender, ToolStrip).Items
        Return Nothing
    End Function
End Class

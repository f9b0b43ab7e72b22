Option Compare Text
Imports System.Windows.Forms
Imports welsatec.IconHandling

''' <summary>
''' The For Each entries of a collection in a class menu: "For Each Item In Parent.Collection",
''' one per procedure of a parent class that returns the collection. In a code pane each entry
''' opens the loop forms (RootForEachMenuItem); in the Immediate window it lists the item's
''' properties, each printing that property for every item (MenuItemsForImmediate).
''' </summary>
Friend Class ClassForEach
    Inherits ClassSetAndWithBase

    Friend Property Items As New List(Of ToolStripItem)

    Friend Function MenuItems(collection As LibraryClass, sourceClassMenu As ClassMenu) As List(Of ToolStripItem)
        ClassMenu = sourceClassMenu
        ClassName = collection.Name
        Library = collection.LibraryName
        Caption = "For Each"
        Dim itemType As String = collection.DefaultClassMember
        If collection.Members IsNot Nothing AndAlso collection.Members.Count > 0 Then itemType = collection.Members(0)
        If String.IsNullOrEmpty(itemType) Then Return Items

        Dim classVariable As Variable = sourceClassMenu?.ClassVariable
        For Each setsClass As SetsClass In collection.SetsClasses
            ' With a variable only its own class's procedures lead to the collection.
            If classVariable IsNot Nothing AndAlso setsClass.ParentMenuClass <> classVariable.Type Then Continue For
            For Each proc As Procedure In setsClass.Procedures.Values
                If Connect.Aborted Then Throw New OperationCanceledException
                Dim parentExpression As String = If(classVariable IsNot Nothing, classVariable.Name, proc.ClassName)
                Dim caption As String = String.Format("For Each {0} In {1}.{2}", itemType, parentExpression, proc.Name)
                Dim entry As MenuItem
                If CodeContext.CodeContext.ImmediateActive() Then
                    entry = New MenuItem(caption, IconSelector.Icon(Nothing, collection.Name)) With {.Type = MenuItem.MenuItemType.ForEachCode}
                Else
                    entry = New RootForEachMenuItem(caption, IconSelector.Icon(Nothing, collection.Name)) With {.Type = MenuItem.MenuItemType.ForEachRoot}
                End If
                entry.Procedure = proc
                entry.ClassVariable = classVariable
                entry.IterationVariableType = itemType
                entry.LibraryClass = collection
                entry.ClassName = collection.Name
                entry.Library = Library
                entry.MyOwner = Me
                ' The placeholder gives the entry a submenu, filled when it opens.
                entry.DropDownItems.Add(New ToolStripSeparator)
                Items.Add(entry)
            Next
        Next
        Return Items
    End Function

    ''' <summary>
    ''' For an Immediate-window For Each entry: one entry per property of the item class that takes
    ''' no argument and returns a value, each printing that property of every item.
    ''' </summary>
    Friend Function MenuItemsForImmediate(parent As MenuItem) As List(Of MenuItem)
        Dim result As New List(Of MenuItem)
        If parent Is Nothing OrElse parent.Procedure Is Nothing OrElse String.IsNullOrEmpty(parent.IterationVariableType) Then Return result
        Dim libraryName As String = If(String.IsNullOrEmpty(parent.Library), CodeContext.Office.ThisApplication.Name, parent.Library)
        Dim libExt As LibraryExt = CodeContext.Office.GetLibraryExt(libraryName)
        If libExt Is Nothing Then Return result
        Dim itemClass As LibraryClass = libExt.GetClass(parent.IterationVariableType)
        If itemClass Is Nothing Then Return result

        ' The root class is global, so "Application.Worksheets" is written "Worksheets".
        Dim collectionExpression As String = parent.Procedure.Name
        If parent.ClassVariable IsNot Nothing AndAlso Not parent.ClassVariable.IsPseudoLibraryRootClassVariable AndAlso
                parent.ClassVariable.Name <> libExt.RootClassName Then
            collectionExpression = parent.ClassVariable.Name & "." & collectionExpression
        End If

        For Each prop As Procedure In itemClass.Properties.Values.OrderBy(Function(p) p.Name)
            If prop.Arguments.Count > 0 OrElse String.IsNullOrEmpty(prop.ReturnType) OrElse VBAHelper.IsObjectType(prop.ReturnType, Nothing) Then Continue For
            result.Add(New MenuItem(prop.Name, IconSelector.Icon(Nothing, prop.Name)) With {
                .Type = MenuItem.MenuItemType.ForEachCodeImmediate,
                .Procedure = prop,
                .ClassVariable = New Variable(collectionExpression, parent.Procedure.ReturnType) With {.Library = libraryName},
                .IterationVariableType = parent.IterationVariableType,
                .LibraryClass = itemClass,
                .Library = libraryName})
        Next
        Return result
    End Function
End Class

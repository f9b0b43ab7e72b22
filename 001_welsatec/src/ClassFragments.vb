Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports welsatec.IconHandling

''' <summary>
''' The front of the code library (fragments): builds the library menus from the fragment folders
''' (FragmentsFolder, "VBA Code"), inserts or previews a fragment through
''' CommandBarButtonInsertFragment and FragmentCodeBuilder, processes &lt;include&gt; tags, and
''' opens the folder or the snippet editor. An instance keeps the fragment items of one class menu
''' (MenuItems, then DropDownItems).
''' </summary>
Friend Class ClassFragments
    Friend Const FragmentExtension As String = ".vba"
    Private Const VBAFragmentEditor As String = "vbafragmenteditor.exe"
    Private Const SubsystemsFolderName As String = "Subsystems"
    Private Shared ReadOnly _excludedFolders As New List(Of String) From {"SharedHidden", SubsystemsFolderName}

    ''' <summary>
    ''' The builder of the last GetFragmentCode or InsertFragmentCode call; Nothing when that call
    ''' built nothing. Generated unit tests read its CodeBlock and VariablesToDeclare.
    ''' </summary>
    Friend Shared _fragmentCodeBuilder As FragmentCodeBuilder = Nothing

    Private _dropDownItems As New List(Of ToolStripItem)

    ''' <summary>
    ''' The items the last MenuItems call built.
    ''' </summary>
    Friend ReadOnly Property DropDownItems As List(Of ToolStripItem)
        Get
            Return _dropDownItems
        End Get
    End Property

#Region "Insert and preview"

    Private Shared Function NewInsertButton(fragment As String, menuItem As MenuItem, fragmentFile As String) As CommandBarButtonInsertFragment
        Return New CommandBarButtonInsertFragment With {.CodeFragment = fragment, .FileFragment = fragmentFile, .MenuItem = menuItem}
    End Function

    ''' <summary>
    ''' Inserts a fragment at the caret: the text given, or else the file's. Markers are bound
    ''' (with the FragmentInserter dialog when there are several and useInsertionController is
    ''' set), variables are declared and references added. lastObjectNameInVariableMarkerIsCursor
    ''' tells that the caret marker took the place of a variable; the fragment then already holds
    ''' the caret where the inserter places it. variablesToDeclare (names the FragmentInserter dialog
    ''' chose) are declared with the fragment's own.
    ''' </summary>
    Friend Shared Sub InsertFragmentCode(fragment As String, menuItem As MenuItem, fragmentFile As String,
                                         lastObjectNameInVariableMarkerIsCursor As Boolean, Optional useInsertionController As Boolean = True,
                                         Optional variablesToDeclare As List(Of Variable) = Nothing)
        _fragmentCodeBuilder = Nothing
        Dim button As CommandBarButtonInsertFragment = NewInsertButton(fragment, menuItem, fragmentFile)
        Dim builder As FragmentCodeBuilder = button.CreateCodeBlock(False, useInsertionController)
        If builder Is Nothing OrElse builder.CodeBlock Is Nothing OrElse builder.CodeBlock.Count = 0 Then Return
        _fragmentCodeBuilder = builder
        If variablesToDeclare IsNot Nothing Then builder.VariablesToDeclare.AddRange(variablesToDeclare)
        builder.InsertFragment(button.Procedure)
    End Sub

    ''' <summary>
    ''' The code a fragment gives at the caret, without inserting it. In demo mode (tooltips)
    ''' no reference is added, no include is imported and the caret marker is removed.
    ''' </summary>
    Friend Shared Function GetFragmentCode(fragment As String, menuItem As MenuItem, demo As Boolean, fileFragment As String) As String
        _fragmentCodeBuilder = Nothing
        Dim builder As FragmentCodeBuilder = NewInsertButton(fragment, menuItem, fileFragment).CreateCodeBlock(demo)
        If builder Is Nothing Then Return String.Empty
        _fragmentCodeBuilder = builder
        ' A dialog already chose the variables, so no declarations are shown.
        If builder.DialogIsUsed Then builder.VariablesToDeclare.Clear()
        Dim inserter As New CodeInserter With {.VariablesToDeclare = builder.VariablesToDeclare, .CodeBlock = builder.CodeBlock}
        If CodeContext.CurrentLine.IsNewLine AndAlso CodeContext.CurrentLine.HasCursorPosition Then
            inserter.CurrentIndent = New String(" "c, CodeContext.CursorPosition.Position - 1)
        End If
        Dim code As String = inserter.SummaryCode(Not demo, True).Replace(Chr(160), "")
        If demo Then code = code.Replace("<cursor>", "")
        Return code
    End Function

    ''' <summary>
    ''' The code of a fragment file, as GetFragmentCode.
    ''' </summary>
    Friend Shared Function GetCode(fragmentFile As String, menuItem As MenuItem, demo As Boolean) As String
        Return GetFragmentCode(Nothing, menuItem, demo, fragmentFile)
    End Function

    ''' <summary>
    ''' Inserts a fragment file at the caret, as InsertFragmentCode.
    ''' </summary>
    Friend Sub InsertCode(fragmentFile As String, menuItem As MenuItem)
        InsertFragmentCode(Nothing, menuItem, fragmentFile, False)
    End Sub

    ''' <summary>
    ''' Handles &lt;include file&gt;: the module file (.bas or .cls) is imported into the active
    ''' project unless a component of its name is there already. A relative name is looked for
    ''' beside the fragment file, in the library folder and in its Subsystems folder. Returns
    ''' False, after a message, when the file is not found or cannot be imported.
    ''' </summary>
    Friend Shared Function ProcessInclude(tag As String, fileFragment As String) As Boolean
        Dim fileName As String = Regex.Replace(tag, "^<include\s+", "", RegexOptions.IgnoreCase).TrimEnd(">"c).Trim.Trim(""""c)
        Dim candidates As New List(Of String)
        If Path.IsPathRooted(fileName) Then
            candidates.Add(fileName)
        Else
            If Not String.IsNullOrEmpty(fileFragment) Then candidates.Add(Path.Combine(Path.GetDirectoryName(fileFragment), fileName))
            candidates.Add(Path.Combine(AppSettings.FragmentsFolder, fileName))
            candidates.Add(Path.Combine(AppSettings.FragmentsFolder, SubsystemsFolderName, fileName))
        End If
        Dim includeFile As String = candidates.FirstOrDefault(Function(f) File.Exists(f))
        If includeFile Is Nothing Then
            MessageBox.Show("The file '" & fileName & "' included by this snippet was not found.", AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        Dim moduleName As String = Path.GetFileNameWithoutExtension(includeFile)
        Dim vbName As Match = Regex.Match(File.ReadAllText(includeFile), "^Attribute VB_Name = ""([^""]+)""", RegexOptions.Multiline)
        If vbName.Success Then moduleName = vbName.Groups(1).Value

        Dim components As VBComponents = Nothing
        Dim component As VBComponent = Nothing
        Try
            components = CodeContext.CodeContext.CurrentVBE.ActiveVBProject.VBComponents
            For i As Integer = 1 To components.Count
                component = components.Item(i)
                If component.Name = moduleName Then Return True
                Helper.MarshalReleaseComObject(component)
                component = Nothing
            Next
            component = components.Import(includeFile)
            Return True
        Catch ex As Exception
            MessageBox.Show("The file '" & includeFile & "' could not be imported: " & ex.Message, AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Finally
            If component IsNot Nothing Then Helper.MarshalReleaseComObject(component)
            If components IsNot Nothing Then Helper.MarshalReleaseComObject(components)
        End Try
    End Function

#End Region

#Region "Menus"

    ''' <summary>
    ''' The snippet items of a folder: a FragmentCode item for each *.vba file, by name, and unless
    ''' onlyFiles is set a FragmentFolder item for each subfolder (filled when it opens).
    ''' SharedHidden and Subsystems are left out. A click inserts the snippet, its markers bound as
    ''' the insertion binds them; one whose fragment needs several markers bound gets "..." (they
    ''' are bound in the Insert Snippet dialog).
    ''' </summary>
    Friend Shared Function ReflectFragments(folder As DirectoryInfo, className As String, classVariable As Variable,
                                            library As String, onlyFiles As Boolean) As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)
        If folder Is Nothing OrElse Not folder.Exists Then Return items
        For Each file As FileInfo In folder.GetFiles("*" & FragmentExtension).OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase)
            items.Add(FragmentMenuItem(file.FullName, className, classVariable, library))
        Next
        If Not onlyFiles Then
            For Each subFolder As DirectoryInfo In folder.GetDirectories.OrderBy(Function(d) d.Name, StringComparer.OrdinalIgnoreCase)
                If _excludedFolders.Contains(subFolder.Name) Then Continue For
                Dim folderItem As New MenuItem(subFolder.Name, IconSelector.Icon("Folder", subFolder.Name)) With {
                    .Type = MenuItem.MenuItemType.FragmentFolder, .FragmentFolder = subFolder.FullName,
                    .MenuClassName = className, .ClassVariable = classVariable}
                ' The placeholder gives the item its arrow; the folder is read when it opens.
                folderItem.DropDownItems.Add(New ToolStripSeparator)
                items.Add(folderItem)
            Next
        End If
        Return items
    End Function

    Private Shared Function FragmentMenuItem(fragmentFile As String, className As String, classVariable As Variable, library As String) As MenuItem
        Dim item As New MenuItem(Path.GetFileNameWithoutExtension(fragmentFile)) With {
            .Type = MenuItem.MenuItemType.FragmentCode, .FragmentFile = fragmentFile,
            .MenuClassName = className, .ClassVariable = classVariable}
        If Not String.IsNullOrEmpty(library) Then item.Library = library
        Dim button As New CommandBarButtonInsertFragment With {.FileFragment = fragmentFile, .MenuItem = item}
        If Not String.IsNullOrEmpty(library) Then button.Library = library
        button.CodeFragment = button.LoadFragmentFromFile
        If button.MenuItemNeedEllipsis() AndAlso Not item.Text.EndsWith("...") Then item.Text &= "..."
        Return item
    End Function

    ''' <summary>
    ''' The submenu of a fragment that binds one marker: the existing variables of the marker's
    ''' type (and a new one), each inserting the fragment with that variable.
    ''' </summary>
    Friend Shared Function DropDownMenuItems(menuItem As MenuItem, fragment As String, builder As FragmentCodeBuilder, fragmentFile As String) As List(Of ToolStripItem)
        Dim markers As List(Of String) = New FragmentCodeBuilder().GetVariableMarkers(fragment)
        If builder IsNot Nothing AndAlso builder.Library = CodeContext.Office.ThisApplication.Name Then
            markers.Remove("<Application.>")
            markers.Remove("<Application>")
        End If
        If menuItem IsNot Nothing AndAlso menuItem.ClassVariable IsNot Nothing Then markers.Remove("<" & menuItem.ClassVariable.Type & ">")
        If markers.Count = 0 Then Return New List(Of ToolStripItem)

        Dim marker As String = markers(0)
        ' "<Excel.RangeArray:source>" gives type Range, an array.
        Dim typeName As String = marker.TrimStart("<"c).TrimEnd(">"c).Trim.Split(":"c)(0)
        If typeName.Contains(".") Then typeName = typeName.Split("."c)(1)
        Dim isArray As Boolean = typeName.EndsWith("Array") AndAlso typeName <> "Array"
        If isArray Then typeName = typeName.Substring(0, typeName.Length - "Array".Length)

        Dim variables As List(Of Tuple(Of String, String)) = CodeBuilderHelper.GetExistingVariables(False).
            Where(Function(v) v.Type = typeName AndAlso v.IsArray = isArray).
            Select(Function(v) New Tuple(Of String, String)(v.Name, v.Type)).ToList
        Return SubMenu.VariableSubMenu(variables, New List(Of Procedure), typeName, isArray, fragment, Nothing, fragmentFile, marker,
                                       Nothing, False, False, Nothing, False, menuItem)
    End Function

    ''' <summary>
    ''' The snippet items of a class menu, from the class's folder (&lt;Library&gt;\&lt;Class&gt;
    ''' under the library folder), followed by Add Snippet and Open Library for that folder. Empty
    ''' when the class has no snippets. The result is kept in DropDownItems.
    ''' </summary>
    Friend Function MenuItems(classMenu As ClassMenu) As List(Of ToolStripItem)
        _dropDownItems = New List(Of ToolStripItem)
        If classMenu Is Nothing OrElse String.IsNullOrEmpty(classMenu.ClassName) Then Return _dropDownItems
        Dim folder As String = ClassFolder(classMenu.ClassName, classMenu.Library)
        Dim classVariable As Variable = classMenu.MenuItem?.ClassVariable
        _dropDownItems = ReflectFragments(New DirectoryInfo(folder), classMenu.ClassName, classVariable, classMenu.Library, False)
        If _dropDownItems.Count > 0 Then
            _dropDownItems.Add(New ToolStripSeparator)
            _dropDownItems.Add(New MenuItem("Add Snippet", IconSelector.Icon("AddFragment", "Add Snippet")) With {
                               .Type = MenuItem.MenuItemType.AddFragment, .FragmentFolder = folder})
            _dropDownItems.Add(New MenuItem("Open Library", IconSelector.Icon("ManageFragments", "Open Library")) With {
                               .Type = MenuItem.MenuItemType.ManageFragments, .FragmentFolder = folder})
        End If
        Return _dropDownItems
    End Function

    ''' <summary>
    ''' Puts the &lt;ToolTipText:…&gt; and &lt;HelpUrl:…&gt; of a fragment file into the menu
    ''' tooltip.
    ''' </summary>
    Friend Shared Sub GetToolTipData(fragmentFile As String)
        If Not File.Exists(fragmentFile) Then Return
        Dim text As String = File.ReadAllText(fragmentFile)
        Dim toolTip As Match = Regex.Match(text, Regex.Escape(CommandBarButtonInsertFragment.ToolTipTextLabel) & "([^>]*)>", RegexOptions.IgnoreCase)
        If toolTip.Success Then AppToolbar.MenuToolTip.Text = toolTip.Groups(1).Value.Trim
        Dim helpUrl As Match = Regex.Match(text, Regex.Escape(CommandBarButtonInsertFragment.HelpUrlLabel) & "([^>]*)>", RegexOptions.IgnoreCase)
        If helpUrl.Success Then AppToolbar.MenuToolTip.HelpUrl = helpUrl.Groups(1).Value.Trim
    End Sub

#End Region

#Region "Library folder"

    ''' <summary>
    ''' The snippet folder of a class: the first folder of that name in the library folder, else
    ''' &lt;library&gt;\&lt;class&gt; under it (the current library, else the host application).
    ''' </summary>
    Private Shared Function ClassFolder(className As String, Optional library As String = Nothing) As String
        Dim root As String = AppSettings.FragmentsFolder
        If Not String.IsNullOrEmpty(library) AndAlso Directory.Exists(Path.Combine(root, library, className)) Then
            Return Path.Combine(root, library, className)
        End If
        If Directory.Exists(root) Then
            Dim found As String = Directory.GetDirectories(root, className, SearchOption.AllDirectories).FirstOrDefault
            If found IsNot Nothing Then Return found
        End If
        If String.IsNullOrEmpty(library) Then library = AppToolbar.CurrentLibrary
        If String.IsNullOrEmpty(library) Then library = CodeContext.Office.ThisApplication.Name
        Return Path.Combine(root, library, className)
    End Function

    Private Shared Function TargetFolder(folderOrClassName As String, isClassName As Boolean) As String
        If isClassName Then Return ClassFolder(folderOrClassName)
        If String.IsNullOrEmpty(folderOrClassName) Then Return AppSettings.FragmentsFolder
        Return folderOrClassName
    End Function

    ''' <summary>
    ''' Starts the snippet editor (vbafragmenteditor.exe beside the add-in) on a folder of the
    ''' library, created when missing, with the selected code as the new snippet's text.
    ''' </summary>
    Friend Shared Sub AddFragment(folderOrClassName As String, isClassName As Boolean)
        Dim folder As String = TargetFolder(folderOrClassName, isClassName)
        Dim editor As String = Path.Combine(AppSettings.AppPath(), VBAFragmentEditor)
        Try
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Dim text As String = String.Empty
            If CodeContext.CodeContext.HasCurrentModule AndAlso CurrentModule.HasSelectedLines Then
                text = CodeContext.SelectedLines.SelectedText
            End If
            Process.Start(New ProcessStartInfo(editor, CommandBarButtonAddFragment.EditorArguments(folder, text)) With {.UseShellExecute = False})
        Catch ex As Exception
            MessageBox.Show("The snippet editor '" & editor & "' could not be started: " & ex.Message, AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a folder of the library (created when missing) in the file explorer.
    ''' </summary>
    Friend Shared Sub OpenFragmentFolder(folderOrClassName As String, isClassName As Boolean)
        Dim folder As String = TargetFolder(folderOrClassName, isClassName)
        Try
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Process.Start(folder)
        Catch ex As Exception
            MessageBox.Show("The folder '" & folder & "' could not be opened: " & ex.Message, AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#End Region

End Class

Option Compare Text

''' <summary>
''' The class menus built for the library whose menu is in use, by class name, and the switch to
''' another library.
''' </summary>
Friend Class AppMenu
    ''' <summary>
    ''' Class menus are also built as TopLevelClassesLoader's workers complete, so writers lock
    ''' the store.
    ''' </summary>
    Friend Shared ClassMenuStore As New Dictionary(Of String, ClassMenu)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Makes libraryName the current library, whose menu file sourceFile (e.g. "Excel.xml") is being
    ''' opened: the class menus of another library are dropped and the help of this one is loaded.
    ''' </summary>
    Friend Shared Sub Initialize(libraryName As String, sourceFile As String)
        If AppToolbar.CurrentLibrary <> libraryName Then
            SyncLock ClassMenuStore
                ClassMenuStore.Clear()
            End SyncLock
            AppToolbar.CurrentLibrary = libraryName
        End If
        Dim folder As String = IO.Path.Combine(AppSettings.BaseFolder, IO.Path.GetFileNameWithoutExtension(sourceFile))
        If Not IO.Directory.Exists(folder) Then folder = IO.Path.Combine(AppSettings.BaseFolder, libraryName)
        LoadLibraryInfo(libraryName, folder)
    End Sub

    ''' <summary>
    ''' Loads the help of a library (descriptions and links of its classes and procedures) from its
    ''' folder, once per library.
    ''' </summary>
    Friend Shared Sub LoadLibraryInfo(libraryName As String, folder As String)
        If String.IsNullOrEmpty(libraryName) OrElse String.IsNullOrEmpty(folder) Then Exit Sub
        If AppToolbar.Helpers.ContainsKey(libraryName.ToLower) Then Exit Sub
        If IO.Directory.Exists(folder) Then AppToolbar.Helpers.TryAdd(libraryName.ToLower, New LibraryHelp(folder))
    End Sub

    ''' <summary>
    ''' Stores a class menu under its class name unless one is stored already.
    ''' </summary>
    Friend Shared Sub Store(classMenu As ClassMenu)
        If classMenu Is Nothing OrElse String.IsNullOrEmpty(classMenu.ClassName) Then Exit Sub
        SyncLock ClassMenuStore
            If Not ClassMenuStore.ContainsKey(classMenu.ClassName) Then ClassMenuStore.Add(classMenu.ClassName, classMenu)
        End SyncLock
    End Sub
End Class

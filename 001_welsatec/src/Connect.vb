Imports System.Runtime.InteropServices
Imports welsatec.CodeContext

''' <summary>
''' The add-in's entry class, loaded by the VBA editor through its ProgId (registered by the installer).
''' It keeps the editor and its main window for the rest of the add-in, builds the toolbar and the tool windows.
''' </summary>
<ComVisible(True)>
<Guid("87393494-a4fb-41aa-b56c-1479dfba1993")>
<ProgId("welsatec.Connect")>
Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' ProgId that CreateToolWindow hands to the editor, which creates one UserControlHost by it
    ''' for each tool window; it must equal the ProgId attribute on UserControlHost below.
    ''' </summary>
    Private Const UserControlHostProgId As String = "welsatec.UserControlHost"

    ''' <summary>
    ''' Set at the start of OnConnection and cleared near the end of OnDisconnection, together with
    ''' the copy held by CodeContext.
    ''' </summary>
    Friend Shared CurrentVBE As VBE = Nothing
    Friend Shared ApplicationHwnd As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' OnConnection sets IsAlive to True and Aborted to False; OnDisconnection flips both before
    ''' any teardown starts.
    ''' </summary>
    Friend Shared IsAlive As Boolean = True
    Friend Shared Aborted As Boolean = False
    ''' <summary>
    ''' Becomes True only when every step of OnConnection has run without an exception, and is reset
    ''' by OnDisconnection.
    ''' </summary>
    Friend Shared Initialized As Boolean = False
    ''' <summary>
    ''' Computed once, when the class is first used, from AppSettings.AppDataFolder.
    ''' </summary>
    Friend Shared BackgroundWorkerLogFile As String = IO.Path.Combine(AppSettings.AppDataFolder, "backgroundworker.txt")
    Friend Shared CodeExplorerToolWindow As Window = Nothing
    Friend Shared CodeBuilderToolWindow As Window = Nothing
    Friend Shared LearnVBAToolWindow As Window = Nothing
    ''' <summary>
    ''' Each of these UserControls is assigned by CreateToolWindow through its ByRef argument.
    ''' </summary>
    Friend Shared CodeExplorer As ControlCodeExplorer = Nothing
    Friend Shared CodeBuilder As ControlCodeBuilder = Nothing
    Friend Shared LearnVBA As ControlLearnVBA = Nothing

    Private Shared _addInInst As Object = Nothing
    Private Shared _appToolbar As AppToolbar = Nothing
    Private Shared _projectsEvents As VBProjectsEventsSink = Nothing

    ''' <summary>The editor's main window, the owner of every modal dialog.</summary>
    Friend Shared Function Handle() As IWin32Window
        ' Before OnConnection or after OnDisconnection there is no editor, so there is no owner
        ' window.
        If CurrentVBE Is Nothing Then Return Nothing
        Return Control.FromHandle(New IntPtr(CurrentVBE.MainWindow.HWnd))
    End Function

    ''' <summary>
    ''' Every step runs inside one Try, in order; an exception is reported and skips the remaining
    ''' steps, so Initialized stays False.
    ''' </summary>
    Private Sub OnConnection(Application As Object, ConnectMode As Extensibility.ext_ConnectMode,
                             AddInInst As Object, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Try
            CurrentVBE = DirectCast(Application, VBE)
            CodeContext.CodeContext.CurrentVBE = CurrentVBE
            _addInInst = AddInInst
            IsAlive = True
            Aborted = False

            ' The two preference files and conditions.txt are requested from AppSettings before
            ' Preferences.Initialize runs, and each preference file is then compared with its copy
            ' in the application folder.
            Automation.Initialize()
            AppSettings.GetFile(Preferences.BooleanPreferencesFileName)
            AppSettings.GetFile(Preferences.StringPreferencesFileName)
            AppSettings.GetFile("conditions.txt")
            Preferences.Initialize()
            Preferences.Compare(IO.Path.Combine(AppSettings.AppPath, Preferences.BooleanPreferencesFileName))
            Preferences.Compare(IO.Path.Combine(AppSettings.AppPath, Preferences.StringPreferencesFileName))
            Call New FileOperations With {.AppFolder = AppSettings.AppPath, .VBACodeParentFolder = AppSettings.LibraryFolderLocation}.Execute()
            ' Test generation is switched on only by the presence of the named file in the app
            ' data folder.
            AppSettings.GenerateUnitTests = IO.File.Exists(IO.Path.Combine(AppSettings.AppDataFolder, AppSettings.UnitTestFileName))
            AppSettings.GenerateIndentTests = IO.File.Exists(IO.Path.Combine(AppSettings.AppDataFolder, AppSettings.IndentUnitTestFileName))

            Licensing3.LicenseManager.ProductName = AppSettings.AppProduct
            Licensing3.LicenseManager.ProductVersion = AppSettings.AppVersion
            Licensing3.LicenseManager.ProductCopyright = FileVersionInfo.GetVersionInfo(GetType(Connect).Assembly.Location).LegalCopyright
            Licensing3.LicenseManager.Initialize()
            Licensing2.LicManager.ReadUsageCounter()

            ' The Office classes and top-level classes are loaded only when the toolbar was built
            ' without failing.
            _appToolbar = New AppToolbar()
            If Not AppToolbar.Failed Then
                Office.LoadClassesAndEnumsInfo()
                Call New TopLevelClassesLoader().Load()
            End If

            ' Each tool window is created at most once, and only when its preference is true.
            If CodeExplorerToolWindow Is Nothing AndAlso Preferences.PreferenceIsTrue(Preferences.ShowCodeExplorer) Then CodeExplorerToolWindowCreate()
            If CodeBuilderToolWindow Is Nothing AndAlso Preferences.PreferenceIsTrue("ShowCodeBuilder") Then CodeBuilderToolWindowCreate()
            If LearnVBAToolWindow Is Nothing AndAlso Preferences.PreferenceIsTrue(Preferences.ShowLearnVBA) Then LearnVBAToolWindowCreate()

            ' The ProjectAdded handler is attached before the sink is added to VBProjects.
            _projectsEvents = New VBProjectsEventsSink()
            AddHandler _projectsEvents.ProjectAdded, AddressOf ProjectAdded
            CurrentVBE.VBProjects.AddSink(_projectsEvents)
            ' The keyboard hook is started unless the DisableHotkeys preference is true.
            If Not Preferences.PreferenceIsTrue(Preferences.DisableHotkeys) Then KeyboardHook.Start()

            Initialized = True
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        End Try
    End Sub

    ''' <summary>A project opened without a standard or class module (a document's project still holds its
    ''' document modules) gets one, when the preference says so.</summary>
    Private Shared Sub ProjectAdded(sender As Object, e As DispatcherEventArgs(Of VBProject))
        ' A project counts as empty when none of its components is a standard or class module; for
        ' example, a project holding only document modules gets one new standard module.
        If Preferences.PreferenceIsTrue(Preferences.AddModuleOnOpenIfNonePresent) AndAlso Not e.Item.VBComponents.Cast(Of VBComponent).Any(
            Function(c) c.Type = vbext_ComponentType.vbext_ct_StdModule OrElse c.Type = vbext_ComponentType.vbext_ct_ClassModule) Then
            e.Item.VBComponents.Add(vbext_ComponentType.vbext_ct_StdModule)
        End If
    End Sub

    ''' <summary>
    ''' The editor creates the host control from UserControlHostProgId and returns it through host.
    ''' A new T is docked into that host, and the caller's field is filled through userControl
    ''' before the window is returned, so the caller can use the control straight away.
    ''' </summary>
    Private Shared Function CreateToolWindow(Of T As {Control, New})(caption As String, guidPosition As String, ByRef userControl As T) As Window
        Dim host As Object = Nothing
        Dim window As Window = CurrentVBE.Windows.CreateToolWindow(_addInInst, UserControlHostProgId, caption, guidPosition, host)
        userControl = New T()
        DirectCast(host, UserControlHost).HostUserControl(userControl)
        Return window
    End Function

    Friend Shared Sub CodeExplorerToolWindowCreate()
        ' Each tool window passes its own fixed guidPosition string.
        CodeExplorerToolWindow = CreateToolWindow("Code Explorer", "{3D8D1B5C-33D9-4F5C-9A6B-0C7B3B0E6A01}", CodeExplorer)
        CodeExplorer.Initialize()
        CodeExplorer.SetVisibility(True)
    End Sub

    Friend Shared Sub CodeBuilderToolWindowCreate()
        CodeBuilderToolWindow = CreateToolWindow("Code Builder", "{3D8D1B5C-33D9-4F5C-9A6B-0C7B3B0E6A02}", CodeBuilder)
        CodeBuilder.SetVisibility(True)
    End Sub

    Friend Shared Sub LearnVBAToolWindowCreate()
        LearnVBAToolWindow = CreateToolWindow("Learn VBA", "{3D8D1B5C-33D9-4F5C-9A6B-0C7B3B0E6A03}", LearnVBA)
        LearnVBA.Initialize()
        LearnVBA.SetVisibility(True)
    End Sub

    ''' <summary>
    ''' OnDisconnection tears down in order: it sets the flags, stops the hook, removes the sink,
    ''' terminates the toolbar, then closes each window before its control is disposed.
    ''' </summary>
    Private Sub OnDisconnection(RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        Aborted = True
        IsAlive = False
        If AppSettings.IsTraceClosingMode Then Helper.WriteTraceClosingText("Connect.OnDisconnection started", True)
        Try
            KeyboardHook.Stop()
            If _projectsEvents IsNot Nothing Then CurrentVBE.VBProjects.RemoveSink(_projectsEvents)
            _projectsEvents = Nothing
            If _appToolbar IsNot Nothing Then _appToolbar.Terminate()
            _appToolbar = Nothing
            ' Windows that were never created are still Nothing here and are skipped.
            For Each win As Window In {CodeExplorerToolWindow, CodeBuilderToolWindow, LearnVBAToolWindow}
                If win IsNot Nothing Then win.Close()
            Next
            ' The hosted controls are disposed only after their windows are closed.
            For Each ctl As Control In New Control() {CodeExplorer, CodeBuilder, LearnVBA}
                If ctl IsNot Nothing Then ctl.Dispose()
            Next
            Licensing2.LicManager.WriteUsageCounter()
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        End Try
        ' These are cleared outside the Try, so they are reset even when teardown throws.
        CodeExplorerToolWindow = Nothing : CodeBuilderToolWindow = Nothing : LearnVBAToolWindow = Nothing
        CodeExplorer = Nothing : CodeBuilder = Nothing : LearnVBA = Nothing
        CodeContext.CodeContext.CurrentVBE = Nothing
        CurrentVBE = Nothing
        Initialized = False
        ' Forces a collection after all shared references have been dropped.
        GC.Collect()
        If AppSettings.IsTraceClosingMode Then Helper.WriteTraceClosingText("Connect.OnDisconnection ended", True)
    End Sub

    ''' <summary>
    ''' The remaining IDTExtensibility2 members are required by the interface and do nothing.
    ''' </summary>
    Private Sub OnStartupComplete(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    Private Sub OnAddInsUpdate(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Private Sub OnBeginShutdown(ByRef custom As Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

End Class

''' <summary>
''' The control that the editor creates by ProgId for each tool window; it holds one of the add-in's UserControls.
''' </summary>
<ComVisible(True)>
<Guid("5E705373-837F-4C67-A1AC-CE6507FF60A1")>
<ProgId("welsatec.UserControlHost")>
Public Class UserControlHost
    Inherits UserControl

    ''' <summary>
    ''' Docking with Fill makes the hosted control follow the size of the tool window.
    ''' </summary>
    Friend Sub HostUserControl(userControl As Control)
        userControl.Dock = DockStyle.Fill
        Controls.Add(userControl)
    End Sub
End Class

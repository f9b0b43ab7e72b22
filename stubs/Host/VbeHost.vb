' Stand-in for the VBA editor's own program (the editor window of an Office application), which can't be had here:
' it opens a VBA project (modules from the .bas/.cls files on the command line, else an empty Module1), shows the
' editor window — its command bars as menus and toolbars, a code pane on the active CodeModule, the project's
' modules, the Immediate window and the tool windows the add-in creates — and loads the add-in as the editor does:
' welsatec.Connect by its ProgId, OnConnection / OnStartupComplete at start, OnBeginShutdown / OnDisconnection on close.
'   VbeHost.exe [--app Excel|Word|Access|PowerPoint] [--addin path\welsatec.dll] [--data contents.xml] [files.bas|.cls ...]
Imports System.Reflection
Imports System.Text.RegularExpressions

Module Program
    <STAThread>
    Sub Main(args As String())
        Dim appName = "Excel", addIn = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "welsatec.dll"), dataFile As String = Nothing
        Dim files As New List(Of String)
        Dim i = 0
        While i < args.Length
            Select Case args(i).ToLowerInvariant()
                Case "--app" : i += 1 : appName = If({"Excel", "Word", "Access", "PowerPoint"}.FirstOrDefault(Function(a) a.Equals(args(i), StringComparison.OrdinalIgnoreCase)), args(i))
                Case "--addin" : i += 1 : addIn = args(i)
                Case "--data" : i += 1 : dataFile = args(i)
                Case Else : files.Add(args(i))
            End Select
            i += 1
        End While
        Application.EnableVisualStyles()
        Application.Run(New EditorForm(appName, files, addIn, dataFile))
    End Sub
End Module

Class EditorForm
    Inherits Form

    ' The host application's type library, the project's second reference (name, GUID, major, minor).
    Private Shared ReadOnly HostLibraries As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase) From {
        {"Excel", {"Excel", "{00020813-0000-0000-C000-000000000046}", 1, 9}},
        {"Word", {"Word", "{00020905-0000-0000-C000-000000000046}", 8, 7}},
        {"Access", {"Access", "{4AFFC9A0-5F99-101B-AF4E-00AA003F0F07}", 9, 0}},
        {"PowerPoint", {"PowerPoint", "{91493440-5A91-11CF-8700-00AA0060263B}", 2, 12}}}

    Private ReadOnly _vbe As VBE
    Private ReadOnly _officeApp As OfficeApps.OfficeApplication
    Private ReadOnly _addIns As New List(Of Extensibility.IDTExtensibility2)
    Private ReadOnly _bars As New Panel With {.Dock = DockStyle.Top}
    Private ReadOnly _body As New Panel With {.Dock = DockStyle.Fill}
    Private ReadOnly _code As New TextBox With {.Multiline = True, .WordWrap = False, .ScrollBars = ScrollBars.Both, .AcceptsTab = True,
        .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 10), .HideSelection = False}
    Private ReadOnly _codeMenu As New ContextMenuStrip()
    Private ReadOnly _modules As New ListBox With {.Dock = DockStyle.Left, .Width = 180, .IntegralHeight = False}
    Private ReadOnly _immediate As New TextBox With {.Multiline = True, .Dock = DockStyle.Bottom, .Height = 90, .ScrollBars = ScrollBars.Vertical,
        .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private ReadOnly _status As New StatusStrip()
    Private ReadOnly _strips As New Dictionary(Of Office.CommandBar, ToolStrip)
    Private ReadOnly _toolPanels As New Dictionary(Of Window, Panel)
    Private _barsDirty As Boolean = True, _syncing As Boolean, _moduleDirty As Boolean
    Private _pane As CodePane, _modulesKey As String = ""
    Private _paneSel As Integer() = {}, _boxSel As Integer() = {}

    Public Sub New(appName As String, files As List(Of String), addInPath As String, dataFile As String)
        Text = "Microsoft Visual Basic for Applications"
        Size = New Size(1200, 760)
        _body.Controls.Add(_code)
        _body.Controls.Add(New Splitter With {.Dock = DockStyle.Bottom})
        _body.Controls.Add(New Label With {.Text = "Immediate", .Dock = DockStyle.Bottom, .Height = 18})
        _body.Controls.Add(_immediate)
        _body.Controls.Add(New Splitter With {.Dock = DockStyle.Left})
        _body.Controls.Add(_modules)
        Controls.Add(_body)
        Controls.Add(_bars)
        Controls.Add(_status)
        _status.Items.Add(New ToolStripStatusLabel())
        _code.ContextMenuStrip = _codeMenu
        AddHandler _bars.Resize, Sub() _strips.Values.ToList().ForEach(Sub(strip) strip.Width = _bars.ClientSize.Width)

        ' The editor and its Office application, whose documents bring their VBA projects.
        _vbe = New VBE(appName)
        _vbe.MainWindow.Control = Me
        _vbe.Windows.Item("Immediate").Control = _immediate
        _officeApp = OfficeApps.OfficeApplication.Start(appName, dataFile)
        For Each doc In _officeApp.CodeDocuments()
            OpenProject(appName, doc)
        Next
        AddHandler _officeApp.DocumentOpened, Sub(doc) OpenProject(appName, doc)
        AddHandler _officeApp.MacroRun, Sub(macro) ShowStatus("Macro run: " & macro)
        Dim components = _vbe.ActiveVBProject.VBComponents
        For Each file In files
            components.Import(file)
        Next
        If files.Count = 0 Then components.Add(vbext_ComponentType.vbext_ct_StdModule)
        Dim first = components.Cast(Of VBComponent)().FirstOrDefault(Function(c) c.Type <> vbext_ComponentType.vbext_ct_Document)
        If first Is Nothing Then first = components.Item(1)
        first.Activate()

        AddHandler _vbe.Windows.WindowAdded, AddressOf WindowAdded
        AddHandler _vbe.Windows.WindowRemoved, AddressOf WindowRemoved
        AddHandler _vbe.CommandBars.BarAdded, Sub(bar) _barsDirty = True
        AddHandler _code.TextChanged, AddressOf CodeEdited
        AddHandler _code.KeyUp, Sub() SyncPane()
        AddHandler _code.MouseUp, Sub() SyncPane()
        AddHandler _code.Enter, Sub() If _pane IsNot Nothing Then _pane.Window.SetFocus()
        AddHandler _immediate.Enter, Sub() _vbe.Windows.Item("Immediate").SetFocus()
        AddHandler _modules.SelectedIndexChanged, AddressOf ModuleChosen
        AddHandler Application.Idle, AddressOf SyncAll
        SyncAll(Nothing, EventArgs.Empty)
        Connect(appName, addInPath)
    End Sub

    ''' <summary>Opens the VBA project of a document: its document modules (ThisWorkbook, Sheet1 ...), the host's library.</summary>
    Private Sub OpenProject(appName As String, document As OfficeApps.OfficeDocument)
        document.VBProject = _vbe.VBProjects.Add(document.ProjectName, document.FullName, Sub(project) LoadProject(appName, document, project))
    End Sub

    Private Shared Sub LoadProject(appName As String, document As OfficeApps.OfficeDocument, project As VBProject)
        Dim library As Object() = Nothing
        If HostLibraries.TryGetValue(appName, library) Then
            project.References.AddBuiltIn(CStr(library(0)), CStr(library(1)), CInt(library(2)), CInt(library(3)), "")
        End If
        For Each docModule In document.DocumentModules()
            Dim component = project.VBComponents.Add(vbext_ComponentType.vbext_ct_Document)
            component.Name = docModule.CodeName
            For Each prop In docModule.Properties
                component.Properties.Add(prop.Key, prop.Value)
            Next
        Next
    End Sub

    ' ---- The add-in: loaded as the editor loads it (for Access, the Access add-in too). ----
    Private Sub Connect(appName As String, addInPath As String)
        If Not File.Exists(addInPath) Then
            ShowStatus("No add-in: " & addInPath & " not found")
            Return
        End If
        Try
            ' The add-in's own dependencies are found in its folder, as the editor finds them through its registration.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(sender, e)
                    Dim dependency = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(addInPath)), New System.Reflection.AssemblyName(e.Name).Name & ".dll")
                    Return If(File.Exists(dependency), System.Reflection.Assembly.LoadFrom(dependency), Nothing)
                End Function
            Dim assembly = System.Reflection.Assembly.LoadFrom(addInPath)
            Dim custom As Array = New Object() {}
            If appName.Equals("Access", StringComparison.OrdinalIgnoreCase) Then
                Dim accessAddIn = CreateAddIn(assembly, "welsatec7.AccessConnect", "welsatec.AccessConnect")
                accessAddIn.OnConnection(_officeApp, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
                _addIns.Add(accessAddIn)
            End If
            Dim addIn = CreateAddIn(assembly, "welsatec.Connect", "welsatec.Connect")
            addIn.OnConnection(_vbe, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, custom)
            _addIns.Add(addIn)
            ' Billing answers unpaid here: no licence check reaches Stripe's servers.
            StripeBilling.Unpaid.Install()
            For Each a In _addIns
                a.OnStartupComplete(custom)
            Next
            ShowStatus("Add-in connected: " & addInPath)
        Catch ex As Exception
            ShowStatus("Add-in failed: " & ex.GetBaseException().Message)
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    ''' <summary>As the editor does: by ProgId (CreateObject finds the class carrying it), else by the class's full name.</summary>
    Private Shared Function CreateAddIn(assembly As System.Reflection.Assembly, progId As String, typeName As String) As Extensibility.IDTExtensibility2
        Try
            Return DirectCast(CreateObject(progId), Extensibility.IDTExtensibility2)
        Catch ex As Exception
            Return DirectCast(Activator.CreateInstance(assembly.GetType(typeName, True)), Extensibility.IDTExtensibility2)
        End Try
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        RemoveHandler Application.Idle, AddressOf SyncAll
        Dim custom As Array = New Object() {}
        For Each addIn In Enumerable.Reverse(_addIns).ToList()
            Try
                addIn.OnBeginShutdown(custom)
                addIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, custom)
            Catch ex As Exception
                Console.Error.WriteLine("OnDisconnection of " & addIn.GetType().FullName & ": " & ex.ToString())
            End Try
        Next
        _addIns.Clear()
        _officeApp.Quit()
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub ShowStatus(message As String)
        _status.Items(0).Text = message
        Console.Error.WriteLine(message)
    End Sub

    ' ---- Following the editor's objects: done when the form is idle, so that changes made in a row show once. ----
    Private Sub SyncAll(sender As Object, e As EventArgs)
        If _barsDirty Then
            _barsDirty = False
            SyncBars()
        End If
        SyncModules()
        FollowActivePane()
        SyncPane()
    End Sub

    ''' <summary>Events of the editor's objects may come from another thread: the window is changed on its own.</summary>
    Private Sub OnUi(action As Action)
        If InvokeRequired Then BeginInvoke(action) Else action()
    End Sub

    ' ---- Command bars: the menu bar and toolbars as ToolStrips, the "Code Window" bar as the code pane's context menu. ----
    Private Sub SyncBars()
        Dim bars = _vbe.CommandBars.Cast(Of Office.CommandBar)().ToList()
        For Each gone In _strips.Keys.Where(Function(b) Not bars.Contains(b)).ToList()
            _bars.Controls.Remove(_strips(gone))
            _strips.Remove(gone)
        Next
        Dim top = 0
        For Each bar In bars
            If bar.Position = Office.MsoBarPosition.msoBarPopup Then
                If bar.Name = "Code Window" Then Fill(_codeMenu.Items, bar.Controls, True)
                Continue For
            End If
            Dim strip As ToolStrip = Nothing
            If Not _strips.TryGetValue(bar, strip) Then
                strip = If(bar.Type = Office.MsoBarType.msoBarTypeMenuBar, New MenuStrip(), New ToolStrip())
                strip.Dock = DockStyle.None
                strip.AutoSize = False
                strip.GripStyle = ToolStripGripStyle.Hidden
                AddHandler bar.Changed, Sub() _barsDirty = True
                _strips(bar) = strip
                _bars.Controls.Add(strip)
            End If
            Fill(strip.Items, bar.Controls, TypeOf strip Is MenuStrip)
            strip.Visible = bar.Visible
            If bar.Visible Then
                strip.SetBounds(0, top, _bars.ClientSize.Width, strip.GetPreferredSize(Size.Empty).Height)
                top += strip.Height
            End If
        Next
        _bars.Height = top
    End Sub

    Private Sub Fill(items As ToolStripItemCollection, controls As Office.CommandBarControls, inMenu As Boolean)
        items.Clear()
        For Each control As Office.CommandBarControl In controls
            If Not control.Visible Then Continue For
            If control.BeginGroup AndAlso items.Count > 0 Then items.Add(New ToolStripSeparator())
            Dim text = If(String.IsNullOrEmpty(control.Caption), control.TooltipText, control.Caption)
            Dim item As ToolStripItem
            If TypeOf control Is Office.CommandBarPopup Then
                Dim dropDown As ToolStripDropDownItem = If(inMenu, New ToolStripMenuItem(text), DirectCast(New ToolStripDropDownButton(text), ToolStripDropDownItem))
                Fill(dropDown.DropDownItems, DirectCast(control, Office.CommandBarPopup).Controls, True)
                item = dropDown
            Else
                item = If(inMenu, New ToolStripMenuItem(text), DirectCast(New ToolStripButton(text), ToolStripItem))
                AddHandler item.Click, Sub(sender, e) Execute(control, DirectCast(sender, ToolStripItem))
            End If
            item.Enabled = control.Enabled
            item.ToolTipText = control.TooltipText
            items.Add(item)
        Next
    End Sub

    ''' <summary>A click runs the control (its Click handlers); the control learns where it is on the screen first.</summary>
    Private Sub Execute(control As Office.CommandBarControl, item As ToolStripItem)
        Dim owner As Control = If(item.Owner, DirectCast(Me, Control))
        Dim place = owner.RectangleToScreen(item.Bounds)
        control.Left = place.Left : control.Top = place.Top : control.Width = place.Width : control.Height = place.Height
        SyncPane()
        Try
            control.Execute()
        Catch ex As Exception
            ShowStatus(control.Caption & ": " & ex.GetBaseException().Message)
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    ' ---- Tool windows: a docked panel each, shown and hidden with Window.Visible. ----
    Private Sub WindowAdded(window As Window)
        If window.Type = vbext_WindowType.vbext_wt_CodeWindow Then AddHandler window.Changed, Sub() OnUi(AddressOf FollowActivePane)
        If window.Type <> vbext_WindowType.vbext_wt_ToolWindow OrElse window.Control Is Nothing Then Return
        Dim title As New Label With {.Dock = DockStyle.Top, .Height = 20, .Text = window.Caption, .BackColor = SystemColors.ActiveCaption,
            .ForeColor = SystemColors.ActiveCaptionText, .TextAlign = ContentAlignment.MiddleLeft}
        Dim panel As New Panel With {.Dock = DockStyle.Right, .Width = 320, .Visible = window.Visible}
        ' The panel takes the width the pane was designed with (in the font in force), read as the add-in puts the pane in
        ' the window's host; the host's layout waits till then, so as not to size the pane to the panel first.
        Dim hosted As ControlEventHandler = Nothing
        hosted = Sub(sender, e)
                     RemoveHandler window.Control.ControlAdded, hosted
                     panel.Width = e.Control.Width
                     window.Control.ResumeLayout()
                 End Sub
        AddHandler window.Control.ControlAdded, hosted
        window.Control.SuspendLayout()
        window.Control.Dock = DockStyle.Fill
        panel.Controls.Add(window.Control)
        panel.Controls.Add(title)
        _toolPanels(window) = panel
        ' A click into the tool window makes it the editor's active window, as in the editor.
        AddHandler window.Control.Enter, Sub() window.SetFocus()
        _body.Controls.Add(panel)
        _body.Controls.SetChildIndex(panel, _body.Controls.IndexOf(_modules))
        AddHandler window.Changed, Sub()
                                       panel.Visible = window.Visible
                                       title.Text = window.Caption
                                   End Sub
    End Sub

    Private Sub WindowRemoved(window As Window)
        Dim panel As Panel = Nothing
        If _toolPanels.TryGetValue(window, panel) Then
            _body.Controls.Remove(panel)
            _toolPanels.Remove(window)
        End If
    End Sub

    ' ---- The project's modules: choosing one opens its code pane. ----
    Private Sub SyncModules()
        Dim names = (From project In _vbe.VBProjects.Cast(Of VBProject)()
                     From component In project.VBComponents.Cast(Of VBComponent)()
                     Select project.Name & "." & component.Name).ToList()
        Dim key = String.Join("|", names)
        If key <> _modulesKey Then
            _modulesKey = key
            _modules.Items.Clear()
            _modules.Items.AddRange(names.ToArray())
        End If
        Dim index = If(_pane Is Nothing, -1, _modules.Items.IndexOf(_pane.CodeModule.Parent.Collection.Parent.Name & "." & _pane.CodeModule.Name))
        If index <> _modules.SelectedIndex Then _modules.SelectedIndex = index
    End Sub

    Private Sub ModuleChosen(sender As Object, e As EventArgs)
        If _modules.SelectedIndex < 0 Then Return
        Dim parts = CStr(_modules.SelectedItem).Split("."c)
        Dim component = _vbe.VBProjects.Item(parts(0)).VBComponents.Item(parts(1))
        If _pane Is Nothing OrElse component.CodeModule IsNot _pane.CodeModule Then component.Activate()
    End Sub

    ' ---- The code pane: the text box shows the active CodeModule; edits go to it, and the caret and the pane's
    '      selection follow each other. ----
    Private Sub FollowActivePane()
        If _vbe.ActiveCodePane Is _pane Then Return
        If _pane IsNot Nothing Then
            _pane.Window.Control = Nothing
            RemoveHandler _pane.CodeModule.Changed, AddressOf PaneChanged
            RemoveHandler _pane.SelectionChanged, AddressOf PaneChanged
        End If
        _pane = _vbe.ActiveCodePane
        _paneSel = {} : _boxSel = {}
        _moduleDirty = True
        Text = "Microsoft Visual Basic for Applications" & If(_pane Is Nothing, "", " - " & _pane.Window.Caption)
        _code.ReadOnly = _pane Is Nothing
        If _pane IsNot Nothing Then
            _pane.Window.Control = _code
            AddHandler _pane.CodeModule.Changed, AddressOf PaneChanged
            AddHandler _pane.SelectionChanged, AddressOf PaneChanged
        End If
        SyncPane()
    End Sub

    Private Sub PaneChanged(sender As Object, e As EventArgs)
        If TypeOf sender Is CodeModule Then _moduleDirty = True
        OnUi(AddressOf SyncPane)
    End Sub

    Private Function ModuleLines() As List(Of String)
        Dim cm = _pane.CodeModule
        Return Enumerable.Range(1, cm.CountOfLines).Select(Function(n) cm.Lines(n, 1)).ToList()
    End Function

    Private Shared Function SplitLines(text As String) As List(Of String)
        If text.Length = 0 Then Return New List(Of String)
        Return Regex.Split(text, "\r\n|\r|\n").ToList()
    End Function

    Private Sub SyncPane()
        If _syncing Then Return
        _syncing = True
        Try
            If _pane Is Nothing Then
                _code.Text = ""
                Return
            End If
            _pane.CountOfVisibleLines = Math.Max(1, _code.ClientSize.Height \ _code.Font.Height)
            If _moduleDirty Then
                _moduleDirty = False
                Dim lines = ModuleLines()
                If Not lines.SequenceEqual(SplitLines(_code.Text)) Then
                    _code.Text = String.Join(vbCrLf, lines)
                    _paneSel = {}
                End If
            End If
            Dim sl, sc, el, ec As Integer
            _pane.GetSelection(sl, sc, el, ec)
            Dim boxSel = {_code.SelectionStart, _code.SelectionLength}
            If Not _paneSel.SequenceEqual({sl, sc, el, ec}) Then
                ' The add-in moved the selection: the caret follows.
                Dim start = IndexOf(sl, sc), [end] = IndexOf(el, ec)
                _code.Select(Math.Min(start, [end]), Math.Abs([end] - start))
                _code.ScrollToCaret()
                _paneSel = {sl, sc, el, ec}
                _boxSel = {_code.SelectionStart, _code.SelectionLength}
            ElseIf Not _boxSel.SequenceEqual(boxSel) Then
                ' The user moved the caret: the pane's selection follows.
                Dim startPos = PositionOf(boxSel(0)), endPos = PositionOf(boxSel(0) + boxSel(1))
                _pane.SetSelection(startPos.X, startPos.Y, endPos.X, endPos.Y)
                _pane.GetSelection(sl, sc, el, ec)
                _paneSel = {sl, sc, el, ec}
                _boxSel = boxSel
            End If
        Finally
            _syncing = False
        End Try
    End Sub

    ''' <summary>Typing: the changed lines (between the unchanged ones at the top and at the bottom) go to the module.</summary>
    Private Sub CodeEdited(sender As Object, e As EventArgs)
        If _syncing OrElse _pane Is Nothing Then Return
        _syncing = True
        Try
            Dim cm = _pane.CodeModule
            Dim oldLines = ModuleLines(), newLines = SplitLines(_code.Text)
            Dim head = 0
            While head < oldLines.Count AndAlso head < newLines.Count AndAlso oldLines(head) = newLines(head)
                head += 1
            End While
            Dim tail = 0
            While tail < oldLines.Count - head AndAlso tail < newLines.Count - head AndAlso
                  oldLines(oldLines.Count - 1 - tail) = newLines(newLines.Count - 1 - tail)
                tail += 1
            End While
            If oldLines.Count - head - tail > 0 Then cm.DeleteLines(head + 1, oldLines.Count - head - tail)
            If newLines.Count - head - tail > 0 Then cm.InsertLines(head + 1, String.Join(vbCrLf, newLines.GetRange(head, newLines.Count - head - tail)))
        Finally
            _syncing = False
        End Try
        SyncPane()
    End Sub

    ''' <summary>The text box index of a 1-based line and column.</summary>
    Private Function IndexOf(line As Integer, column As Integer) As Integer
        Dim text = _code.Text, index = 0
        For n = 1 To line - 1
            Dim brk = text.IndexOfAny({ChrW(13), ChrW(10)}, index)
            If brk < 0 Then Return text.Length
            index = brk + If(text(brk) = ChrW(13) AndAlso brk + 1 < text.Length AndAlso text(brk + 1) = ChrW(10), 2, 1)
        Next
        Dim lineEnd = text.IndexOfAny({ChrW(13), ChrW(10)}, index)
        If lineEnd < 0 Then lineEnd = text.Length
        Return Math.Min(index + column - 1, lineEnd)
    End Function

    ''' <summary>The 1-based line (X) and column (Y) of a text box index.</summary>
    Private Function PositionOf(index As Integer) As Point
        Dim before = _code.Text.Substring(0, Math.Min(index, _code.Text.Length))
        Dim lines = Regex.Split(before, "\r\n|\r|\n")
        Return New Point(lines.Length, lines(lines.Length - 1).Length + 1)
    End Function
End Class

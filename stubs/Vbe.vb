' Stand-in for the VBA editor's object model (Microsoft.Vbe.Interop, VBIDE 5.3), which can't be had here: the editor,
' its projects, components and code modules held in memory. Code modules really hold, insert, delete, replace and find
' lines, and find procedures the way the editor does; code panes keep the selection; windows can be shown, focused and
' closed; tool windows are created from a control's ProgId. Deviation from the real type library: CodeModule's
' default member is Lines (the add-in indexes modules as cm(line, count)). A host program shows the windows and
' follows VBE.Windows.WindowAdded, Window.Changed, CodeModule.Changed and CodePane.SelectionChanged.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Vbe.Interop

    ''' <summary>
    ''' Holds the whole editor object model in memory. A VBE owns the project, code pane and window
    ''' collections. Each project owns its components and references, and each component owns one
    ''' CodeModule. A module's CodePane and its code Window are created the first time CodePane is
    ''' read, and are then registered with the editor's CodePanes and Windows; ClosePane undoes both
    ''' registrations. Procedures are not stored but re-parsed from the line list on every query, so
    ''' line edits take effect at once. Setting ActiveCodePane makes that pane's project the active
    ''' project and its window the active window. Registered sinks hear project changes, and hosts
    ''' follow the Changed, SelectionChanged and WindowAdded events.
    ''' </summary>
    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
        vbext_ct_ClassModule = 2
        vbext_ct_MSForm = 3
        vbext_ct_ActiveXDesigner = 11
        vbext_ct_Document = 100
    End Enum

    Public Enum vbext_ProcKind
        vbext_pk_Proc = 0
        vbext_pk_Let = 1
        vbext_pk_Set = 2
        vbext_pk_Get = 3
    End Enum

    Public Enum vbext_ProjectProtection
        vbext_pp_none = 0
        vbext_pp_locked = 1
    End Enum

    Public Enum vbext_VBAMode
        vbext_vm_Run = 0
        vbext_vm_Break = 1
        vbext_vm_Design = 2
    End Enum

    Public Enum vbext_WindowType
        vbext_wt_CodeWindow = 0
        vbext_wt_Designer = 1
        vbext_wt_Browser = 2
        vbext_wt_Watch = 3
        vbext_wt_Locals = 4
        vbext_wt_Immediate = 5
        vbext_wt_ProjectWindow = 6
        vbext_wt_PropertyWindow = 7
        vbext_wt_Find = 8
        vbext_wt_FindReplace = 9
        vbext_wt_Toolbox = 10
        vbext_wt_LinkedWindowFrame = 11
        vbext_wt_MainWindow = 12
        vbext_wt_ToolWindow = 15
    End Enum

    ''' <summary>The VBProjects events. No connection points here: a sink registers with VBProjects.AddSink.</summary>
    Public Interface _dispVBProjectsEvents
        Sub ItemAdded(VBProject As VBProject)
        Sub ItemRemoved(VBProject As VBProject)
        Sub ItemRenamed(VBProject As VBProject, OldName As String)
        Sub ItemActivated(VBProject As VBProject)
    End Interface

    ''' <summary>The editor. New VBE(hostApplicationName) builds its standard windows and command bars.</summary>
    Public Class VBE
        Private _activeVBProject As VBProject
        Private _activeCodePane As CodePane
        Private ReadOnly _hostApplicationName As String

        Public Sub New(Optional hostApplicationName As String = "Excel")
            _hostApplicationName = hostApplicationName
            VBProjects = New VBProjects(Me)
            CodePanes = New CodePanes(Me)
            Windows = New Windows(Me)
            MainWindow = New Window(Me, "Microsoft Visual Basic for Applications", vbext_WindowType.vbext_wt_MainWindow) With {.Visible = True}
            Windows.Add(New Window(Me, "Project - VBAProject", vbext_WindowType.vbext_wt_ProjectWindow) With {.Visible = True})
            Windows.Add(New Window(Me, "Properties", vbext_WindowType.vbext_wt_PropertyWindow) With {.Visible = True})
            Windows.Add(New Window(Me, "Immediate", vbext_WindowType.vbext_wt_Immediate) With {.Visible = True})
            CommandBars = Microsoft.Office.Core.CommandBars.ForEditor(hostApplicationName)
            ' Built-in commands that do the editor's work: Paste into the code pane, Run Sub/UserForm runs a macro, Reset
            ' leaves break mode, Options opens the Options dialog. (The copies on the other bars run these originals.)
            AddHandler DirectCast(CommandBars("Menu Bar").FindControl(, 22,,, True), Microsoft.Office.Core.CommandBarButton).Click, AddressOf PasteClick
            AddHandler DirectCast(CommandBars("Menu Bar").FindControl(, 186,,, True), Microsoft.Office.Core.CommandBarButton).Click, AddressOf RunClick
            AddHandler DirectCast(CommandBars("Menu Bar").FindControl(, 228,,, True), Microsoft.Office.Core.CommandBarButton).Click, AddressOf ResetClick
            AddHandler DirectCast(CommandBars("Menu Bar").FindControl(, 522,,, True), Microsoft.Office.Core.CommandBarButton).Click, Sub() Stubs.VbeOptionsDialog.Open(Version)
        End Sub

        Public ReadOnly Property VBProjects As VBProjects
        Public ReadOnly Property CodePanes As CodePanes
        Public ReadOnly Property Windows As Windows
        Public ReadOnly Property MainWindow As Window
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
        ''' <summary>
        ''' Version can be set here and starts as a fixed string; in the editor's object model
        ''' VBE.Version is read-only.
        ''' </summary>
        Public Property Version As String = "7.01"
        Public ReadOnly Property ActiveWindow As Window

        Public Property ActiveVBProject As VBProject
            Get
                Return _activeVBProject
            End Get
            Set(value As VBProject)
                If value Is _activeVBProject Then Return
                _activeVBProject = value
                If value IsNot Nothing Then VBProjects.RaiseActivated(value)
            End Set
        End Property

        Public Property ActiveCodePane As CodePane
            Get
                Return _activeCodePane
            End Get
            Set(value As CodePane)
                _activeCodePane = value
                If value IsNot Nothing Then
                    Dim project = value.CodeModule.Parent.Collection.Parent
                    If project IsNot _activeVBProject Then ActiveVBProject = project
                    SetActiveWindow(value.Window)
                    value.Window.Visible = True
                End If
            End Set
        End Property

        Friend Sub SetActiveWindow(window As Window)
            _ActiveWindow = window
        End Sub

        Private Sub PasteClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
            If ActiveWindow IsNot Nothing AndAlso ActiveWindow.Type <> vbext_WindowType.vbext_wt_CodeWindow Then
                ' Other windows (the Immediate window) paste into their own focused text box.
                Dim box = TryCast(ActiveWindow.Control, TextBoxBase)
                If box IsNot Nothing AndAlso Clipboard.ContainsText() Then box.SelectedText = Clipboard.GetText()
                Return
            End If
            If _activeCodePane Is Nothing OrElse Not Clipboard.ContainsText() Then Return
            _activeCodePane.ReplaceSelection(Clipboard.GetText())
        End Sub

        ''' <summary>
        ''' The host application runs the macro that holds the caret; elsewhere it shows its Macros dialog, as the editor
        ''' does.
        ''' </summary>
        Private Sub RunClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
            Dim application = OfficeApps.RunningApplications.Running(_hostApplicationName)
            If application Is Nothing Then Return
            Dim macro As String = Nothing
            If _activeCodePane IsNot Nothing Then
                Dim line, column, endLine, endColumn As Integer
                _activeCodePane.GetSelection(line, column, endLine, endColumn)
                Dim codeModule = _activeCodePane.CodeModule
                Dim name = "!" & codeModule.Name & "." & codeModule.ProcOfLine(line, vbext_ProcKind.vbext_pk_Proc)
                macro = application.Macros(codeModule.Parent.Collection.Parent).FirstOrDefault(Function(m) m.EndsWith(name, StringComparison.OrdinalIgnoreCase))
            End If
            If macro Is Nothing Then
                application.CommandBars.FindControl(, 186).Execute()
            Else
                application.Run(macro)
            End If
        End Sub

        Private Sub ResetClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
            For Each project As VBProject In VBProjects
                project.Mode = vbext_VBAMode.vbext_vm_Design
            Next
        End Sub
    End Class

    Public Class VBProjects
        Inherits Stubs.ItemList(Of VBProject)

        Private ReadOnly _sinks As New List(Of _dispVBProjectsEvents)

        Friend Sub New(vbe As VBE)
            Me.VBE = vbe
        End Sub

        Public ReadOnly Property VBE As VBE
        Public ReadOnly Property Parent As VBE
            Get
                Return VBE
            End Get
        End Property

        ''' <summary>By 1-based index or by project name.</summary>
        Public Function Item(index As Object) As VBProject
            Return ItemOf(index, Function(p) p.Name)
        End Function

        ''' <summary>Opens a new project (the host's part: a document or add-in being loaded). The first becomes active.
        ''' load puts in what the project holds as it opens (a document's modules), before the sinks hear of it.</summary>
        Public Function Add(Optional Name As String = "VBAProject", Optional FileName As String = "", Optional load As Action(Of VBProject) = Nothing) As VBProject
            ' The editor's VBProjects.Add takes only a project type; this one takes a name, a file
            ' name and an optional loader, and it adds the project at once.
            Dim project As New VBProject(Me, Name, FileName)
            Items.Add(project)
            load?.Invoke(project)
            For Each sink In _sinks.ToList()
                sink.ItemAdded(project)
            Next
            If VBE.ActiveVBProject Is Nothing Then VBE.ActiveVBProject = project
            Return project
        End Function

        ''' <summary>Closes a project (its document was closed).</summary>
        Public Sub Remove(project As VBProject)
            If Not Items.Remove(project) Then Return
            For Each component As VBComponent In project.VBComponents
                component.CodeModule.ClosePane()
            Next
            For Each sink In _sinks.ToList()
                sink.ItemRemoved(project)
            Next
            If VBE.ActiveVBProject Is project Then VBE.ActiveVBProject = Items.FirstOrDefault()
        End Sub

        ''' <summary>Registers an event sink (what IConnectionPoint.Advise does with the real editor).</summary>
        Public Sub AddSink(sink As _dispVBProjectsEvents)
            If Not _sinks.Contains(sink) Then _sinks.Add(sink)
        End Sub

        Public Sub RemoveSink(sink As _dispVBProjectsEvents)
            _sinks.Remove(sink)
        End Sub

        Friend Sub RaiseRenamed(project As VBProject, oldName As String)
            For Each sink In _sinks.ToList()
                sink.ItemRenamed(project, oldName)
            Next
        End Sub

        Friend Sub RaiseActivated(project As VBProject)
            For Each sink In _sinks.ToList()
                sink.ItemActivated(project)
            Next
        End Sub
    End Class

    Public Class VBProject
        Private _name As String

        Friend Sub New(collection As VBProjects, name As String, fileName As String)
            Me.Collection = collection
            _name = name
            Me.FileName = fileName
            VBComponents = New VBComponents(Me)
            References = New References(Me)
        End Sub

        Public ReadOnly Property Collection As VBProjects
        Public ReadOnly Property VBE As VBE
            Get
                Return Collection.VBE
            End Get
        End Property
        Public ReadOnly Property VBComponents As VBComponents
        Public ReadOnly Property References As References
        ''' <summary>
        ''' FileName can be set here; in the editor's object model VBProject.FileName is read-only.
        ''' </summary>
        Public Property FileName As String
        Public Property BuildFileName As String = ""
        ''' <summary>
        ''' Protection and Mode can be set here; in the editor's object model both are read-only,
        ''' and Mode changes only as code runs, breaks or is reset (ResetClick sets Mode here).
        ''' </summary>
        Public Property Protection As vbext_ProjectProtection = vbext_ProjectProtection.vbext_pp_none
        Public Property Mode As vbext_VBAMode = vbext_VBAMode.vbext_vm_Design
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                Dim oldName = _name
                _name = value
                If oldName <> value Then Collection.RaiseRenamed(Me, oldName)
            End Set
        End Property
    End Class

    Public Class VBComponents
        Inherits Stubs.ItemList(Of VBComponent)

        Friend Sub New(parent As VBProject)
            Me.Parent = parent
        End Sub

        Public ReadOnly Property Parent As VBProject
        Public ReadOnly Property VBE As VBE
            Get
                Return Parent.VBE
            End Get
        End Property

        ''' <summary>By component name or by 1-based index.</summary>
        Public Function Item(index As Object) As VBComponent
            Return ItemOf(index, Function(c) c.Name)
        End Function

        ''' <summary>Adds Module1, Class1, UserForm1 ... (the first free number).</summary>
        Public Function Add(ComponentType As vbext_ComponentType) As VBComponent
            Dim stem As String
            Select Case ComponentType
                Case vbext_ComponentType.vbext_ct_ClassModule : stem = "Class"
                Case vbext_ComponentType.vbext_ct_MSForm : stem = "UserForm"
                Case vbext_ComponentType.vbext_ct_Document : stem = "Document"
                Case vbext_ComponentType.vbext_ct_ActiveXDesigner : stem = "Designer"
                Case Else : stem = "Module"
            End Select
            Dim n As Integer = 1
            While Find(stem & n) IsNot Nothing
                n += 1
            End While
            Return AddNamed(ComponentType, stem & n, "")
        End Function

        ''' <summary>Imports a .bas, .cls or .frm file: the name from its Attribute VB_Name line, the file header left out.</summary>
        Public Function Import(FileName As String) As VBComponent
            Dim componentType As vbext_ComponentType
            Select Case Path.GetExtension(FileName).ToLowerInvariant()
                Case ".cls" : componentType = vbext_ComponentType.vbext_ct_ClassModule
                Case ".frm" : componentType = vbext_ComponentType.vbext_ct_MSForm
                Case Else : componentType = vbext_ComponentType.vbext_ct_StdModule
            End Select
            Dim name As String = Path.GetFileNameWithoutExtension(FileName)
            Dim body As New List(Of String)
            Dim inHeader As Boolean = True
            Dim depth As Integer = 0
            For Each line In File.ReadAllLines(FileName, Encoding.Default)
                Dim trimmed = line.Trim()
                If inHeader Then
                    If depth > 0 Then
                        If Regex.IsMatch(trimmed, "^Begin\b", RegexOptions.IgnoreCase) Then depth += 1
                        If Regex.IsMatch(trimmed, "^End$", RegexOptions.IgnoreCase) Then depth -= 1
                        Continue For
                    End If
                    If Regex.IsMatch(trimmed, "^VERSION\s", RegexOptions.IgnoreCase) Then Continue For
                    If Regex.IsMatch(trimmed, "^Begin\b", RegexOptions.IgnoreCase) Then
                        depth = 1
                        Continue For
                    End If
                    If Regex.IsMatch(trimmed, "^Object\s*=", RegexOptions.IgnoreCase) Then Continue For
                    Dim m = Regex.Match(trimmed, "^Attribute\s+VB_Name\s*=\s*""([^""]*)""", RegexOptions.IgnoreCase)
                    If m.Success Then
                        name = m.Groups(1).Value
                        Continue For
                    End If
                    If trimmed.StartsWith("Attribute ", StringComparison.OrdinalIgnoreCase) Then Continue For
                    inHeader = False
                End If
                ' The editor hides member attributes too.
                If trimmed.StartsWith("Attribute ", StringComparison.OrdinalIgnoreCase) Then Continue For
                body.Add(line)
            Next
            Dim unique As String = name
            Dim n As Integer = 1
            While Find(unique) IsNot Nothing
                unique = name & n
                n += 1
            End While
            Return AddNamed(componentType, unique, String.Join(vbCrLf, body))
        End Function

        Public Sub Remove(VBComponent As VBComponent)
            If VBComponent.Type = vbext_ComponentType.vbext_ct_Document Then
                Throw New InvalidOperationException("Can't remove a document module")
            End If
            VBComponent.CodeModule.ClosePane()
            Items.Remove(VBComponent)
        End Sub

        Friend Function Find(name As String) As VBComponent
            Return Items.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function AddNamed(componentType As vbext_ComponentType, name As String, code As String) As VBComponent
            Dim component As New VBComponent(Me, componentType, name)
            Items.Add(component)
            If code.Length > 0 Then component.CodeModule.InsertLines(1, code)
            Return component
        End Function
    End Class

    Public Class VBComponent
        Private _name As String

        Friend Sub New(collection As VBComponents, type As vbext_ComponentType, name As String)
            Me.Collection = collection
            Me.Type = type
            _name = name
            CodeModule = New CodeModule(Me)
            Properties = New Properties(Me)
            Properties.Add("Name", Nothing)
            If type = vbext_ComponentType.vbext_ct_MSForm Then
                Properties.Add("Caption", name)
                Properties.Add("Width", 240.0!)
                Properties.Add("Height", 180.0!)
                Designer = New Forms.UserFormDesigner()
            End If
        End Sub

        Public ReadOnly Property Collection As VBComponents
        Public ReadOnly Property VBE As VBE
            Get
                Return Collection.VBE
            End Get
        End Property
        Public ReadOnly Property Type As vbext_ComponentType
        Public ReadOnly Property CodeModule As CodeModule
        Public ReadOnly Property Properties As Properties
        ''' <summary>The form designer (MSForms) of a UserForm; Nothing for other components.</summary>
        Public ReadOnly Property Designer As Object

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If String.Equals(value, _name, StringComparison.Ordinal) Then Return
                If Not Regex.IsMatch(If(value, ""), "^[A-Za-z][A-Za-z0-9_]{0,30}$") Then
                    Throw New ArgumentException("Invalid name: " & value)
                End If
                Dim other = Collection.Find(value)
                If other IsNot Nothing AndAlso other IsNot Me Then
                    Throw New ArgumentException("Name conflicts with existing module, project, or object library: " & value)
                End If
                _name = value
                CodeModule.OnRenamed()
            End Set
        End Property

        ''' <summary>Opens the component's code window and makes its code pane the active one.</summary>
        Public Sub Activate()
            CodeModule.CodePane.Show()
        End Sub

        ''' <summary>Writes the component to a file, with the header (Attribute VB_Name ...) the editor writes.</summary>
        Public Sub Export(FileName As String)
            Dim text As New StringBuilder()
            Select Case Type
                Case vbext_ComponentType.vbext_ct_ClassModule
                    text.AppendLine("VERSION 1.0 CLASS").AppendLine("BEGIN").AppendLine("  MultiUse = -1  'True").AppendLine("END")
                Case vbext_ComponentType.vbext_ct_MSForm
                    text.AppendLine("VERSION 5.00")
                    ' Only the .frm text is written here; the editor's Export of a UserForm also
                    ' writes the form's binary .frx file beside it.
                    text.AppendLine("Begin {C62A69F0-16DC-11CE-9E98-00AA00574A4F} " & Name)
                    text.AppendLine("   Caption         =   """ & CStr(Properties.Item("Caption").Value) & """")
                    text.AppendLine("   ClientHeight    =   " & CSng(Properties.Item("Height").Value) * 20)
                    text.AppendLine("   ClientWidth     =   " & CSng(Properties.Item("Width").Value) * 20)
                    text.AppendLine("End")
            End Select
            text.AppendLine("Attribute VB_Name = """ & Name & """")
            If Type <> vbext_ComponentType.vbext_ct_StdModule Then
                Dim isClass = Type = vbext_ComponentType.vbext_ct_ClassModule
                text.AppendLine("Attribute VB_GlobalNameSpace = False")
                text.AppendLine("Attribute VB_Creatable = False")
                text.AppendLine("Attribute VB_PredeclaredId = " & If(isClass, "False", "True"))
                text.AppendLine("Attribute VB_Exposed = False")
            End If
            If CodeModule.CountOfLines > 0 Then text.AppendLine(CodeModule.Lines(1, CodeModule.CountOfLines))
            File.WriteAllText(FileName, text.ToString(), Encoding.Default)
        End Sub
    End Class

    ''' <summary>A module's code: a list of lines, with procedures found as the editor finds them.</summary>
    Public Class CodeModule
        Private ReadOnly _lines As New List(Of String)
        Private _codePane As CodePane

        ''' <summary>Raised when lines change, so a host showing the code can refresh.</summary>
        Public Event Changed As EventHandler

        Friend Sub New(parent As VBComponent)
            Me.Parent = parent
        End Sub

        Public ReadOnly Property Parent As VBComponent
        Public ReadOnly Property VBE As VBE
            Get
                Return Parent.VBE
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Parent.Name
            End Get
        End Property

        ''' <summary>The module's code window; opened (hidden) on first use.</summary>
        Public ReadOnly Property CodePane As CodePane
            Get
                If _codePane Is Nothing Then
                    _codePane = New CodePane(Me)
                    VBE.CodePanes.Add(_codePane)
                    VBE.Windows.Add(_codePane.Window)
                End If
                Return _codePane
            End Get
        End Property

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return _lines.Count
            End Get
        End Property

        ''' <summary>The lines before the first procedure's comments, or up to the last non-blank line if there is none.</summary>
        Public ReadOnly Property CountOfDeclarationLines As Integer
            Get
                Dim procs = ParseProcedures()
                If procs.Count > 0 Then Return procs(0).StartLine - 1
                For i As Integer = _lines.Count To 1 Step -1
                    If _lines(i - 1).Trim().Length > 0 Then Return i
                Next
                Return 0
            End Get
        End Property

        ''' <summary>Count lines from StartLine, joined by CrLf (the default member here, see the file's header).</summary>
        Default Public ReadOnly Property Lines(StartLine As Integer, Count As Integer) As String
            Get
                If StartLine < 1 Then Throw New ArgumentOutOfRangeException(NameOf(StartLine), "Invalid procedure call or argument")
                If Count <= 0 OrElse StartLine > _lines.Count Then Return ""
                Dim take = Math.Min(Count, _lines.Count - StartLine + 1)
                Return String.Join(vbCrLf, _lines.GetRange(StartLine - 1, take))
            End Get
        End Property

        ''' <summary>Inserts the text (one or more lines) before Line; past the end it is appended.</summary>
        Public Sub InsertLines(Line As Integer, [String] As String)
            If Line < 1 Then Throw New ArgumentOutOfRangeException(NameOf(Line), "Invalid procedure call or argument")
            Dim index = Math.Min(Line - 1, _lines.Count)
            _lines.InsertRange(index, SplitLines([String]))
            OnChanged()
        End Sub

        Public Sub DeleteLines(StartLine As Integer, Optional Count As Integer = 1)
            If StartLine < 1 OrElse StartLine > _lines.Count Then Throw New ArgumentOutOfRangeException(NameOf(StartLine), "Invalid procedure call or argument")
            _lines.RemoveRange(StartLine - 1, Math.Max(0, Math.Min(Count, _lines.Count - StartLine + 1)))
            OnChanged()
        End Sub

        Public Sub ReplaceLine(Line As Integer, [String] As String)
            If Line < 1 OrElse Line > _lines.Count Then Throw New ArgumentOutOfRangeException(NameOf(Line), "Invalid procedure call or argument")
            _lines.RemoveAt(Line - 1)
            _lines.InsertRange(Line - 1, SplitLines([String]))
            OnChanged()
        End Sub

        ''' <summary>Inserts the text before the first procedure, or at the end if there is none.</summary>
        Public Sub AddFromString([String] As String)
            Dim procs = ParseProcedures()
            Dim index = If(procs.Count > 0, procs(0).StartLine - 1, _lines.Count)
            _lines.InsertRange(index, SplitLines([String]))
            OnChanged()
        End Sub

        Public Sub AddFromFile(FileName As String)
            AddFromString(File.ReadAllText(FileName, Encoding.Default))
        End Sub

        ''' <summary>
        ''' Finds Target between the given positions (EndLine/EndColumn -1: to the end); on success the four
        ''' arguments are set to the match. PatternSearch takes * ? # [..] wildcards.
        ''' </summary>
        Public Function Find(Target As String, ByRef StartLine As Integer, ByRef StartColumn As Integer, ByRef EndLine As Integer, ByRef EndColumn As Integer,
                             Optional WholeWord As Boolean = False, Optional MatchCase As Boolean = False, Optional PatternSearch As Boolean = False) As Boolean
            Dim pattern As String
            If PatternSearch Then
                pattern = Regex.Replace(Regex.Escape(Target), "\\\*|\\\?|\#|\\\[(!?)([^\]]*)\]",
                    Function(m)
                        Select Case m.Value
                            Case "\*" : Return ".*"
                            Case "\?" : Return "."
                            Case "#" : Return "\d"
                            Case Else : Return "[" & If(m.Groups(1).Value = "!", "^", "") & m.Groups(2).Value.Replace("\", "") & "]"
                        End Select
                    End Function)
            Else
                pattern = Regex.Escape(Target)
            End If
            If WholeWord Then pattern = "\b" & pattern & "\b"
            Dim re As New Regex(pattern, If(MatchCase, RegexOptions.None, RegexOptions.IgnoreCase))
            Dim firstLine = Math.Max(1, StartLine)
            Dim lastLine = If(EndLine < 1 OrElse EndLine > _lines.Count, _lines.Count, EndLine)
            For lineNo As Integer = firstLine To lastLine
                Dim text = _lines(lineNo - 1)
                Dim fromCol = If(lineNo = firstLine, Math.Max(1, StartColumn), 1)
                Dim toCol = If(lineNo = lastLine AndAlso EndColumn > 0, Math.Min(EndColumn, text.Length + 1), text.Length + 1)
                If fromCol > text.Length + 1 Then Continue For
                Dim m = re.Match(text.Substring(0, toCol - 1), fromCol - 1)
                If m.Success Then
                    StartLine = lineNo
                    EndLine = lineNo
                    StartColumn = m.Index + 1
                    EndColumn = m.Index + m.Length + 1
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>The procedure that Line belongs to (its comments above included), and its kind; "" in the declarations.</summary>
        Public Function ProcOfLine(Line As Integer, ByRef ProcKind As vbext_ProcKind) As String
            For Each proc In ParseProcedures()
                If Line >= proc.StartLine AndAlso Line <= proc.EndLine Then
                    ProcKind = proc.Kind
                    Return proc.Name
                End If
            Next
            Return ""
        End Function

        ''' <summary>The first line after the previous procedure's End (or the last declaration): its comments and blank lines.</summary>
        Public ReadOnly Property ProcStartLine(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Get
                Return FindProc(ProcName, ProcKind).StartLine
            End Get
        End Property

        ''' <summary>The line of the Sub/Function/Property statement.</summary>
        Public ReadOnly Property ProcBodyLine(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Get
                Return FindProc(ProcName, ProcKind).BodyLine
            End Get
        End Property

        ''' <summary>From ProcStartLine to the End line (for the last procedure, to the end of the module).</summary>
        Public ReadOnly Property ProcCountLines(ProcName As String, ProcKind As vbext_ProcKind) As Integer
            Get
                Dim proc = FindProc(ProcName, ProcKind)
                Return proc.EndLine - proc.StartLine + 1
            End Get
        End Property

        Friend ReadOnly Property HasPane As Boolean
            Get
                Return _codePane IsNot Nothing
            End Get
        End Property

        Friend Sub ClosePane()
            If _codePane Is Nothing Then Return
            Dim pane = _codePane
            _codePane = Nothing
            VBE.CodePanes.Remove(pane)
            VBE.Windows.Remove(pane.Window)
            If VBE.ActiveCodePane Is pane Then VBE.ActiveCodePane = Nothing
        End Sub

        Friend Sub OnRenamed()
            If _codePane IsNot Nothing Then _codePane.Window.Caption = CodePane.CaptionFor(Me)
        End Sub

        Private Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Private Shared Function SplitLines(text As String) As String()
            If text Is Nothing Then Return {""}
            Return text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
        End Function

        Private Class ProcInfo
            Public Name As String
            Public Kind As vbext_ProcKind
            Public StartLine As Integer
            Public BodyLine As Integer
            Public EndLine As Integer
        End Class

        Private Shared ReadOnly DeclarationPattern As New Regex(
            "^\s*(?:(?:Public|Private|Friend)\s+)?(?:Static\s+)?(Sub|Function|Property\s+(Get|Let|Set))\s+([A-Za-z_][A-Za-z0-9_]*)",
            RegexOptions.IgnoreCase)
        Private Shared ReadOnly EndPattern As New Regex("^\s*End\s+(Sub|Function|Property)\b", RegexOptions.IgnoreCase)

        Private Function FindProc(name As String, kind As vbext_ProcKind) As ProcInfo
            Dim procs = ParseProcedures()
            ' Sub and Function are vbext_pk_Proc; a property is found by its accessor kind.
            Dim proc = procs.Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso p.Kind = kind)
            If proc Is Nothing Then Throw New ArgumentException("Sub or Function not defined: " & name)
            Return proc
        End Function

        Private Function ParseProcedures() As List(Of ProcInfo)
            Dim procs As New List(Of ProcInfo)
            Dim lastCodeLine As Integer = 0
            Dim current As ProcInfo = Nothing
            Dim i As Integer = 0
            While i < _lines.Count
                Dim first As Integer = i
                Dim logical As String = _lines(i)
                ' A line continued with " _" is one statement.
                While logical.EndsWith(" _") AndAlso i + 1 < _lines.Count
                    i += 1
                    logical = logical.Substring(0, logical.Length - 1) & _lines(i)
                End While
                Dim trimmed = logical.Trim()
                If current Is Nothing Then
                    Dim m = DeclarationPattern.Match(logical)
                    If m.Success Then
                        Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
                        Select Case m.Groups(2).Value.ToLowerInvariant()
                            Case "get" : kind = vbext_ProcKind.vbext_pk_Get
                            Case "let" : kind = vbext_ProcKind.vbext_pk_Let
                            Case "set" : kind = vbext_ProcKind.vbext_pk_Set
                        End Select
                        current = New ProcInfo With {.Name = m.Groups(3).Value, .Kind = kind, .StartLine = lastCodeLine + 1, .BodyLine = first + 1}
                    ElseIf trimmed.Length > 0 AndAlso Not trimmed.StartsWith("'") AndAlso Not trimmed.StartsWith("Rem ", StringComparison.OrdinalIgnoreCase) Then
                        lastCodeLine = i + 1
                    End If
                ElseIf EndPattern.IsMatch(logical) Then
                    current.EndLine = i + 1
                    procs.Add(current)
                    lastCodeLine = i + 1
                    current = Nothing
                End If
                i += 1
            End While
            If current IsNot Nothing Then
                current.EndLine = _lines.Count
                procs.Add(current)
            End If
            ' The lines after the last End belong to the last procedure.
            If procs.Count > 0 Then procs(procs.Count - 1).EndLine = _lines.Count
            Return procs
        End Function
    End Class

    ''' <summary>A module's code window: keeps the selection (1-based lines and columns) and the top line.</summary>
    Public Class CodePane
        Private _startLine As Integer = 1, _startColumn As Integer = 1, _endLine As Integer = 1, _endColumn As Integer = 1
        Private _topLine As Integer = 1

        ''' <summary>Raised when the selection or the top line changes, so a host showing the pane can follow.</summary>
        Public Event SelectionChanged As EventHandler

        Friend Sub New(codeModule As CodeModule)
            Me.CodeModule = codeModule
            Window = New Window(codeModule.VBE, CaptionFor(codeModule), vbext_WindowType.vbext_wt_CodeWindow) With {.CodePane = Me}
        End Sub

        Public ReadOnly Property CodeModule As CodeModule
        Public ReadOnly Property Window As Window
        Public ReadOnly Property VBE As VBE
            Get
                Return CodeModule.VBE
            End Get
        End Property
        Public ReadOnly Property Collection As CodePanes
            Get
                Return VBE.CodePanes
            End Get
        End Property

        ''' <summary>Lines the pane shows; a host showing the pane sets it from its size.</summary>
        Public Property CountOfVisibleLines As Integer = 30

        Public Property TopLine As Integer
            Get
                Return _topLine
            End Get
            Set(value As Integer)
                _topLine = Math.Max(1, Math.Min(value, Math.Max(1, CodeModule.CountOfLines)))
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub GetSelection(ByRef StartLine As Integer, ByRef StartColumn As Integer, ByRef EndLine As Integer, ByRef EndColumn As Integer)
            StartLine = _startLine
            StartColumn = _startColumn
            EndLine = _endLine
            EndColumn = _endColumn
        End Sub

        ''' <summary>Sets the selection; lines are kept within the module, columns from 1. The top line follows the caret.</summary>
        Public Sub SetSelection(StartLine As Integer, StartColumn As Integer, EndLine As Integer, EndColumn As Integer)
            Dim lastLine = Math.Max(1, CodeModule.CountOfLines)
            _startLine = Math.Max(1, Math.Min(StartLine, lastLine))
            _endLine = Math.Max(1, Math.Min(EndLine, lastLine))
            _startColumn = Math.Max(1, StartColumn)
            _endColumn = Math.Max(1, EndColumn)
            If _startLine < _topLine OrElse _startLine >= _topLine + CountOfVisibleLines Then
                _topLine = Math.Max(1, _startLine - CountOfVisibleLines \ 2)
            End If
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Shows the code window and makes this the active code pane.</summary>
        Public Sub Show()
            Window.Visible = True
            Window.SetFocus()
        End Sub

        ''' <summary>Replaces the selected text with the given text and puts the caret after it (typing, pasting).</summary>
        Public Sub ReplaceSelection(text As String)
            Dim startLine = _startLine, startCol = _startColumn, endLine = _endLine, endCol = _endColumn
            If endLine < startLine OrElse (endLine = startLine AndAlso endCol < startCol) Then
                startLine = _endLine : startCol = _endColumn : endLine = _startLine : endCol = _startColumn
            End If
            Dim first = If(startLine <= CodeModule.CountOfLines, CodeModule.Lines(startLine, 1), "")
            Dim last = If(endLine <= CodeModule.CountOfLines, CodeModule.Lines(endLine, 1), "")
            Dim left = first.Substring(0, Math.Min(startCol - 1, first.Length))
            Dim right = last.Substring(Math.Min(endCol - 1, last.Length))
            If startLine <= CodeModule.CountOfLines Then CodeModule.DeleteLines(startLine, Math.Min(endLine, CodeModule.CountOfLines) - startLine + 1)
            Dim inserted = (left & text).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            CodeModule.InsertLines(startLine, left & text & right)
            Dim caretLine = startLine + inserted.Length - 1
            Dim caretCol = inserted(inserted.Length - 1).Length + 1
            SetSelection(caretLine, caretCol, caretLine, caretCol)
        End Sub

        Friend Shared Function CaptionFor(codeModule As CodeModule) As String
            Dim component = codeModule.Parent
            Return component.Collection.Parent.Name & " - " & component.Name & " (Code)"
        End Function
    End Class

    Public Class CodePanes
        Inherits Stubs.ItemList(Of CodePane)

        Friend Sub New(vbe As VBE)
            Me.VBE = vbe
        End Sub

        Public ReadOnly Property VBE As VBE
        Public ReadOnly Property Parent As VBE
            Get
                Return VBE
            End Get
        End Property

        Public Function Item(index As Object) As CodePane
            Return Items(CInt(index) - 1)
        End Function

        Friend Sub Add(pane As CodePane)
            Items.Add(pane)
        End Sub

        Friend Sub Remove(pane As CodePane)
            Items.Remove(pane)
        End Sub
    End Class

    Public Class Windows
        Inherits Stubs.ItemList(Of Window)

        ''' <summary>Raised when a window opens (a code window, a tool window), so a host can show it.</summary>
        Public Event WindowAdded(window As Window)
        Public Event WindowRemoved(window As Window)

        Friend Sub New(vbe As VBE)
            Me.VBE = vbe
        End Sub

        Public ReadOnly Property VBE As VBE
        Public ReadOnly Property Parent As Object
            Get
                Return VBE
            End Get
        End Property

        ''' <summary>By 1-based index or by caption.</summary>
        Public Function Item(index As Object) As Window
            Return ItemOf(index, Function(w) w.Caption)
        End Function

        ''' <summary>
        ''' Creates the control whose ProgId (or full type name) is ProgId, from the loaded assemblies, and hosts it in a
        ''' new, hidden tool window; DocObj receives the control.
        ''' </summary>
        Public Function CreateToolWindow(AddInInst As Object, ProgId As String, Caption As String, GuidPosition As String, ByRef DocObj As Object) As Window
            ' ProgId is matched only against .NET classes in already loaded assemblies, by
            ' ProgIdAttribute or by full type name, and AddInInst is not used; the editor instead
            ' creates a registered ActiveX control through COM.
            Dim controlType As Type = FindType(ProgId)
            If controlType Is Nothing Then Throw New COMException("Cannot create ActiveX component: " & ProgId)
            DocObj = Activator.CreateInstance(controlType)
            Dim window As New Window(VBE, Caption, vbext_WindowType.vbext_wt_ToolWindow) With {
                .Control = TryCast(DocObj, Control),
                .GuidPosition = GuidPosition
            }
            Add(window)
            Return window
        End Function

        Friend Sub Add(window As Window)
            Items.Add(window)
            RaiseEvent WindowAdded(window)
        End Sub

        Friend Sub Remove(window As Window)
            If Items.Remove(window) Then RaiseEvent WindowRemoved(window)
            If VBE.ActiveWindow Is window Then VBE.SetActiveWindow(Nothing)
        End Sub

        Private Shared Function FindType(progId As String) As Type
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                Catch
                    Continue For
                End Try
                For Each t In types
                    If t.IsAbstract OrElse Not t.IsClass Then Continue For
                    Dim attr = t.GetCustomAttributes(GetType(ProgIdAttribute), False).OfType(Of ProgIdAttribute)().FirstOrDefault()
                    If (attr IsNot Nothing AndAlso String.Equals(attr.Value, progId, StringComparison.OrdinalIgnoreCase)) OrElse
                       String.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase) Then
                        Return t
                    End If
                Next
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>An editor window. A host shows it through Control and follows Changed.</summary>
    Public Class Window
        Private _caption As String
        Private _visible As Boolean

        ''' <summary>Raised when the window is shown, hidden, focused, renamed or closed.</summary>
        Public Event Changed As EventHandler

        Friend Sub New(vbe As VBE, caption As String, type As vbext_WindowType)
            Me.VBE = vbe
            _caption = caption
            Me.Type = type
        End Sub

        Public ReadOnly Property VBE As VBE
        Public ReadOnly Property Collection As Windows
            Get
                Return VBE.Windows
            End Get
        End Property
        Public ReadOnly Property Type As vbext_WindowType
        ''' <summary>The WinForms control that shows the window: the tool window's control, or what the host puts there.</summary>
        Public Property Control As Control
        Public Property GuidPosition As String = ""
        Friend Property CodePane As CodePane

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
                OnChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                ' The main window's control is never shown or hidden here, so MainWindow.Visible =
                ' False only changes the flag and raises Changed; in the editor it hides the main
                ' window.
                If Control IsNot Nothing AndAlso Type <> vbext_WindowType.vbext_wt_MainWindow Then Control.Visible = value
                OnChanged()
            End Set
        End Property

        ''' <summary>The handle of the control that shows the window, 0 while there is none.</summary>
        Public ReadOnly Property HWnd As Integer
            Get
                If Control Is Nothing OrElse Not Control.IsHandleCreated Then Return 0
                Return CInt(Control.Handle.ToInt64() And Integer.MaxValue)
            End Get
        End Property

        ''' <summary>Makes this the active window (for a code window, its pane the active code pane) and focuses its control.</summary>
        Public Sub SetFocus()
            _visible = True
            If CodePane IsNot Nothing AndAlso VBE.ActiveCodePane IsNot CodePane Then
                VBE.ActiveCodePane = CodePane
            End If
            VBE.SetActiveWindow(Me)
            If Control IsNot Nothing AndAlso Control.CanFocus Then Control.Focus()
            OnChanged()
        End Sub

        ''' <summary>Hides the window; a code window is closed (its pane is opened again by CodeModule.CodePane).</summary>
        Public Sub Close()
            _visible = False
            If CodePane IsNot Nothing Then
                CodePane.CodeModule.ClosePane()
            ElseIf VBE.ActiveWindow Is Me Then
                VBE.SetActiveWindow(Nothing)
            End If
            OnChanged()
        End Sub

        Private Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class References
        Inherits Stubs.ItemList(Of Reference)

        Friend Sub New(parent As VBProject)
            Me.Parent = parent
            ' Every VBA project refers to VBA itself and to the host's library.
            Items.Add(New Reference(Me, "VBA", "{000204EF-0000-0000-C000-000000000046}", 4, 2, "VBE7.DLL", True))
        End Sub

        Public ReadOnly Property Parent As VBProject
        Public ReadOnly Property VBE As VBE
            Get
                Return Parent.VBE
            End Get
        End Property

        ''' <summary>By 1-based index or by name.</summary>
        Public Function Item(index As Object) As Reference
            Return ItemOf(index, Function(r) r.Name)
        End Function

        ''' <summary>Adds a type library by GUID and version. Its name comes from TypeLibraries (the host registers the ones it knows).</summary>
        Public Function AddFromGuid(Guid As String, Major As Integer, Minor As Integer) As Reference
            Dim key = NormalizeGuid(Guid)
            If Items.Exists(Function(r) NormalizeGuid(r.Guid) = key) Then
                Throw New InvalidOperationException("Name conflicts with existing module, project, or object library")
            End If
            Dim name As String = Nothing
            Dim fullPath As String = ""
            ' The library is looked up only in the fixed TypeLibraries table, by GUID alone. Major
            ' and Minor are stored as given but never checked, and FullPath stays empty. The
            ' editor instead finds the library in the registry under that GUID and version and
            ' reports its file path.
            If Not TypeLibraries.TryGetValue(key, name) Then
                Throw New COMException("Object library not registered: " & Guid)
            End If
            Dim ref As New Reference(Me, name, Guid, Major, Minor, fullPath, False)
            Items.Add(ref)
            Return ref
        End Function

        Public Function AddFromFile(FileName As String) As Reference
            If Not File.Exists(FileName) Then Throw New FileNotFoundException("Error loading DLL", FileName)
            Dim name = Path.GetFileNameWithoutExtension(FileName)
            If Items.Exists(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("Name conflicts with existing module, project, or object library")
            End If
            Dim ref As New Reference(Me, name, "", 0, 0, FileName, False)
            Items.Add(ref)
            Return ref
        End Function

        Public Sub Remove(Reference As Reference)
            If Reference.BuiltIn Then Throw New InvalidOperationException("Can't remove control or reference; in use")
            Items.Remove(Reference)
        End Sub

        ''' <summary>The host's part: adds a reference the project holds when it opens (the host's object library).</summary>
        Public Function AddBuiltIn(name As String, guid As String, major As Integer, minor As Integer, fullPath As String) As Reference
            Dim ref As New Reference(Me, name, guid, major, minor, fullPath, True)
            Items.Add(ref)
            Return ref
        End Function

        ''' <summary>The type libraries known on this machine, by GUID (the registry's TypeLib key).</summary>
        Public Shared ReadOnly Property TypeLibraries As New Dictionary(Of String, String) From {
            {"{420B2830-E718-11CF-893D-00A0C9054228}", "Scripting"},
            {"{2A75196C-D9EB-4129-B803-931327F72D5C}", "ADODB"},
            {"{B691E011-1797-432E-907A-4D8C69339129}", "ADODB"},
            {"{00025E01-0000-0000-C000-000000000046}", "DAO"},
            {"{F5078F18-C551-11D3-89B9-0000F81FE221}", "MSXML2"},
            {"{CD000000-8B95-11D1-82DB-00C04FB1625D}", "CDO"},
            {"{00000600-0000-0010-8000-00AA006D2EA4}", "ADOX"},
            {"{4AFFC9A0-5F99-101B-AF4E-00AA003F0F07}", "Access"},
            {"{00020813-0000-0000-C000-000000000046}", "Excel"},
            {"{00020905-0000-0000-C000-000000000046}", "Word"},
            {"{91493440-5A91-11CF-8700-00AA0060263B}", "PowerPoint"},
            {"{00062FFF-0000-0000-C000-000000000046}", "Outlook"},
            {"{0002E157-0000-0000-C000-000000000046}", "VBIDE"},
            {"{2DF8D04C-5BFA-101B-BDE5-00AA0044DE52}", "Office"},
            {"{4AC9E1DA-5BAD-4AC7-86E3-24F4CDCECA28}", "DAO"},
            {"{3F4DACA7-160D-11D2-A8E9-00104B365C9F}", "VBScript_RegExp_55"},
            {"{0D452EE1-E08F-101A-852E-02608C4D0BB4}", "MSForms"}
        }

        Private Shared Function NormalizeGuid(guid As String) As String
            Return "{" & If(guid, "").Trim("{"c, "}"c).ToUpperInvariant() & "}"
        End Function
    End Class

    Public Class Reference
        Friend Sub New(collection As References, name As String, guid As String, major As Integer, minor As Integer, fullPath As String, builtIn As Boolean)
            Me.Collection = collection
            Me.Name = name
            Me.Guid = guid
            Me.Major = major
            Me.Minor = minor
            Me.FullPath = fullPath
            Me.BuiltIn = builtIn
        End Sub

        Public ReadOnly Property Collection As References
        Public ReadOnly Property Name As String
        Public ReadOnly Property Guid As String
        Public ReadOnly Property Major As Integer
        Public ReadOnly Property Minor As Integer
        Public ReadOnly Property FullPath As String
        Public ReadOnly Property BuiltIn As Boolean
    End Class

    Public Class Properties
        Inherits Stubs.ItemList(Of [Property])

        Friend Sub New(parent As VBComponent)
            Me.Parent = parent
        End Sub

        Public ReadOnly Property Parent As VBComponent

        ''' <summary>By name or by 1-based index; the default member (component.Properties("Name")).</summary>
        Default Public ReadOnly Property Item(index As Object) As [Property]
            Get
                Return ItemOf(index, Function(p) p.Name, Function(name) New ArgumentException("Invalid procedure call or argument: " & name))
            End Get
        End Property

        ''' <summary>The host's part: adds (or replaces) a property that the component's object has (a document's FullName, its own Name ...).</summary>
        Public Function Add(name As String, value As Object) As [Property]
            Dim prop As New [Property](Me, name, value)
            Items.RemoveAll(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            Items.Add(prop)
            Return prop
        End Function
    End Class

    <DefaultMember("Value")>
    Public Class [Property]
        Private _value As Object

        Friend Sub New(parent As Properties, name As String, value As Object)
            Me.Parent = parent
            Me.Name = name
            _value = value
        End Sub

        Public ReadOnly Property Parent As Properties
        Public ReadOnly Property Name As String

        ''' <summary>The value; "Name" is the component's name, unless the host gave the document's own name.</summary>
        Public Property Value As Object
            Get
                If Name = "Name" AndAlso _value Is Nothing Then Return Parent.Parent.Name
                Return _value
            End Get
            Set(value As Object)
                If Name = "Name" AndAlso _value Is Nothing Then
                    Parent.Parent.Name = CStr(value)
                Else
                    _value = value
                End If
            End Set
        End Property
    End Class

End Namespace

Namespace Microsoft.Vbe.Interop.Forms

    ''' <summary>A UserForm's designer (MSForms): the controls placed on the form.</summary>
    Public Class UserFormDesigner
        Public Sub New()
            Controls = New DesignerControls()
        End Sub

        Public ReadOnly Property Controls As DesignerControls
    End Class

    Public Class DesignerControls
        Inherits Stubs.ItemList(Of DesignerControl)

        Public Function Item(index As Object) As DesignerControl
            If TypeOf index Is String Then
                Dim control = Items.Find(Function(c) String.Equals(c.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If control Is Nothing Then Throw New ArgumentException("Could not find the specified object: " & CStr(index))
                Return control
            End If
            Return Items(CInt(index))
        End Function

        ''' <summary>Adds a control by ProgId ("Forms.TextBox.1"), named TextBox1, TextBox2 ..., with MSForms' default size.</summary>
        Public Function Add(bstrProgID As String, Optional Name As Object = Nothing, Optional Visible As Object = Nothing) As DesignerControl
            ' The Visible argument is ignored, and a DesignerControl has no Visible property; in
            ' MSForms a control added with Visible set to False starts hidden.
            Dim m = Regex.Match(bstrProgID, "^Forms\.(\w+)\.1$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New COMException("Invalid class string: " & bstrProgID)
            Dim kind = m.Groups(1).Value
            Dim width As Single = 72, height As Single = 18
            Select Case kind.ToLowerInvariant()
                Case "commandbutton", "togglebutton" : height = 24
                Case "listbox", "frame", "image", "multipage", "tabstrip" : height = 72
                Case "checkbox", "optionbutton" : width = 108
            End Select
            Dim controlName As String
            If Name IsNot Nothing AndAlso Not TypeOf Name Is System.Reflection.Missing Then
                controlName = CStr(Name)
            Else
                Dim n As Integer = 1
                While Items.Exists(Function(c) String.Equals(c.Name, kind & n, StringComparison.OrdinalIgnoreCase))
                    n += 1
                End While
                controlName = kind & n
            End If
            Dim control As New DesignerControl(Me, kind, controlName) With {.Width = width, .Height = height}
            If kind.Equals("Label", StringComparison.OrdinalIgnoreCase) OrElse kind.Equals("CommandButton", StringComparison.OrdinalIgnoreCase) OrElse
               kind.Equals("CheckBox", StringComparison.OrdinalIgnoreCase) OrElse kind.Equals("OptionButton", StringComparison.OrdinalIgnoreCase) OrElse
               kind.Equals("Frame", StringComparison.OrdinalIgnoreCase) OrElse kind.Equals("ToggleButton", StringComparison.OrdinalIgnoreCase) Then
                control.Caption = controlName
            End If
            Items.Add(control)
            Return control
        End Function

        Friend Function Exists(name As String, except As DesignerControl) As Boolean
            Return Items.Exists(Function(c) c IsNot except AndAlso String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class DesignerControl
        Private ReadOnly _owner As DesignerControls
        Private _name As String

        Friend Sub New(owner As DesignerControls, kind As String, name As String)
            _owner = owner
            Me.Kind = kind
            _name = name
        End Sub

        ''' <summary>The MSForms class: Label, TextBox, CommandButton ...</summary>
        Public ReadOnly Property Kind As String
        Public Property Caption As String = ""
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If _owner.Exists(value, Me) Then Throw New ArgumentException("Ambiguous name detected: " & value)
                _name = value
            End Set
        End Property
    End Class

End Namespace

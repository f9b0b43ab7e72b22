' Stand-in for the running Office application behind the VBA editor (Excel, Word, Access, PowerPoint through COM,
' reached late-bound), which can't be had here, and for Visual Basic's GetObject, whose running-object lookup fails on
' this machine ("Cannot create ActiveX component"). The editor stand-in (stubs/Host) starts one application with the
' contents of a small XML file (--data; its <Excel>, <Word>, <Access> or <PowerPoint> element), opens the VBA project
' of each of its documents, and registers it as running, so that GetObject(, "Excel.Application") answers it.
' Its Macros dialog (Tools > Macro > Macros..., control 186) lists the macros of the documents' projects, and running
' one (there, or by the editor's Run Sub/UserForm) only announces its name: no VBA is interpreted here.
' The welsatec project reaches this GetObject unchanged through the project-level import of the type
' OfficeApps.RunningApplications (a type import wins over the Microsoft.VisualBasic namespace import).
Imports System.Reflection
Imports System.Xml.Linq

Namespace OfficeApps

    ''' <summary>The running applications by ProgId (what the running object table holds), and GetObject over them.</summary>
    Public Module RunningApplications
        Private ReadOnly _running As New Dictionary(Of String, OfficeApplication)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Register(progId As String, application As OfficeApplication)
            _running(progId) = application
        End Sub

        ''' <summary>The running application of that name (Excel, Word ...), Nothing when none runs.</summary>
        Friend Function Running(appName As String) As OfficeApplication
            Dim application As OfficeApplication = Nothing
            _running.TryGetValue(appName & ".Application", application)
            Return application
        End Function

        Friend Sub Unregister(application As OfficeApplication)
            For Each key In _running.Where(Function(p) p.Value Is application).Select(Function(p) p.Key).ToList()
                _running.Remove(key)
            Next
        End Sub

        ''' <summary>
        ''' Visual Basic's GetObject: with only a class, the running application of that ProgId; with a path, the open
        ''' document of that file. Anything else goes on to Interaction.GetObject.
        ''' </summary>
        Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
            If String.IsNullOrEmpty(PathName) Then
                Dim application As OfficeApplication = Nothing
                If Not String.IsNullOrEmpty([Class]) AndAlso _running.TryGetValue([Class], application) Then Return application
            Else
                For Each application In _running.Values
                    Dim document = application.CodeDocuments().FirstOrDefault(Function(d) String.Equals(d.FullName, PathName, StringComparison.OrdinalIgnoreCase))
                    If document IsNot Nothing Then Return document
                Next
            End If
            Return Interaction.GetObject(PathName, [Class])
        End Function
    End Module

    ''' <summary>A document-type module of a document's VBA project (ThisWorkbook, Sheet1, ThisDocument) and its properties.</summary>
    Public Class DocumentModule
        Public Sub New(codeName As String, ParamArray properties As Object())
            Me.CodeName = codeName
            For i = 0 To properties.Length - 2 Step 2
                Me.Properties(CStr(properties(i))) = properties(i + 1)
            Next
        End Sub

        Public ReadOnly Property CodeName As String
        Public ReadOnly Property Properties As New Dictionary(Of String, Object)
    End Class

    ''' <summary>A document that holds a VBA project: a workbook, a document or template, a database, a presentation.</summary>
    Public MustInherit Class OfficeDocument
        Public Property Application As OfficeApplication
        Public Property Parent As Object
        Public Property Name As String = ""
        Public Property Path As String = ""
        ''' <summary>The VBA project the editor opened for the document (set by the editor stand-in).</summary>
        Public Property VBProject As Object
        Public Overridable ReadOnly Property ProjectName As String = "VBAProject"

        Public ReadOnly Property FullName As String
            Get
                Return If(Path = "", Name, IO.Path.Combine(Path, Name))
            End Get
        End Property

        Public Overridable Function DocumentModules() As List(Of DocumentModule)
            Return New List(Of DocumentModule)
        End Function
    End Class

    ''' <summary>A named object of an application (sheet, field, slide ...).</summary>
    Public Class OfficeItem
        Public Property Name As String = ""
        Public Property Parent As Object
    End Class

    ''' <summary>A collection as Office's: Count, Item by 1-based index or by name (the default member), For Each.</summary>
    Public Class OfficeCollection(Of T As Class)
        Inherits Stubs.ItemList(Of T)

        Public Property Parent As Object

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                If Not TypeOf Index Is String AndAlso (CInt(Index) < 1 OrElse CInt(Index) > Count) Then Throw New IndexOutOfRangeException("Subscript out of range")
                Return ItemOf(Index, Function(x) CStr(CallByName(x, "Name", CallType.Get)), Function(name) New ArgumentException("Item not found in this collection: " & name))
            End Get
        End Property

        Public Function Append(value As T) As T
            Items.Add(value)
            Return value
        End Function

        Public Sub Remove(value As T)
            Items.Remove(value)
        End Sub
    End Class

    ''' <summary>An application's documents (Workbooks, Documents), to which Add opens a new one.</summary>
    Public MustInherit Class OpenDocuments(Of T As OfficeDocument)
        Inherits OfficeCollection(Of T)

        Protected Sub New(application As OfficeApplication)
            Parent = application
        End Sub

        ''' <summary>A new document named the prefix and the first free number from Count + 1 on (Book2, Document3 ...): the editor opens its project.</summary>
        Protected Function Open(prefix As String, create As Func(Of String, T)) As T
            Dim n = Count + 1
            While Items.Exists(Function(x) x.Name = prefix & n)
                n += 1
            End While
            Dim document = Append(create(prefix & n))
            DirectCast(Parent, OfficeApplication).OnDocumentOpened(document)
            Return document
        End Function
    End Class

    ''' <summary>Application.LanguageSettings: the language of each part of Office (msoLanguageIDUI = 2 ...).</summary>
    Public Class LanguageSettings
        Public ReadOnly Property LanguageID(Id As Integer) As Integer
            Get
                ' The invariant culture (127) has no Office language: English (1033) then.
                Dim lcid = Globalization.CultureInfo.CurrentUICulture.LCID
                Return If(lcid = 127, 1033, lcid)
            End Get
        End Property
    End Class

    ''' <summary>A window of the application; its caption names the active document.</summary>
    Public Class OfficeWindow
        Private ReadOnly _application As OfficeApplication

        Public Sub New(application As OfficeApplication)
            _application = application
        End Sub

        Public ReadOnly Property Caption As String
            Get
                Dim document = _application.ActiveCodeDocument
                Return If(document Is Nothing, _application.Name, document.Name & " - " & _application.Name)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' What every Office application has: Name, Version, ProductCode, LanguageSettings, its command bars (with the
    ''' macro recorder's controls: Record New Macro writes an empty macro and enables Stop Recording), the active
    ''' window; and the documents whose VBA projects the editor shows.
    ''' </summary>
    Public MustInherit Class OfficeApplication
        Private _recording As Boolean
        Private Shared ReadOnly MacroPattern As New Text.RegularExpressions.Regex("^[ \t]*(?:Public[ \t]+)?Sub[ \t]+(\w+)[ \t]*\([ \t]*\)",
            Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline)

        ''' <summary>Raised when a document opens (Documents.Add ...), so the editor opens its VBA project.</summary>
        Public Event DocumentOpened(document As OfficeDocument)

        ''' <summary>Raised when a macro is run, with its name as Run takes it, so the editor can show it.</summary>
        Public Event MacroRun(macro As String)

        Protected Sub New(name As String, menuBarName As String)
            Me.Name = name
            CommandBars = Microsoft.Office.Core.CommandBars.ForApplication(menuBarName)
            For Each id In {184, 2186}
                AddHandler DirectCast(CommandBars.FindControl(, id), Microsoft.Office.Core.CommandBarButton).Click, AddressOf RecorderClick
            Next
            AddHandler DirectCast(CommandBars.FindControl(, 186), Microsoft.Office.Core.CommandBarButton).Click, AddressOf MacrosClick
            ActiveWindow = New OfficeWindow(Me)
        End Sub

        Public ReadOnly Property Name As String
        Public Property Version As String = "16.0"
        Public ReadOnly Property ProductCode As String
            Get
                Return If(Environment.Is64BitProcess, "{90160000-0011-0000-1000-0000000FF1CE}", "{90160000-0011-0000-0000-0000000FF1CE}")
            End Get
        End Property
        Public ReadOnly Property LanguageSettings As New LanguageSettings()
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars
        Public ReadOnly Property ActiveWindow As OfficeWindow
        Public ReadOnly Property ActiveProtectedViewWindow As Object = Nothing
        Public ReadOnly Property Application As OfficeApplication
            Get
                Return Me
            End Get
        End Property

        ''' <summary>True between Record New Macro and Stop Recording.</summary>
        Public ReadOnly Property Recording As Boolean
            Get
                Return _recording
            End Get
        End Property

        ''' <summary>The documents with VBA projects, in the order the editor opens them (the first becomes active).</summary>
        Public MustOverride Function CodeDocuments() As List(Of OfficeDocument)

        Public Overridable ReadOnly Property ActiveCodeDocument As OfficeDocument
            Get
                Return CodeDocuments().FirstOrDefault()
            End Get
        End Property

        ''' <summary>Closes the application: it is no longer running.</summary>
        Public Sub Quit()
            Unregister(Me)
        End Sub

        Friend Sub OnDocumentOpened(document As OfficeDocument)
            RaiseEvent DocumentOpened(document)
        End Sub

        ''' <summary>Record New Macro starts a macro (MacroN, in a new module of the active document's project); Stop Recording ends it.</summary>
        Private Sub RecorderClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
            _recording = ctrl.Id = 184
            CommandBars.FindControl(, 184).Enabled = Not _recording
            CommandBars.FindControl(, 2186).Enabled = _recording
            Dim project = TryCast(ActiveCodeDocument?.VBProject, Microsoft.Vbe.Interop.VBProject)
            If Not _recording OrElse project Is Nothing Then Return
            Dim code = String.Join(vbCrLf, From c In project.VBComponents.Cast(Of Microsoft.Vbe.Interop.VBComponent)()
                                           Select c.CodeModule.Lines(1, c.CodeModule.CountOfLines))
            Dim n = 1
            While Text.RegularExpressions.Regex.IsMatch(code, "\bSub\s+Macro" & n & "\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
                n += 1
            End While
            project.VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule).CodeModule.AddFromString(
                "Sub Macro" & n & "()" & vbCrLf & "'" & vbCrLf & "' Macro" & n & " Macro" & vbCrLf & "'" & vbCrLf & vbCrLf & "End Sub")
        End Sub

        ''' <summary>
        ''' The macros of the documents' projects (of that project only, when given): each Sub without arguments that is
        ''' not Private, in a standard module, as 'Document'!Module.Macro.
        ''' </summary>
        Public Function Macros(Optional project As Microsoft.Vbe.Interop.VBProject = Nothing) As List(Of String)
            Dim names As New List(Of String)
            For Each document In CodeDocuments()
                Dim documentProject = TryCast(document.VBProject, Microsoft.Vbe.Interop.VBProject)
                If documentProject Is Nothing OrElse (project IsNot Nothing AndAlso project IsNot documentProject) Then Continue For
                For Each component In documentProject.VBComponents.Cast(Of Microsoft.Vbe.Interop.VBComponent)()
                    If component.Type <> Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule Then Continue For
                    For Each m As Text.RegularExpressions.Match In MacroPattern.Matches(component.CodeModule.Lines(1, component.CodeModule.CountOfLines))
                        names.Add("'" & document.Name & "'!" & component.Name & "." & m.Groups(1).Value)
                    Next
                Next
            Next
            Return names
        End Function

        ''' <summary>Application.Run: the macro is announced (MacroRun), not interpreted.</summary>
        Public Function Run(Macro As String) As Object
            RaiseEvent MacroRun(Macro)
            Return Nothing
        End Function

        ''' <summary>Macros... (186): the Macros dialog lists the macros; Run runs the one chosen.</summary>
        Private Sub MacrosClick(ctrl As Microsoft.Office.Core.CommandBarButton, ByRef cancelDefault As Boolean)
            Using dialog As New Form With {.Text = "Macro", .FormBorderStyle = FormBorderStyle.FixedDialog, .ClientSize = New Size(330, 220),
                                           .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                Dim list As New ListBox With {.Name = "ListMacros", .Bounds = New Rectangle(10, 10, 220, 200)}
                list.Items.AddRange(Macros().ToArray())
                If list.Items.Count > 0 Then list.SelectedIndex = 0
                Dim runButton As New Button With {.Name = "ButtonRun", .Text = "Run", .Bounds = New Rectangle(240, 10, 80, 26),
                                                  .DialogResult = DialogResult.OK, .Enabled = list.Items.Count > 0}
                Dim cancelButton As New Button With {.Name = "ButtonCancel", .Text = "Cancel", .Bounds = New Rectangle(240, 44, 80, 26),
                                                     .DialogResult = DialogResult.Cancel}
                dialog.Controls.AddRange({list, runButton, cancelButton})
                dialog.AcceptButton = runButton
                dialog.CancelButton = cancelButton
                If dialog.ShowDialog() = DialogResult.OK AndAlso list.SelectedItem IsNot Nothing Then Run(CStr(list.SelectedItem))
            End Using
        End Sub

        ''' <summary>
        ''' Starts the application the editor plays with the contents of the data file's element of that name
        ''' (none: an empty document), and registers it as running.
        ''' </summary>
        Public Shared Function Start(appName As String, dataFile As String) As OfficeApplication
            Dim contents As XElement = Nothing
            If Not String.IsNullOrEmpty(dataFile) Then
                contents = XDocument.Load(dataFile).Root.Elements().FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, appName, StringComparison.OrdinalIgnoreCase))
            End If
            If contents Is Nothing Then contents = New XElement(appName)
            Dim application As OfficeApplication
            Select Case appName.ToLowerInvariant()
                Case "excel" : application = New Excel.Application(contents)
                Case "word" : application = New Word.Application(contents)
                Case "access" : application = New Access.Application(contents)
                Case "powerpoint" : application = New PowerPoint.Application(contents)
                Case Else : Throw New ArgumentException("No stand-in for the Office application " & appName)
            End Select
            Register(appName & ".Application", application)
            Return application
        End Function

        Friend Shared Function Attr(element As XElement, name As String, Optional [default] As String = "") As String
            Dim a = element.Attribute(name)
            Return If(a Is Nothing, [default], a.Value)
        End Function
    End Class

End Namespace

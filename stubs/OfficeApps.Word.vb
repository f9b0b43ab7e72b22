' Stand-in for Word's object model (Word.Application and what the add-in reads of it late-bound), which can't be had
' here: the documents and the Normal template from the data file's <Word> element, e.g.
'   <Word><Document Name="Report.docm" Path="/tmp" /><NormalTemplate Name="Normal.dotm" Path="/tmp/Templates" /></Word>
' Documents.Add opens a new document (the editor opens its project), key bindings are kept per customization
' context, and buttons are placed in a document's content as inline OLE controls.
Imports System.Xml.Linq

Namespace OfficeApps.Word

    Public Class Application
        Inherits OfficeApplication

        Private _customizationContext As Object

        Public Sub New(contents As XElement)
            MyBase.New("Microsoft Word", "Menu Bar")
            Documents = New Documents(Me)
            For Each element In contents.Elements("Document")
                Documents.Append(New Document(Me, OfficeApplication.Attr(element, "Name", "Document1.docm"), OfficeApplication.Attr(element, "Path")))
            Next
            If Documents.Count = 0 Then Documents.Append(New Document(Me, "Document1.docm", ""))
            Dim normal = contents.Element("NormalTemplate")
            Dim templates = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Templates")
            NormalTemplate = New Document(Me, If(normal Is Nothing, "Normal.dotm", OfficeApplication.Attr(normal, "Name", "Normal.dotm")),
                                          If(normal Is Nothing, templates, OfficeApplication.Attr(normal, "Path", templates)))
            _customizationContext = NormalTemplate
        End Sub

        Public ReadOnly Property Documents As Documents
        Public ReadOnly Property NormalTemplate As Document

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return If(Documents.Count = 0, Nothing, Documents(Documents.Count))
            End Get
        End Property

        ''' <summary>The template or document whose key bindings KeyBindings shows and changes.</summary>
        Public Property CustomizationContext As Object
            Get
                Return _customizationContext
            End Get
            Set(value As Object)
                _customizationContext = value
            End Set
        End Property

        Public ReadOnly Property KeyBindings As KeyBindings
            Get
                Return DirectCast(_customizationContext, Document).KeyBindings
            End Get
        End Property

        ''' <summary>The key code of a key combination: the sum of its keys (wdKeyControl 512, wdKeyShift 256, wdKeyAlt 1024 ...).</summary>
        Public Function BuildKeyCode(Arg1 As Integer, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing) As Integer
            Dim code = Arg1
            For Each arg In {Arg2, Arg3, Arg4}
                If arg IsNot Nothing AndAlso Not TypeOf arg Is Reflection.Missing Then code += CInt(arg)
            Next
            Return code
        End Function

        ''' <summary>The open documents (the last one is active), then the Normal template.</summary>
        Public Overrides Function CodeDocuments() As List(Of OfficeDocument)
            Dim list = Documents.Cast(Of OfficeDocument)().Reverse().ToList()
            list.Add(NormalTemplate)
            Return list
        End Function
    End Class

    Public Class Documents
        Inherits OpenDocuments(Of Document)

        Public Sub New(application As Application)
            MyBase.New(application)
        End Sub

        ''' <summary>A new document, Document2, Document3 ... (the editor opens its project).</summary>
        Public Function Add(Optional Template As Object = Nothing, Optional NewTemplate As Object = Nothing,
                            Optional DocumentType As Object = Nothing, Optional Visible As Object = Nothing) As Document
            Return Open("Document", Function(name) New Document(DirectCast(Parent, Application), name, ""))
        End Function
    End Class

    Public Class Document
        Inherits OfficeDocument

        Public Sub New(application As Application, name As String, path As String)
            Me.Application = application
            Parent = application
            Me.Name = name
            Me.Path = path
            Content = New Range(Me, 0, 0)
        End Sub

        Public ReadOnly Property CodeName As String = "ThisDocument"
        Public ReadOnly Property Content As Range
        Public ReadOnly Property KeyBindings As New KeyBindings()
        ''' <summary>The controls placed in the document (InlineShapes.AddOLEControl).</summary>
        Public ReadOnly Property InlineShapes As New InlineShapes()

        Public Overrides ReadOnly Property ProjectName As String
            Get
                Return If(IO.Path.GetFileNameWithoutExtension(Name).Equals("Normal", StringComparison.OrdinalIgnoreCase), "Normal", "Project")
            End Get
        End Property

        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            Return New Range(Me, If(Start Is Nothing OrElse TypeOf Start Is Reflection.Missing, 0, CInt(Start)),
                             If([End] Is Nothing OrElse TypeOf [End] Is Reflection.Missing, 0, CInt([End])))
        End Function

        Public Overrides Function DocumentModules() As List(Of DocumentModule)
            Return New List(Of DocumentModule) From {New DocumentModule(CodeName, "Name", Name, "FullName", FullName, "Path", Path)}
        End Function
    End Class

    Public Class Range
        Public Sub New(document As Document, start As Integer, [end] As Integer)
            Me.Document = document
            Me.Start = start
            Me.End = [end]
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property [End] As Integer

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return Document.InlineShapes
            End Get
        End Property
    End Class

    Public Class InlineShapes
        Inherits OfficeCollection(Of InlineShape)

        ''' <summary>Places an MSForms control ("Forms.CommandButton.1") at the range.</summary>
        Public Function AddOLEControl(Optional ClassType As Object = Nothing, Optional Range As Object = Nothing) As InlineShape
            Dim kind = CStr(ClassType).Split("."c)(1)
            Dim n = 1
            While Items.Exists(Function(s) s.OLEFormat.Object.Name = kind & n)
                n += 1
            End While
            Return Append(New InlineShape With {.OLEFormat = New OLEFormat With {.ProgID = CStr(ClassType), .Object = New OleControl With {.Name = kind & n, .Caption = kind & n}}})
        End Function
    End Class

    Public Class InlineShape
        Public Property OLEFormat As OLEFormat
    End Class

    Public Class OLEFormat
        Public Property ProgID As String
        Public Property [Object] As OleControl
    End Class

    ''' <summary>An MSForms control in a document.</summary>
    Public Class OleControl
        Public Property Name As String
        Public Property Caption As String
    End Class

    Public Class KeyBindings
        Inherits OfficeCollection(Of KeyBinding)

        ''' <summary>Binds a key code to a command (KeyCategory 2: a macro); an earlier binding of the key goes.</summary>
        Public Function Add(KeyCategory As Integer, Command As String, KeyCode As Integer, Optional KeyCode2 As Object = Nothing, Optional CommandParameter As Object = Nothing) As KeyBinding
            Items.RemoveAll(Function(b) b.KeyCode = KeyCode)
            Return Append(New KeyBinding With {.KeyCategory = KeyCategory, .Command = Command, .KeyCode = KeyCode})
        End Function
    End Class

    Public Class KeyBinding
        Public Property KeyCategory As Integer
        Public Property Command As String
        Public Property KeyCode As Integer
    End Class

End Namespace

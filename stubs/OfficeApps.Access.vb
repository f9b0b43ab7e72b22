' Stand-in for Access's object model (Access.Application with its DAO database, reached late-bound), which can't be
' had here: one database from the data file's <Access> element, e.g.
'   <Access Name="Shop.accdb" Path="/tmp"><Table Name="Customers"><Field Name="ID" Type="4" Attributes="17"/>
'     <Field Name="Name" Type="10"/></Table><Query Name="qryNames" SQL="SELECT Name FROM Customers;">
'     <Field Name="Name" Type="10"/></Query><Form Name="frmCustomers" Open="true"><Control Name="txtName" ControlType="109"/>
'     </Form><Report Name="rptCustomers" HasModule="true"/></Access>
' Field types are DAO's DataTypeEnum (4 dbLong, 10 dbText ...), Attributes DAO's (16 dbAutoIncrField), control types
' AcControlType (109 acTextBox ...). CurrentDb gives the tables and queries (TableDefs, QueryDefs with their Fields and
' SQL), CurrentProject/CurrentData the forms, reports, tables and queries by name, Forms/Reports the open ones.
Imports System.Xml.Linq

Namespace OfficeApps.Access

    Public Class Application
        Inherits OfficeApplication

        Private ReadOnly _database As Database

        Public Sub New(contents As XElement)
            MyBase.New("Microsoft Access", "Menu Bar")
            _database = New Database(Me, contents)
            CurrentProject = New CurrentProject(_database)
            CurrentData = New CurrentData(_database)
            Forms = New OfficeCollection(Of Form) With {.Parent = Me}
            Reports = New OfficeCollection(Of Form) With {.Parent = Me}
            For Each element In contents.Elements("Form")
                Dim form = New Form(element)
                CurrentProject.AllForms.Append(New AccessObject With {.Name = form.Name, .IsLoaded = form.IsOpen})
                If form.IsOpen Then Forms.Append(form)
            Next
            For Each element In contents.Elements("Report")
                Dim report = New Form(element)
                CurrentProject.AllReports.Append(New AccessObject With {.Name = report.Name, .IsLoaded = report.IsOpen})
                If report.IsOpen Then Reports.Append(report)
            Next
        End Sub

        Public ReadOnly Property CurrentProject As CurrentProject
        Public ReadOnly Property CurrentData As CurrentData
        Public ReadOnly Property Forms As OfficeCollection(Of Form)
        Public ReadOnly Property Reports As OfficeCollection(Of Form)

        ''' <summary>The open database (each call a new reference to it, as in Access).</summary>
        Public Function CurrentDb() As Database
            Return _database
        End Function

        Public Overrides Function CodeDocuments() As List(Of OfficeDocument)
            Return New List(Of OfficeDocument) From {_database}
        End Function
    End Class

    ''' <summary>The DAO database: its tables and queries.</summary>
    Public Class Database
        Inherits OfficeDocument

        Public Sub New(application As Application, contents As XElement)
            Me.Application = application
            Parent = application
            Name = OfficeApplication.Attr(contents, "Name", "Database1.accdb")
            Path = OfficeApplication.Attr(contents, "Path")
            TableDefs = New OfficeCollection(Of TableDef) With {.Parent = Me}
            QueryDefs = New OfficeCollection(Of TableDef) With {.Parent = Me}
            For Each element In contents.Elements("Table")
                TableDefs.Append(New TableDef(element))
            Next
            For Each element In contents.Elements("Query")
                QueryDefs.Append(New TableDef(element) With {.SQL = OfficeApplication.Attr(element, "SQL")})
            Next
            ' Forms and reports with code have their module (Form_name, Report_name) in the project.
            For Each element In contents.Elements().Where(Function(e) OfficeApplication.Attr(e, "HasModule") = "true")
                _modules.Add(New DocumentModule(element.Name.LocalName & "_" & OfficeApplication.Attr(element, "Name")))
            Next
        End Sub

        Private ReadOnly _modules As New List(Of DocumentModule)

        Public Overrides Function DocumentModules() As List(Of DocumentModule)
            Return _modules
        End Function

        Public ReadOnly Property TableDefs As OfficeCollection(Of TableDef)
        Public ReadOnly Property QueryDefs As OfficeCollection(Of TableDef)

        Public Overrides ReadOnly Property ProjectName As String
            Get
                Return IO.Path.GetFileNameWithoutExtension(Name)
            End Get
        End Property

        ''' <summary>Closes this reference; the database stays open in Access.</summary>
        Public Sub Close()
        End Sub
    End Class

    ''' <summary>A table (TableDef) or a saved query (QueryDef, with its SQL).</summary>
    Public Class TableDef
        Inherits OfficeItem

        Public Sub New(element As XElement)
            Name = OfficeApplication.Attr(element, "Name")
            Fields = New OfficeCollection(Of Field) With {.Parent = Me}
            For Each field In element.Elements("Field")
                Fields.Append(New Field With {.Parent = Me, .Name = OfficeApplication.Attr(field, "Name"),
                    .Type = CInt(OfficeApplication.Attr(field, "Type", "10")), .Attributes = CInt(OfficeApplication.Attr(field, "Attributes", "0")),
                    .Size = CInt(OfficeApplication.Attr(field, "Size", "0"))})
            Next
        End Sub

        Public ReadOnly Property Fields As OfficeCollection(Of Field)
        Public Property SQL As String = ""
        Public Property Attributes As Integer
    End Class

    Public Class Field
        Inherits OfficeItem

        Public Property Type As Integer
        Public Property Attributes As Integer
        Public Property Size As Integer
    End Class

    Public Class CurrentProject
        Private ReadOnly _database As Database

        Public Sub New(database As Database)
            _database = database
        End Sub

        Public ReadOnly Property AllForms As New OfficeCollection(Of AccessObject)
        Public ReadOnly Property AllReports As New OfficeCollection(Of AccessObject)
        ''' <summary>acMDB (2): a database of its own; acADP (1) would be a project on SQL Server.</summary>
        Public ReadOnly Property ProjectType As Integer = 2

        Public ReadOnly Property Name As String
            Get
                Return _database.Name
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return _database.FullName
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return _database.Path
            End Get
        End Property
    End Class

    Public Class CurrentData
        Public Sub New(database As Database)
            AllTables = New OfficeCollection(Of AccessObject)
            AllQueries = New OfficeCollection(Of AccessObject)
            For Each table As TableDef In database.TableDefs
                AllTables.Append(New AccessObject With {.Name = table.Name})
            Next
            For Each query As TableDef In database.QueryDefs
                AllQueries.Append(New AccessObject With {.Name = query.Name})
            Next
        End Sub

        Public ReadOnly Property AllTables As OfficeCollection(Of AccessObject)
        Public ReadOnly Property AllQueries As OfficeCollection(Of AccessObject)
    End Class

    ''' <summary>An entry of AllForms, AllReports, AllTables, AllQueries.</summary>
    Public Class AccessObject
        Inherits OfficeItem

        Public Property IsLoaded As Boolean
    End Class

    ''' <summary>A form or report with its controls.</summary>
    Public Class Form
        Inherits OfficeItem

        Public Sub New(element As XElement)
            Name = OfficeApplication.Attr(element, "Name")
            IsOpen = OfficeApplication.Attr(element, "Open", "false").Equals("true", StringComparison.OrdinalIgnoreCase)
            Controls = New OfficeCollection(Of Control) With {.Parent = Me}
            For Each control In element.Elements("Control")
                Controls.Append(New Control With {.Parent = Me, .Name = OfficeApplication.Attr(control, "Name"),
                    .ControlType = CInt(OfficeApplication.Attr(control, "ControlType", "109"))})
            Next
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
        Public ReadOnly Property Controls As OfficeCollection(Of Control)
    End Class

    Public Class Control
        Inherits OfficeItem

        Public Property ControlType As Integer
    End Class

End Namespace

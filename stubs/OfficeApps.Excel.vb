' Stand-in for Excel's object model (Excel.Application and what the add-in reads of it late-bound), which can't be
' had here: workbooks with their worksheets (cells, list objects) and names from the data file's <Excel> element, e.g.
'   <Excel><Workbook Name="Book1.xlsm"><Worksheet Name="Data" CodeName="Sheet1"><Cell Address="A1" Value="Id"/>
'     <ListObject Name="tblData" Range="A1:B3"/></Worksheet><Name Name="Total" RefersTo="=Data!$B$3"/></Workbook></Excel>
' Application.InputBox (Type 8 asks for a range address and gives the Range), Application.MacroOptions (a macro's
' shortcut key and description kept), Workbooks.Add (the editor opens the new workbook's project) and a sheet's
' OLEObjects.Add (an ActiveX control placed on the sheet).
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace OfficeApps.Excel

    ''' <summary>
    ''' Builds workbooks, worksheets, cells, list objects and names from the data file, adding an
    ''' empty workbook or sheet when none is given. The active workbook and the active sheet are
    ''' always the first ones here, while Excel follows the window the user is working in.
    ''' </summary>
    Public Class Application
        Inherits OfficeApplication

        Public Sub New(contents As XElement)
            MyBase.New("Microsoft Excel", "Worksheet Menu Bar")
            Workbooks = New Workbooks(Me)
            For Each element In contents.Elements("Workbook")
                Workbooks.Append(New Workbook(Me, element))
            Next
            If Workbooks.Count = 0 Then Workbooks.Append(New Workbook(Me, New XElement("Workbook")))
        End Sub

        Public ReadOnly Property Workbooks As Workbooks

        ''' <summary>The macro ("'Book1.xlsm'!Totals") each shortcut key runs (Ctrl+key; an upper-case key is Ctrl+Shift+key).</summary>
        Public ReadOnly Property ShortcutKeys As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ''' <summary>Each macro's description.</summary>
        Public ReadOnly Property MacroDescriptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Sets a macro's description and shortcut key.</summary>
        Public Sub MacroOptions(Optional Macro As Object = Nothing, Optional Description As Object = Nothing, Optional ShortcutKey As Object = Nothing)
            If IsText(Description) Then MacroDescriptions(CStr(Macro)) = CStr(Description)
            If IsText(ShortcutKey) AndAlso CStr(ShortcutKey) <> "" Then ShortcutKeys(CStr(ShortcutKey)) = CStr(Macro)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return If(Workbooks.Count = 0, Nothing, Workbooks(1))
            End Get
        End Property

        Public ReadOnly Property ThisWorkbook As Workbook
            Get
                ' ThisWorkbook is the first workbook here, while in Excel it is the workbook that
                ' holds the running code, whichever workbook is active.
                Return ActiveWorkbook
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return ActiveWorkbook?.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                ' This is always A1 of the first sheet, and Selection below is always that cell,
                ' while Excel gives the cell or object actually selected.
                Return ActiveSheet?.Range("A1")
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return ActiveCell
            End Get
        End Property

        Public ReadOnly Property Worksheets As OfficeCollection(Of Worksheet)
            Get
                Return ActiveWorkbook?.Worksheets
            End Get
        End Property

        Public ReadOnly Property Sheets As OfficeCollection(Of Worksheet)
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property Names As OfficeCollection(Of Name)
            Get
                Return ActiveWorkbook?.Names
            End Get
        End Property

        Public Overrides Function CodeDocuments() As List(Of OfficeDocument)
            Return Workbooks.Cast(Of OfficeDocument)().ToList()
        End Function

        ''' <summary>
        ''' Asks for a value; with Type 8 a range address (Sheet!A1:B2, or on the active sheet), given as the Range.
        ''' False when cancelled or when the address names no range.
        ''' </summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing,
                                 Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing,
                                 Optional HelpContextID As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Left, Top, HelpFile and HelpContextID are ignored, and an empty answer counts as
            ' Cancel. Excel tells these two apart, and for types other than 8 (Type 1 for a
            ' number) it converts the answer, which stays a string here.
            Dim answer = Interaction.InputBox(Prompt, If(IsText(Title), CStr(Title), "Input"), If(IsText([Default]), CStr([Default]), ""))
            If answer = "" Then Return False
            If Not IsText(Type) OrElse CInt(Type) <> 8 Then Return answer
            Dim sheet = ActiveSheet
            Dim address = answer.Trim().TrimStart("="c)
            If address.Contains("!") Then
                Dim sheetName = address.Substring(0, address.LastIndexOf("!"c)).Trim("'"c)
                sheet = ActiveWorkbook.Worksheets.Cast(Of Worksheet)().FirstOrDefault(Function(s) String.Equals(s.Name, sheetName, StringComparison.OrdinalIgnoreCase))
                address = address.Substring(address.LastIndexOf("!"c) + 1)
            End If
            Try
                Return sheet.Range(address)
            Catch
                Return False
            End Try
        End Function

        Private Shared Function IsText(value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not TypeOf value Is Reflection.Missing
        End Function
    End Class

    Public Class Workbooks
        Inherits OpenDocuments(Of Workbook)

        Public Sub New(application As Application)
            MyBase.New(application)
        End Sub

        ''' <summary>A new workbook, Book2, Book3 ... (the editor opens its project).</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' Template is ignored here, while Excel opens a copy of the given file.
            Return Open("Book", Function(name) New Workbook(DirectCast(Parent, Application), New XElement("Workbook", New XAttribute("Name", name))))
        End Function
    End Class

    Public Class Workbook
        Inherits OfficeDocument

        Public Sub New(application As Application, element As XElement)
            Me.Application = application
            Parent = application.Workbooks
            Name = OfficeApplication.Attr(element, "Name", "Book1.xlsm")
            Path = OfficeApplication.Attr(element, "Path")
            Worksheets = New OfficeCollection(Of Worksheet) With {.Parent = Me}
            Names = New OfficeCollection(Of Name) With {.Parent = Me}
            For Each sheet In element.Elements("Worksheet")
                Worksheets.Append(New Worksheet(Me, sheet, Worksheets.Count + 1))
            Next
            If Worksheets.Count = 0 Then Worksheets.Append(New Worksheet(Me, New XElement("Worksheet"), 1))
            For Each n In element.Elements("Name")
                Names.Append(New Name With {.Parent = Me, .Name = OfficeApplication.Attr(n, "Name"), .RefersTo = OfficeApplication.Attr(n, "RefersTo")})
            Next
        End Sub

        Public ReadOnly Property CodeName As String = "ThisWorkbook"
        Public ReadOnly Property Worksheets As OfficeCollection(Of Worksheet)
        Public ReadOnly Property Names As OfficeCollection(Of Name)

        Public ReadOnly Property Sheets As OfficeCollection(Of Worksheet)
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return If(Worksheets.Count = 0, Nothing, Worksheets(1))
            End Get
        End Property

        Public Overrides Function DocumentModules() As List(Of DocumentModule)
            Dim modules As New List(Of DocumentModule) From {New DocumentModule(CodeName, "Name", Name, "FullName", FullName, "Path", Path)}
            For Each sheet As Worksheet In Worksheets
                modules.Add(New DocumentModule(sheet.CodeName, "Name", sheet.Name, "UsedRange", sheet.UsedRange, "Index", sheet.Index))
            Next
            Return modules
        End Function
    End Class

    Public Class Worksheet
        Inherits OfficeItem

        Private ReadOnly _cells As New Dictionary(Of Point, Object)

        Public Sub New(workbook As Workbook, element As XElement, index As Integer)
            Parent = workbook
            Me.Index = index
            Name = OfficeApplication.Attr(element, "Name", "Sheet" & index)
            CodeName = OfficeApplication.Attr(element, "CodeName", "Sheet" & index)
            ListObjects = New OfficeCollection(Of ListObject) With {.Parent = Me}
            OLEObjects = New OLEObjects With {.Parent = Me}
            For Each cell In element.Elements("Cell")
                Dim r = Range(OfficeApplication.Attr(cell, "Address"))
                r.Value = OfficeApplication.Attr(cell, "Value")
            Next
            For Each list In element.Elements("ListObject")
                ListObjects.Append(New ListObject With {.Parent = Me, .Name = OfficeApplication.Attr(list, "Name"), .Range = Range(OfficeApplication.Attr(list, "Range", "A1"))})
            Next
        End Sub

        Public ReadOnly Property CodeName As String
        Public ReadOnly Property Index As Integer
        Public ReadOnly Property ListObjects As OfficeCollection(Of ListObject)
        Public ReadOnly Property OLEObjects As OLEObjects

        ''' <summary>A range by address ("A1", "$A$1:$C$4", "A:A" not supported).</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            ' Cell1 and Cell2 must be address strings here. Excel also takes Range objects and
            ' defined names, which raise the ArgumentException below.
            Dim first = ParseAddress(CStr(Cell1))
            If Cell2 IsNot Nothing AndAlso Not TypeOf Cell2 Is Reflection.Missing Then
                Dim last = ParseAddress(CStr(Cell2))
                Return New Range(Me, first.Top, first.Left, last.Bottom, last.Right)
            End If
            Return New Range(Me, first.Top, first.Left, first.Bottom, first.Right)
        End Function

        ''' <summary>From A1 to the last filled cell.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If _cells.Count = 0 Then Return New Range(Me, 1, 1, 1, 1)
                ' The range always starts at A1 here, while Excel's used range starts at the first
                ' used row and column.
                Return New Range(Me, 1, 1, _cells.Keys.Max(Function(p) p.Y), _cells.Keys.Max(Function(p) p.X))
            End Get
        End Property

        Friend Property CellValue(row As Integer, column As Integer) As Object
            Get
                Dim value As Object = Nothing
                _cells.TryGetValue(New Point(column, row), value)
                Return value
            End Get
            Set(value As Object)
                If value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                    _cells.Remove(New Point(column, row))
                Else
                    _cells(New Point(column, row)) = value
                End If
            End Set
        End Property

        ''' <summary>Top/Left/Bottom/Right as rows and columns.</summary>
        Private Shared Function ParseAddress(address As String) As (Top As Integer, Left As Integer, Bottom As Integer, Right As Integer)
            Dim m = Regex.Match(address.Replace("$", "").Trim(), "^([A-Za-z]{1,3})(\d+)(?::([A-Za-z]{1,3})(\d+))?$")
            If Not m.Success Then Throw New ArgumentException("Method 'Range' of object '_Worksheet' failed: " & address)
            Dim c1 = ColumnNumber(m.Groups(1).Value), r1 = CInt(m.Groups(2).Value)
            Dim c2 = If(m.Groups(3).Success, ColumnNumber(m.Groups(3).Value), c1), r2 = If(m.Groups(4).Success, CInt(m.Groups(4).Value), r1)
            Return (Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2))
        End Function

        Private Shared Function ColumnNumber(letters As String) As Integer
            Dim n = 0
            For Each ch In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Return n
        End Function

        Friend Shared Function ColumnLetters(column As Integer) As String
            Dim letters = ""
            While column > 0
                letters = ChrW(AscW("A"c) + (column - 1) Mod 26) & letters
                column = (column - 1) \ 26
            End While
            Return letters
        End Function
    End Class

    ''' <summary>A block of cells: its address, value (the first cell's), columns, rows and cells.</summary>
    Public Class Range
        Private ReadOnly _sheet As Worksheet

        Public Sub New(sheet As Worksheet, top As Integer, left As Integer, bottom As Integer, right As Integer)
            _sheet = sheet
            Row = top : Column = left
            RowCount = bottom - top + 1 : ColumnCount = right - left + 1
        End Sub

        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Friend ReadOnly Property RowCount As Integer
        Friend ReadOnly Property ColumnCount As Integer

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return _sheet
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return _sheet
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return RowCount * ColumnCount
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Dim first = "$" & Worksheet.ColumnLetters(Column) & "$" & Row
                If Count = 1 Then Return first
                Return first & ":$" & Worksheet.ColumnLetters(Column + ColumnCount - 1) & "$" & (Row + RowCount - 1)
            End Get
        End Property

        Public Property Value As Object
            Get
                ' A multi-cell range gives only its first cell's value here, while Excel gives a
                ' 2-D array.
                Return _sheet.CellValue(Row, Column)
            End Get
            Set(value As Object)
                For r = Row To Row + RowCount - 1
                    For c = Column To Column + ColumnCount - 1
                        ' Every cell gets the same object here, while Excel spreads an assigned
                        ' array over the block.
                        _sheet.CellValue(r, c) = value
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                ' This is the raw value as a string, while Excel's Text is the value shown with
                ' its number format.
                Return CStr(If(Value, ""))
            End Get
        End Property

        Public ReadOnly Property Columns As RangeList
            Get
                Return New RangeList(Enumerable.Range(Column, ColumnCount).Select(Function(c) New Range(_sheet, Row, c, Row + RowCount - 1, c)))
            End Get
        End Property

        Public ReadOnly Property Rows As RangeList
            Get
                Return New RangeList(Enumerable.Range(Row, RowCount).Select(Function(r) New Range(_sheet, r, Column, r, Column + ColumnCount - 1)))
            End Get
        End Property

        ''' <summary>The cells row by row.</summary>
        Public ReadOnly Property Cells As RangeList
            Get
                Return New RangeList(From r In Enumerable.Range(Row, RowCount) From c In Enumerable.Range(Column, ColumnCount)
                                     Select New Range(_sheet, r, c, r, c))
            End Get
        End Property
    End Class

    Public Class RangeList
        Inherits OfficeCollection(Of Range)

        Public Sub New(ranges As IEnumerable(Of Range))
            Items.AddRange(ranges)
        End Sub
    End Class

    Public Class Name
        Inherits OfficeItem

        Public Property RefersTo As String = ""
        Public Property Visible As Boolean = True

        Public ReadOnly Property Value As String
            Get
                Return RefersTo
            End Get
        End Property
    End Class

    Public Class ListObject
        Inherits OfficeItem

        Public Property Range As Range
    End Class

    Public Class OLEObjects
        Inherits OfficeCollection(Of OLEObject)

        ''' <summary>Places an MSForms control ("Forms.CommandButton.1") on the sheet: CommandButton1, CommandButton2 ...</summary>
        Public Function Add(Optional ClassType As Object = Nothing) As OLEObject
            ' Only ClassType is taken here. Excel's Add also accepts Link, Left, Top, Width,
            ' Height and icon arguments.
            Dim name = CStr(ClassType).Split("."c)(1) & (Count + 1)
            Return Append(New OLEObject With {.Parent = Parent, .ProgID = CStr(ClassType), .Name = name, .Caption = name})
        End Function
    End Class

    ''' <summary>An ActiveX control on a sheet; it is its own Object, the MSForms control with its caption.</summary>
    Public Class OLEObject
        Inherits OfficeItem

        Public Property ProgID As String
        Public Property Caption As String

        Public ReadOnly Property [Object] As OLEObject
            Get
                Return Me
            End Get
        End Property
    End Class

End Namespace

Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' Describes a running Access host, reached through AccessConnect.AccessApplication (late bound):
''' its forms, reports, tables and queries, the controls of a form or report, the SQL of a query
''' and the fields of a table or query.
''' </summary>
Friend Class AccessApplicationExt
    Inherits ApplicationExt

    Sub New()
        IsOfficePart = True
        Name = "Access"
        DocumentName = "Form"
        If CodeContext.CodeContext.ExecutedFromTest Then
            CodeContext.Office.LibraryExts(Name).LoadClassesInfo()
        Else
            Application = AccessConnect.AccessApplication
            If Application IsNot Nothing Then
                CodeExplorerDocumentNodeName = String.Format(CodeExplorerDocumentNodeName, Name)
                RibbonApplication = Application
            End If
        End If
    End Sub

    Private Function Host() As Object
        If Application Is Nothing Then Application = AccessConnect.AccessApplication
        Return Application
    End Function

    ''' <summary>
    ''' The forms: with all, every form of the database (CurrentProject.AllForms); else the open
    ''' ones (Forms). Empty without Access.
    ''' </summary>
    Friend Function Forms(all As Boolean) As List(Of String)
        Return AccessObjectNames(If(all, "AllForms", "Forms"))
    End Function

    ''' <summary>
    ''' The reports: with all, every report of the database; else the open ones.
    ''' </summary>
    Friend Function Reports(all As Boolean) As List(Of String)
        Return AccessObjectNames(If(all, "AllReports", "Reports"))
    End Function

    ''' <summary>
    ''' Names of an Access collection: AllForms / AllReports of CurrentProject, AllTables (without
    ''' the system tables MSys... and temporary ~...) / AllQueries of CurrentData, or the open
    ''' Forms / Reports of the application.
    ''' </summary>
    Private Function AccessObjectNames(collectionName As String) As List(Of String)
        Dim names As New List(Of String)
        Dim app = Host()
        If app Is Nothing Then Return names
        Try
            Dim collection As Object
            Select Case collectionName
                Case "AllForms", "AllReports"
                    collection = CallByName(app.CurrentProject, collectionName, CallType.Get)
                Case "AllTables", "AllQueries"
                    collection = CallByName(app.CurrentData, collectionName, CallType.Get)
                Case Else
                    collection = CallByName(app, collectionName, CallType.Get)
            End Select
            For Each item As Object In collection
                Dim itemName = CStr(item.Name)
                If collectionName = "AllTables" AndAlso (itemName.StartsWith("MSys") OrElse itemName.StartsWith("~")) Then Continue For
                names.Add(itemName)
            Next
        Catch
        End Try
        Return names
    End Function

    ''' <summary>
    ''' Forms, reports, tables and queries come from the database (singular names too, as
    ''' "Table"); other collections as for every application.
    ''' </summary>
    Friend Overrides Function GetObjectNames(collectionName As String, Optional sorted As Boolean = True) As List(Of String)
        Dim names As List(Of String)
        Select Case collectionName
            Case "Forms", "Form" : names = Forms(True)
            Case "Reports", "Report" : names = Reports(True)
            Case "Tables", "Table" : names = AccessObjectNames("AllTables")
            Case "Queries", "Query" : names = AccessObjectNames("AllQueries")
            Case Else : Return MyBase.GetObjectNames(collectionName, sorted)
        End Select
        If sorted Then names.Sort(StringComparer.OrdinalIgnoreCase)
        Return names
    End Function

    ''' <summary>
    ''' The controls of an open form or report (collectionName "Forms" or "Reports"), each with the
    ''' class name of its ControlType. Empty when it is not open or without Access.
    ''' </summary>
    Friend Function GetControlsWithType(objectName As String, collectionName As String) As List(Of Tuple(Of String, String))
        Dim controls As New List(Of Tuple(Of String, String))
        Dim app = Host()
        If app Is Nothing OrElse String.IsNullOrEmpty(objectName) Then Return controls
        Try
            Dim owner As Object = CallByName(app, If(collectionName = "Reports", "Reports", "Forms"), CallType.Get, objectName)
            For Each control As Object In owner.Controls
                controls.Add(New Tuple(Of String, String)(CStr(control.Name), ControlTypeName(CInt(control.ControlType))))
            Next
        Catch
        End Try
        Return controls
    End Function

    ''' <summary>
    ''' The class of an Access control type (AcControlType).
    ''' </summary>
    Private Shared Function ControlTypeName(controlType As Integer) As String
        Select Case controlType
            Case 100 : Return "Label"
            Case 101 : Return "Rectangle"
            Case 102 : Return "Line"
            Case 103 : Return "Image"
            Case 104 : Return "CommandButton"
            Case 105 : Return "OptionButton"
            Case 106 : Return "CheckBox"
            Case 107 : Return "OptionGroup"
            Case 108 : Return "BoundObjectFrame"
            Case 109 : Return "TextBox"
            Case 110 : Return "ListBox"
            Case 111 : Return "ComboBox"
            Case 112 : Return "SubForm"
            Case 114 : Return "ObjectFrame"
            Case 118 : Return "PageBreak"
            Case 119 : Return "CustomControl"
            Case 122 : Return "ToggleButton"
            Case 123 : Return "TabControl"
            Case 124 : Return "Page"
            Case 126 : Return "Attachment"
            Case 127 : Return "EmptyCell"
            Case 128 : Return "WebBrowserControl"
            Case 129 : Return "NavigationControl"
            Case 130 : Return "NavigationButton"
            Case Else : Return "Control"
        End Select
    End Function

    ''' <summary>
    ''' The SQL of a saved query; Nothing when there is no such query.
    ''' </summary>
    Friend Function GetQuerySql(queryName As String) As String
        Dim app = Host()
        If app Is Nothing OrElse String.IsNullOrEmpty(queryName) Then Return Nothing
        Try
            Return CStr(app.CurrentDb.QueryDefs(queryName).SQL)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The fields of a table (or else a query) with their ADO type codes (ADODB.DataTypeEnum).
    ''' AutoNumber fields are read-only: their code is raised by 10000, and without withCounter
    ''' they are left out. Empty when there is no such table or query.
    ''' </summary>
    Friend Function GetFields(tableName As String, withCounter As Boolean) As Dictionary(Of String, Integer)
        Dim fields As New Dictionary(Of String, Integer)
        Dim app = Host()
        If app Is Nothing OrElse String.IsNullOrEmpty(tableName) Then Return fields
        Try
            Dim db As Object = app.CurrentDb
            Dim source As Object = Nothing
            Try
                source = db.TableDefs(tableName)
            Catch
            End Try
            If source Is Nothing Then source = db.QueryDefs(tableName)
            For Each field As Object In source.Fields
                Dim adoType = DaoToAdoType(CInt(field.Type))
                ' dbAutoIncrField
                If (CInt(field.Attributes) And 16) = 16 Then
                    If Not withCounter Then Continue For
                    adoType += 10000
                End If
                fields.TryAdd(CStr(field.Name), adoType)
            Next
        Catch
        End Try
        Return fields
    End Function

    ''' <summary>
    ''' The ADO type code (ADODB.DataTypeEnum) of a DAO field type (DAO.DataTypeEnum).
    ''' </summary>
    Private Shared Function DaoToAdoType(daoType As Integer) As Integer
        Select Case daoType
            Case 1 : Return 11     ' dbBoolean -> adBoolean
            Case 2 : Return 17     ' dbByte -> adUnsignedTinyInt
            Case 3 : Return 2      ' dbInteger -> adSmallInt
            Case 4 : Return 3      ' dbLong -> adInteger
            Case 5 : Return 6      ' dbCurrency -> adCurrency
            Case 6 : Return 4      ' dbSingle -> adSingle
            Case 7, 21 : Return 5  ' dbDouble, dbFloat -> adDouble
            Case 8 : Return 7      ' dbDate -> adDate
            Case 9 : Return 128    ' dbBinary -> adBinary
            Case 10 : Return 202   ' dbText -> adVarWChar
            Case 11 : Return 205   ' dbLongBinary -> adLongVarBinary
            Case 12 : Return 203   ' dbMemo -> adLongVarWChar
            Case 15 : Return 72    ' dbGUID -> adGUID
            Case 16 : Return 20    ' dbBigInt -> adBigInt
            Case 17 : Return 204   ' dbVarBinary -> adVarBinary
            Case 18 : Return 130   ' dbChar -> adWChar
            Case 19, 20 : Return 131 ' dbNumeric, dbDecimal -> adNumeric
            Case 22 : Return 134   ' dbTime -> adDBTime
            Case 23 : Return 135   ' dbTimeStamp -> adDBTimeStamp
            Case Else : Return 12  ' adVariant
        End Select
    End Function

    ''' <summary>
    ''' Form for a module Form_..., Report for Report_..., else nothing.
    ''' </summary>
    Friend Overrides Function GetVBComponentDocumentType(vbComp As VBComponent, Optional ByRef isTemplate As Boolean = False) As String
        If vbComp Is Nothing Then Return String.Empty
        If vbComp.Name.StartsWith("Form_") Then Return "Form"
        If vbComp.Name.StartsWith("Report_") Then Return "Report"
        Return String.Empty
    End Function

    ''' <summary>
    ''' The form's or report's own name: the module name without Form_ / Report_.
    ''' </summary>
    Friend Overrides Function GetVBComponentObjectName(vbComp As VBComponent, Optional forCodeExplorer As Boolean = True) As String
        If vbComp Is Nothing Then Return Nothing
        If vbComp.Name.StartsWith("Form_") Then Return vbComp.Name.Substring("Form_".Length)
        If vbComp.Name.StartsWith("Report_") Then Return vbComp.Name.Substring("Report_".Length)
        Return vbComp.Name
    End Function

End Class

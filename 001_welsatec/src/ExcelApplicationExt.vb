Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' Describes a running Excel host. It is the Excel library (ExcelLibraryExt) with the live
''' application: the workbook of the code, its list objects, and a range picked by the user.
''' </summary>
Friend Class ExcelApplicationExt
    Inherits ExcelLibraryExt

    Friend Overrides Property ActiveObjects As New List(Of String) From {cActiveCell, cActiveSheet, cActiveWorkbook, cActiveChart, ActiveWindow, "Selection", cThisWorkbook}

    Friend Overrides Property AppGlobalCollections As New List(Of String) From {cWorkbooks, cWorksheets, cSheets, cCharts}

    Sub New()
        IsOfficePart = True
        Name = LibName
        DocumentName = cWorkbook
        ActiveDocument = cActiveWorkbook
        ThisDocument = cThisWorkbook
        ' Under test there is no live host; only the class information is loaded.
        If CodeContext.CodeContext.ExecutedFromTest Then
            CodeContext.Office.LibraryExts(Name).LoadClassesInfo()
        Else
            ' The running Excel; Application stays Nothing when it can't be reached.
            Try
                Application = GetObject(, "Excel.Application")
            Catch
            End Try
            If Application IsNot Nothing Then
                CodeExplorerDocumentNodeName = String.Format(CodeExplorerDocumentNodeName, Name)
                DocumentCollection = Application.Workbooks
                RibbonApplication = Application
                MacroRecordingAvailable = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The names of the list objects (tables) on the worksheets of the code's workbook. Empty
    ''' without a workbook.
    ''' </summary>
    Friend ReadOnly Property ListObjects As List(Of String)
        Get
            Dim names As New List(Of String)
            Try
                Dim workbook As Object = GetCodeDocument()
                If workbook Is Nothing AndAlso Application IsNot Nothing Then workbook = Application.ActiveWorkbook
                If workbook IsNot Nothing Then
                    For Each sheet As Object In workbook.Worksheets
                        For Each listObject As Object In sheet.ListObjects
                            names.Add(CStr(listObject.Name))
                        Next
                    Next
                End If
            Catch
            End Try
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Asks the user for a range in Excel (InputBox of type 8) and returns its address, or an
    ''' empty string when cancelled or without Excel.
    ''' </summary>
    Friend Function SelectRange() As String
        If Application Is Nothing Then Return String.Empty
        Try
            Dim result As Object = Application.InputBox("Select a range", AppSettings.AppTitle, , , , , , 8)
            If result Is Nothing OrElse TypeOf result Is Boolean Then Return String.Empty
            Return CStr(result.Address)
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Workbook for ThisWorkbook (the document module with FullName), Worksheet for a sheet with
    ''' cells, else Chart.
    ''' </summary>
    Friend Overrides Function GetVBComponentDocumentType(vbComp As VBComponent, Optional ByRef isTemplate As Boolean = False) As String
        If vbComp Is Nothing OrElse vbComp.Type <> vbext_ComponentType.vbext_ct_Document Then Return String.Empty
        Try
            If HasProperty(vbComp.Properties, "FullName") Then Return cWorkbook
            If HasProperty(vbComp.Properties, "UsedRange") Then Return "Worksheet"
        Catch
            Return "Worksheet"
        End Try
        Return "Chart"
    End Function

    ''' <summary>
    ''' The sheet's or workbook's own name (the tab name), which may differ from the module name.
    ''' </summary>
    Friend Overrides Function GetVBComponentObjectName(vbComp As VBComponent, Optional forCodeExplorer As Boolean = True) As String
        If vbComp Is Nothing Then Return Nothing
        Try
            Dim objectName = GetObjectName(vbComp.Properties)
            If Not String.IsNullOrEmpty(objectName) Then Return objectName
        Catch
        End Try
        Return vbComp.Name
    End Function

    Friend Overrides Function DocumentIsAddIn(project As VBProject) As Boolean
        Try
            Return IO.Path.GetExtension(project.FileName).ToLower().StartsWith(".xla")
        Catch
            Return False
        End Try
    End Function

    Friend Overrides Function DocumentIsTemplate(project As VBProject) As Boolean
        Try
            Return IO.Path.GetExtension(project.FileName).ToLower().StartsWith(".xlt")
        Catch
            Return False
        End Try
    End Function

End Class

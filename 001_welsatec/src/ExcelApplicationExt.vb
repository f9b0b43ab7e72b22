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

    ''' <summary>
    ''' [Personal Macro Workbook, This Workbook (the active pane's workbook), the other open workbooks by file name,
    ''' New Workbook]; index points at This Workbook when the active pane is in a workbook.
    ''' </summary>
    Friend Overrides Function GetStoreList(ByRef macroCreator As MacroCreator, ByRef index As Integer) As List(Of String)
        Dim storeList As New List(Of String) From {StoreName(MacroCreator.MacroSaveLocation.PersonalMacroWorkbook)}
        For Each fn As String In macroCreator.ListVBProject.Keys
            If fn = MacroCreator.PersonalMacroWorkbookFileName Then Continue For
            If macroCreator.ListVBProject(fn) Is macroCreator.ActivePaneProject Then
                macroCreator.ThisDocumentName = fn
                storeList.Insert(1, StoreName(MacroCreator.MacroSaveLocation.ThisWorkbook))
                index = 1
            Else
                storeList.Add(fn)
            End If
        Next
        storeList.Add(StoreName(MacroCreator.MacroSaveLocation.NewWorkbook))
        Return storeList
    End Function

    Friend Overrides Function NameInUse(macroCreator As MacroCreator, macroName As String, macroStore As String) As Boolean
        Dim project As VBProject = Nothing
        Return macroCreator.ListVBProject.TryGetValue(WorkbookName(macroCreator, macroStore), project) AndAlso ProcedureExistInProject(macroName, project)
    End Function

    ''' <summary>
    ''' The macro goes into the store's module (a new workbook is added first); its shortcut and description are
    ''' Excel's macro options; a button name puts a button that runs it on the workbook's active sheet.
    ''' </summary>
    Friend Overrides Sub CreateMacro(macroCreator As MacroCreator, macroName As String, macroStore As String, macroHotKey As String, macroDescription As String, macroModifierKeys As List(Of System.Windows.Forms.Keys), Optional buttonName As String = Nothing)
        Dim vbProject As VBProject = Nothing
        Try
            If macroStore = StoreName(MacroCreator.MacroSaveLocation.NewWorkbook) Then
                macroStore = CStr(DocumentCollection.Add().Name)
                macroCreator.GetVBProjects()
            End If
            Dim workbook As String = WorkbookName(macroCreator, macroStore)
            Dim vbComponent As VBComponent = macroCreator.GetModule(workbook, vbProject)
            If vbComponent Is Nothing Then
                MessageBox.Show("Can't get VBProject of " & workbook & "!", AppSettings.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Dim codeModule As CodeModule = vbComponent.CodeModule
            Dim startLine As Integer = codeModule.CountOfLines + 1
            codeModule.InsertLines(startLine, New MacroCreator(macroName, macroHotKey, macroDescription, macroModifierKeys).CreateCode())
            codeModule.CodePane.SetSelection(startLine + 1, 1, startLine + 1, 1)
            macroCreator.SetTimer()
            If Not String.IsNullOrEmpty(macroHotKey) OrElse Not String.IsNullOrEmpty(macroDescription) Then
                Application.MacroOptions(Macro:="'" & workbook & "'!" & macroName, Description:=macroDescription, ShortcutKey:=macroHotKey)
            End If
            If Not String.IsNullOrEmpty(buttonName) Then AddSheetButton(buttonName, macroName, DocumentCollection(workbook).ActiveSheet, vbProject)
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        End Try
    End Sub

    ''' <summary>
    ''' Word's document button in Excel: a CommandButton on the sheet, whose Click handler in the sheet's module runs
    ''' the macro.
    ''' </summary>
    Private Sub AddSheetButton(buttonName As String, macroName As String, sheet As Object, project As VBProject)
        Dim button As Object = sheet.OLEObjects.Add(ClassType:="Forms.CommandButton.1")
        button.Object.Caption = buttonName
        button.Name = NormalizeButtonName(buttonName)
        project.VBComponents.Item(CStr(sheet.CodeName)).CodeModule.AddFromString(
            "Private Sub " & button.Name & "_Click()" & Environment.NewLine & "   " & macroName & Environment.NewLine & "End Sub")
    End Sub

    ''' <summary>The file name (the ListVBProject key) of the workbook a store names.</summary>
    Private Shared Function WorkbookName(macroCreator As MacroCreator, macroStore As String) As String
        If macroStore = StoreName(MacroCreator.MacroSaveLocation.PersonalMacroWorkbook) Then Return MacroCreator.PersonalMacroWorkbookFileName
        If macroStore = StoreName(MacroCreator.MacroSaveLocation.ThisWorkbook) Then Return macroCreator.ThisDocumentName
        Return macroStore
    End Function

    Private Shared Function StoreName(location As MacroCreator.MacroSaveLocation) As String
        Return String.Join(" ", MacroCreator.CamelCaseRegex.Split([Enum].GetName(GetType(MacroCreator.MacroSaveLocation), location)))
    End Function

End Class

Imports System.Reflection
Imports System.Xml.Linq

' The Office application behind the editor: started with its contents and registered as running as the host
' (stubs/Host/VbeHost) starts it, then found by the add-in at its start (ApplicationExt.GetInstance, GetObject(, progId);
' Access's also through AccessConnect.OnConnection), and read by the jobs through that ApplicationExt.
Public Class OfficeApplicationTests
    Implements IDisposable

    ' ApplicationExt is made once a process: each test lets the add-in make it anew, and puts the previous one back.
    Private Shared ReadOnly Instance As FieldInfo = GetType(ApplicationExt).GetField("_instance", BindingFlags.NonPublic Or BindingFlags.Static)
    Private _previousInstance As Object
    Private _previousApplication As ApplicationExt
    Private ReadOnly _dataFile As String = Path.GetTempFileName()
    Private _application As OfficeApps.OfficeApplication
    Private _accessAddIn As Extensibility.IDTExtensibility2

    ''' <summary>As the host starts: the application with its contents (registered as running), then the editor and the add-in.</summary>
    Private Function Start(appName As String, contents As XElement, Optional code As String = "") As CodeModule
        ' The process's host as the other tests find it (the first editor started; Excel by default), put back afterwards.
        If CodeContext.Office.ThisApplication Is Nothing Then Editor.Start()
        _previousInstance = Instance.GetValue(Nothing)
        _previousApplication = CodeContext.Office.ThisApplication
        Call New XDocument(New XElement("Office", contents)).Save(_dataFile)
        _application = OfficeApps.OfficeApplication.Start(appName, _dataFile)
        If appName = "Access" Then
            _accessAddIn = DirectCast(CreateObject("welsatec7.AccessConnect"), Extensibility.IDTExtensibility2)
            _accessAddIn.OnConnection(_application, Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, {})
        End If
        Instance.SetValue(Nothing, Nothing)
        CodeContext.Office.ThisApplication = Nothing
        Return Editor.Start(code, appName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
        _accessAddIn?.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, {})
        _application?.Quit()
        Instance.SetValue(Nothing, _previousInstance)
        CodeContext.Office.ThisApplication = _previousApplication
        File.Delete(_dataFile)
    End Sub

    <Fact>
    Public Sub Excel_TheSheetsListOffersEverySheetOfTheWorkbook()
        Start("Excel", <Excel><Workbook Name="Sales.xlsm"><Worksheet Name="Summary"/><Worksheet Name="Data"/></Workbook></Excel>)

        Dim list = CommandBarButtonList.CreateList(CommandBarButtonList.ListNameSheets)

        Assert.IsType(Of ExcelApplicationExt)(CodeContext.Office.ThisApplication)
        Assert.Equal({"Data", "Summary"}, list.Select(Function(item) item.Name))
    End Sub

    <Fact>
    Public Sub Access_GenerateClass_WritesAClassWithAPropertyForEachFieldOfTheTable()
        Start("Access", <Access Name="Shop.accdb">
                            <Table Name="Customers"><Field Name="ID" Type="4" Attributes="17"/><Field Name="Name" Type="10"/><Field Name="Since" Type="8"/></Table>
                        </Access>, "Option Compare Database")

        ' The menu item holds <GenerateClass Table="Customers"/> (welsatec.xml).
        Item("Code", "Insert", "Data Class for a Table").PerformClick()

        ' One property per field; the counter field (dbAutoIncrField) is read-only.
        Dim lines = Editor.Text(Editor.Vbe.ActiveVBProject.VBComponents.Item("Customers").CodeModule).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"Public Property Get ID() As Long", "Public Property Get Name() As String", "Public Property Let Name(rData As String)",
                      "Public Property Get Since() As Date", "Public Property Let Since(rData As Date)"},
                     lines.Where(Function(l) l.StartsWith("Public Property")))
        Assert.Contains("    Set Recordset = CurrentDb.OpenRecordset(""Customers"", dbOpenDynaset)", lines)
    End Sub

    <Fact>
    Public Sub Access_GenerateClass_AFieldNamedRecordset_KeepsTheClassRecordset_AndUpdateStaysOnTheWrittenRecord()
        Start("Access", <Access Name="Shop.accdb">
                            <Table Name="Customers"><Field Name="ID" Type="4" Attributes="17"/><Field Name="Recordset" Type="10"/></Table>
                        </Access>, "Option Compare Database")

        Item("Code", "Insert", "Data Class for a Table").PerformClick()

        ' The field's property gets a suffix; Recordset stays the class's own recordset.
        Dim lines = Editor.Text(Editor.Vbe.ActiveVBProject.VBComponents.Item("Customers").CodeModule).Split({vbCrLf}, StringSplitOptions.None)
        Assert.Contains("Public Property Get Recordset1() As String", lines)
        Assert.Contains("Private Property Get Recordset() As Recordset", lines)
        ' After DAO's AddNew and Update the new record is made current, so the next Update edits it.
        Dim update = Array.IndexOf(lines, "Public Sub Update()")
        Dim written = Array.IndexOf(lines, "        .Update", update)
        Assert.Equal("        .Bookmark = .LastModified", lines(written + 1))
    End Sub

    <Fact>
    Public Sub Access_ClosingTheEditor_DisconnectsTheAccessAddInToItsEnd()
        Start("Access", <Access Name="Shop.accdb"/>)
        File.WriteAllText(AppSettings.TraceClosingFileFlag(), "")
        Try
            Editor.Stop() ' as the host closes: the add-in, then the Access add-in
            _accessAddIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, {})
            _accessAddIn = Nothing
        Finally
            File.Delete(AppSettings.TraceClosingFileFlag())
        End Try

        Assert.Null(AccessConnect.AccessApplication)
        Assert.EndsWith("AccessConnect.OnDisconnection ended", File.ReadLines(AppSettings.TraceClosingFile()).Last())
    End Sub
End Class

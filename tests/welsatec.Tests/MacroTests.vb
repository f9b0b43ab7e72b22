Imports System.Reflection
Imports System.Xml.Linq

' The macro commands of the menu XML (Code > Tools > Macros), run on the host application's own controls
' (RibbonHelper.ExecuteOfficeButton): the Excel stand-in is the running application, as in OfficeApplicationTests.
Public Class MacroTests
    Implements IDisposable

    Private Shared ReadOnly Instance As FieldInfo = GetType(ApplicationExt).GetField("_instance", BindingFlags.NonPublic Or BindingFlags.Static)
    Private Shared ReadOnly UnderTestFlag As FieldInfo = GetType(AppSettings).Assembly.GetType("welsatec.CodeContext.CodeContext").
        GetField("_executedFromTest", BindingFlags.Static Or BindingFlags.NonPublic)
    Private _previousInstance As Object
    Private _previousApplication As ApplicationExt
    Private ReadOnly _dataFile As String = Path.GetTempFileName()
    Private _application As OfficeApps.OfficeApplication

    ''' <summary>
    ''' Excel with a workbook (registered as running), the editor and the add-in; then the add-in's ApplicationExt made
    ''' as outside a test runner, where ExcelApplicationExt attaches the running Excel and its command bars.
    ''' </summary>
    Private Sub Start()
        If CodeContext.Office.ThisApplication Is Nothing Then Editor.Start()
        _previousInstance = Instance.GetValue(Nothing)
        _previousApplication = CodeContext.Office.ThisApplication
        Call New XDocument(New XElement("Office", <Excel><Workbook Name="Book1.xlsm"/></Excel>)).Save(_dataFile)
        _application = OfficeApps.OfficeApplication.Start("Excel", _dataFile)
        Instance.SetValue(Nothing, Nothing)
        CodeContext.Office.ThisApplication = Nothing
        Editor.Start("", "Excel")
        _application.ActiveCodeDocument.VBProject = Editor.Vbe.ActiveVBProject ' the workbook's project, as the host opens it
        Instance.SetValue(Nothing, Nothing)
        Dim underTest = UnderTestFlag.GetValue(Nothing)
        UnderTestFlag.SetValue(Nothing, False)
        Try
            CodeContext.Office.ThisApplication = ApplicationExt.GetInstance()
        Finally
            UnderTestFlag.SetValue(Nothing, underTest)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
        _application?.Quit()
        Instance.SetValue(Nothing, _previousInstance)
        CodeContext.Office.ThisApplication = _previousApplication
        File.Delete(_dataFile)
    End Sub

    Private Shared Function Modules() As IEnumerable(Of String)
        Return From c In Editor.Vbe.ActiveVBProject.VBComponents.Cast(Of VBComponent)() Select Editor.Text(c.CodeModule)
    End Function

    <Fact>
    Public Sub RecordMacro_StartsTheHostsRecorder_AndStopRecording_EndsIt()
        Start()

        Item("Code", "Tools", "Macros", "Record Macro").PerformClick()

        Assert.True(_application.Recording)
        Assert.Contains("Sub Macro1()" & vbCrLf & "'" & vbCrLf & "' Macro1 Macro" & vbCrLf & "'" & vbCrLf & vbCrLf & "End Sub", Modules())
        Assert.True(RibbonHelper.StopRecordingAllowed())

        Item("Code", "Tools", "Macros", "Stop Recording").PerformClick()

        Assert.False(_application.Recording)
        Assert.True(RibbonHelper.StartRecordingAllowed())
    End Sub
End Class

' The builder dialogs the menu's commands open (OpenBuilder, OpenEnumBuilder, TypeBuilder, ClassBuilder, UserFormBuilder,
' GoToBuilder, GoSubBuilder): each created as its command creates it, filled in code, then its own insert - the
' dialog's InsertCode, or its OK button on the form shown modeless (never ShowDialog, which would wait for a user) -
' and the module text the stand-in editor holds afterwards.
Public Class BuilderTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Option Explicit",
        "",
        "Sub Main()",
        "    Dim strName As String",
        "    ",
        "End Sub")

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    Private Shared Function Lines(cm As CodeModule) As String()
        Return Editor.Text(cm).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    ''' <summary>Module1 holding Code, with the caret on the empty line inside Main.</summary>
    Private Shared Function StartInMain(Optional text As String = Nothing) As CodeModule
        Dim cm = Editor.Start(If(text, Code))
        Editor.Caret(5, 5)
        Return cm
    End Function

    ''' <summary>What the user's click on OK does: the form shown modeless, its button clicked.</summary>
    Private Shared Sub ClickOk(form As Form, ok As Button)
        form.Show()
        ok.PerformClick()
    End Sub

#Region "OpenBuilder dialogs"

    <Fact>
    Public Sub ProcedureBuilder_InsertsAFunction_WhereTheCaretStandsBeforeTheFirstProcedure()
        Dim cm = Editor.Start(Code)
        Editor.Caret(2, 1)

        Using dialog As New DialogProcedureCreator("Function")
            dialog.TextBoxName.Text = "Twice"
            dialog.ComboBoxType.Text = "Long"
            dialog.ComboBoxScope.Text = "Private"
            dialog.InsertCode()
        End Using

        Assert.Equal({"Option Explicit", "Private Function Twice() As Long", "    ", "End Function", "", "Sub Main()"}, Lines(cm).Take(6))
    End Sub

    <Fact>
    Public Sub ProcedureBuilder_RefusesAnEmptyOrIllegalName()
        Dim cm = StartInMain()

        For Each name In {"", "1st", "my name", "Dim"}
            Assert.False(DialogProcedureCreator.IsLegalName(name), name)
            Using dialog As New DialogProcedureCreator()
                dialog.TextBoxName.Text = name
                Assert.False(dialog.ButtonOK.Enabled, name)
                dialog.InsertCode()
            End Using
        Next
        Using dialog As New DialogPropertyCreator()
            dialog.TextBoxName.Text = "two words"
            dialog.InsertCode()
        End Using

        Assert.Equal(Code, Editor.Text(cm))
        Assert.True(DialogProcedureCreator.IsLegalName("Total_2"))
    End Sub

    <Fact>
    Public Sub PropertyBuilder_AppendsGetAndLet_AndDeclaresTheBackingVariable()
        Dim cm = StartInMain()

        Using dialog As New DialogPropertyCreator()
            dialog.TextBoxName.Text = "Total"
            dialog.ComboBoxType.Text = "Long"
            dialog.InsertCode()
        End Using

        Assert.Equal({"Option Explicit", "Private mlngTotal As Long", ""}, Lines(cm).Take(3))
        Assert.Equal({"End Sub", "Public Property Get Total() As Long", "Total = mlngTotal", "End Property",
                      "Public Property Let Total(rData As Long)", "mlngTotal = rData", "End Property"},
                     Lines(cm).Skip(6).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub VariableBuilder_DeclaresTheVariableOnTheCurrentLine()
        Dim cm = StartInMain()

        Using dialog As New DialogVariableCreator()
            dialog.TextBoxName.Text = "count"
            dialog.ComboBoxType.Text = "Long"
            dialog.InsertCode()
        End Using

        Assert.Equal("    Dim count As Long", cm.Lines(5, 1))
    End Sub

    <Fact>
    Public Sub ConstantBuilder_DeclaresTheConstantOnTheCurrentLine_OrForAValueSlotInTheDeclarations()
        Dim cm = StartInMain()

        Using dialog As New DialogConstantCreator()
            dialog.TextBoxName.Text = "Limit"
            dialog.ComboBoxType.Text = "Long"
            dialog.TextBoxValue.Text = "10"
            dialog.InsertCode()
        End Using

        Assert.Equal("    Const clngLimit As Long = 10", cm.Lines(5, 1))

        cm = StartInMain()
        Using dialog As New DialogConstantCreator With {.WaitReturnValue = True}
            dialog.TextBoxName.Text = "Greeting"
            dialog.TextBoxValue.Text = """Hi"""
            dialog.RadioButtonPrivate.Checked = True
            dialog.InsertCode()

            Assert.Equal("cstrGreeting", dialog.ConstantName)
        End Using

        Assert.Equal({"Option Explicit", "Private Const cstrGreeting As String = ""Hi""", "", "Sub Main()", "    Dim strName As String", "    "}, Lines(cm).Take(6))
    End Sub

    <Fact>
    Public Sub IfThenElseBuilder_InsertsTheBlock_AndAsSelectCaseBuilder_ACaseForEachLine()
        Dim cm = StartInMain()

        Using dialog As New IfThenElseBuilder()
            dialog.ComboBoxCondition.Text = "strName = """""
            dialog.CheckBoxElse.Checked = True
            dialog.InsertCode()
        End Using

        Assert.Equal({"    If strName = """" Then", "", "    Else", "", "    End If", "End Sub"}, Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()))

        cm = StartInMain()
        Using dialog As New IfThenElseBuilder()
            dialog.SelectCaseBuilder = True
            dialog.ComboBoxCondition.Text = "strName"
            dialog.TextBoxCases.Text = """a""" & vbCrLf & """b"""
            dialog.CheckBoxElse.Checked = True
            dialog.InsertCode()
        End Using

        Assert.Equal({"    Select Case strName", "        Case ""a""", "", "        Case ""b""", "", "        Case Else", "", "    End Select", "End Sub"},
                     Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub InputBoxBuilder_AssignsTheAnswer_AndDeclaresItsVariable()
        Dim cm = StartInMain()

        Using dialog As New InputBoxBuilder()
            dialog.TextBoxPrompt.Text = "Your ""name""?"
            dialog.TextBoxTitle.Text = "Welcome"
            dialog.TextBoxVariable.Text = "strAnswer"
            dialog.InsertCode()
        End Using

        Assert.Equal({"    Dim strAnswer As String", "    strAnswer = InputBox(""Your """"name""""?"", ""Welcome"")", "End Sub"}, Lines(cm).Skip(4))
    End Sub

    <Fact>
    Public Sub MessageBoxBuilder_WritesAMsgBox_OrASelectCaseOverTheAnswers()
        Dim cm = StartInMain()

        Using dialog As New MessageBoxBuilder()
            dialog.TextBoxPrompt.Text = "Done" & vbCrLf & "Bye"
            dialog.InsertCode()
        End Using

        Assert.Equal("    MsgBox ""Done"" & vbNewLine & ""Bye""", cm.Lines(5, 1))

        cm = StartInMain()
        Using dialog As New MessageBoxBuilder()
            dialog.TextBoxPrompt.Text = "Save?"
            dialog.TextBoxTitle.Text = "Shop"
            dialog.ComboBoxButtons.Text = "vbYesNo"
            dialog.SelectedIcon = MessageBoxBuilder.MessageBox.vbIcon.vbQuestion
            dialog.InsertCode()
        End Using

        Assert.Equal({"    Select Case MsgBox(""Save?"", vbYesNo + vbQuestion, ""Shop"")", "        Case vbYes", "", "        Case vbNo", "", "    End Select", "End Sub"},
                     Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub ConditionBuilder_PutsTheConditionAtTheCaret()
        Dim cm = Editor.Start(Code.Replace("    " & vbCrLf & "End Sub", "    If  Then" & vbCrLf & "End Sub"))
        Editor.Caret(5, 8)

        Using dialog As New ConditionBuilder()
            dialog.ComboBoxLeft.Text = "strName"
            dialog.ComboBoxOperator.Text = "<>"
            dialog.ComboBoxRight.Text = """"""
            dialog.CheckBoxNot.Checked = True
            dialog.InsertCode()
        End Using

        Assert.Equal("    If Not (strName <> """") Then", cm.Lines(5, 1))
    End Sub

    <Fact>
    Public Sub FolderBuilder_PutsThePathExpressionAtTheCaret()
        Dim cm = Editor.Start(Code.Replace("    " & vbCrLf & "End Sub", "    strName = " & vbCrLf & "End Sub"))
        Editor.Caret(5, 15)

        Using dialog As New FolderBuilder()
            dialog.ComboBoxBase.Text = "Environ(""TEMP"")"
            dialog.TextBoxSubfolder.Text = "\Reports\"
            dialog.TextBoxFile.Text = "Sales.xlsx"
            dialog.InsertCode()
        End Using

        Assert.Equal("    strName = Environ(""TEMP"") & ""\Reports\Sales.xlsx""", cm.Lines(5, 1))
    End Sub

    <Fact>
    Public Sub MultilineStringBuilder_WritesTheTextAsAConcatenation_OneCodeLineALine()
        Dim cm = Editor.Start(Code.Replace("    " & vbCrLf & "End Sub", "    strName = " & vbCrLf & "End Sub"))
        Editor.Caret(5, 15)

        Using dialog As New MultilineStringbuilder()
            dialog.txtString.Text = "Dear ""Sir""," & vbCrLf & "thanks."
            dialog.InsertCode()
        End Using

        Assert.Equal({"    strName = ""Dear """"Sir"""","" & vbNewLine & _", "              ""thanks.""", "End Sub"}, Lines(cm).Skip(4))
    End Sub

#End Region

    <Fact>
    Public Sub EnumBuilder_InsertsTheEnumAndItsHelpers_AfterTheDeclarations()
        Dim cm = StartInMain()

        Using dialog As New Enumbuilder()
            dialog.txtEnumName.Text = "colour"
            dialog.txtPrefix.Text = "cl"
            dialog.txtMembers.Text = "Red" & vbCrLf & "Green = 5" & vbCrLf & "Blue"
            dialog.chkFirstLast.Checked = True
            dialog.chkFunctionEnum_ToString.Checked = True
            ClickOk(dialog, dialog.btnInsert)
        End Using

        Assert.Equal({"Option Explicit", "Enum Colour", "clRed", "clGreen = 5", "clBlue", "[_First] = clRed", "[_Last] = clBlue", "End Enum",
                      "Public Function Colour_ToString(ByVal value As Colour) As String", "Select Case value",
                      "Case clRed: Colour_ToString = ""clRed""", "Case clGreen: Colour_ToString = ""clGreen""", "Case clBlue: Colour_ToString = ""clBlue""",
                      "End Select", "End Function", "", "", "Sub Main()"},
                     Lines(cm).Take(18).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub EnumBuilder_WithOneMember_CannotInsert()
        StartInMain()

        Using dialog As New Enumbuilder()
            dialog.txtEnumName.Text = "Colour"
            dialog.txtMembers.Text = "Red"

            Assert.False(dialog.btnInsert.Enabled)
        End Using
    End Sub

#Region "FormConstructor builders"

    ''' <summary>The grid rows as the user types them: name, data type, control type.</summary>
    Private Shared Sub FillIn(dialog As FormConstructor, name As String, ParamArray rows As String()())
        dialog.txtObjectName.Text = name
        For Each row In rows
            Dim index = dialog.grdControls.Rows.Add()
            dialog.grdControls.Rows(index).Cells(0).Value = row(0)
            dialog.grdControls.Rows(index).Cells(1).Value = row(1)
            dialog.grdControls.Rows(index).Cells(2).Value = If(row.Length > 2, row(2), "TextBox")
            dialog.grdControls.Rows(index).Cells(4).Value = If(row.Length > 3, row(3), "Get&Set")
            dialog.grdControls.Rows(index).Cells(5).Value = True
        Next
        ClickOk(dialog, dialog.OK_Button)
    End Sub

    <Fact>
    Public Sub TypeBuilder_InsertsAPublicTypeAfterTheOptionLines()
        Dim cm = StartInMain()
        Dim builder As New TypeBuilder()

        Using dialog As New FormConstructor(builder)
            FillIn(dialog, "Customer", {"Name", "String"}, {"Age", "Integer"})
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            builder.Name = dialog.ObjectName
            builder.Fields = dialog.BuilderItems
        End Using
        builder.Insert()

        Assert.Equal({"Option Explicit", "Public Type Customer", "Name As String", "Age As Integer", "End Type", "", "Sub Main()"},
                     Lines(cm).Take(7).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub ClassBuilder_AddsAClassModuleWithAPropertyForEachRow()
        StartInMain()
        Dim builder As New ClassBuilder()

        Using dialog As New FormConstructor(builder)
            FillIn(dialog, "Customer", {"Name", "String"}, {"Balance", "Currency", "TextBox", "Get"})
            builder.Name = dialog.ObjectName
            builder.Fields = dialog.BuilderItems
        End Using
        builder.Create()

        Dim component = Editor.Vbe.ActiveVBProject.VBComponents.Item("Customer")
        Assert.Equal(vbext_ComponentType.vbext_ct_ClassModule, component.Type)
        Dim text = Editor.Text(component.CodeModule)
        Assert.Contains("Public Property Get Name() As String", text)
        Assert.Contains("Public Property Let Name(", text)
        Assert.Contains("Public Property Get Balance() As Currency", text)
        Assert.DoesNotContain("Property Let Balance", text)
    End Sub

    <Fact>
    Public Sub UserFormBuilder_AddsTheForm_ItsRecordType_AndTheCallingCodeAtTheCaret()
        Dim cm = StartInMain()
        Dim builder As New UserFormBuilder()

        Using dialog As New FormConstructor(builder)
            FillIn(dialog, "Order", {"Customer", "String", "ComboBox"}, {"Paid", "Boolean", "CheckBox"})
            builder.Name = dialog.ObjectName
            builder.Fields = dialog.BuilderItems
        End Using
        builder.Create()

        Dim form = Editor.Vbe.ActiveVBProject.VBComponents.Item("frmOrder")
        Assert.Equal(vbext_ComponentType.vbext_ct_MSForm, form.Type)
        Dim formCode = Editor.Text(form.CodeModule)
        Assert.Contains("Public Sub SetValues(udt As Order)", formCode)
        Assert.Contains("SetValue Me.cboCustomer, .Customer", formCode)
        Assert.Contains(".Paid= GetValue(Me.chkPaid, TypeName(.Paid))", formCode)
        Assert.Contains("For Each controlName In Array(""cboCustomer"", ""chkPaid"")", formCode)
        Assert.Equal({"Option Explicit", "Public Type Order", "Customer As String", "Paid As Boolean", "End Type"}, Lines(cm).Take(5).Select(Function(l) l.Trim()))
        Assert.Equal({"Dim udtOrder As Order", "With udtOrder", ".Customer = """, ".Paid = True", "End With",
                      "frmOrder.FillList ""cboCustomer"", Array(""v1"", ""v2"", ""v3"")",
                      "frmOrder.SetValues udtOrder", "frmOrder.Show", "If Not frmOrder.IsCancelled Then", "frmOrder.GetValues udtOrder"},
                     Lines(cm).Skip(8).Take(10).Select(Function(l) l.Trim()))
    End Sub

#End Region

    <Fact>
    Public Sub GoToBuilder_InsertsTheJump_AndPutsTheLabelOnTheClipboard()
        Dim cm = StartInMain()

        Using dialog As New DialogGoToBuilder(DialogGoToBuilder.BuilderType.GoToBuilder)
            dialog.TextBoxLabel.Text = "Done"
            ClickOk(dialog, dialog.ButtonOK)
            Call New Commands().InsertGoTo(dialog.NewLabel)
        End Using

        Assert.Equal({"    GoTo Done", "End Sub"}, Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()).Where(Function(l) l <> ""))
        ' Mono's X clipboard may answer only after a round of the message loop.
        Dim until = DateTime.Now.AddSeconds(3)
        While Clipboard.GetText() = "" AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
        Assert.Equal("Done:", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub GoSubBuilder_InsertsTheCall_AndTheLabelWithReturnAtTheEndOfTheProcedure()
        Dim cm = StartInMain()

        Using dialog As New DialogGoToBuilder(DialogGoToBuilder.BuilderType.GoSubBuilder)
            dialog.TextBoxLabel.Text = "Report"
            ClickOk(dialog, dialog.ButtonOK)
            Call New Commands().InsertGoSub(dialog.NewLabel)
        End Using

        Assert.Equal({"GoSub Report", "Exit Sub", "Report:", "Return", "End Sub"}, Lines(cm).Skip(4).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub
End Class

' The SQL and recordset builders read the Access database behind the editor: the Access stand-in (stubs/OfficeApps.Access)
' connected through AccessConnect as the host connects it, and the add-in's host application switched to Access.
Public Class AccessBuilderTests
    Implements IDisposable

    Private Shared ReadOnly Database As XElement =
        <Access Name="Shop.accdb">
            <Table Name="Customers"><Field Name="ID" Type="4" Attributes="17"/><Field Name="Name" Type="10"/><Field Name="Active" Type="1"/></Table>
            <Query Name="qryNames" SQL="SELECT Name FROM Customers WHERE Active = True ORDER BY Name;"><Field Name="Name" Type="10"/></Query>
        </Access>

    Private ReadOnly _accessAddIn As Extensibility.IDTExtensibility2
    Private ReadOnly _previousApplication As ApplicationExt
    Private ReadOnly _module As CodeModule

    Public Sub New()
        If CodeContext.Office.ThisApplication Is Nothing Then Editor.Start() ' the process's host stays Excel
        _accessAddIn = DirectCast(CreateObject("welsatec7.AccessConnect"), Extensibility.IDTExtensibility2)
        _accessAddIn.OnConnection(New OfficeApps.Access.Application(Database), Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, {})
        _module = Editor.Start(String.Join(vbCrLf, "Option Compare Database", "", "Sub Main()", "    ", "End Sub"), "Access")
        ' The host application is found once a process; here it is Access.
        _previousApplication = CodeContext.Office.ThisApplication
        CodeContext.Office.ThisApplication = New AccessApplicationExt()
        Editor.Caret(4, 5)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CodeContext.Office.ThisApplication = _previousApplication
        Editor.Stop()
        _accessAddIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, {})
    End Sub

    <Fact>
    Public Sub SqlBuilder_InsertsTheSqlOfThePickedQuery_AsStringConcatenation()
        Using dialog As New SQLBuilder()
            dialog.cboQueries.SelectedItem = "qryNames"
            dialog.Show()
            dialog.OK_Button.PerformClick()
            Call New Commands().InsertSql(dialog.Result)
        End Using

        Assert.Equal({"Sub Main()", "Dim strSQL As String", "strSQL = ""SELECT Name""", "strSQL = strSQL & "" FROM Customers""",
                      "strSQL = strSQL & "" WHERE Active = True""", "strSQL = strSQL & "" ORDER BY Name;""", "End Sub"},
                     Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub

    <Fact>
    Public Sub RecordsetBuilder_InsertsDaoCodeThatReadsTheCheckedFieldsOfTheTable()
        Using dialog As New DialogRecordsetBuilder("DAO")
            dialog.Show()
            dialog.rbtnRead.Checked = True
            dialog.cbxTables.SelectedItem = "Customers"
            dialog.lstFields.SetItemChecked(2, False)
            dialog.OK_Button.PerformClick()
            dialog.Close()
        End Using

        Assert.Equal({"Sub Main()", "Dim rs As DAO.Recordset", "Set rs = CurrentDb.OpenRecordset(""Customers"", dbOpenSnapshot)", "With rs",
                      "If Not .EOF Then", "Debug.Print ![ID], ![Name]", "End If", "End With", "rs.Close", "Set rs = Nothing", "End Sub"},
                     Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub

    <Fact>
    Public Sub RecordsetBuilder_ForAdo_InsertsCodeThatEditsTheCheckedFieldsThroughTheProjectsConnection()
        Using dialog As New DialogRecordsetBuilder("ADO")
            dialog.Show()
            dialog.rbtnEdit.Checked = True
            dialog.cbxTables.SelectedItem = "Customers"
            dialog.lstFields.SetItemChecked(1, False) ' Name, Active: Edit leaves the counter field out
            dialog.OK_Button.PerformClick()
            dialog.Close()
        End Using

        Assert.Equal({"Sub Main()", "Dim rs As ADODB.Recordset", "Set rs = New ADODB.Recordset",
                      "rs.Open ""Customers"", CurrentProject.Connection, adOpenKeyset, adLockOptimistic, adCmdTable", "With rs",
                      "If Not .EOF Then", "![Name] = """"", ".Update", "End If", "End With", "rs.Close", "Set rs = Nothing", "End Sub"},
                     Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub
End Class

' The builder dialogs the menu's commands open (OpenBuilder, OpenEnumBuilder, TypeBuilder, ClassBuilder, UserFormBuilder,
' GoToBuilder, GoSubBuilder): opened from their item of the toolbar's menu and answered as the user answers them, or
' created as their command creates them and filled in code, then their own insert (OK on the form shown modeless) -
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

    ''' <summary>
    ''' Stopping the editor after each test means the next test's Editor.Start begins with a module
    ''' of its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    ''' <summary>Module1 holding Code, with the caret on the empty line inside Main.</summary>
    Private Shared Function StartInMain(Optional text As String = Nothing) As CodeModule
        ' A text of Nothing falls back to Code.
        Dim cm = Editor.Start(If(text, Code))
        ' Line and column are one-based. Column 5 sits just after the four spaces of indentation
        ' on the empty line.
        Editor.Caret(5, 5)
        Return cm
    End Function

    ''' <summary>What the user's click on OK does: the form shown modeless, its button clicked.</summary>
    Private Shared Sub ClickOk(form As Form, ok As Button)
        ' WinForms ignores PerformClick on a button that cannot be selected, which includes a
        ' button on a form that is not shown. The form is therefore shown first.
        form.Show()
        ok.PerformClick()
    End Sub

#Region "OpenBuilder dialogs"

    <Fact>
    Public Sub ProcedureBuilder_InsertsAFunction_WhereTheCaretStandsBeforeTheFirstProcedure()
        Dim cm = Editor.Start(Code)
        ' The caret goes on the blank line between Option Explicit and Sub Main, which is above
        ' the module's first procedure.
        Editor.Caret(2, 1)

        Build(Of DialogProcedureCreator)({"Code", "Builders", "Procedure..."},
                                         Sub(dialog)
                                             dialog.TextBoxName.Text = "Twice"
                                             dialog.RadioButtonFunction.Checked = True
                                             dialog.ComboBoxType.Text = "Long"
                                             dialog.ComboBoxScope.Text = "Private"
                                         End Sub)

        ' The function replaces the blank line at the caret, and its body is one indented empty
        ' line. The original blank line and Sub Main follow after End Function.
        Assert.Equal({"Option Explicit", "Private Function Twice() As Long", "    ", "End Function", "", "Sub Main()"}, Lines(cm).Take(6))
    End Sub

    <Fact>
    Public Sub ProcedureBuilder_RefusesAnEmptyOrIllegalName()
        Dim cm = StartInMain()

        ' The four names cover an empty name, a leading digit, an embedded space and a reserved
        ' word. Each one must fail IsLegalName and leave OK disabled, and calling InsertCode
        ' anyway must write nothing.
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

        ' Because the text is unchanged after all five InsertCode calls, none of the refused names
        ' reached the module. Letters, a digit and an underscore after a leading letter make a
        ' legal name.
        Assert.Equal(Code, Editor.Text(cm))
        Assert.True(DialogProcedureCreator.IsLegalName("Total_2"))
    End Sub

    <Fact>
    Public Sub PropertyBuilder_AppendsGetAndLet_AndDeclaresTheBackingVariable()
        Dim cm = StartInMain()

        ' The dialog is created directly rather than from the menu, and InsertCode is called
        ' without showing it.
        Using dialog As New DialogPropertyCreator()
            dialog.TextBoxName.Text = "Total"
            dialog.ComboBoxType.Text = "Long"
            dialog.InsertCode()
        End Using

        ' The backing variable is named m plus the type prefix lng plus the property name, and it
        ' goes into the declarations right below Option Explicit.
        Assert.Equal({"Option Explicit", "Private mlngTotal As Long", ""}, Lines(cm).Take(3))
        ' One declaration line is added above the original blank line, so End Sub moves from index
        ' 5 to index 6. The Get and Let pair is appended after it at the end of the module. The
        ' lines are trimmed because their indentation is not part of the check.
        Assert.Equal({"End Sub", "Public Property Get Total() As Long", "Total = mlngTotal", "End Property",
                      "Public Property Let Total(rData As Long)", "mlngTotal = rData", "End Property"},
                     Lines(cm).Skip(6).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub VariableBuilder_DeclaresTheVariableOnTheCurrentLine_OrOnALineOfItsOwnAboveACodeLine()
        Dim cm = StartInMain()
        ' The same filling is used for both caret positions.
        Dim fill As Action(Of DialogVariableCreator) = Sub(dialog)
                                                           dialog.TextBoxName.Text = "count"
                                                           dialog.ComboBoxType.Text = "Long"
                                                       End Sub

        Build({"Code", "Builders", "Variable..."}, fill)

        ' With the caret on an empty line, the declaration is written into that line itself.
        Assert.Equal("    Dim count As Long", cm.Lines(5, 1))

        cm = Editor.Start(Code)
        Editor.Caret(4, 10) ' in the middle of "Dim strName As String"
        ' Here the caret is inside a code line. The Dim goes on a new line above it, and "Dim
        ' strName As String" stays as it was.
        Build({"Code", "Builders", "Variable..."}, fill)

        Assert.Equal({"Sub Main()", "    Dim count As Long", "    Dim strName As String", "    "}, Lines(cm).Skip(2).Take(4))
    End Sub

    <Fact>
    Public Sub ConstantBuilder_DeclaresTheConstantOnTheCurrentLine_OrForAValueSlotInTheDeclarations()
        Dim cm = StartInMain()

        Build(Of DialogConstantCreator)({"Code", "Builders", "Constant..."},
                                        Sub(dialog)
                                            dialog.TextBoxName.Text = "Limit"
                                            dialog.ComboBoxType.Text = "Long"
                                            dialog.TextBoxValue.Text = "10"
                                        End Sub)

        ' The constant's name is c plus the type prefix lng plus the typed name, and the line at
        ' the caret becomes the declaration.
        Assert.Equal("    Const clngLimit As Long = 10", cm.Lines(5, 1))

        cm = StartInMain()
        ' With WaitReturnValue set, the dialog exposes the name it generated through ConstantName.
        ' No type is picked, and the declaration comes out As String with the str prefix.
        Using dialog As New DialogConstantCreator With {.WaitReturnValue = True}
            dialog.TextBoxName.Text = "Greeting"
            dialog.TextBoxValue.Text = """Hi"""
            dialog.RadioButtonPrivate.Checked = True
            dialog.InsertCode()

            Assert.Equal("cstrGreeting", dialog.ConstantName)
        End Using

        ' Choosing Private puts the constant at module level after Option Explicit instead of at
        ' the caret, and Main's own lines stay unchanged.
        Assert.Equal({"Option Explicit", "Private Const cstrGreeting As String = ""Hi""", "", "Sub Main()", "    Dim strName As String", "    "}, Lines(cm).Take(6))
    End Sub

    <Fact>
    Public Sub IfThenElseBuilder_InsertsTheBlock_AndAsSelectCaseBuilder_ACaseForEachLine()
        Dim cm = StartInMain()

        Build(Of IfThenElseBuilder)({"Code", "Builders", "If Then Else..."},
                                    Sub(dialog)
                                        ' The doubled quotes make this the condition strName = ""
                                        ' with an empty string literal.
                                        dialog.ComboBoxCondition.Text = "strName = """""
                                        dialog.CheckBoxElse.Checked = True
                                    End Sub)

        ' TrimEnd removes the indentation on the blank lines. The two empty lines are the bodies
        ' of the If branch and the Else branch.
        Assert.Equal({"    If strName = """" Then", "", "    Else", "", "    End If", "End Sub"}, Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()))

        cm = StartInMain()
        Build(Of IfThenElseBuilder)({"Code", "Builders", "Select Case..."},
                                    Sub(dialog)
                                        dialog.ComboBoxCondition.Text = "strName"
                                        ' Each line of the cases box becomes one Case with an
                                        ' empty body line. The ticked Else adds a Case Else.
                                        dialog.TextBoxCases.Text = """a""" & vbCrLf & """b"""
                                        dialog.CheckBoxElse.Checked = True
                                    End Sub)

        Assert.Equal({"    Select Case strName", "        Case ""a""", "", "        Case ""b""", "", "        Case Else", "", "    End Select", "End Sub"},
                     Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub InputBoxBuilder_AssignsTheAnswer_AndDeclaresItsVariable()
        Dim cm = StartInMain()

        Build(Of InputBoxBuilder)({"Code", "Builders", "InputBox..."},
                                  Sub(dialog)
                                      ' The prompt contains quote characters. In the expected
                                      ' output they are doubled inside the string literal.
                                      dialog.TextBoxPrompt.Text = "Your ""name""?"
                                      dialog.TextBoxTitle.Text = "Welcome"
                                      dialog.TextBoxVariable.Text = "strAnswer"
                                  End Sub)

        ' The declaration takes the caret's empty line and the assignment follows below it.
        ' Nothing is trimmed, so the four-space indentation is checked exactly.
        Assert.Equal({"    Dim strAnswer As String", "    strAnswer = InputBox(""Your """"name""""?"", ""Welcome"")", "End Sub"}, Lines(cm).Skip(4))
    End Sub

    <Fact>
    Public Sub MessageBoxBuilder_WritesAMsgBox_OrASelectCaseOverTheAnswers()
        Dim cm = StartInMain()

        ' The double space is kept, and the line break becomes & vbNewLine & between two literals.
        Build(Of MessageBoxBuilder)({"Code", "Builders", "MsgBox..."}, Sub(dialog) dialog.TextBoxPrompt.Text = "All  done" & vbCrLf & "Bye")

        Assert.Equal("    MsgBox ""All  done"" & vbNewLine & ""Bye""", cm.Lines(5, 1))

        cm = StartInMain()
        Build(Of MessageBoxBuilder)({"Code", "Builders", "MsgBox..."},
                                    Sub(dialog)
                                        dialog.TextBoxPrompt.Text = "Save?"
                                        dialog.TextBoxTitle.Text = "Shop"
                                        dialog.ComboBoxButtons.Text = "vbYesNo"
                                        ' The icon picker that ButtonIcon opens is answered by
                                        ' clicking its question-mark button. The builder must be
                                        ' usable again afterwards.
                                        Editor.Answer(Sub(icons) DirectCast(icons, IconSelection).btnQuestion.PerformClick())
                                        dialog.ButtonIcon.PerformClick()
                                        Assert.True(dialog.Enabled, "the builder is enabled again after the icon picker")
                                    End Sub)

        ' The buttons and the icon are joined with +. Because vbYesNo offers two answers, the
        ' builder writes a Select Case with one Case per answer instead of a plain MsgBox call.
        Assert.Equal({"    Select Case MsgBox(""Save?"", vbYesNo + vbQuestion, ""Shop"")", "        Case vbYes", "", "        Case vbNo", "", "    End Select", "End Sub"},
                     Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub ConditionBuilder_PutsTheConditionAtTheCaret()
        Dim cm = Editor.Start(Code.Replace("    " & vbCrLf & "End Sub", "    If  Then" & vbCrLf & "End Sub"))
        Editor.Caret(5, 8)

        Build(Of ConditionBuilder)({"Code", "Builders", "Condition..."},
                                   Sub(dialog)
                                       dialog.ComboBoxLeft.Text = "strName"
                                       dialog.ComboBoxOperator.Text = "<>"
                                       dialog.ComboBoxRight.Text = """"""
                                       dialog.CheckBoxNot.Checked = True
                                   End Sub)

        ' Ticking Not wraps the whole comparison in Not (...), and nothing else on the line
        ' changes.
        Assert.Equal("    If Not (strName <> """") Then", cm.Lines(5, 1))
    End Sub

    <Fact>
    Public Sub FolderBuilder_PutsThePathExpressionAtTheCaret()
        ' "    strName = " is 14 characters long, so column 15 is the end of the line.
        Dim cm = Editor.Start(Code.Replace("    " & vbCrLf & "End Sub", "    strName = " & vbCrLf & "End Sub"))
        Editor.Caret(5, 15)

        Build(Of FolderBuilder)({"Code", "Builders", "Folder..."},
                                Sub(dialog)
                                    dialog.ComboBoxBase.Text = "Environ(""TEMP"")"
                                    dialog.TextBoxSubfolder.Text = "\Reports\"
                                    dialog.TextBoxFile.Text = "Sales.xlsx"
                                End Sub)

        ' The subfolder and the file name, backslashes included, are joined into a single literal
        ' that is appended to the base expression with &.
        Assert.Equal("    strName = Environ(""TEMP"") & ""\Reports\Sales.xlsx""", cm.Lines(5, 1))
    End Sub

    <Fact>
    Public Sub MultilineStringBuilder_WritesTheTextAsAConcatenation_OneCodeLineALine()
        Dim cm = Editor.Start(Code.Replace("    " & vbCrLf & "End Sub", "    strName = " & vbCrLf & "End Sub"))
        Editor.Caret(5, 15)

        Build(Of MultilineStringbuilder)({"Code", "Builders", "String..."}, Sub(dialog) dialog.txtString.Text = "Dear ""Sir""," & vbCrLf & "thanks.")

        ' The first line ends with a line continuation. The 14 spaces on the second line place its
        ' literal under the first one's opening quote, because "    strName = " is 14 characters.
        ' The embedded quotes are doubled.
        Assert.Equal({"    strName = ""Dear """"Sir"""","" & vbNewLine & _", "              ""thanks.""", "End Sub"}, Lines(cm).Skip(4))
    End Sub

    ' Add pressed by its access key (Alt+A) while the caret is still in the text: the variable goes in at the caret, and
    ' the text typed before it stays.
    <Fact>
    Public Sub MultilineStringBuilder_AddByItsAccessKey_PutsTheVariableAtTheCaret()
        Dim cm = StartInMain()

        Build(Of MultilineStringbuilder)({"Code", "Builders", "String..."},
                                         Sub(dialog)
                                             ' Focus gives the text box the caret, and
                                             ' SelectionStart 5 puts the caret right after "Dear
                                             ' ".
                                             dialog.txtString.Focus()
                                             dialog.txtString.Text = "Dear "
                                             dialog.txtString.SelectionStart = 5
                                             ' ProcessMnemonic is not public on Control, so it is
                                             ' invoked through reflection with 'a'. This lets the
                                             ' dialog handle Alt+A as if the key had been pressed.
                                             GetType(Control).GetMethod("ProcessMnemonic", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {"a"c})
                                         End Sub)

        ' The typed literal is kept, and strName is joined to it with &.
        Assert.Equal("    ""Dear "" & strName", cm.Lines(5, 1))
    End Sub

#End Region

    <Fact>
    Public Sub EnumBuilder_InsertsTheEnumAndItsHelpers_AfterTheDeclarations()
        Dim cm = StartInMain()

        Using dialog As New Enumbuilder()
            ' The lowercase name comes out capitalised as Colour in the module.
            dialog.txtEnumName.Text = "colour"
            dialog.txtPrefix.Text = "cl"
            ' The prefix goes in front of each member, and the explicit value on Green is kept.
            dialog.txtMembers.Text = "Red" & vbCrLf & "Green = 5" & vbCrLf & "Blue"
            ' This adds hidden [_First] and [_Last] members that point to the first and last
            ' member. The other box adds a Colour_ToString function with one Case per member.
            dialog.chkFirstLast.Checked = True
            dialog.chkFunctionEnum_ToString.Checked = True
            ClickOk(dialog, dialog.btnInsert)
        End Using

        ' Both the enum and its function go right after Option Explicit, ahead of Main. Two blank
        ' lines separate them from Sub Main.
        Assert.Equal({"Option Explicit", "Enum Colour", "clRed", "clGreen = 5", "clBlue", "[_First] = clRed", "[_Last] = clBlue", "End Enum",
                      "Public Function Colour_ToString(ByVal value As Colour) As String", "Select Case value",
                      "Case clRed: Colour_ToString = ""clRed""", "Case clGreen: Colour_ToString = ""clGreen""", "Case clBlue: Colour_ToString = ""clBlue""",
                      "End Select", "End Function", "", "", "Sub Main()"},
                     Lines(cm).Take(18).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub EnumBuilder_FromTheMenu_InsertsOnceASecondMemberIsTypedOnANewLine()
        Dim cm = Editor.Start(Code)
        Editor.Caret(1, 16) ' in the declarations
        ' The variable starts True, so the False asserted below can only come from reading the
        ' button while just one member is typed.
        Dim oneMemberCanInsert As Boolean = True

        Build(Of Enumbuilder)({"Code", "Builders", "Enum..."},
                              Sub(dialog)
                                  dialog.txtEnumName.Text = "Colour"
                                  dialog.txtMembers.Text = "Red"
                                  oneMemberCanInsert = dialog.btnInsert.Enabled
                                  dialog.txtMembers.AppendText(vbLf & "Green") ' Enter ends a line with LF in the text box here (Mono)
                                  Assert.True(dialog.btnInsert.Enabled, "two members typed, OK enabled")
                              End Sub)

        Assert.False(oneMemberCanInsert)
        ' No prefix was typed, so the members keep their names as typed.
        Assert.Equal({"Option Explicit", "Enum Colour", "Red", "Green", "End Enum", ""}, Lines(cm).Take(6).Select(Function(l) l.Trim()))
    End Sub

#Region "FormConstructor builders"

    ''' <summary>The grid rows as the user types them: name, data type, control type, Get/Set; each Required.</summary>
    Private Shared Sub FillIn(dialog As FormConstructor, name As String, ParamArray rows As String()())
        ' Cells 0, 1, 2, 4 and 5 are filled, and column 3 is left empty. A row of two entries
        ' defaults to a TextBox with Get&Set.
        dialog.txtObjectName.Text = name
        For Each row In rows
            Dim index = dialog.grdControls.Rows.Add()
            dialog.grdControls.Rows(index).Cells(0).Value = row(0)
            dialog.grdControls.Rows(index).Cells(1).Value = row(1)
            dialog.grdControls.Rows(index).Cells(2).Value = If(row.Length > 2, row(2), "TextBox")
            dialog.grdControls.Rows(index).Cells(4).Value = If(row.Length > 3, row(3), "Get&Set")
            dialog.grdControls.Rows(index).Cells(5).Value = True
        Next
    End Sub

    <Fact>
    Public Sub TypeBuilder_InsertsAPublicTypeAfterTheOptionLines()
        Dim cm = StartInMain()
        ' FormConstructor only collects the entries. After it closes, the test copies the name and
        ' fields into the builder and calls Insert, and that order is required.
        Dim builder As New TypeBuilder()

        Using dialog As New FormConstructor(builder)
            FillIn(dialog, "Customer", {"Name", "String"}, {"Age", "Integer"})
            ClickOk(dialog, dialog.OK_Button)
            ' Clicking OK is what sets the dialog's result to OK.
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            builder.Name = dialog.ObjectName
            builder.Fields = dialog.BuilderItems
        End Using
        ' Insert runs after the dialog has been disposed and uses only the builder's Name and
        ' Fields.
        builder.Insert()

        Assert.Equal({"Option Explicit", "Public Type Customer", "Name As String", "Age As Integer", "End Type", "", "Sub Main()"},
                     Lines(cm).Take(7).Select(Function(l) l.Trim()))
    End Sub

    ''' <summary>A type whose name starts another type's name (Customer beside CustomerRecord) is no duplicate: it goes
    ''' in.</summary>
    <Fact>
    Public Sub TypeBuilder_InsertsAType_WhoseNameStartsTheNameOfATypeInTheModule()
        ' The existing type's name, CustomerRecord, starts with "Customer", the name of the type
        ' to be inserted.
        Dim cm = StartInMain(String.Join(vbCrLf, "Option Explicit", "Public Type CustomerRecord", "    Name As String", "End Type",
                                         "", "Sub Main()", "    ", "End Sub"))
        Dim builder As New TypeBuilder()

        Using dialog As New FormConstructor(builder)
            FillIn(dialog, "Customer", {"Name", "String"})
            ClickOk(dialog, dialog.OK_Button)
            builder.Name = dialog.ObjectName
            builder.Fields = dialog.BuilderItems
        End Using
        ' The handler closes any box that appears. If a duplicate warning had stopped the insert,
        ' Customer would be missing from the lines checked below.
        Using Editor.Answer(Sub(box) box.Close()) ' the "already exist" warning, were it shown
            builder.Insert()
        End Using

        ' The new type goes in directly after Option Explicit, above the existing type.
        Assert.Equal({"Option Explicit", "Public Type Customer", "Name As String", "End Type", "Public Type CustomerRecord"},
                     Lines(cm).Take(5).Select(Function(l) l.Trim()))
    End Sub

    <Fact>
    Public Sub ClassBuilder_AddsAClassModuleWithAPropertyForEachRow()
        ' The returned module is not needed, because the class builder writes to a new component
        ' rather than to Module1.
        StartInMain()
        Dim builder As New ClassBuilder()

        Using dialog As New FormConstructor(builder)
            ' The Balance row asks for Get only, so it gets a Property Get and no Let. The Name
            ' row takes the Get&Set default.
            FillIn(dialog, "Customer", {"Name", "String"}, {"Balance", "Currency", "TextBox", "Get"})
            ClickOk(dialog, dialog.OK_Button)
            builder.Name = dialog.ObjectName
            builder.Fields = dialog.BuilderItems
        End Using
        builder.Create()

        ' The class module is named after the object name typed in the dialog.
        Dim component = Editor.Vbe.ActiveVBProject.VBComponents.Item("Customer")
        Assert.Equal(vbext_ComponentType.vbext_ct_ClassModule, component.Type)
        Dim text = Editor.Text(component.CodeModule)
        Assert.Contains("Public Property Get Name() As String", text)
        Assert.Contains("Public Property Let Name(", text)
        Assert.Contains("Public Property Get Balance() As Currency", text)
        Assert.DoesNotContain("Property Let Balance", text)
    End Sub

    <Fact>
    Public Sub UserFormBuilder_AddsTheForm_ItsRecordType_AndTheCallingCodeAboveTheCaretsLine()
        Dim cm = Editor.Start(Code)
        ' The caret is on End Sub, the line above which the calling code is expected.
        Editor.Caret(6, 5) ' on End Sub

        Build(Of FormConstructor)({"Code", "Builders", "UserForm..."},
                                  Sub(dialog)
                                      FillIn(dialog, "Order", {"Customer", "String", "ComboBox"}, {"Paid", "Boolean", "CheckBox"})
                                      ' Paid's Required box unticked with a click, its edit still open
                                      dialog.grdControls.CurrentCell = dialog.grdControls.Rows(1).Cells(5)
                                      ' These steps leave Paid's Required box unticked only as a
                                      ' pending edit that has not been committed. The builder has
                                      ' to pick up that uncommitted value.
                                      dialog.grdControls.BeginEdit(False)
                                      DirectCast(dialog.grdControls.CurrentCell, IDataGridViewEditingCell).EditingCellFormattedValue = False
                                      dialog.grdControls.NotifyCurrentCellDirty(True)
                                  End Sub)

        ' The form component is named frm plus the object name. Its controls take the cbo and chk
        ' prefixes from their control types.
        Dim form = Editor.Vbe.ActiveVBProject.VBComponents.Item("frmOrder")
        Assert.Equal(vbext_ComponentType.vbext_ct_MSForm, form.Type)
        Dim formCode = Editor.Text(form.CodeModule)
        Assert.Contains("Public Sub SetValues(udt As Order)", formCode)
        Assert.Contains("SetValue Me.cboCustomer, .Customer", formCode)
        Assert.Contains(".Paid= GetValue(Me.chkPaid, TypeName(.Paid))", formCode)
        ' Only cboCustomer is in the list of required controls, which shows that the pending
        ' untick on Paid was honoured.
        Assert.Contains("For Each controlName In Array(""cboCustomer"")", formCode)
        ' The record type goes into Module1 right after Option Explicit.
        Assert.Equal({"Option Explicit", "Public Type Order", "Customer As String", "Paid As Boolean", "End Type"}, Lines(cm).Take(5).Select(Function(l) l.Trim()))
        ' After the Type block, the blank lines and the original first lines of Main, the calling
        ' code fills a record with defaults: "" for String and True for Boolean. It also fills the
        ' combo box with sample values, passes the record in, and reads it back unless the form
        ' was cancelled.
        Assert.Equal({"Dim udtOrder As Order", "With udtOrder", ".Customer = """"", ".Paid = True", "End With",
                      "frmOrder.FillList ""cboCustomer"", Array(""v1"", ""v2"", ""v3"")",
                      "frmOrder.SetValues udtOrder", "frmOrder.Show", "If Not frmOrder.IsCancelled Then", "frmOrder.GetValues udtOrder"},
                     Lines(cm).Skip(9).Take(10).Select(Function(l) l.Trim()))
        ' The calling code ends with Unload, and End Sub stays the last line of the module.
        Assert.Equal({"Unload frmOrder", "End Sub"}, Lines(cm).Skip(24))
    End Sub

#End Region

    <Fact>
    Public Sub GoToBuilder_InsertsTheJump_OnALineOfItsOwnBesideCode_AndPutsTheLabelOnTheClipboard()
        Dim cm = StartInMain()

        Build(Of DialogGoToBuilder)({"Code", "Builders", "GoTo..."}, Sub(dialog) dialog.TextBoxLabel.Text = "Done")

        ' Empty lines are filtered out, so only the jump's place above End Sub is checked.
        Assert.Equal({"    GoTo Done", "End Sub"}, Lines(cm).Skip(4).Select(Function(l) l.TrimEnd()).Where(Function(l) l <> ""))
        ' Mono's X clipboard may answer only after a round of the message loop.
        Dim until = DateTime.Now.AddSeconds(3)
        While Clipboard.GetText() = "" AndAlso DateTime.Now < until
            Application.DoEvents()
        End While
        ' The label with its colon is put on the clipboard so it can be pasted where the jump
        ' should land.
        Assert.Equal("Done:", Clipboard.GetText())

        cm = Editor.Start(Code)
        ' As with the variable builder, a caret inside a code line puts the inserted line above
        ' that code line.
        Editor.Caret(4, 10) ' in the middle of "Dim strName As String"
        Build(Of DialogGoToBuilder)({"Code", "Builders", "GoTo..."}, Sub(dialog) dialog.TextBoxLabel.Text = "Done")

        Assert.Equal({"Sub Main()", "    GoTo Done", "    Dim strName As String"}, Lines(cm).Skip(2).Take(3))
    End Sub

    <Fact>
    Public Sub GoSubBuilder_InsertsTheCall_AndTheLabelWithReturnAtTheEndOfTheProcedure()
        Dim cm = StartInMain()

        ' GoSub uses the same dialog class as GoTo and differs only in the menu item that opens
        ' it.
        Build(Of DialogGoToBuilder)({"Code", "Builders", "GoSub..."}, Sub(dialog) dialog.TextBoxLabel.Text = "Report")

        ' The call goes at the caret. Exit Sub keeps the subroutine from being reached by falling
        ' through, and the label with Return goes just before End Sub.
        Assert.Equal({"GoSub Report", "Exit Sub", "Report:", "Return", "End Sub"}, Lines(cm).Skip(4).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub
End Class

' The SQL and recordset builders read the Access database behind the editor: the Access stand-in (stubs/OfficeApps.Access)
' connected through AccessConnect as the host connects it, and the add-in's host application switched to Access.
Public Class AccessBuilderTests
    Implements IDisposable

    ''' <summary>
    ''' This is the database the Access application object is built from: one Customers table and
    ''' one query, qryNames. The query's SQL is what the first SQL test expects to see split across
    ''' lines.
    ''' </summary>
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
        ' The connect add-in is created by its ProgID and connected as at host startup, with the
        ' Access application built from Database.
        _accessAddIn = DirectCast(CreateObject("welsatec7.AccessConnect"), Extensibility.IDTExtensibility2)
        _accessAddIn.OnConnection(New OfficeApps.Access.Application(Database), Extensibility.ext_ConnectMode.ext_cm_Startup, Nothing, {})
        ' The module opens with Option Compare Database, and the editor starts for the Access
        ' host.
        _module = Editor.Start(String.Join(vbCrLf, "Option Compare Database", "", "Sub Main()", "    ", "End Sub"), "Access")
        ' The host application is found once a process; here it is Access.
        _previousApplication = CodeContext.Office.ThisApplication
        ' This value stays in place for the test. Dispose restores the saved application, so later
        ' test classes see the previous host.
        CodeContext.Office.ThisApplication = New AccessApplicationExt()
        ' The caret goes on the indented empty line inside Main.
        Editor.Caret(4, 5)
    End Sub

    ''' <summary>
    ''' Dispose undoes the constructor's steps in order: it restores the application, stops the
    ''' editor, then disconnects the add-in.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CodeContext.Office.ThisApplication = _previousApplication
        Editor.Stop()
        _accessAddIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, {})
    End Sub

    <Fact>
    Public Sub SqlBuilder_InsertsTheSqlOfThePickedQuery_AsStringConcatenation()
        ' Picking the query loads its SQL. The builder then writes one assignment for the SELECT
        ' clause and appends each following clause, FROM, WHERE and ORDER BY, with strSQL = strSQL
        ' &.
        Build(Of SQLBuilder)({"Code", "Builders", "SQL..."}, Sub(dialog) dialog.cboQueries.SelectedItem = "qryNames")

        Assert.Equal({"Sub Main()", "Dim strSQL As String", "strSQL = ""SELECT Name""", "strSQL = strSQL & "" FROM Customers""",
                      "strSQL = strSQL & "" WHERE Active = True""", "strSQL = strSQL & "" ORDER BY Name;""", "End Sub"},
                     Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub

    <Fact>
    Public Sub SqlBuilder_TypedSqlOnSeveralLines_KeepsNamesEndingInAKeyword_AndASpaceForEachLineBreak()
        ' ValidFrom ends in FROM but is not split at it. The line break before AND becomes a
        ' space, so the WHERE and AND parts land in one literal.
        Build(Of SQLBuilder)({"Code", "Builders", "SQL..."},
                             Sub(dialog) dialog.txtSource.Text = String.Join(vbCrLf, "SELECT Name, ValidFrom FROM Customers", "WHERE Active = True", "AND ValidFrom < Date()"))

        Assert.Equal({"Sub Main()", "Dim strSQL As String", "strSQL = ""SELECT Name, ValidFrom""", "strSQL = strSQL & "" FROM Customers""",
                      "strSQL = strSQL & "" WHERE Active = True AND ValidFrom < Date()""", "End Sub"},
                     Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub

    ''' <summary>
    ''' The expected DAO reading code, trimmed and without blank lines, is shared by the two DAO
    ''' tests.
    ''' </summary>
    Private ReadOnly _daoReadCode As String() = {"Sub Main()", "Dim rs As DAO.Recordset", "Set rs = CurrentDb.OpenRecordset(""Customers"", dbOpenSnapshot)", "With rs",
                                                 "If Not .EOF Then", "Debug.Print ![ID], ![Name]", "End If", "End With", "rs.Close", "Set rs = Nothing", "End Sub"}

    ''' <summary>The recordset builder reading ID and Name of Customers with DAO; gives the module's lines from Main on, trimmed.</summary>
    Private Function BuildDaoRead() As IEnumerable(Of String)
        Build(Of DialogRecordsetBuilder)({"Code", "Builders", "Recordset..."},
                                         Sub(dialog)
                                             dialog.rbtnRead.Checked = True
                                             dialog.cbxTables.SelectedItem = "Customers"
                                             ' Unchecking index 2, the Active field, leaves only
                                             ' ID and Name to be read.
                                             dialog.lstFields.SetItemChecked(2, False)
                                         End Sub)
        ' Skip(2) drops Option Compare Database and the blank line. Lines are trimmed and empty
        ' ones removed before the comparison.
        Return Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> "")
    End Function

    <Fact>
    Public Sub RecordsetBuilder_InsertsDaoCodeThatReadsTheCheckedFieldsOfTheTable()
        Assert.Equal(_daoReadCode, BuildDaoRead())
    End Sub

    <Fact>
    Public Sub RecordsetBuilder_UnderARecordsetOpenedAbove_OpensItNoSecondTime()
        _module.InsertLines(4, "    Dim rs As DAO.Recordset" & vbCrLf & "    Set rs = CurrentDb.OpenRecordset(""Customers"", dbOpenSnapshot)")
        Editor.Caret(6, 5)

        ' The expected text matches the single-open case exactly, so the builder must not write a
        ' second Dim or OpenRecordset.
        Assert.Equal(_daoReadCode, BuildDaoRead())
    End Sub

    <Fact>
    Public Sub RecordsetBuilder_ForAdo_InsertsCodeThatEditsTheCheckedFieldsThroughTheProjectsConnection()
        Build(Of DialogRecordsetBuilder)({"Code", "Builders", "Recordset (ADO)..."},
                                         Sub(dialog)
                                             dialog.rbtnEdit.Checked = True
                                             dialog.cbxTables.SelectedItem = "Customers"
                                             dialog.lstFields.SetItemChecked(1, False) ' Name, Active: Edit leaves the counter field out
                                         End Sub)

        ' Only the Name field is assigned, with an empty string, before .Update. The recordset is
        ' opened with a keyset cursor and optimistic locking on the project's connection.
        Assert.Equal({"Sub Main()", "Dim rs As ADODB.Recordset", "Set rs = New ADODB.Recordset",
                      "rs.Open ""Customers"", CurrentProject.Connection, adOpenKeyset, adLockOptimistic, adCmdTable", "With rs",
                      "If Not .EOF Then", "![Name] = """"", ".Update", "End If", "End With", "rs.Close", "Set rs = Nothing", "End Sub"},
                     Editor.Text(_module).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Sub
End Class

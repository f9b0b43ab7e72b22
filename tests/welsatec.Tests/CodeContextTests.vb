Imports welsatec.CodeContext
Imports Ctx = welsatec.CodeContext.CodeContext

' Where the caret stands, as the add-in's CodeContext works it out from the stand-in editor's code pane.
Public Class CodeContextTests
    Implements IDisposable

    Private Shared ReadOnly Code As String = String.Join(vbCrLf,
        "Option Explicit",
        "Dim total As Long",
        "",
        "Sub Main()",
        "    total = 1",
        "    Debug.Print total",
        "End Sub",
        "",
        "Sub Other()",
        "End Sub")

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub Caret_InBody_InDeclarations_BetweenProcedures_GivesItsPlaceInTheModule()
        Editor.Start(Code)

        Menus.CaretAndCodeMenu(5, 5)
        Assert.Equal(cpimCursorPositionInModule.cpimInsideProcedure, CursorPosition.CursorPositionInModule)
        Assert.Equal(cpipCursorPositionInProcedure.cpipInsideBody, CursorPosition.CursorPositionInProcedure)

        Menus.CaretAndCodeMenu(2, 1)
        Assert.Equal(cpimCursorPositionInModule.cpimModuleDeclarationSection, CursorPosition.CursorPositionInModule)
        Assert.Equal(cpimdsCursorPositionInModuleDeclarationSection.cpimdsModuleBetweenDeclarations, CursorPosition.CursorPositionInModuleDeclarationSection)

        Menus.CaretAndCodeMenu(8, 1)
        Assert.Equal(cpimCursorPositionInModule.cpimBetweenProcedures, CursorPosition.CursorPositionInModule)
        Assert.Equal(cpipCursorPositionInProcedure.cpipNA, CursorPosition.CursorPositionInProcedure)
    End Sub

    <Fact>
    Public Sub Caret_OnEmptyModule_StandsWhereTheFirstProcedureWouldBegin()
        ' No text is given, so the module is empty and (1,1) is the only place for the caret.
        Editor.Start()

        Menus.CaretAndCodeMenu(1, 1)

        Assert.Equal(cpimCursorPositionInModule.cpimBetweenModuleDeclarationAndFirstProcedure, CursorPosition.CursorPositionInModule)
        Assert.Equal(cpipCursorPositionInProcedure.cpipNA, CursorPosition.CursorPositionInProcedure)
    End Sub

    <Fact>
    Public Sub Caret_AfterAssignment_SplitsTheLineAtTheEqualsSign()
        Editor.Start(Code)

        ' "    total = " is 12 characters long, so column 13 splits the line right after the space
        ' following the equals sign.
        Menus.CaretAndCodeMenu(5, 13) ' "    total = |1"

        Assert.Equal("    total = ", Ctx.LeftPart)
        Assert.Equal("1", Ctx.RightPart)
        Assert.Equal("total", CurrentLine.LetVariableName)
        Assert.Equal(cpiplCursorPositionInProcedureLine.cpiplLOperatorEqual, CursorPosition.CursorPositionInProcedureLine)
    End Sub

    <Fact>
    Public Sub Caret_AfterDot_SplitsTheLineAtTheDot()
        Editor.Start(Code)

        ' "    Debug." is 10 characters long, so column 11 splits the line directly after the dot.
        Menus.CaretAndCodeMenu(6, 11) ' "    Debug.|Print total"

        Assert.Equal("    Debug.", Ctx.LeftPart)
        Assert.Equal("Print total", Ctx.RightPart)
        Assert.True(CursorPosition.PrecededByDot)
    End Sub
End Class

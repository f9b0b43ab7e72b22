' The shared helpers as the menus and builders use them.
Public Class HelperTests
    Implements IDisposable

    ''' <summary>
    ''' Tests that never start an editor leave AddIn Nothing, so Stop returns at once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub GetExistingVariables_ListsModuleVariablesArgumentsAndDims_WithTheirTypes()
        Editor.Start(String.Join(vbCrLf,
            "Private mName As String",
            "",
            "Sub Main(ByVal count As Long, items As Collection)",
            "    Dim i As Integer",
            "    Dim ws As Worksheet",
            "    ",
            "End Sub"))
        Menus.CaretAndCodeMenu(6, 5)

        Dim variables = CodeBuilderHelper.GetExistingVariables()

        Assert.Equal({"mName As String", "count As Long", "items As Collection", "i As Integer", "ws As Worksheet"},
                     variables.Select(Function(v) v.Name & " As " & v.Type))
    End Sub

    <Fact>
    Public Sub GetPrefix_GivesThePrefixOfPrefixTxt_AlsoForAQualifiedType()
        Editor.Start()

        Assert.Equal("lng", Helper.GetPrefix("Long"))
        ' For the qualified Excel.Range, the prefix of Range is given.
        Assert.Equal("rng", Helper.GetPrefix("Excel.Range"))
    End Sub

    <Fact>
    Public Sub RemoveComment_KeepsAQuoteInsideAString()
        ' Only the text from the comment's quote onward is cut. The apostrophe inside the string
        ' stays, and so does the space before the quote.
        Assert.Equal("    MsgBox ""it's done"" ", Helper.RemoveComment("    MsgBox ""it's done"" ' tell the user"))
    End Sub

    <Fact>
    Public Sub NormalizeVBAName_MakesALegalNameWithinTheLength()
        ' Spaces and parentheses become underscores and the result is cut to 31 characters. In the
        ' second case, the leading digit gets an x in front and the hyphen becomes an underscore.
        Assert.Equal("Customer_Order_Line__2024__Deta", VBAHelper.NormalizeVBAName("Customer Order Line (2024) Details Record", 31))
        Assert.Equal("x2nd_Quarter", VBAHelper.NormalizeVBAName("2nd-Quarter", 31))
    End Sub
End Class

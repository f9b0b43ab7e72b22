Imports welsatec.CodeContext
Imports Ctx = welsatec.CodeContext.CodeContext

' What the libraries tell the menus: their classes, members and enums.
Public Class LibraryTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub LoadClassesAndEnumsInfo_ForAnExcelProject_FillsExcelsClasses_WithTheirMembersAndArguments()
        ' The project's host is Excel, so the Excel library is among the references loaded.
        Editor.Start(app:="Excel")

        Office.LoadClassesAndEnumsInfo()

        Dim excel = Office.GetLibraryExt("Excel")
        Assert.Contains("Excel", Ctx.ReferencedLibraries)
        Assert.Contains("Range", excel.Classes)
        Dim range = excel.GetClass("Range")
        Dim offset = range.Procedures.Single(Function(p) p.Name = "Offset")
        Assert.Equal("Range", offset.ReturnType)
        ' Offset's arguments come in their declared order.
        Assert.Equal({"RowOffset", "ColumnOffset"}, offset.Arguments.Select(Function(a) a.Name))
        ' Single fails unless End has exactly one argument; that argument is typed by the
        ' XlDirection enum and is required.
        Dim direction = range.Procedures.Single(Function(p) p.Name = "End").Arguments.Single()
        Assert.Equal("XlDirection", direction.Type)
        Assert.False(direction.IsOptional)
    End Sub

    <Fact>
    Public Sub EnumsInfo_FindsAPublicEnumOfTheProject_WithItsMembersAndValues()
        Editor.Start(String.Join(vbCrLf,
            "Public Enum Colour",
            "    Red",
            "    Green = 5",
            "    Blue",
            "End Enum"))

        ' The enum is looked up by name in the project, with Nothing as the first argument.
        Dim colour = EnumsInfo.GetEnum(Nothing, "Colour")

        Assert.NotNull(colour)
        Assert.False(colour.IsPrivate)
        ' A member with no value follows the one before it: Red starts at 0, and Blue, after Green
        ' = 5, gets 6.
        Assert.Equal({"Red=0", "Green=5", "Blue=6"}, colour.Members.Select(Function(m) m.Name & "=" & m.Value))
    End Sub

    <Fact>
    Public Sub UnknownLibraryName_GivesNothing()
        Editor.Start()

        ' An unknown name gives Nothing from both lookups, without an exception.
        Assert.Null(Office.GetLibraryExt("NoSuchLibrary"))
        Assert.Null(EnumsInfo.GetLibraryEnums("NoSuchLibrary"))
    End Sub
End Class

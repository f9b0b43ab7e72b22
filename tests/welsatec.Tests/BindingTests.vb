' Early or late binding of a library that inserted code uses (Automation.UseLateBinding), in the stand-in editor.
Public Class BindingTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub EarlyBinding_AddsTheLibrarysReferenceByGuid_ALateBindingMarkerKeepsItLate()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Option Explicit", "Sub Main()", "End Sub"))
        Editor.Caret(2, 1)

        Assert.False(Automation.UseLateBinding("Scripting"))
        Assert.Equal("{420B2830-E718-11CF-893D-00A0C9054228}", Editor.Vbe.ActiveVBProject.References.Item("Scripting").Guid)

        cm.InsertLines(1, "'<LateBinding:ADODB>")
        Editor.Caret(3, 1)
        Assert.True(Automation.UseLateBinding("ADODB"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() Editor.Vbe.ActiveVBProject.References.Item("ADODB"))
    End Sub
End Class

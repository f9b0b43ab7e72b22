' Early or late binding of a library that inserted code uses (Automation.UseLateBinding), in the stand-in editor: asked
' when a library fragment goes in.
Public Class BindingTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Stop()
    End Sub

    <Fact>
    Public Sub EarlyBinding_AddsTheLibrarysReferenceByGuid_ALateBindingMarkerKeepsItLate()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Option Explicit", "Sub Main()", "End Sub"))
        Editor.Caret(2, 1)

        Try
            Assert.False(Automation.UseLateBinding("Scripting"))
            Assert.Equal("{420B2830-E718-11CF-893D-00A0C9054228}", Editor.Vbe.ActiveVBProject.References.Item("Scripting").Guid)
        Finally
            ' Early binding marked the shared Scripting library referenced, for every project after this one too.
            CodeContext.Office.GetLibraryExt("Scripting").IsReferenced = False
        End Try

        cm.InsertLines(1, "'<LateBinding:ADODB>")
        Editor.Caret(3, 1)
        Assert.True(Automation.UseLateBinding("ADODB"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() Editor.Vbe.ActiveVBProject.References.Item("ADODB"))
    End Sub

    ' Library > Scripting > File System Object, of a library the project does not refer to, asks for the binding as it goes
    ' in (preference ChoseEarlyLateBinding): late binding marks the module and declares the object As Object, no reference.
    <Fact>
    Public Sub FragmentOfAnUnreferencedLibrary_AsksTheBinding_LateMarksTheModuleAndDeclaresAsObject()
        Dim cm = Editor.Start(String.Join(vbCrLf, "Option Explicit", "Sub Main()", "    ", "End Sub"))
        Editor.Caret(3, 5)
        Dim ask = Preferences.PreferenceIsTrue(Preferences.ChoseEarlyLateBinding)
        Preferences.SetPreference(Preferences.ChoseEarlyLateBinding, True)
        Dim question As String = Nothing
        Try
            Using Editor.Answer(Sub(box)
                                    question = box.Text
                                    Editor.Click(box, "Late Binding")
                                End Sub)
                Item("Code", "Library", "Scripting", "File System Object").PerformClick()
            End Using
        Finally
            Preferences.SetPreference(Preferences.ChoseEarlyLateBinding, ask)
            Automation.LateBindings.Clear()
        End Try

        Assert.Equal("Choose Binding for Scripting", question)
        Assert.Equal({"'<LateBinding:Scripting>", "Option Explicit", "Sub Main()", "    Dim fso As Object", "    Set fso = CreateObject(""Scripting.FileSystemObject"")"},
                     Editor.Text(cm).Split({vbCrLf}, StringSplitOptions.None).Take(5))
        Assert.Throws(Of IndexOutOfRangeException)(Function() Editor.Vbe.ActiveVBProject.References.Item("Scripting"))
    End Sub

    ' A module whose only line above its procedures is the late-binding marker (no Option Explicit): the marker still
    ' keeps the library late, so its fragment declares As Object and no reference is added (ChoseEarlyLateBinding off).
    <Fact>
    Public Sub LateBindingMarker_AloneAboveTheProcedures_KeepsTheFragmentLate()
        Dim cm = Editor.Start(String.Join(vbCrLf, "'<LateBinding:Scripting>", "Sub Main()", "    ", "End Sub"))
        Editor.Caret(3, 5)
        Try
            Item("Code", "Library", "Scripting", "File System Object").PerformClick()
        Finally
            CodeContext.Office.GetLibraryExt("Scripting").IsReferenced = False
            Automation.LateBindings.Clear()
        End Try

        Assert.Equal({"    Dim fso As Object", "    Set fso = CreateObject(""Scripting.FileSystemObject"")"},
                     Editor.Text(cm).Split({vbCrLf}, StringSplitOptions.None).Skip(2).Take(2))
        Assert.Throws(Of IndexOutOfRangeException)(Function() Editor.Vbe.ActiveVBProject.References.Item("Scripting"))
    End Sub
End Class

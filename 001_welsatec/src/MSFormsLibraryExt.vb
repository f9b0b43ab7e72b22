Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' Describes the MSForms library of user forms and their controls. Its classes are used without
''' the library prefix, and its collections start at 0. Property values are read from the form
''' designer of the project.
''' </summary>
Friend Class MSFormsLibraryExt
    Inherits LibraryExt

    Friend Const LibName As String = "MSForms"

    Sub New()
        Me.Name = LibName
        Me.GUID = "{0D452EE1-E08F-101A-852E-02608C4D0BB4}"
        Me.IsCommonLibrary = True
        Me.CommonObjectVariableTypes = New List(Of String) From {"UserForm", "Control", "TextBox", "ComboBox", "ListBox", "CommandButton", "Label", "CheckBox"}
    End Sub

    Friend Overrides Property Name As String
    Friend Overrides Property GUID As String
    Friend Overrides Property IsCommonLibrary As Boolean
    Friend Overrides Property CommonObjectVariableTypes As List(Of String)

    ''' <summary>
    ''' The design-time value of a property of a user form ("Me" or the form's name) or of one of
    ''' its controls, from the designer of the active form module. Nothing when there is no such
    ''' form or control.
    ''' </summary>
    Friend Overrides Function GetPropertyValue(objectName As String, objectType As String, prop As Procedure, Optional argumentValue As Tuple(Of String, String) = Nothing) As String
        If prop Is Nothing OrElse String.IsNullOrEmpty(objectName) Then Return Nothing
        Try
            Dim component As VBComponent = CodeContext.CodeContext.CurrentVBE.ActiveCodePane.CodeModule.Parent
            If component Is Nothing OrElse component.Type <> vbext_ComponentType.vbext_ct_MSForm Then Return Nothing
            Dim designer As Object = component.Designer
            If designer Is Nothing Then Return Nothing
            Dim target As Object = designer
            Dim controlName = objectName.Split("."c).Last()
            If controlName <> "Me" AndAlso controlName <> component.Name Then
                target = designer.Controls.Item(controlName)
            End If
            Dim value = GetObjectPropertyValue(target, prop.Name, GetArgumentValue(prop, argumentValue))
            Return Value2String(value, prop.ReturnType, Name)
        Catch
            Return Nothing
        End Try
    End Function

End Class

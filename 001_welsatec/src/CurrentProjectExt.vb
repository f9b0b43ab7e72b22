Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' The user's own VBA project as a library: its class modules are the classes (with their public
''' procedures) and the enums declared in its modules are the enums.
''' </summary>
Friend Class CurrentProjectExt
    Inherits LibraryExt

    Friend Const LibName As String = "CurrentProject"

    Sub New()
        Me.Name = LibName
    End Sub


    ''' <summary>
    ''' The project is always available to its own code.
    ''' </summary>
    Friend Overrides Property IsReferenced As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Private Shared Function ActiveProject() As VBProject
        Try
            Return CodeContext.CodeContext.CurrentVBE?.ActiveVBProject
        Catch
            Return Nothing
        End Try
    End Function

    Protected Overrides Function ReadClasses() As Dictionary(Of String, LibraryClass)
        Dim result As New Dictionary(Of String, LibraryClass)(StringComparer.OrdinalIgnoreCase)
        Dim project = ActiveProject()
        If project Is Nothing Then Return result
        Try
            Dim components = project.VBComponents
            For i As Integer = 1 To components.Count
                Dim component As VBComponent = components.Item(i)
                If component.Type <> vbext_ComponentType.vbext_ct_ClassModule Then Continue For
                Dim cls As New LibraryClass With {.Name = component.Name, .LibraryName = Name, .Library = Me, .IsCreatable = True}
                Try
                    For Each proc As Procedure In New VBAModule(component, True).Procedures
                        If Not proc.IsPrivate Then
                            proc.ClassName = component.Name
                            cls.AddProcedure(proc)
                        End If
                    Next
                Catch
                End Try
                result.TryAdd(cls.Name, cls)
            Next
        Catch
        End Try
        Return result
    End Function

    Protected Overrides Function ReadEnums() As List(Of EnumInfo)
        Return EnumsInfo.GetAllProjectEnums(ActiveProject())
    End Function

End Class

Option Compare Text

''' <summary>
''' Describes the Office library shared by all Office applications. Its classes are used without
''' the library prefix.
''' </summary>
Friend Class OfficeLibraryExt
    Inherits LibraryExt

    Friend Const LibName As String = "Office"

    Sub New()
        Me.Name = LibName
        Me.GUID = "{2DF8D04C-5BFA-101B-BDE5-00AA0044DE52}"
        Me.IsCommonLibrary = True
        Me.CommonObjectVariableTypes = New List(Of String) From {"FileDialog", "CommandBar"}
    End Sub

    Friend Overrides Property Name As String
    Friend Overrides Property GUID As String
    Friend Overrides Property IsCommonLibrary As Boolean
    Friend Overrides Property CommonObjectVariableTypes As List(Of String)

End Class

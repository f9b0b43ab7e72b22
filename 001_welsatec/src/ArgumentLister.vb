Option Compare Text

''' <summary>
''' The values an argument of a type can take: True and False for Boolean, the member names for
''' an enum of the library (or of the project), and otherwise none.
''' </summary>
Friend Class ArgumentLister
    Friend Property List As New List(Of String)
    Friend Property IsEnum As Boolean = False

    Friend Sub New(library As String, typeName As String)
        If String.IsNullOrEmpty(typeName) Then Return
        If typeName = "Boolean" Then
            List.Add("True")
            List.Add("False")
            Return
        End If
        If Not String.IsNullOrEmpty(library) AndAlso library.StartsWith(Procedure.FilePointer) Then library = Nothing
        Dim info As EnumInfo = Nothing
        Try
            info = EnumsInfo.GetEnum(library, typeName)
        Catch
        End Try
        If info IsNot Nothing Then
            IsEnum = True
            List.AddRange(info.Members.Select(Function(m) m.Name))
        End If
    End Sub

    ''' <summary>
    ''' Puts the argument's default value first, when it is one of the values.
    ''' </summary>
    Friend Sub SetDefault(defaultValue As String)
        If String.IsNullOrEmpty(defaultValue) Then Return
        Dim index = List.FindIndex(Function(v) v = defaultValue.Trim())
        If index > 0 Then
            Dim value = List(index)
            List.RemoveAt(index)
            List.Insert(0, value)
        End If
    End Sub
End Class

Option Compare Text

''' <summary>
''' The members of ApplicationExt that list the live objects of the host and the libraries the
''' project references.
''' </summary>
Partial Friend Class ApplicationExt

    ''' <summary>
    ''' The names of the members of a collection of the code's document (e.g. Sheets, Names,
    ''' Slides), else of the active document, else of the application. Sorted when asked. Empty
    ''' without a live application or when the collection can't be read.
    ''' </summary>
    Friend Overridable Function GetObjectNames(collectionName As String, Optional sorted As Boolean = True) As List(Of String)
        Dim names As New List(Of String)
        If Application Is Nothing OrElse String.IsNullOrEmpty(collectionName) Then Return names
        Dim collection As Object = Nothing
        Dim document As Object = Nothing
        Try
            document = GetCodeDocument()
            If document Is Nothing AndAlso Not String.IsNullOrEmpty(ActiveDocument) Then document = CallByName(Application, ActiveDocument, CallType.Get)
            If document IsNot Nothing Then collection = CallByName(document, collectionName, CallType.Get)
        Catch
        End Try
        If collection Is Nothing Then
            Try
                collection = CallByName(Application, collectionName, CallType.Get)
            Catch
            End Try
        End If
        If collection IsNot Nothing Then
            Try
                For Each item As Object In collection
                    Dim itemName = CStr(item.Name)
                    If Not String.IsNullOrEmpty(itemName) Then names.Add(itemName)
                Next
            Catch
            End Try
        End If
        If sorted Then names.Sort(StringComparer.OrdinalIgnoreCase)
        Return names
    End Function

    ''' <summary>
    ''' The libraries the active project references (name and file).
    ''' </summary>
    Friend ReadOnly Property ReferencedLibraries As List(Of Library)
        Get
            Dim result As New List(Of Library)
            Try
                Dim references = CodeContext.CodeContext.CurrentVBE.ActiveVBProject.References
                For i As Integer = 1 To references.Count
                    Dim reference = references.Item(i)
                    Dim fileName As String = Nothing
                    Try
                        fileName = reference.FullPath
                    Catch
                    End Try
                    result.Add(New Library With {.Name = reference.Name, .FileName = fileName})
                Next
            Catch
            End Try
            Return result
        End Get
    End Property

End Class

Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' Class builder: FormConstructor asks for a class name and a property grid (type, scope,
''' Get/Set); OK adds a class module with a private variable and property procedures per row.
''' </summary>
Friend Class ClassBuilder
    Inherits Builder

    Friend Property Name As String = Nothing
    Friend Property Fields As List(Of BuilderItem)

    Public Sub New()
        MyBase.New()
        Caption = "Class"
        HelpUrl = AppSettings.VbaCodeGeneratorsPath & "class-builder/"
    End Sub

    Friend Sub Execute()
        Try
            Using c As New FormConstructor(Me)
                ' Cancelling the dialog leaves the project untouched.
                If c.ShowDialog(Connect.Handle) = DialogResult.OK Then
                    Name = c.ObjectName
                    Fields = c.BuilderItems
                Else
                    Exit Sub
                End If
            End Using
            Create()
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in WelsaTec. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        End Try
    End Sub

    ''' <summary>
    ''' The class module from Name and Fields, as the dialog left them.
    ''' </summary>
    Friend Sub Create()
        Dim vbaClass As New VBAClass With {.Name = VBAHelper.NormalizeVBAName(Name, 31)}
        For Each item As BuilderItem In Fields
            Dim prop As New VBAProperty With {
                .Name = VBAHelper.NormalizeVBAName(item.Name, 255),
                .DataType = If(String.IsNullOrEmpty(item.DataType), "Variant", item.DataType),
                .AccessibleType = If(String.IsNullOrEmpty(item.Scope), "Public", item.Scope)
            }
            ' "Get&Set" (or no choice) keeps both parts; "Get" makes the property read-only and
            ' "Set" write-only.
            Select Case item.GetSet
                Case "Get" : prop.SetPart = False
                Case "Set" : prop.GetPart = False
            End Select
            vbaClass.Properties.TryAdd(prop.Name, prop)
        Next
        vbaClass.Create()
    End Sub

End Class

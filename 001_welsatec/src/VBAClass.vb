Option Compare Text

Imports Microsoft.Vbe.Interop

''' <summary>
''' A class module to be generated: its properties (each with a private backing variable) and
''' methods. Create adds it to the active VBA project.
''' </summary>
Friend Class VBAClass

    Friend Property Name As String = String.Empty

    ''' <summary>
    ''' Keyed by property name; the order of adding is the order in the module.
    ''' </summary>
    Friend Property Properties As New Dictionary(Of String, VBAProperty)(StringComparer.OrdinalIgnoreCase)

    Friend Property Methods As New Dictionary(Of String, Method)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The module text: backing variables, then property procedures, then the methods.
    ''' </summary>
    Friend Function Code() As String
        Dim declarations As New List(Of String)
        Dim body As New Text.StringBuilder
        For Each prop As VBAProperty In Properties.Values
            declarations.Add("Private " & prop.PrivPropVarName(prop.DataType, prop.Name) & " As " & If(String.IsNullOrEmpty(prop.DataType), "Variant", prop.DataType))
            body.Append(prop.PropertyProceduresCodeCreate(prop.GetPart, prop.SetPart))
        Next
        For Each m As Method In Methods.Values
            body.Append(m.ProcedureContent.TrimEnd() & vbNewLine & vbNewLine)
        Next
        Dim text As String = String.Join(vbNewLine, declarations)
        If text.Length > 0 Then text &= vbNewLine & vbNewLine
        Return (text & body.ToString()).TrimEnd()
    End Function

    ''' <summary>
    ''' Adds the class module to the active project and shows it. An empty name, or one that a
    ''' component of the project already has, adds nothing.
    ''' </summary>
    Friend Sub Create()
        If String.IsNullOrEmpty(Name) Then Exit Sub
        Dim project As VBProject = CodeContext.CodeContext.CurrentVBE.ActiveVBProject
        If project Is Nothing Then Exit Sub
        For Each vbc As VBComponent In project.VBComponents
            If vbc.Name = Name Then
                MessageBox.Show("Name conflicts with existing module", "Incorrect class name", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        Next
        Dim component As VBComponent = project.VBComponents.Add(vbext_ComponentType.vbext_ct_ClassModule)
        component.Name = Name
        Dim cm As CodeModule = component.CodeModule
        cm.InsertLines(cm.CountOfLines + 1, Code())
        component.Activate()
    End Sub

End Class

''' <summary>
''' One procedure of a generated class: its name (the key in VBAClass.Methods) and its full text.
''' </summary>
Friend Class Method

    Friend Property Name As String = String.Empty

    Friend Property ProcedureContent As String = String.Empty

End Class

Option Compare Text
Imports System.Windows.Forms

''' <summary>
''' The tooltip shown beside menu items: the item's code preview, its description and a Help link.
''' It is the ToolTipContent window plus the item it was filled for and an optional current value
''' (of a property read from the running application), shown under the description.
''' </summary>
Friend Class MenuToolTip
    Inherits ToolTipContent

    Private Const IndexFilePrefix As String = "tooltipsandhelp"

    ''' <summary>
    ''' The item whose data the tooltip holds.
    ''' </summary>
    Friend Property MenuItem As ToolStripMenuItem = Nothing
    Friend Property Value As String = Nothing

    Friend Shadows Sub Clear()
        MyBase.Clear()
        Value = Nothing
    End Sub

    Friend Shadows Sub Show(menuItem As ToolStripMenuItem)
        If Not String.IsNullOrEmpty(Value) Then
            Dim valueLine As String = "Value: " & Value
            If String.IsNullOrEmpty(Text) Then
                Text = valueLine
            ElseIf Not Text.EndsWith(valueLine) Then
                Text &= vbCrLf & valueLine
            End If
        End If
        MyBase.Show(menuItem)
    End Sub

    ''' <summary>
    ''' Reads the help indexes first when they are not loaded: for each
    ''' AppData\tooltipsandhelp&lt;Source&gt;.txt, the first "|" field of each line is the key and the
    ''' line number its index.
    ''' </summary>
    Friend Shadows Sub GetData()
        If AppToolbar.ToolTipsIndexes Is Nothing Then AppToolbar.ToolTipsIndexes = LoadIndexes()
        MyBase.GetData()
    End Sub

    Private Shared Function LoadIndexes() As Dictionary(Of String, Dictionary(Of String, Integer))
        Dim indexes As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase)
        Try
            For Each file As String In IO.Directory.GetFiles(AppSettings.AppDataFolder(), IndexFilePrefix & "*.txt")
                Dim source As String = IO.Path.GetFileNameWithoutExtension(file).Substring(IndexFilePrefix.Length)
                Dim keys As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                Dim lineNumber As Integer = 0
                For Each line As String In IO.File.ReadLines(file)
                    lineNumber += 1
                    Dim key As String = line.Split("|"c)(0).Trim
                    If key.Length > 0 AndAlso Not keys.ContainsKey(key) Then keys.Add(key, lineNumber)
                Next
                indexes(source) = keys
            Next
        Catch
        End Try
        Return indexes
    End Function
End Class

Option Compare Text
Imports System.Drawing

Namespace IconHandling
    ''' <summary>
    ''' Menu icons, read from the Icons folder beside welsatec.dll. The icon is named by the XML's
    ''' "if" attribute, or else by the caption (without "&amp;" and a trailing "..."), e.g. "&amp;Date"
    ''' gives Icons\Date.png. Images are read once and shared. A name without an image gives a blank
    ''' placeholder.
    ''' </summary>
    Friend Class IconSelector
        Private Shared ReadOnly Extensions As String() = {".png", ".ico", ".bmp", ".gif"}
        Private Shared ReadOnly _lock As New Object
        Private Shared _files As Dictionary(Of String, String) = Nothing
        Private Shared ReadOnly _images As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
        Private Shared _blank As Image = Nothing

        Friend Shared Function Icon(Optional iconFile As String = Nothing, Optional caption As String = Nothing) As Image
            Dim name As String = If(String.IsNullOrEmpty(iconFile), caption, iconFile)
            If name IsNot Nothing Then name = name.Replace("&", "").Trim().TrimEnd("."c).Trim()
            SyncLock _lock
                If String.IsNullOrEmpty(name) Then Return Blank()
                Dim image As Image = Nothing
                If _images.TryGetValue(name, image) Then Return image
                Dim path As String = Nothing
                If Files().TryGetValue(name, path) Then
                    Try
                        ' The bytes are copied so the file is not kept open.
                        Using stream As New IO.MemoryStream(IO.File.ReadAllBytes(path))
                            If path.EndsWith(".ico", StringComparison.OrdinalIgnoreCase) Then
                                image = New System.Drawing.Icon(stream).ToBitmap()
                            Else
                                image = New Bitmap(System.Drawing.Image.FromStream(stream))
                            End If
                        End Using
                    Catch
                        image = Nothing
                    End Try
                End If
                If image Is Nothing Then image = Blank()
                _images(name) = image
                Return image
            End SyncLock
        End Function

        ''' <summary>
        ''' The icon files by name without extension, matched without regard to case.
        ''' </summary>
        Private Shared Function Files() As Dictionary(Of String, String)
            If _files Is Nothing Then
                _files = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Try
                    Dim folder As String = AppSettings.AppIconFolder()
                    If IO.Directory.Exists(folder) Then
                        For Each file As String In IO.Directory.GetFiles(folder)
                            If Extensions.Contains(IO.Path.GetExtension(file).ToLowerInvariant()) Then
                                Dim key As String = IO.Path.GetFileNameWithoutExtension(file)
                                If Not _files.ContainsKey(key) Then _files.Add(key, file)
                            End If
                        Next
                    End If
                Catch
                End Try
            End If
            Return _files
        End Function

        Private Shared Function Blank() As Image
            If _blank Is Nothing Then _blank = New Bitmap(16, 16)
            Return _blank
        End Function
    End Class
End Namespace

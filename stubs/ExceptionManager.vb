' Stand-in for the ExceptionManager error-report library (UnhandledExceptionManager), which can't be had here:
' it shows the error in a dialog and appends it to a log file in the product's AppData folder, as its callers set it up.
Namespace ExceptionManager

    Public Class UnhandledExceptionManager
        Public Shared Property ExtraInfo As String = ""
        Public Shared Property ParentProduct As String = ""
        Public Shared Property LogToFile As Boolean
        Public Shared Property DisplayDialog As Boolean
        Public Shared Property ParentAssembly As Reflection.Assembly
        Public Shared Property ParentAppDataFolder As String

        Public Shared Sub ExceptionHandler(ex As Exception, whatHappened As String, howUserAffected As String, whatUserCanDo As String)
            Dim report As String = String.Join(Environment.NewLine, {
                $"{DateTime.Now:s} {ParentProduct} {ParentAssembly?.GetName().Version}",
                whatHappened, howUserAffected, whatUserCanDo, ExtraInfo, ex.ToString(), ""})
            If LogToFile AndAlso Not String.IsNullOrEmpty(ParentAppDataFolder) Then
                Try
                    Directory.CreateDirectory(ParentAppDataFolder)
                    File.AppendAllText(Path.Combine(ParentAppDataFolder, "errorlog.txt"), report)
                Catch
                End Try
            End If
            ' Wherever a display is (Mono's UserInteractive is always False; X11 names its display in DISPLAY), not in CI.
            Dim display = Environment.UserInteractive OrElse Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))
            If DisplayDialog AndAlso display AndAlso Environment.GetEnvironmentVariable("CI") Is Nothing Then
                MessageBox.Show(whatHappened & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & howUserAffected & " " & whatUserCanDo,
                                ParentProduct, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ExtraInfo = ""
        End Sub
    End Class

End Namespace

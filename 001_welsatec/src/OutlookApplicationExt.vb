Option Compare Text

''' <summary>
''' Describes a running Outlook host. Outlook has no documents; its code lives in the
''' ThisOutlookSession module.
''' </summary>
Friend Class OutlookApplicationExt
    Inherits ApplicationExt

    Sub New()
        IsOfficePart = True
        Name = "Outlook"
        If CodeContext.CodeContext.ExecutedFromTest Then
            CodeContext.Office.LibraryExts(Name).LoadClassesInfo()
        Else
            ' The running Outlook; Application stays Nothing when it can't be reached.
            Try
                Application = GetObject(, "Outlook.Application")
            Catch
            End Try
            If Application IsNot Nothing Then
                CodeExplorerDocumentNodeName = String.Format(CodeExplorerDocumentNodeName, Name)
                RibbonApplication = Application
            End If
        End If
    End Sub

End Class

Imports System.Runtime.InteropServices

Partial Friend Class FolderPicker

    ''' <summary>
    ''' The shell's file-open dialog (CLSID_FileOpenDialog), created through COM; ShowDialog uses
    ''' it through IFileOpenDialog. Where COM is missing, creating it throws.
    ''' </summary>
    <ComImport>
    <Guid("DC1C5A9C-E88A-4dde-A5A1-60F82A20AEF7")>
    Private Class FileOpenDialog
    End Class

End Class

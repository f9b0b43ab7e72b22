Namespace FileDialogs

    ''' <summary>
    ''' The file picker CommandBarButtonInsertName opens for "SelectFile": several files may be
    ''' chosen, starting in InitialDirectory. It shows WinForms' open-file dialog.
    ''' </summary>
    Friend Class OpenFileDialog
        Implements IDisposable

        Private ReadOnly _dialog As New System.Windows.Forms.OpenFileDialog With {.CheckFileExists = True}

        Public Property Multiselect As Boolean
            Get
                Return _dialog.Multiselect
            End Get
            Set(value As Boolean)
                _dialog.Multiselect = value
            End Set
        End Property

        Public Property InitialDirectory As String
            Get
                Return _dialog.InitialDirectory
            End Get
            Set(value As String)
                _dialog.InitialDirectory = value
            End Set
        End Property

        ''' <summary>
        ''' The chosen files with their full paths; empty until the dialog returns OK.
        ''' </summary>
        Public ReadOnly Property FileNames As String()
            Get
                Return _dialog.FileNames
            End Get
        End Property

        Public Function ShowDialog(Optional owner As System.Windows.Forms.IWin32Window = Nothing) As System.Windows.Forms.DialogResult
            Return _dialog.ShowDialog(owner)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _dialog.Dispose()
        End Sub

    End Class

End Namespace

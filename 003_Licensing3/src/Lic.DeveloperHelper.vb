Imports ExceptionManager

Public Class Helper

    ''' <summary>
    ''' Holds the last exception passed to the handler. A new one with identical ToString text is
    ''' skipped, so only back-to-back repeats are suppressed; repeats separated by another error are
    ''' reported again.
    ''' </summary>
    Private Shared _prevException As Exception = Nothing

    ''' <summary>
    ''' Shows and logs an error through UnhandledExceptionManager, with the product name filled into
    ''' the message and logs kept under the product's ApplicationData subfolder.
    ''' </summary>
    Public Shared Sub ReportError(ex As Exception,
                                              Optional strWhatHappened As String = _
                                                           "There was an error in {0}. This may be due to a programming bug.",
                                              Optional strWhatUserCanDo As String = "",
                                              Optional strHowUserAffected As String = _
                                                           "The action you requested was not performed.",
                                              Optional strExtraInfo As String = "")


        ' Cancellations are dropped with no log and no dialog.
        If TypeOf ex Is OperationCanceledException Then
            Return
        Else
            If _prevException IsNot Nothing AndAlso ex.ToString = _prevException.ToString Then
                'Ignore duplicate errors
            Else
                _prevException = ex
                ' {0} becomes LicenseManager.ProductName; a custom message without {0} passes
                ' through unchanged.
                strWhatHappened = String.Format(strWhatHappened, LicenseManager.ProductName)

                'Report other errors to developer
                If Not String.IsNullOrEmpty(strExtraInfo) Then
                    UnhandledExceptionManager.ExtraInfo = strExtraInfo
                End If
                UnhandledExceptionManager.ParentProduct = LicenseManager.ProductName
                UnhandledExceptionManager.LogToFile = True
                UnhandledExceptionManager.DisplayDialog = True
                UnhandledExceptionManager.ParentAssembly = Reflection.Assembly.GetExecutingAssembly
                ' ApplicationData\<ProductName> is the same subfolder name that AppDataSubFolder
                ' returns.
                UnhandledExceptionManager.ParentAppDataFolder = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), LicenseManager.ProductName)
                UnhandledExceptionManager.ExceptionHandler(ex, strWhatHappened, strHowUserAffected, strWhatUserCanDo)
            End If
        End If
    End Sub
End Class

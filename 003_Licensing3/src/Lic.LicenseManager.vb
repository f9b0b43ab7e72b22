Imports System.ComponentModel
Imports System.IO

Public Module LicenseManager

#Region "Variables"
    ''' <summary>
    ''' Reason text that ReasonLicenseNotUsable falls back to when no license object is loaded; only
    ''' UserLicenseKeyHasValidSyntax sets it here.
    ''' </summary>
    Dim _ReasonLicenseNotUsable As String

    ''' <summary>
    ''' Set by Initialize to a user or trial license; it stays Nothing if the user removed the
    ''' trial.
    ''' </summary>
    Private _License As ILicense = Nothing

    Private _ProductName As String = Nothing
    Public ProductVersion As String = Nothing
    Public ProductCopyright As String = Nothing
    Public ProductDataFolder As String = Nothing
    Public ProductLocalFolder As String = Nothing

    Friend Function AppDataSubFolder() As String
        Return ProductName
    End Function

    Public Property ProductName() As String
        Get
            ' Loaded lazily from the assembly info, but only in production; in a build whose
            ' product name contains "License" it stays Nothing until the setter assigns it.
            If String.IsNullOrEmpty(_ProductName) Then
                If InProduction() Then
                    _ProductName = My.Application.Info.ProductName
                End If
            End If
            Return _ProductName
        End Get
        Set(value As String)
            _ProductName = value
        End Set
    End Property

    Public ReadOnly Property OrderUrl As String
        Get
            ' Built on ProductUrl, so each product's order page is order.htm under its own product
            ' page.
            Return ProductUrl & "order.htm"
        End Get
    End Property

    Public ReadOnly Property ProductUrl As String
        Get
            ' Three known product names map to their own pages; any other name, including Nothing,
            ' falls back to the site root.
            Select Case ProductName
                Case "Code VBA"
                    Return "https://www.productsite.example/vba-tools/"
                Case "VBA Mailer"
                    Return "https://www.productsite.example/vba-mailer/"
                Case "Access Mail Merge"
                    Return "https://www.productsite.example/msaccess-mail-merge/"
                Case Else
                    Return "https://www.productsite.example/"
            End Select
        End Get
    End Property

    Public Function InProduction() As Boolean
        Return Not My.Application.Info.ProductName.Contains("License")
    End Function

#End Region

#Region "Initialization"
    ''' <summary>
    ''' Checks in order: a user license with a key, then a trial file with content, then a newly
    ''' created trial. Each later step runs only if the earlier ones returned Nothing.
    ''' </summary>
    Public Sub Initialize()
        '** Set the _License object to either the user's license or a trial license
        _License = Nothing
        _License = GetUserLicense()
        If License Is Nothing Then
            _License = GetTrialLicense()
        End If
        If License Is Nothing Then
            _License = CreateTrialLicense()
        End If

    End Sub

    Public Property License() As ILicense
        Get
            Return _License
        End Get
        Set(value As ILicense)
            _License = value
        End Set
    End Property

    Private Function CreateTrialLicense() As TrialLicense
        Dim t As New TrialLicense
        ' A trial the user has removed is not recreated, so Initialize can leave the license
        ' Nothing.
        If t.IsRemovedByUser = True Then
            Return Nothing
        Else
            t.Create()
            Return t
        End If

    End Function

    Private Function SetUserLicense(licenseCode As String,
                                    Optional user As String = "",
                                    Optional hardwareId As String = "") As UserLicense
        Return New UserLicense(licenseCode, user, hardwareId)
    End Function

    Public Function SetUserLicense(licenseCode As String) As UserLicense
        Return New UserLicense(licenseCode, "", "")
    End Function

    Friend Function GetUserLicense() As UserLicense

        ' Empty code, user and hardware ID; here the object only probes for an existing license
        ' file and its stored key.
        Dim u As New UserLicense("", "", "")
        If u.HasLicenseFile Then
            'Avoid infinite loop 
            If Not String.IsNullOrEmpty(u.Key) Then Return u
        End If
        Return Nothing
    End Function

    Public Function GetMachineHardwareID() As String
        ' Commas and pipes are stripped, e.g. "PC,1|A" becomes "PC1A"; GetUserName applies the
        ' same rule.
        Return Environment.MachineName.Replace(",", "").Replace("|", "")
    End Function
    Public Function GetUserName() As String
        Return Environment.UserName.Replace(",", "").Replace("|", "")
    End Function

    Public Function LicenseInfo() As String
        LicenseInfo = If(_License Is Nothing, String.Empty, _License.LicenseInfo)
    End Function

    Private Function StripeProductName() As String
        StripeProductName = If(_License Is Nothing, String.Empty, _License.LicenseInfo)
    End Function

    Public ReadOnly Property ReasonLicenseNotUsable As String
        Get
            ' Prefers the loaded license's own reason; the module field covers only the case where
            ' no license is loaded.
            Return If(_License Is Nothing, _ReasonLicenseNotUsable, _License.ReasonLicenseNotUsable)
        End Get
    End Property


    Private _Today As Date
    Public Property Today As Date
        'By saving the value of Today
        'we guarantee the day does not change (midnight)
        Get
            ' Until a value is assigned, _Today holds the default Date, so every read returns the
            ' current system date; the fixed day applies only after a set.
            If _Today = Nothing Then
                Return DateAndTime.Today
            Else
                Return _Today
            End If
        End Get
        Set(value As Date)
            Try
                _Today = value
            Catch
                'Eat for unit testing
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Defaults to live; StripeSettings.ApiKey reads it to choose between the live and test keys.
    ''' </summary>
    Private _IsLive As Boolean = True
    Public Property IsLive As Boolean
        Get
            Return _IsLive
        End Get
        Set(value As Boolean)
            _IsLive = value
        End Set
    End Property

#End Region

    Private Function GetTrialLicense() As TrialLicense
        Dim t As New TrialLicense
        If t.HasLicenseFile Then
            If Not String.IsNullOrEmpty(t.LicenseFileContent) Then Return t
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only for an active license; otherwise it offers to open the order page and
    ''' returns False.
    ''' </summary>
    Public Function IsLicensed(Optional Silent As Boolean = True) As Boolean
        Try
            If _License Is Nothing Then Initialize()

            'Verify the license
            If _License IsNot Nothing AndAlso _License.IsActive Then Return True

            'Ask to order a license
            Dim strReason As String = String.Empty
            ' With no license at all, the message omits the reason and reads just "You are
            ' currently not licensed".
            If _License IsNot Nothing Then
                strReason = ": " & _License.ReasonLicenseNotUsable
            End If
            If MessageBox.Show($"You are currently not licensed{strReason}" & vbCrLf &
                               " Do you want to buy a license?",
                               ProductName, MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
                Process.Start(LicenseManager.OrderUrl)    'Jump directly to the shop
            End If
            Return False

        Catch ex As Exception
            ' Any failure during the check is reported and treated as licensed, so an error here
            ' does not block the user.
            Helper.ReportError(ex)
            Return True
        End Try
    End Function

    Public Sub OpenLicenseDialog()
        Using dlg As New DialogLicense()
            dlg.ShowDialog()
        End Using
    End Sub

#Region "Tools"
    Public Function UserLicenseKeyHasValidSyntax(Key As String,
                                                 Optional Silent As Boolean = True) As Boolean

        ' Only the prefix is checked: "sub_123" or "ii_x" pass, and anything else fails and sets
        ' the module-level reason.
        If Not Key.StartsWith("ii_") AndAlso Not Key.StartsWith("sub_") Then
            _ReasonLicenseNotUsable = "Not a valid user license key"
            If Not Silent Then MessageBox.Show(_ReasonLicenseNotUsable, ProductName)
            Return False
        End If

        Return True

    End Function


    Public Function EncodeDate(dt As Date) As String
        ' Whole-day OA serial, e.g. 45123; its characters 2 to 4 ("512") become the middle of the
        ' code, with random three-digit padding on each side.
        Dim x As Integer = CInt(Fix(dt.ToOADate))
        Return Random3Digits() & x.ToString.Substring(1, 3) & Random3Digits()
    End Function

    Public Function DecodeDate(DateEncoded As String) As Date
        ' Reads characters 4 to 6 and rebuilds a five-digit serial as "4" & digits & "8", so
        ' "123512456" decodes to serial 45128.
        Return Date.FromOADate(CInt("4" & Mid(DateEncoded, 4, 3) & "8"))
    End Function

    Private Function Random3Digits() As String
        ' The upper bound of Next is exclusive, so this gives 100 to 998, which is converted to a
        ' string on return.
        Return New Random().Next(100, 999)
    End Function


    ''' <summary>
    ''' Adds under a lock on the dictionary itself. Returns False when the dictionary is Nothing,
    ''' the key already exists, or Add throws.
    ''' </summary>
    Public Function TryAdd(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, value As TValue) As Boolean
        'Thread safe add to dict
        If Not dictionary Is Nothing Then
            SyncLock dictionary
                If Not dictionary.ContainsKey(key) Then
                    Try
                        dictionary.Add(key, value)
                        Return True
                    Catch

                    End Try

                End If
            End SyncLock
        End If
        Return False
    End Function

#End Region

#Region "Commands"
    Public Sub About()
        Using dlg As New FormAbout
            dlg.ShowDialog()
        End Using
    End Sub

    Public Sub LicenseDialog()
        Using dlg As New DialogLicense
            dlg.ShowDialog()
        End Using
    End Sub
#End Region

End Module

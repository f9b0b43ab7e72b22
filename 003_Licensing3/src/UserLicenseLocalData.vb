''' <summary>
''' Holds the user license state kept in license.txt under the roaming application data folder: the
''' key and the next check date, plus the user and hardware id. The file holds the key and an
''' encoded check date separated by "|"; the LicenseFileContent setter parses that form and
''' SaveChanges writes it back, so the two must stay in step. User and hardware id are never stored
''' in the file and default to the values LicenseManager reports for the current machine.
''' </summary>
Friend Class UserLicenseLocalData
    Implements ILicenseLocalData

    Private Const LicenseFilename As String = "license.txt"
    Private _IsUnknownKey As Boolean = False
    Private _CheckDate As DateTime

    Private _LicenseFileContent As String
    Private _Key As String
    Private _User As String
    Private _HardwareId As String

    Public Sub New(Optional licenseCode As String = "",
                   Optional user As String = "",
                   Optional hardwareId As String = "")
        ' An explicit licenseCode skips reading the file, so no saved check date is loaded and
        ' CheckDate keeps its default.
        If String.IsNullOrEmpty(licenseCode) Then
            Me.ReadData()
        Else
            _Key = licenseCode
        End If
        If String.IsNullOrEmpty(hardwareId) Then
            _HardwareId = LicenseManager.GetMachineHardwareID()
        Else
            _HardwareId = hardwareId
        End If

        If String.IsNullOrEmpty(user) Then
            _User = LicenseManager.GetUserName()
        Else
            _User = user
        End If
    End Sub

    Friend ReadOnly Property LicenseType As String
        Get
            ' Uses the same prefixes as the UserLicense constructor, so the type reported here
            ' matches the handler chosen there.
            If Key.StartsWith(UserLicenseStripeSubscription.Prefix) Then
                Return "subscription"
            ElseIf Key.StartsWith("ii_") Then
                Return "lifetime"
            Else
                Return "unknown"
            End If
        End Get
    End Property

    Friend ReadOnly Property IsUnknownKey() As Boolean
        Get
            Return _IsUnknownKey
        End Get
    End Property

    'checkdate is the date on which we should check if the subscription is still valid (i.e. has not been ended for some reason)
    Friend Property CheckDate As DateTime
        Get
            Return _CheckDate
        End Get
        Set(value As DateTime)
            _CheckDate = value
        End Set
    End Property

    Private ReadOnly Property LicenseFolder() As String
        Get
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), LicenseManager.AppDataSubFolder)
        End Get
    End Property

    Friend ReadOnly Property HardwareId As String
        Get
            Return _HardwareId
        End Get
    End Property


    Private ReadOnly Property LicenseKeyFile() As String
        Get
            Return System.IO.Path.Combine(LicenseFolder(), LicenseFilename)
        End Get
    End Property

    Public Property LicenseFileContent As String
        Get
            Return Me._LicenseFileContent
        End Get
        Set(ByVal value As String)
            Me._LicenseFileContent = value
            ' Empty content, as written by Create() or EmptyLicenseFile, leaves the key and check
            ' date untouched.
            If Not String.IsNullOrEmpty(Me._LicenseFileContent) Then
                ' Example: "sub_A#b|" as written by Create(Key) gives key "sub_A#b" and leaves
                ' CheckDate at its default, earlier than any real date; content written by
                ' SaveChanges also fills the date. The content needs at least one "|".
                Dim result As String() = Me._LicenseFileContent.Split("|"c)
                Me._Key = result(0)
                If Not String.IsNullOrEmpty(result(1)) Then
                    Me._CheckDate = LicenseManager.DecodeDate(result(1))
                End If
            End If
        End Set
    End Property

    Friend Sub Create()
        System.IO.Directory.CreateDirectory(LicenseFolder())
        ' An empty file later reads back as no key.
        System.IO.File.WriteAllText(Me.LicenseKeyFile, "")
    End Sub

    Friend Sub Create(Key As String)
        ' Does not create the folder, so it relies on the folder already existing.
        System.IO.File.WriteAllText(Me.LicenseKeyFile, Key & "|")
    End Sub

    Friend Sub EmptyLicenseFile()
        System.IO.File.WriteAllText(Me.LicenseKeyFile, "")
    End Sub

    Friend Sub SaveChanges()
        ' Writes exactly the form the LicenseFileContent setter parses back.
        System.IO.File.WriteAllText(Me.LicenseKeyFile, Me.Key & "|" & LicenseManager.EncodeDate(Me._CheckDate))
    End Sub

    Friend Sub ReadData() Implements ILicenseLocalData.ReadData
        If Me.HasLicenseFile Then
            Me.LicenseFileContent = System.IO.File.ReadAllText(Me.LicenseKeyFile)
        End If
    End Sub

    Friend Function LicenseFileIsRemovedByUser() As Boolean
        ' Mirror of the trial's check: True whenever a trial key file exists.
        Dim l As New TrialLicense()

        If l.HasLicenseFile() Then
            Return True
        End If

        Return False
    End Function

    Private Const cintNewCheckDays As Integer = 7
    Public Sub CreateAndSaveNewCheckDate()
        ' Seven days after LicenseManager.Today; UserLicense.IsLicensed skips the remote check
        ' until that date has passed.
        Me._CheckDate = DateAdd(DateInterval.Day, cintNewCheckDays, LicenseManager.Today)
        Me.SaveChanges()
    End Sub

    Public Sub DeleteLicenseFile() Implements ILicenseLocalData.DeleteLicenseFile
        System.IO.File.Delete(Me.LicenseKeyFile)
    End Sub

    Friend ReadOnly Property HasLicenseFile() As Boolean
        Get
            Return System.IO.File.Exists(LicenseKeyFile)
        End Get
    End Property

    Friend ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property

    Friend ReadOnly Property User As String
        Get
            Return _User
        End Get
    End Property

End Class

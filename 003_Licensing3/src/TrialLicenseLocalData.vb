''' <summary>
''' Keeps a trial key that encodes the trial's end date, both in memory and in license.txt under the
''' local application data folder. Setting LicenseFileContent decodes the date and decides whether
''' the key is known, and the constructors, Create and ReadData all go through that setter, so the
''' end date and the unknown-key flag change together. A new key is made by adding the trial length
''' to today and encoding the result through LicenseManager.
''' </summary>
Public Class TrialLicenseLocalData
    Implements ILicenseLocalData

    Private Const LicenseFilename As String = "license.txt"
    'the length of the trial
    Private Const cintTrialDays As Integer = 30
    Private _EndDate As System.DateTime
    ''' <summary>
    ''' Starts True, so an instance whose key was never set, or failed to decode, counts as unknown
    ''' and inactive.
    ''' </summary>
    Private _IsUnknownKey As Boolean = True
    Private _LicenseFileContent As String
    Private _ReasonLicenseNotUsable As String

    Public Sub New()
        ' With no key file the key stays unknown.
        Me.ReadData()
    End Sub
    Public Sub New(trialkey As String)
        Me.LicenseFileContent = trialkey
    End Sub
    Public ReadOnly Property EndDate As Date
        Get
            Return _EndDate
        End Get
    End Property
    'The trial license is active as long as the Today is not after the enddate.
    Public ReadOnly Property IsActive() As Boolean
        Get
            'If we can't decode the key, we can't trust it, so don't allow this license to become active.
            If _IsUnknownKey Then
                Return False
            Else
                If _EndDate >= LicenseManager.Today Then
                    Return True
                Else
                    ' Side effect of reading IsActive: this reason is only filled in when the
                    ' check finds the trial over.
                    _ReasonLicenseNotUsable = "Trial expired"
                    Return False
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property IsUnknownKey As Boolean
        Get
            Return _IsUnknownKey
        End Get
    End Property

    Private Function LicenseFolder() As String
        ' Local rather than roaming application data; the user license uses the roaming folder, so
        ' both files can be named license.txt without clashing.
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), LicenseManager.AppDataSubFolder)
    End Function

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
            Try
                Me._LicenseFileContent = value
                'get the date from the trialkey
                Me._EndDate = LicenseManager.DecodeDate(Me._LicenseFileContent)
                Me._IsUnknownKey = False
            Catch
                ' Any failure in DecodeDate lands here; the raw content is still kept, but the end
                ' date keeps its earlier value.
                Me._IsUnknownKey = True
                Me._ReasonLicenseNotUsable = "Unknown key"
            End Try
        End Set
    End Property

    Public Sub Create()
        ' Going through the setter decodes the key just made, so the end date and unknown flag
        ' match what is then written to disk.
        Me.LicenseFileContent = CreateKey()
        Me._IsUnknownKey = False
        ' The folder is created first because WriteAllText does not create missing directories.
        System.IO.Directory.CreateDirectory(LicenseFolder())
        System.IO.File.WriteAllText(Me.LicenseKeyFile, Me.LicenseFileContent)
    End Sub

    Public Sub ReadData() Implements ILicenseLocalData.ReadData
        If Me.HasLicenseFile Then
            Me.LicenseFileContent = System.IO.File.ReadAllText(Me.LicenseKeyFile)
        End If
    End Sub

    Public ReadOnly Property ReasonLicenseNotUsable() As String
        Get
            Return Me._ReasonLicenseNotUsable
        End Get
    End Property

    ''' <summary>
    ''' Returns True whenever a user license file exists, whether or not a trial file is present.
    ''' </summary>
    Public Function LicenseFileIsRemovedByUser() As Boolean
        Dim l As New UserLicense()

        If l.HasLicenseFile() Then
            'We don't have the trial license, but we have the user license file so the trial must have been removed by the user.
            Return True
        End If

        Return False
    End Function

    Public Function CreateKey() As String
        ' Example: a trial created on the 1st of a month ends on the 31st, 30 days later.
        _EndDate = DateAdd(DateInterval.Day, cintTrialDays, Date.Today)
        Return LicenseManager.EncodeDate(EndDate)
    End Function

    Public Sub DeleteLicenseFile() Implements ILicenseLocalData.DeleteLicenseFile
        System.IO.File.Delete(Me.LicenseKeyFile)
    End Sub

    Public ReadOnly Property HasLicenseFile() As Boolean
        Get
            Return System.IO.File.Exists(LicenseKeyFile)
        End Get
    End Property

    Public Sub MakeExpired()
        ' Writes a key whose end date is eight days before today; only the file changes, so the
        ' expiry shows once the data is read again, for example by a new TrialLicense.
        System.IO.File.WriteAllText(Me.LicenseKeyFile, LicenseManager.EncodeDate(DateAdd(DateInterval.Day, -8, Today)))
    End Sub
End Class

''' <summary>
''' Wraps a TrialLicenseLocalData, which holds the decoded end date and the trial key file, and
''' turns that end date into day counts and user-facing status text for the ILicense interface. Most
''' members pass straight through to the data object, while the day counting here uses
''' LicenseManager.Today. Creating a trial also writes an empty user license file, so both kinds of
''' license are reset together.
''' </summary>
Public Class TrialLicense
    Implements ILicense

    Private _LicenseLocalData As TrialLicenseLocalData

    ''' <summary>
    ''' Reads any existing trial key file through the data object; with no file the key stays
    ''' unknown and the license inactive.
    ''' </summary>
    Public Sub New()
        _LicenseLocalData = New TrialLicenseLocalData()
    End Sub

    ''' <summary>
    ''' Decodes the given key in memory only, without reading or writing the key file.
    ''' </summary>
    Public Sub New(trialkey As String)
        _LicenseLocalData = New TrialLicenseLocalData(trialkey)
    End Sub

    Public ReadOnly Property EndDate As String
        Get
            Return _LicenseLocalData.EndDate()
        End Get
    End Property

    Public Sub Create() Implements ILicense.Create
        Me._LicenseLocalData.Create()

        'Once trialling is changed and a new trial is created, then the user license is also expired
        Dim userLicense = New UserLicense
        userLicense.Create
    End Sub

    Public Sub MakeExpired()
        Me._LicenseLocalData.MakeExpired()
    End Sub

    Public ReadOnly Property IsRemovedByUser() As Boolean
        Get
            Return Me._LicenseLocalData.LicenseFileIsRemovedByUser()
        End Get
    End Property

    ''' <summary>
    ''' Counts the end day itself as a day left: an end date equal to today gives 0 + 1 = 1 and
    ''' yesterday gives 0, so a trial stays usable through its last day.
    ''' </summary>
    Private Function DaysLeftRaw() As Integer
        Return DateDiff(DateInterval.Day, LicenseManager.Today, Me._LicenseLocalData.EndDate) + 1
    End Function

    Public ReadOnly Property HasExpired() As Boolean
        Get
            ' Also True for an unknown key, because the end date then keeps its default value and
            ' DaysLeft clamps the large negative difference to 0.
            Return (Me.DaysLeft = 0)
        End Get
    End Property

    Public ReadOnly Property DaysLeft() As Integer
        Get
            Dim di As Integer = Me.DaysLeftRaw()

            ' Negative counts are clamped, so callers only ever see 0 or more.
            If di < 0 Then
                Return 0
            Else
                Return di
            End If
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean Implements ILicense.IsActive
        Get
            Return Me._LicenseLocalData.IsActive()
        End Get
    End Property

    Public ReadOnly Property LicenseInfo As String Implements ILicense.LicenseInfo
        Get
            Return "Trial license " & Me._LicenseLocalData.LicenseFileContent
        End Get
    End Property

    ''' <summary>
    ''' Accepts only a TrialLicenseLocalData; any other ILicenseLocalData fails the cast.
    ''' </summary>
    Private Property LicenseLocalData As ILicenseLocalData Implements ILicense.LicenseLocalData
        Get
            Return _LicenseLocalData
        End Get
        Set(value As ILicenseLocalData)
            _LicenseLocalData = DirectCast(value, TrialLicenseLocalData)
        End Set
    End Property

    Public ReadOnly Property IsUnknownKey As Boolean Implements ILicense.IsUnknownKey
        Get
            Return _LicenseLocalData.IsUnknownKey()
        End Get
    End Property

    Public ReadOnly Property StatusText As String Implements ILicense.StatusText
        Get
            ' Order matters: an unknown key also gives DaysLeft 0 and HasExpired True, so it is
            ' tested before the expired case to get the more specific message.
            If DaysLeft > 0 Then
                Return "Your trial license is valid until " & EndDate.ToString()
            ElseIf IsUnknownKey Then
                Return "Your trial license is unknown, please contact support"
            ElseIf HasExpired Then
                Return "Your trial license has expired"
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property LicenseFileContent As String
        Get
            Return Me._LicenseLocalData.LicenseFileContent()
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property HasLicenseFile() As Boolean Implements ILicense.HasLicenseFile
        Get
            Return Me._LicenseLocalData.HasLicenseFile()
        End Get
    End Property

    Public ReadOnly Property IsLicensed As Boolean Implements ILicense.IsLicensed
        Get
            ' Same check as IsActive; reading it also records "Trial expired" as the reason once
            ' the end date has passed.
            Return Me._LicenseLocalData.IsActive
        End Get
    End Property

    Public ReadOnly Property ReasonLicenseNotUsable() As String Implements ILicense.ReasonLicenseNotUsable
        Get
            Return Me._LicenseLocalData.ReasonLicenseNotUsable
        End Get
    End Property

    Public ReadOnly Property LicenseType As String Implements ILicense.LicenseType
        Get
            Return "trial"
        End Get
    End Property

    Public Sub DeleteLicenseFile()
        Me._LicenseLocalData.DeleteLicenseFile()
    End Sub
End Class

''' <summary>
''' Represents a paid license key and picks a Stripe-backed handler from the key's prefix:
''' subscription keys get UserLicenseStripeSubscription and "ii_" keys get
''' UserLicenseStripePerpetual. Local state, meaning the key, user, hardware id and next check date,
''' lives in UserLicenseLocalData, while activation, deactivation, metadata and the remote license
''' check are delegated to the handler that SubType returns. IsLicensed only asks the handler once
''' the stored check date has passed and, on success, moves that date forward, so the remote check
''' runs at most once per check period.
''' </summary>
Public Class UserLicense
    Implements ILicense

    Private Const MsgUnknownLicenseType As String = "Unknown license type"
    ''' <summary>
    ''' Also set as a reason by the subscription handler; Activate treats this reason as success
    ''' when deciding to write the local file.
    ''' </summary>
    Friend Const MsgUserMachineCombinationAlreadyActivated As String = "User Machine combination already activated"
    Private ReadOnly _DaysLeftRaw As Integer = 0

    Private _LicenseLocalData As UserLicenseLocalData


    Friend ReadOnly Property Key As String
        Get
            Return _LicenseLocalData.Key()
        End Get
    End Property

    Friend ReadOnly Property User As String
        Get
            Return _LicenseLocalData.User()
        End Get
    End Property

    Friend ReadOnly Property HardwareId As String
        Get
            Return _LicenseLocalData.HardwareId()
        End Get
    End Property

    Friend ReadOnly Property IsActive() As Boolean
        Get
            ' Late-bound read of the handler's Status; an empty status, as the subscription
            ' handler has before IsLicensed has fetched the subscription, also counts as active.
            Select Case CStr(CObj(SubType()).Status)
                Case "active", String.Empty
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private _UserLicenseStripeSubscription As UserLicenseStripeSubscription
    Private _UserLicenseStripePerpetual As UserLicenseStripePerpetual

    Public Function SubType() As IUserLicense
        ' At most one handler is set, by the constructor; a key matching neither prefix leaves
        ' both Nothing, so callers get Nothing.
        If _UserLicenseStripeSubscription IsNot Nothing Then
            Return _UserLicenseStripeSubscription
        ElseIf _UserLicenseStripePerpetual IsNot Nothing Then
            Return _UserLicenseStripePerpetual
        Else
            Return Nothing
        End If
    End Function

    Public Function CanBeActivated() As Boolean
        Dim iUserLicense = SubType()
        ' Throws rather than returning False, so callers can tell an unrecognised key apart from a
        ' refused activation.
        If iUserLicense Is Nothing Then Throw New ArgumentException(MsgUnknownLicenseType)
        Return iUserLicense.CanBeActivated
    End Function

    Friend ReadOnly Property LicenseInfo As String Implements ILicense.LicenseInfo
        Get
            Return "License " & Key & " used by " & User & " on " & HardwareId
        End Get
    End Property

    Friend ReadOnly Property StripeProductName As String
        Get
            Dim iUserLicense = SubType()
            If iUserLicense Is Nothing Then Throw New ArgumentException(MsgUnknownLicenseType)
            ' Late-bound, so it works with any handler that exposes StripeProductName.
            Return CObj(iUserLicense).StripeProductName
        End Get
    End Property

    Public Sub New(Optional licenseCode As String = "",
                   Optional user As String = "",
                   Optional hardwareId As String = "")
        ' With an empty licenseCode the key comes from the saved license file, so a plain New
        ' UserLicense picks up the stored key.
        _LicenseLocalData = New UserLicenseLocalData(licenseCode, user, hardwareId)

        ' An empty key sets no handler, which is the state after the license file has been
        ' emptied.
        If Not String.IsNullOrEmpty(_LicenseLocalData.Key) Then

            If _LicenseLocalData.Key.StartsWith(UserLicenseStripeSubscription.Prefix) Then
                _UserLicenseStripeSubscription = New UserLicenseStripeSubscription(Me)
            ElseIf _LicenseLocalData.Key.StartsWith("ii_") Then
                _UserLicenseStripePerpetual = New UserLicenseStripePerpetual(Me)
            End If
        End If
    End Sub

    Private Property LicenseLocalData As ILicenseLocalData Implements ILicense.LicenseLocalData
        Get
            Return _LicenseLocalData
        End Get
        Set(value As ILicenseLocalData)
            _LicenseLocalData = DirectCast(value, UserLicenseLocalData)
        End Set
    End Property

    Public ReadOnly Property IsUnknownKey As Boolean Implements ILicense.IsUnknownKey
        Get
            Return _LicenseLocalData.IsUnknownKey()
        End Get
    End Property

    Private ReadOnly Property StatusText As String Implements ILicense.StatusText
        Get
            Return "License is " & If(IsActive, "", "not ") & "active"
        End Get
    End Property


    Public ReadOnly Property LicenseFileContent As String
        Get
            Return Me._LicenseLocalData.LicenseFileContent()
        End Get
    End Property

    Friend Sub Create() Implements ILicense.Create
        _LicenseLocalData.Create()
    End Sub

    Public Sub Activate()
        Dim iUserLicense = SubType()
        iUserLicense.Activate()
        ' Writes the key both when activation succeeded and when this user and machine were
        ' already activated, so activating an existing pair again restores a lost local file.
        If String.IsNullOrEmpty(iUserLicense.ReasonLicenseNotUsable) _
            OrElse iUserLicense.ReasonLicenseNotUsable = MsgUserMachineCombinationAlreadyActivated Then
            ' Stores the key with an empty check date, so the next IsLicensed call performs the
            ' remote check.
            _LicenseLocalData.Create(_LicenseLocalData.Key)
        End If
    End Sub

    Public Sub DeActivate()
        Dim iUserLicense = SubType()
        iUserLicense.DeActivate()
    End Sub

    Public Function GetMetadata() As String
        Dim iUserLicense = SubType()
        Return iUserLicense.GetMetadata()
    End Function

    Public Sub SetMetadata(metadata As String)
        Dim iUserLicense = SubType()
        iUserLicense.SetMetadata(metadata)
    End Sub

    Public ReadOnly Property HasLicenseFile() As Boolean Implements ILicense.HasLicenseFile
        Get
            Return Me._LicenseLocalData.HasLicenseFile()
        End Get
    End Property

    ''' <summary>
    ''' Serves as both IsLicensed and IsActive of ILicense.
    ''' </summary>
    Public ReadOnly Property IsLicensed As Boolean Implements ILicense.IsLicensed, ILicense.IsActive
        Get
            ' Example: a successful check on the 1st saves the 8th as the check date; through the
            ' 8th this returns True without asking Stripe, and on the 9th it checks again. A
            ' failed check saves nothing, so each later call checks again.
            If LicenseManager.Today > CheckDate Then
                Dim result As Boolean
                result = SubType().IsLicensed
                If result Then
                    Me._LicenseLocalData.CreateAndSaveNewCheckDate()
                End If
                Return result
            End If

            Return True
        End Get
    End Property

    Public Property CheckDate As DateTime
        Get
            Return _LicenseLocalData.CheckDate()
        End Get
        Set(value As DateTime)
            ' Saves straight away, replacing the file's content with the key and the new date.
            Dim data = Me._LicenseLocalData
            data.CheckDate = value
            data.SaveChanges()
        End Set
    End Property

    Public ReadOnly Property ReasonLicenseNotUsable() As String Implements ILicense.ReasonLicenseNotUsable
        Get
            Dim iUserLicense = SubType()

            ' Guards against the missing handler that an unrecognised key leaves.
            If iUserLicense Is Nothing Then
                Return MsgUnknownLicenseType
            Else
                Return SubType().ReasonLicenseNotUsable
            End If
        End Get
    End Property

    Public ReadOnly Property LicenseType As String Implements ILicense.LicenseType
        Get
            Return _LicenseLocalData.LicenseType
        End Get
    End Property

    Public Sub DeleteLicenseFile()
        _LicenseLocalData.DeleteLicenseFile()
    End Sub


    ''' <summary>
    ''' Keeps the file but clears its content, so HasLicenseFile stays True while a new UserLicense
    ''' reads no key from it.
    ''' </summary>
    Public Sub EmptyLicenseFile()
        _LicenseLocalData.EmptyLicenseFile()
    End Sub

End Class

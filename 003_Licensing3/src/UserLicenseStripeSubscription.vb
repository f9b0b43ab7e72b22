Imports Stripe

Friend Class UserLicenseStripeSubscription
    Implements IUserLicense
    ''' <summary>
    ''' Keys starting with this are treated as subscription keys; the part before "#" is used as the
    ''' Stripe subscription id.
    ''' </summary>
    Friend Const Prefix As String = "sub_"

    ''' <summary>
    ''' Activate refuses new pairs once the metadata holds this many user and machine pairs.
    ''' </summary>
    Private _MaxMachineUserPairs As Byte = 3
    Public ReadOnly Property MaxMachineUserPairs As Byte Implements IUserLicense.MaxMachineUserPairs
        Get
            Return _MaxMachineUserPairs
        End Get
    End Property

    Private _Name As String = "UserLicenseStripeSubscription"
    Public ReadOnly Property Name As String Implements IUserLicense.Name
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>
    ''' Source of the key, user and hardware id, and the object whose local file is emptied on
    ''' deactivation.
    ''' </summary>
    Private _UserLicense As UserLicense
    Private _SubscriptionID As String
    Private _Subkey As String
    Private _User As String
    Private _IsLicensed As Boolean = False


    Private _Status As String
    Private _StripeProductName As String
    Public ReadOnly Property StripeProductName As String
        Get
            Return _StripeProductName
        End Get
    End Property


    Public ReadOnly Property Status As String
        Get
            Return _Status
        End Get
    End Property

    Private _ReasonLicenseNotUsable As String
    Public Property ReasonLicenseNotUsable As String Implements IUserLicense.ReasonLicenseNotUsable
        Get
            Return _ReasonLicenseNotUsable
        End Get
        Set(value As String)
            _ReasonLicenseNotUsable = value
        End Set
    End Property

    Public Sub New(UserLicense As UserLicense)
        _UserLicense = UserLicense
    End Sub


    Private Sub LicenseHasChanged()
        ' Makes the next IsLicensed call query Stripe again after the remote metadata has changed.
        _HasBeenQueried = False
    End Sub

    Friend ReadOnly Property SubscriptionID As String
        Get
            ' Parsed once and cached; the key must contain "#", e.g. "sub_A#b" gives id "sub_A"
            ' and subkey "#b".
            If String.IsNullOrEmpty(_SubscriptionID) AndAlso _UserLicense IsNot Nothing Then
                Dim keyparts As String() = _UserLicense.Key.Split("#"c)
                _SubscriptionID = keyparts(0)
                _Subkey = "#" & keyparts(1)
            End If

            Return _SubscriptionID
        End Get
    End Property

    Friend ReadOnly Property SubKey As String
        Get
            ' Stays empty until SubscriptionID has been read at least once.
            Return _Subkey
        End Get
    End Property

    Friend Function CanBeActivated() As Boolean
        ' Checks only whether the pair is already recorded; the limit on pairs is enforced by
        ' Activate. Any error, including a failed remote call, becomes False with the message as
        ' reason.
        Try
            Dim licensemeta As New StripeLicenseMetadataEntry(_UserLicense)
            If licensemeta.HasUserMachineValue(_UserLicense.User, _UserLicense.HardwareId) Then
                ReasonLicenseNotUsable = UserLicense.MsgUserMachineCombinationAlreadyActivated
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ReasonLicenseNotUsable = ex.Message
            Return False
        End Try
    End Function

    Private Function IUserLicense_CanBeActivated() As Boolean _
        Implements IUserLicense.CanBeActivated
        Return CanBeActivated()
    End Function

    Public Function Activate() As Boolean Implements IUserLicense.Activate
        Try
            Dim licensemeta As New StripeLicenseMetadataEntry(_UserLicense)
            ' An existing pair is reported before the count limit is tested, so a machine already
            ' counted is never refused as one too many.
            If licensemeta.HasUserMachineValue(_UserLicense.User, _UserLicense.HardwareId) Then
                _ReasonLicenseNotUsable = UserLicense.MsgUserMachineCombinationAlreadyActivated
            ElseIf licensemeta.ValuesCount >= MaxMachineUserPairs Then
                _ReasonLicenseNotUsable = "Too many machines for this user license"
            Else
                licensemeta.AppendUserMachine(_UserLicense.User, _UserLicense.HardwareId)
                LicenseHasChanged()
            End If
        Catch ex As Exception
            _ReasonLicenseNotUsable = ex.Message
        End Try
        ' Success is judged from the reason text, so the already-activated case returns False even
        ' though UserLicense.Activate still saves the key for it.
        Return String.IsNullOrEmpty(ReasonLicenseNotUsable)
    End Function

    Public Sub DeActivate() Implements IUserLicense.DeActivate
        Dim licensemeta As New StripeLicenseMetadataEntry(_UserLicense)
        ' Removes the pair remotely before clearing the local file; if the remote call throws, the
        ' local file is left as it was.
        licensemeta.ClearSubKeyUserMachine(_UserLicense.User, _UserLicense.HardwareId)
        _UserLicense.EmptyLicenseFile()
    End Sub

    Private _HasBeenQueried As Boolean = False
    Private ReadOnly Property HasBeenQueried As Boolean
        Get
            Return _HasBeenQueried
        End Get
    End Property

    Friend Function IsLicensed() As Boolean
        ' The answer is cached per instance; early returns, such as a failed fetch or a status
        ' other than "active", skip the cache, so each later call queries Stripe again.
        If Not HasBeenQueried Then
            ' The API key is set on the global Stripe configuration before each service is
            ' created.
            StripeConfiguration.ApiKey = StripeSettings.ApiKey
            Dim subscription_service As SubscriptionService
            Try
                subscription_service = New SubscriptionService()
            Catch ex As Exception
                Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
                _ReasonLicenseNotUsable = ex.Message
                Return False
            End Try
            Dim s As Subscription
            Try
                s = subscription_service.Get(SubscriptionID)

                ' Status is kept even when not active, so UserLicense.IsActive can read it.
                Me._Status = s.Status
                If s.Status <> "active" Then
                    _IsLicensed = False
                    _ReasonLicenseNotUsable = "license is not active: " & Me._Status
                    Return False
                End If
            Catch ex As Exception
                _ReasonLicenseNotUsable = ex.Message()
                Return False
            End Try

            'Subscription exists and is active so test for user/machine value

            Try
                Dim licensemeta As New StripeLicenseMetadataEntry(_UserLicense)
                If licensemeta.HasUserMachineValue(_UserLicense.User, _UserLicense.HardwareId) Then
                    _IsLicensed = True
                Else
                    _ReasonLicenseNotUsable = "Has Not been activated on this machine"
                    _IsLicensed = False
                End If
            Catch ex As Exception
                ReasonLicenseNotUsable = ex.Message()
                _IsLicensed = False
            End Try

            ' Reached both when the pair was found and when it was not, so a "not activated"
            ' answer is also reused until LicenseHasChanged.
            _HasBeenQueried = True
        End If
        Return _IsLicensed
    End Function

    Private Function IUserLicense_IsLicensed() As Boolean _
        Implements IUserLicense.IsLicensed
        Return IsLicensed()
    End Function

    Public Sub SetMetadata(metadata As String) Implements IUserLicense.SetMetadata
        ' Splitting on both CR and LF with empty entries removed accepts either line ending; this
        ' is the same one key=value per line form that GetMetadata returns.
        Dim lines As String() = metadata.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)

        StripeConfiguration.ApiKey = StripeSettings.ApiKey

        Dim subscription_service As SubscriptionService
        Dim s As Subscription

        Try
            subscription_service = New SubscriptionService()
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
            Exit Sub
        End Try

        s = subscription_service.Get(SubscriptionID)
        'Need to remove all existing keys
        Dim delUpdate = New Stripe.SubscriptionUpdateOptions With {.Metadata = New Dictionary(Of String, String)}
        For Each kvp In s.Metadata
            ' Each existing key is listed with no value so the first update clears it.
            delUpdate.Metadata.Add(kvp.Key, Nothing)
        Next

        'Remove all existing keys
        subscription_service.Update(SubscriptionID, delUpdate)

        'This approach is to allow for multiple machine values to be concatenated
        'all in a single metadata record
        Dim update = New Stripe.SubscriptionUpdateOptions With {.Metadata = New Dictionary(Of String, String)}
        For Each line As String In lines
            Dim pos As String() = line.Split("="c)
            ' Lines without exactly one "=" are dropped, e.g. "a=1" is kept but "b=x=y" and "c"
            ' are not.
            If pos.Length = 2 Then
                update.Metadata.Add(pos(0), pos(1))
            End If
        Next

        'Add all the new key values back in
        subscription_service.Update(SubscriptionID, update)

        LicenseHasChanged()
    End Sub

    Private _Metadata As String
    Public Function GetMetadata() As String Implements IUserLicense.GetMetadata
        StripeConfiguration.ApiKey = StripeSettings.ApiKey
        StripeConfiguration.ApiKey = StripeSettings.ApiKey
        Dim subscription_service As SubscriptionService
        Dim s As Subscription
        Try
            subscription_service = New SubscriptionService()
        Catch ex As Exception
            Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
            ' Returns Nothing when the service cannot be built but "FAILED" plus the message when
            ' the fetch fails, so callers must handle both.
            Return Nothing
        End Try
        Try
            s = subscription_service.Get(SubscriptionID)
        Catch ex As Exception
            _ReasonLicenseNotUsable = ex.Message
            Return "FAILED" & ex.Message
        End Try


        Dim meta As Generic.Dictionary(Of String, String) = s.Metadata
        _Metadata = ""
        For Each pos As KeyValuePair(Of String, String) In meta
            ' Pairs are joined with CRLF and no trailing line break, in the order the dictionary
            ' yields them.
            If Not String.IsNullOrEmpty(_Metadata) Then _Metadata &= vbCrLf
            _Metadata &= pos.Key & "=" & pos.Value
        Next
        Return _Metadata
    End Function
End Class

Imports System.Text
Imports System.Text.RegularExpressions
Imports Stripe

''' <summary>
''' Wraps one Stripe metadata value, stored under the license's SubKey on an invoice item or a
''' subscription. The value lists "user|machine" pairs joined by commas, and "empty" means no pairs;
''' every mutator writes the whole value back at once through Save.
''' </summary>
Friend Class StripeLicenseMetadataEntry

  Friend Const SubKeyMachineUserSeparator = "|"
  Friend Const SubKeyMachineUserPairsSeparator = ","
  Friend Const SubKeyMachineUserEmptyValue = "empty"

  Private ReadOnly _UserLicense As UserLicense

  Private _invoiceItem As InvoiceItem
  Private _subscription As Subscription
  ''' <summary>
  ''' Typed Object so the same Get and Update calls work on either service type, bound at run time.
  ''' </summary>
  Private _service As Object

  ' reference to different types of licenses
  Private _ulp As UserLicenseStripePerpetual
  Private _uls As UserLicenseStripeSubscription

  Private _MachineUserValue As String

  Friend Sub New(UserLicense As UserLicense)
    _UserLicense = UserLicense
    ' Reading in the constructor means each new instance reflects Stripe's current value, at the
    ' cost of a network round trip.
    Read()
  End Sub

  ''' <summary>
  ''' Dispatches on the SubType name string; if it matches neither literal, or a service cannot be
  ''' created, _MachineUserValue stays Nothing.
  ''' </summary>
  Private Sub Read()
    StripeConfiguration.ApiKey = StripeSettings.ApiKey
    If _UserLicense.SubType.Name = "UserLicenseStripePerpetual" Then
      Try
        _service = New InvoiceItemService()
      Catch ex As Exception
        Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        Return
      End Try
      _ulp = _UserLicense.SubType()
      ' InvoiceItemID must be read before SubKey, because the perpetual license fills SubKey only
      ' while parsing InvoiceItemID.
      _invoiceItem = _service.Get(_ulp.InvoiceItemID)
      ' A Dictionary indexer throws KeyNotFoundException when the invoice item has no entry under
      ' SubKey.
      _MachineUserValue = _invoiceItem.Metadata(_ulp.SubKey)
      ' Fills StripeProductName, which the perpetual license's product check reads, so
      ' constructing this object must come before that check.
      _ulp.GetMetadata()  ' leest de Stripeproductnaam
    ElseIf _UserLicense.SubType.Name = "UserLicenseStripeSubscription" Then
      Try
        _service = New SubscriptionService()
      Catch ex As Exception
        Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        Return
      End Try
      _uls = _UserLicense.SubType()
      _subscription = _service.Get(_uls.SubscriptionID)
      _MachineUserValue = _subscription.Metadata(_uls.SubKey)
    End If
  End Sub

  ''' <summary>
  ''' Sends a dictionary holding only the SubKey entry, built from the current _MachineUserValue.
  ''' </summary>
  Private Sub Save()
    If _UserLicense.SubType.Name = "UserLicenseStripePerpetual" Then
      Dim updateOptions = New InvoiceItemUpdateOptions() With {
              .Metadata = New Dictionary(Of String, String) From {
              {_ulp.SubKey, _MachineUserValue}
                }
            }
      _service.Update(_ulp.InvoiceItemID, updateOptions)
    ElseIf _UserLicense.SubType.Name = "UserLicenseStripeSubscription" Then
      Dim updateOptions = New SubscriptionUpdateOptions() With {
              .Metadata = New Dictionary(Of String, String) From {
              {_uls.SubKey, _MachineUserValue}
                }
            }
      _service.Update(_uls.SubscriptionID, updateOptions)
    End If
  End Sub

  Friend Sub ClearSubKey()
    _MachineUserValue = SubKeyMachineUserEmptyValue
    Save()
  End Sub


  ''' <summary>
  ''' Example: "u1|m1,u2|m2" with u1/m1 becomes "u2|m2"; a lone "u1|m1" becomes "empty".
  ''' </summary>
  Friend Sub ClearSubKeyUserMachine(User As String, Machine As String)
    ' you can use this method repeatedly without side effects
    If _MachineUserValue = SubKeyMachineUserEmptyValue Then
      Return
    End If
    Dim UserMachineValue = CStr(Me.UserMachineValue(User, Machine))
    If _MachineUserValue = UserMachineValue Then
      ClearSubKey()
    Else
      ' Splits on the first character of the separator and drops every exact match, duplicates
      ' included.
      Dim Pairs = _MachineUserValue.Split(SubKeyMachineUserPairsSeparator(0)).Where(Function(p) p <> UserMachineValue).ToArray()
      _MachineUserValue = If(Pairs.Length = 0, SubKeyMachineUserEmptyValue, String.Join(SubKeyMachineUserPairsSeparator, Pairs))
    End If
    Save()
  End Sub

  Friend Sub Clear(Optional EmptyValue As String = "")
    _MachineUserValue = EmptyValue
    Save()
  End Sub

  Friend Sub Remove()
    _MachineUserValue = Nothing
    Save()
  End Sub

  ''' <summary>
  ''' No duplicate check; callers test HasUserMachineValue first. Example: "empty" plus "u2|m2"
  ''' gives "u2|m2", and adding "u3|m3" then gives "u2|m2,u3|m3".
  ''' </summary>
  Friend Sub Append(Value As String,
               Optional Separator As String = "",
               Optional EmptyValue As String = "")
    If _MachineUserValue = EmptyValue Then
      _MachineUserValue = Value
    Else
      _MachineUserValue = _MachineUserValue + Separator + Value
    End If
    Save()
  End Sub


  Friend Sub AppendUserMachine(UserId As String, MachineId As String)
    Append(UserMachineValue(UserId, MachineId), SubKeyMachineUserPairsSeparator, SubKeyMachineUserEmptyValue)
  End Sub

  Friend Function HasValue(Value As String) As Boolean
    ' This is a substring test, so "u1|m1" also matches inside "xu1|m10"; HasUserMachineValue
    ' compares whole pairs.
    Return _MachineUserValue.Contains(Value)
  End Function

  ''' <summary>
  ''' Counts commas plus one, so "a|1,b|2" gives 2, "empty" gives 0, and an empty string gives 1.
  ''' </summary>
  Friend ReadOnly Property ValuesCount
    Get
      If _MachineUserValue <> SubKeyMachineUserEmptyValue Then
        Return System.Text.RegularExpressions.Regex.Matches(_MachineUserValue, SubKeyMachineUserPairsSeparator).Count + 1
      End If
      Return 0
    End Get
  End Property

  Friend Function HasUserMachineValue(UserId As String, MachineId As String) As Boolean
    Dim Value = CStr(UserMachineValue(UserId, MachineId))
    ' Exact ordinal comparison against each comma-separated pair.
    Return _MachineUserValue.Split(SubKeyMachineUserPairsSeparator(0)).Any(Function(p) String.Equals(p, Value, StringComparison.Ordinal))
  End Function

  ''' <summary>
  ''' Has no declared return type, so it returns Object and callers wrap it in CStr. Example: "u1"
  ''' and "m1" give "u1|m1".
  ''' </summary>
  Friend Function UserMachineValue(UserId As String, MachineId As String)
    Return UserId + SubKeyMachineUserSeparator + MachineId
  End Function

End Class

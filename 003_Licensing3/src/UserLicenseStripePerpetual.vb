Imports Stripe

''' <summary>
''' A perpetual license backed by one Stripe invoice item. Its Key has the form "&lt;invoice item
''' id&gt;#&lt;sub key&gt;", and activated user/machine pairs live in that item's metadata under "#"
''' plus the sub key. Results of Stripe lookups are cached in flags on this object.
''' </summary>
Friend Class UserLicenseStripePerpetual
  Implements IUserLicense

  Friend Const Prefix = "ii_"

  ''' <summary>
  ''' Must stay equal to the literal that StripeLicenseMetadataEntry compares SubType.Name against,
  ''' or its invoice-item path is never taken.
  ''' </summary>
  Private ReadOnly _Name As String = "UserLicenseStripePerpetual"

  Public ReadOnly Property Name As String Implements IUserLicense.Name
    Get
      Return _Name
    End Get
  End Property

  ''' <summary>
  ''' Activate refuses a new pair once the stored count reaches this value.
  ''' </summary>
  Private ReadOnly _MaxMachineUserPairs As Byte = 3

  Public ReadOnly Property MaxMachineUserPairs As Byte Implements IUserLicense.MaxMachineUserPairs
    Get
      Return _MaxMachineUserPairs
    End Get
  End Property

  Private ReadOnly _UserLicense As UserLicense
  Private _InvoiceItemID As String
  Private _Subkey As String

  Private _IsLicensed As Boolean = False
  Private _Status As String
  Private _ReasonLicenseNotUsable As String
  Private _Metadata As String

  Public Sub New(UserLicense As UserLicense)
    _UserLicense = UserLicense
    ' Only resets the licensed cache; no Stripe call happens until a property or method needs one.
    LicenseHasChanged()
  End Sub


  ''' <summary>
  ''' Set by GetMetadata; IsLicensedForThisProduct calls Contains on it, so it must be filled first.
  ''' </summary>
  Private _StripeProductName As String

  Public Property StripeProductName() As String
    Get
      Return _StripeProductName
    End Get
    Set(value As String)
      _StripeProductName = value
    End Set
  End Property

  ''' <summary>
  ''' The deletion result is cached for the object's whole lifetime, while _HasBeenQueried is reset
  ''' by LicenseHasChanged after Activate or SetMetadata.
  ''' </summary>
  Private _IsDeletedFromInvoice As Boolean = False
  Private _IsDeletedFromInvoiceHasBeenQueried As Boolean = False
  Private _HasBeenQueried As Boolean = False

  Private ReadOnly Property HasBeenQueried As Boolean
    Get
      Return _HasBeenQueried
    End Get
  End Property

  Public ReadOnly Property Status As String
    Get
      Return _Status
    End Get
  End Property

  Public Property ReasonLicenseNotUsable As String Implements IUserLicense.ReasonLicenseNotUsable
    Set(value As String)
      _ReasonLicenseNotUsable = value
    End Set
    Get
      Return _ReasonLicenseNotUsable
    End Get
  End Property

  ''' <summary>
  ''' Clears only the licensed cache; the deletion cache is left as it is.
  ''' </summary>
  Private Sub LicenseHasChanged()
    _HasBeenQueried = False
  End Sub

  ''' <summary>
  ''' Parses Key lazily on first read. Example: "ii_abc#2" gives InvoiceItemID "ii_abc" and SubKey
  ''' "#2". A Key without "#" throws IndexOutOfRangeException.
  ''' </summary>
  Friend ReadOnly Property InvoiceItemID As String
    Get
      If String.IsNullOrEmpty(_InvoiceItemID) _
        AndAlso (_UserLicense IsNot Nothing) Then
        Dim Parts = _UserLicense.Key.Split("#"c)
        _InvoiceItemID = Parts(0)
        _Subkey = "#" + Parts(1)
      End If
      Return _InvoiceItemID
    End Get
  End Property

  ''' <summary>
  ''' Stays Nothing until InvoiceItemID has been read once.
  ''' </summary>
  Friend ReadOnly Property SubKey As String
    Get
      Return _Subkey
    End Get
  End Property

  ''' <summary>
  ''' A substring match: a product name "Foo Pro" passes for ProductName "Foo".
  ''' </summary>
  Private ReadOnly Property IsLicensedForThisProduct As Boolean
    Get
      Dim ThisProduct = LicenseManager.ProductName
      If StripeProductName.Contains(ThisProduct) = True Then
        Return True
      Else
        ReasonLicenseNotUsable = $"This license is not valid for {ThisProduct}"
        Return False
      End If
    End Get
  End Property

  ''' <summary>
  ''' Checks deletion, then product, then whether this user/hardware pair is stored. Once
  ''' _HasBeenQueried is set, the cached answer is returned without asking Stripe again.
  ''' </summary>
  Friend Function IsLicensed() As Boolean Implements IUserLicense.IsLicensed
    If HasBeenQueried = False Then
      If IsDeletedFromInvoice = True Then
        ReasonLicenseNotUsable = "Item has been deleted from invoice"
        Return False
      End If
      Try
        ' Constructing the entry reads Stripe and fills StripeProductName, which the product check
        ' on the next line needs.
        Dim LicenseMetadataEntry = New StripeLicenseMetadataEntry(_UserLicense)
        If IsLicensedForThisProduct = True Then
          If LicenseMetadataEntry.HasUserMachineValue(_UserLicense.User, _UserLicense.HardwareId) = True Then
            _IsLicensed = True
          Else
            _ReasonLicenseNotUsable = "Not activated for user/machine"
            _IsLicensed = False
          End If
        Else
          ' Overwrites the message that IsLicensedForThisProduct has just set.
          _ReasonLicenseNotUsable = "License is for other product"
          _IsLicensed = False
        End If
      Catch ex As Exception
        ReasonLicenseNotUsable = ex.Message
        _IsLicensed = False
      End Try
    End If
    ' Set even after an exception, so a failure stays cached until LicenseHasChanged runs.
    _HasBeenQueried = True
    Return _IsLicensed
  End Function


  Private ReadOnly Property IsDeletedFromInvoice() As Boolean
    Get
      If _IsDeletedFromInvoiceHasBeenQueried = True Then
        Return _IsDeletedFromInvoice
      End If
      ' The flag is set before the fetch, so a failed fetch is not retried and later reads return
      ' False.
      _IsDeletedFromInvoiceHasBeenQueried = True
      StripeConfiguration.ApiKey = StripeSettings.ApiKey
      Dim invoiceItem As InvoiceItem
      Dim service As InvoiceItemService
      Try
        service = New InvoiceItemService()
      Catch ex As Exception
        Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
        Return False
      End Try
      Try
        invoiceItem = service.Get(InvoiceItemID)
        ' Deleted is nullable; Nothing counts as not deleted.
        _IsDeletedFromInvoice = If(invoiceItem.Deleted, False)
        If _IsDeletedFromInvoice Then
          _Status = "deleted"
        End If
      Catch ex As Exception
        _ReasonLicenseNotUsable = ex.Message
        Return False
      End Try
      Return _IsDeletedFromInvoice
    End Get
  End Property

  ''' <summary>
  ''' True only when the item is not deleted, the product matches and the pair is not yet stored;
  ''' the pair cap is enforced by Activate.
  ''' </summary>
  Friend Function CanBeActivated() As Boolean Implements IUserLicense.CanBeActivated
    Try
      If IsDeletedFromInvoice = True Then
        ReasonLicenseNotUsable = "Item has been deleted from invoice"
        Return False
      End If
    Catch ex As Exception
      ReasonLicenseNotUsable = ex.Message
      Return False
    End Try
    Try
      Dim LicenseMetadataEntry = New StripeLicenseMetadataEntry(_UserLicense)
      If IsLicensedForThisProduct = True Then
        If LicenseMetadataEntry.HasUserMachineValue(_UserLicense.User, _UserLicense.HardwareId) Then
          ReasonLicenseNotUsable = "User Machine combination already activated"
          Return False
        End If
        Return True
      End If
      Return False
    Catch ex As Exception
      ReasonLicenseNotUsable = ex.Message
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Returns True only if ReasonLicenseNotUsable is empty afterwards, so it must already be empty
  ''' when this is called.
  ''' </summary>
  Public Function Activate() As Boolean Implements IUserLicense.Activate
    Try
      Dim LicenseMetadataEntry = New StripeLicenseMetadataEntry(_UserLicense)
      If LicenseMetadataEntry.HasUserMachineValue(_UserLicense.User, _UserLicense.HardwareId) Then
        _ReasonLicenseNotUsable = "User Machine combination already activated"
      ElseIf LicenseMetadataEntry.ValuesCount >= MaxMachineUserPairs Then
        _ReasonLicenseNotUsable = "Too many machines for this user license"
      Else
        LicenseMetadataEntry.AppendUserMachine(_UserLicense.User, _UserLicense.HardwareId)
        ' Forces the next IsLicensed call to read Stripe again and see the new pair.
        LicenseHasChanged()
      End If
    Catch ex As Exception
      _ReasonLicenseNotUsable = ex.Message
    End Try
    Return String.IsNullOrEmpty(ReasonLicenseNotUsable)
  End Function


  ''' <summary>
  ''' Has no Try, so Stripe errors propagate to the caller.
  ''' </summary>
  Public Sub DeActivate() Implements IUserLicense.DeActivate
    Dim LicenseMetadataEntry = New StripeLicenseMetadataEntry(_UserLicense)
    LicenseMetadataEntry.ClearSubKeyUserMachine(_UserLicense.User, _UserLicense.HardwareId)
  End Sub

  ''' <summary>
  ''' Replaces all metadata in two updates: first every existing key is sent with Nothing, then each
  ''' "key=value" line is written. This wipes the activation-pair entry unless the input contains it
  ''' again.
  ''' </summary>
  Public Sub SetMetadata(metadata As String) Implements IUserLicense.SetMetadata
    ' Splitting on both CR and LF with RemoveEmptyEntries accepts CRLF, CR or LF line endings.
    Dim Entries = metadata.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
    StripeConfiguration.ApiKey = StripeSettings.ApiKey
    Dim invoiceItem As InvoiceItem
    Dim service As InvoiceItemService
    Dim updateOptions As InvoiceItemUpdateOptions
    Try
      service = New InvoiceItemService()
    Catch ex As Exception
      Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
      Return
    End Try

    ' Outside any Try, so a failed fetch or update throws to the caller.
    invoiceItem = service.Get(InvoiceItemID)
    updateOptions = New InvoiceItemUpdateOptions()
    updateOptions.Metadata = New Dictionary(Of String, String)()
    For Each Entry In invoiceItem.Metadata
      updateOptions.Metadata.Add(Entry.Key, Nothing)
    Next
    service.Update(InvoiceItemID, updateOptions)

    updateOptions = New InvoiceItemUpdateOptions()
    updateOptions.Metadata = New Dictionary(Of String, String)()
    For Each entry As String In Entries
      Dim t = entry.Split("="c)
      ' Lines without exactly one "=" are skipped, e.g. "x=y=z" or "flag".
      If t.Length = 2 Then
        updateOptions.Metadata.Add(t(0), t(1))
      End If
    Next
    service.Update(InvoiceItemID, updateOptions)
    LicenseHasChanged()
  End Sub


  ''' <summary>
  ''' Follows invoice item to price to product, stores the product name, and returns the metadata as
  ''' text. A failed fetch returns "FAILED - " plus the message, and a failed service creation
  ''' returns Nothing.
  ''' </summary>
  Public Function GetMetadata() As String Implements IUserLicense.GetMetadata
    StripeConfiguration.ApiKey = StripeSettings.ApiKey

    Dim invoiceItem As InvoiceItem
    Dim service As InvoiceItemService
    Try
      service = New InvoiceItemService()
    Catch ex As Exception
      Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
      Return Nothing
    End Try
    Try
      invoiceItem = service.Get(InvoiceItemID)
    Catch ex As Exception
      _ReasonLicenseNotUsable = ex.Message
      Return "FAILED - " + ex.Message
    End Try

    ' The price id comes from the invoice item's pricing details.
    Dim priceID = invoiceItem.Pricing.PriceDetails.PriceId
    Dim price As Price
    Dim priceService As PriceService
    Try
      priceService = New PriceService()
    Catch ex As Exception
      Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
      Return Nothing
    End Try
    Try
      price = priceService.Get(priceID)
    Catch ex As Exception
      _ReasonLicenseNotUsable = ex.Message
      Return "FAILED - " + ex.Message
    End Try

    Dim prodid = price.ProductId
    Dim prod As Product
    Dim prodservice As Stripe.ProductService
    Try
      prodservice = New Stripe.ProductService()
    Catch ex As Exception
      Helper.ReportError(ex, "There was an error in {0}. This may be due to a programming bug.", "", "The action you requested was not performed.", "")
      Return Nothing
    End Try
    Try
      prod = prodservice.Get(prodid)
    Catch ex As Exception
      _ReasonLicenseNotUsable = ex.Message
      Return "FAILED - " + ex.Message
    End Try

    _StripeProductName = prod.Name

    Dim md = invoiceItem.Metadata

    Dim Data As String
    ' Rebuilt on every call. Example: {a:1, b:2} gives "a=1" CRLF "b=2", the same format
    ' SetMetadata parses.
    _Metadata = ""
    For Each kvp1 As KeyValuePair(Of String, String) In md
      If String.IsNullOrEmpty(_Metadata) = False Then
        _Metadata += vbCrLf
      End If
      _Metadata += kvp1.Key + "=" + kvp1.Value
    Next
    Data = _Metadata
    Return Data

  End Function

End Class

' Stand-in for SoftActivate.Licensing, the client library of the SoftActivate licence server (not
' served by any registry). It stands for a licence server that ALWAYS REFUSES: no key validates
' (the key signatures can't be checked here), every activation fails and no trial licence is
' acquired; the server's refusal is "Activation limit exceeded for this key". It reads the key's
' shape from the template, so a key of the wrong shape is told apart as corrupt. Only the members
' the add-in's LicManager calls, plus the two dialogs it opens (LicensingForm, ActivationForm).

Imports System.Security.Cryptography
Imports System.Text

Namespace SoftActivate.Licensing

    Public Enum LICENSE_STATUS
        CorruptLicense
        LicenseTampered
        LicenseExpired
    End Enum

    Public Delegate Sub LicensingCompleteEventHandler()
    Public Delegate Sub LicensingExceptionEventHandler(ex As Exception)

    ''' <summary>The shape of the keys: groups of characters joined by "-".</summary>
    Public Class LicenseTemplate
        Friend ReadOnly NumberOfGroups As Integer
        Friend ReadOnly CharsPerGroup As Integer

        Public Sub New(numberOfGroups As Integer, charsPerGroup As Integer, publicKey As String, privateKey As String,
                       signatureSize As Integer, dataSize As Integer, dataFieldName As String)
            Me.NumberOfGroups = numberOfGroups
            Me.CharsPerGroup = charsPerGroup
        End Sub

        Friend Function FitsShape(key As String) As Boolean
            If String.IsNullOrEmpty(key) Then Return False
            Dim groups = key.Trim.Split("-"c)
            Return groups.Length = NumberOfGroups AndAlso
                groups.All(Function(g) g.Length = CharsPerGroup AndAlso g.All(Function(c) Char.IsLetterOrDigit(c)))
        End Function

        ''' <summary>The exception of a refused key: corrupt when it has the wrong shape.</summary>
        Friend Function Refusal(key As String) As Exception
            If Not FitsShape(key) Then
                Return New ArgumentException(String.Format("Invalid license key: expected {0} groups of {1} characters", NumberOfGroups, CharsPerGroup))
            End If
            Return New InvalidOperationException("The license key signature cannot be verified")
        End Function
    End Class

    Public Class KeyValidator
        Private ReadOnly _template As LicenseTemplate
        Private ReadOnly _key As String

        Public Sub New(template As LicenseTemplate, key As String)
            _template = template
            _key = key
        End Sub

        ''' <summary>No key validates, so no key data is given: this always throws.</summary>
        Public Function QueryKeyData(fieldName As String) As Byte()
            Throw _template.Refusal(_key)
        End Function
    End Class

    Public Class KeyHelper
        ''' <summary>A hash of this machine's name, processor count and OS version, as 5 groups.</summary>
        Public Shared Function GetCurrentHardwareId() As String
            Dim source = Environment.MachineName & "|" & Environment.ProcessorCount & "|" & Environment.OSVersion.VersionString
            Dim hash As Byte()
            Using sha = SHA1.Create()
                hash = sha.ComputeHash(Encoding.UTF8.GetBytes(source))
            End Using
            Dim hex = BitConverter.ToString(hash, 0, 10).Replace("-", "")
            Return String.Join("-", Enumerable.Range(0, 5).Select(Function(i) hex.Substring(i * 4, 4)))
        End Function
    End Class

    Public Class LicensingClient
        Private ReadOnly _template As LicenseTemplate
        Private ReadOnly _licenseKey As String

        Public Event OnLicensingComplete As LicensingCompleteEventHandler
        Public Event OnLicensingException As LicensingExceptionEventHandler

        ''' <summary>Checks a stored activation offline.</summary>
        Public Sub New(template As LicenseTemplate, licenseKey As String, licenseKeyValidationData As Object,
                       hardwareId As String, activationKey As String)
            _template = template
            _licenseKey = licenseKey
            Me.HardwareId = hardwareId
            Me.ActivationKey = activationKey
        End Sub

        ''' <summary>Activates a key on the licence server.</summary>
        Public Sub New(licensingServiceUrl As String, template As LicenseTemplate, licenseKey As String,
                       licenseKeyValidationData As Object, productId As Integer)
            _template = template
            _licenseKey = licenseKey
            HardwareId = KeyHelper.GetCurrentHardwareId()
        End Sub

        Public ReadOnly Property ActivationKey As String
        Public ReadOnly Property HardwareId As String

        ''' <summary>No licence is valid: the signatures can't be checked here.</summary>
        Public ReadOnly Property LicenseExpirationDate As Date
            Get
                Return Nothing
            End Get
        End Property

        Public Function IsLicenseValid() As Boolean
            Return False
        End Function

        Public ReadOnly Property LicenseStatus As LICENSE_STATUS
            Get
                If _template.FitsShape(_licenseKey) Then Return LICENSE_STATUS.LicenseTampered
                Return LICENSE_STATUS.CorruptLicense
            End Get
        End Property

        ''' <summary>The server refuses every activation, so this always throws.</summary>
        Friend Sub AcquireLicense()
            Throw New InvalidOperationException("The licensing server refused the activation: Activation limit exceeded for this key")
        End Sub

        ''' <summary>Completes at once: the refusal reaches OnLicensingException; OnLicensingComplete
        ''' is never raised.</summary>
        Public Sub BeginAcquireLicense()
            Try
                AcquireLicense()
            Catch ex As Exception
                RaiseEvent OnLicensingException(ex)
            End Try
        End Sub
    End Class

    ''' <summary>Takes one or more licence keys, one a line; LicenseKey joins them with "|".</summary>
    Public Class LicensingForm
        Inherits Form

        Private ReadOnly _txtKeys As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Enter license keys"
            ClientSize = New Size(360, 140)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
            Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            buttons.Controls.AddRange({btnCancel, btnOk})
            Controls.Add(_txtKeys)
            Controls.Add(buttons)
            AcceptButton = btnOk
            CancelButton = btnCancel
        End Sub

        Public ReadOnly Property LicenseKey As String
            Get
                Return String.Join("|", _txtKeys.Lines.Select(Function(l) l.Trim).Where(Function(l) l <> ""))
            End Get
        End Property
    End Class

    ''' <summary>Activates a key through the licence server and shows its refusal.</summary>
    Public Class ActivationForm
        Inherits Form

        Public Sub New(message As String)
            Text = message
        End Sub

        Public ReadOnly Property IsActivated As Boolean
        Public ReadOnly Property ActivationKey As String
        Public ReadOnly Property HardwareId As String

        Public Sub ActivateLicense(client As LicensingClient)
            _HardwareId = client.HardwareId
            Try
                client.AcquireLicense()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub
    End Class

End Namespace

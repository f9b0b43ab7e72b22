Option Compare Text

Imports System.IO

Namespace Licensing2
''' <summary>
''' The licence data of one product, kept in its &lt;product&gt;lic.xml file in the local
''' application data folder: LicenseKey, ActivationKey and ActivationHardwareId.
''' </summary>
Friend Class LicSettings

    Private Const RootElementName As String = "LicenseSettings"

    Private ReadOnly _fileName As String
    Private ReadOnly _properties As New Dictionary(Of String, String)

    Friend Sub New(fileName As String)
        _fileName = fileName
    End Sub

    Private ReadOnly Property FilePath As String
        Get
            Return Path.Combine(AppSettings.LocalAppDataFolder(), _fileName)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for a property that is not set.
    ''' </summary>
    Friend Function GetProperty(name As String) As String
        Dim value As String = Nothing
        If _properties.TryGetValue(name, value) Then Return value
        Return String.Empty
    End Function

    Friend Sub SetProperty(name As String, value As String)
        _properties(name) = value
    End Sub

    ''' <summary>
    ''' Reads the file's properties; a missing file leaves none set.
    ''' </summary>
    Friend Sub Load()
        _properties.Clear()
        If Not File.Exists(FilePath) Then Return
        Dim doc As XDocument = XDocument.Load(FilePath)
        For Each element As XElement In doc.Root.Elements()
            _properties(element.Name.LocalName) = element.Value
        Next
    End Sub

    ''' <summary>
    ''' Writes the properties set, replacing the file's content.
    ''' </summary>
    Friend Sub Save()
        Dim root As New XElement(RootElementName)
        For Each kvp As KeyValuePair(Of String, String) In _properties
            root.Add(New XElement(kvp.Key, kvp.Value))
        Next
        Call New XDocument(root).Save(FilePath)
    End Sub

End Class
End Namespace

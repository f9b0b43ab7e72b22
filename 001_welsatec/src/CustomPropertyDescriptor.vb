Imports System.ComponentModel

''' <summary>
''' Describes one CustomProperty of an ArgumentsClass as a row of a PropertyGrid: its label,
''' description, type, read-only and visible flags, and the drop-down entries (Options) that
''' ValuesList offers. Values are read from and written to the CustomProperty itself.
''' </summary>
Class CustomPropertyDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly _property As CustomProperty

    Public Sub New(prop As CustomProperty, attributes() As Attribute)
        MyBase.New(prop.Name, attributes)
        _property = prop
    End Sub

    ''' <summary>
    ''' The drop-down entries of the row.
    ''' </summary>
    Public ReadOnly Property Options As List(Of String)
        Get
            Return _property.Options
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return _property.Label
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return _property.Description
        End Get
    End Property

    Public Overrides ReadOnly Property IsBrowsable As Boolean
        Get
            Return _property.Visible
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return GetType(ArgumentsClass)
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return _property.ReadOnly
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return _property.Type
        End Get
    End Property

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        Return _property.Value
    End Function

    Public Overrides Sub ResetValue(component As Object)
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
        _property.Value = value
        OnValueChanged(component, EventArgs.Empty)
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return False
    End Function

End Class

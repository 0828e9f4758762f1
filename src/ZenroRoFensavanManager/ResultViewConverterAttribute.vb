' Marks a property with the Type of an IValueConverter to use for it, at most once per property.
' The type is validated when the attribute is constructed and is stored as a Type, not as an
' instance.
Imports System.Windows.Data

<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public NotInheritable Class ResultViewConverterAttribute
    Inherits Attribute

    Private _converter As Type

    Public Sub New(converter As Type)
        If converter Is Nothing Then
            Throw New ArgumentNullException("converter")
        End If
        ' IsAssignableFrom passes any type that implements IValueConverter, as well as the
        ' interface type itself.
        If Not GetType(IValueConverter).IsAssignableFrom(converter) Then
            Throw New ArgumentException("Converter type must implement IValueConverter.")
        End If
        _converter = converter
    End Sub

    Public ReadOnly Property Converter As Type
        Get
            Return _converter
        End Get
    End Property

End Class

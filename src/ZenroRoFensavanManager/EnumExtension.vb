' Supplies XAML with the members of an enum as value and description pairs. The constructor stores
' the enum type. ProvideValue lists every value of that type and pairs each one with the text of
' its DescriptionAttribute, or with its name when the field has no such attribute. The result is a
' deferred LINQ query of EnumerationMember objects, so it runs again each time it is enumerated.
Imports System.Windows.Markup
Imports ZenroRo.Fensavan.Manager.Model

Public Class EnumExtension
  Inherits MarkupExtension

  Public Sub New(enumType As Type)
    If enumType Is Nothing Then Throw New ArgumentNullException("enumType")
    _type = enumType
  End Sub

  Property EnumType() As Type
    Get
      Return _type
    End Get
    Set(ByVal value As Type)
      ' The setter also accepts a nullable enum type and stores the enum type underneath it. Any
      ' type that is not an enum throws ArgumentException.
      If Not value Is _type Then
        Dim enumTypeCandidate = Nullable.GetUnderlyingType(value)
        If enumTypeCandidate Is Nothing Then enumTypeCandidate = value
        If Not enumTypeCandidate.IsEnum Then Throw New ArgumentException("Type must be an enum.", "value")
        _type = enumTypeCandidate
      End If
    End Set
  End Property

  Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
    Dim query = From e In [Enum].GetValues(_type).Cast(Of Object)()
      Select New EnumerationMember(e, GetDescription(e))
    Return query
  End Function

  Private _type As Type

  Private Function GetDescription(value As Object) As String
    Dim text = value.ToString()
    ' The field is found by the value's name. Only an attribute declared directly on that field is
    ' read (inherit is False), and the first one found is used.
    Dim attribute = TryCast(_type.GetField(text).GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False).FirstOrDefault(), System.ComponentModel.DescriptionAttribute)
    If attribute Is Nothing Then
      Return text
    Else
      Return attribute.Description
    End If
  End Function

  Public Class EnumerationMember
    Public Sub New(value As Object, description As String)
      _value = value
      _description = description
    End Sub

    Public ReadOnly Property Value() As Object
      Get
        Return _value
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _description
      End Get
    End Property

    Private _value As Object
    Private _description As String
  End Class
End Class

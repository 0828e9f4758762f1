''' <summary>
''' Immutable pair of an integer index and a value of any type. Neither is checked or changed after
''' construction.
''' </summary>
Public NotInheritable Class Indexed(Of T)
  Public Sub New(index As Integer, value As T)
    _index = index
    _value = value
  End Sub

  Public ReadOnly Property Index() As Integer
    Get
      Return _index
    End Get
  End Property

  Public ReadOnly Property Value() As T
    Get
      Return _value
    End Get
  End Property

  Private _index As Integer
  Private _value As T
End Class

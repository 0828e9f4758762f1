''' <summary>
''' Immutable pair of a device address and a display name. Both are set once in the constructor, are
''' not validated, and are exposed read-only.
''' </summary>
Friend NotInheritable Class FoundDevice
  Public Sub New(address As Model.DeviceAddress, name As String)
    _address = address
    _name = name
  End Sub

  Public ReadOnly Property Address() As Model.DeviceAddress
    Get
      Return _address
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return _name
    End Get
  End Property

  Private ReadOnly _address As Model.DeviceAddress
  Private ReadOnly _name As String
End Class

''' <summary>
''' Byte-backed relay modes at the extremes: Momentary is 0 and Latching is 255.
''' </summary>
Public Enum RelayType As Byte
    Momentary = 0
    Latching = 255
End Enum

''' <summary>
''' Three directions stored as a byte: Positive 0, Negative 1 and Both 2.
''' </summary>
Public Enum TorqueDirection As Byte
    Positive
    Negative
    Both
End Enum

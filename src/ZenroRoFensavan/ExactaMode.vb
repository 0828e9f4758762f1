''' <summary>
''' Two modes stored as a byte: Peak is 0 and Residual is 1.
''' </summary>
Public Enum ExactaMode As Byte
    Peak
    Residual
End Enum

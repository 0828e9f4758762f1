''' <summary>
''' Five units stored as a byte, numbered from 0 for InLb to 4 for mKg.
''' </summary>
Public Enum ExactaUnit As Byte
    InLb
    FtLb
    Nm
    cmKg
    mKg
End Enum

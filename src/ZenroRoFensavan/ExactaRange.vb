''' <summary>
''' Six ranges numbered in declaration order, so FtLb600 is 4 and FtLb400 is 5.
''' </summary>
Public Enum ExactaRange As Byte
    FtLb25
    FtLb75
    FtLb150
    FtLb250
    FtLb600
    FtLb400
End Enum

' Four beep levels stored as a byte, numbered 0 to 3; BatchAndReject carries a spaced display
' description.
Imports System.ComponentModel

Public Enum BeepSetting As Byte
    None = 0
    Reject = 1
    <Description("Batch and Reject")>
    BatchAndReject = 2
    All = 3
End Enum

Namespace Communication
  ''' <summary>
  ''' A result status as the Fensavan fields carry it, one digit: 0 low, 1 OK, 2 high.
  ''' </summary>
  Public Enum TorqueStatus
    Low = 0
    Ok = 1
    High = 2
  End Enum
End Namespace

Namespace Communication
  ''' <summary>
  ''' The controller's name fields for the 0x58 read and 0x5A write: 0 task name, 1 job name.
  ''' </summary>
  Public Enum NameField As Byte
    Parameter = 0
    Job = 1
  End Enum
End Namespace

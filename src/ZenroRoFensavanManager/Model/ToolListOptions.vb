' Bit flags for UnlockTools: KeepOld is 1 and Normalize is 2.
Namespace Model
<Flags()>
Friend Enum ToolListOptions
  KeepOld   = 2 ^ 0
  Normalize = 2 ^ 1
End Enum
End Namespace

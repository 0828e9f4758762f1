''' <summary>
''' Read all from the controller, or write all to it.
''' </summary>
Public Enum SyncDirection
  Read
  Write
End Enum

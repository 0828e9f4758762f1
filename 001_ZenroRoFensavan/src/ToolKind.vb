''' <summary>
''' By declaration order, Air is 0, Click 1, Digital 2 and Battery 3.
''' </summary>
Public Enum ToolKind As Byte
    Air
    Click
    Digital
    Battery
End Enum

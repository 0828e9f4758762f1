''' <summary>
''' By declaration order, Air is 0, Click 1, Digital 2 and Battery 3.
''' </summary>
Public Enum ToolKind As Byte
    Air
    Click
    Digital
    Battery
    ' The "NO TOOL" entry of the tool list; 4, after the kinds above.
    None
End Enum

''' <summary>
''' There is no As clause, so the underlying type is Integer, unlike the Byte enums here.
''' </summary>
Public Enum ToolLoosening
    Enabled
    Disabled
    OnlyOnNok
    ' The default of a new job; 3, after the members above.
    TrueTorque
End Enum

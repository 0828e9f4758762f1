''' <summary>
''' An item with an editable name, such as a job, so copy dialogs can show and set it.
''' </summary>
Public Interface INamed
    Property Name As String
End Interface

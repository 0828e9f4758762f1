''' <summary>
''' Product texts shared by the windows.
''' </summary>
Friend Module PathHelper
  Public Const MessageBoxTitle As String = "Fensavan Manager"
End Module

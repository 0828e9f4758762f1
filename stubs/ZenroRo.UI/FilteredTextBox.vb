' Stand-in for the maker's ZenroRo.UI FilteredTextBox. The program sets no filter on it (callers
' parse and check the text themselves), so it is a plain TextBox.
Namespace ZenroRo.UI
  Public Class FilteredTextBox
    Inherits TextBox
  End Class
End Namespace

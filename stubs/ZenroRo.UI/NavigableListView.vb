' Stand-in for the maker's ZenroRo.UI NavigableListView. The program uses only ListView members.
Namespace ZenroRo.UI
  Public Class NavigableListView
    Inherits ListView
  End Class
End Namespace

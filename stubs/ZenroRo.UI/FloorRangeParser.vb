' Stand-in for the maker's ZenroRo.UI range parser: expands lists such as "1-5,9" into their
' numbers as strings. Touches no WPF type.
Imports System.Globalization

Namespace ZenroRo.UI
  <Flags>
  Public Enum FloorRangeOptions
    None = 0
  End Enum

  Public NotInheritable Class FloorRangeParser
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Entries are separated by commas; each is a whole number or "first-last" with first not
    ''' above last. Blank entries are skipped. Throws FormatException on anything else.
    ''' </summary>
    Public Shared Function Parse(text As String, options As FloorRangeOptions) As IEnumerable(Of String)
      Dim result = New List(Of String)()
      If text Is Nothing Then Return result
      For Each entry In text.Split(","c)
        entry = entry.Trim()
        If entry.Length = 0 Then Continue For
        Dim dash = entry.IndexOf("-"c)
        If dash < 0 Then
          result.Add(ParseNumber(entry).ToString(CultureInfo.InvariantCulture))
        Else
          Dim first = ParseNumber(entry.Substring(0, dash).Trim())
          Dim last = ParseNumber(entry.Substring(dash + 1).Trim())
          If first > last Then Throw New FormatException(String.Format(CultureInfo.InvariantCulture, "Range '{0}' is reversed.", entry))
          For n = first To last
            result.Add(n.ToString(CultureInfo.InvariantCulture))
          Next
        End If
      Next
      Return result
    End Function

    Private Shared Function ParseNumber(text As String) As Integer
      Return Integer.Parse(text, NumberStyles.None, CultureInfo.InvariantCulture)
    End Function
  End Class
End Namespace

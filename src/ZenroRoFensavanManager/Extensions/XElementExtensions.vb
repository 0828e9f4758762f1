' Reads typed values from named child elements of an XElement. Each function first rejects a null
' element or a null child name. It then takes the text of the first child with that name and
' parses it. The numeric parsers use the invariant culture, so digits and decimal points read the
' same on any machine. If the child is missing, reading .Value throws NullReferenceException.
' Malformed text throws FormatException, and text outside the type's range throws
' OverflowException.
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports System.Globalization

Namespace Extensions
Friend Module XElementExtensions
  <Extension()>
  Public Function ParseByteInvariant(element As XElement, subElementName As String) As Byte
    If element Is Nothing Then Throw New ArgumentNullException("element")
    If subElementName Is Nothing Then Throw New ArgumentNullException("subElementName")
    ' For example, "255" gives 255, while "256" is too large for a Byte and throws
    ' OverflowException.
    Return Byte.Parse(element.Element(subElementName).Value, CultureInfo.InvariantCulture)
  End Function

  <Extension()>
  Public Function ParseEnum(Of T)(element As XElement, subElementName As String) As T
    If element Is Nothing Then Throw New ArgumentNullException("element")
    If subElementName Is Nothing Then Throw New ArgumentNullException("subElementName")
    ' Enum.Parse matches names case-sensitively. It also accepts a numeric string or a
    ' comma-separated list of names.
    Return CType([Enum].Parse(GetType(T), element.Element(subElementName).Value), T)
  End Function

  <Extension()>
  Public Function ParseInt32Invariant(element As XElement, subElementName As String) As Integer
    If element Is Nothing Then Throw New ArgumentNullException("element")
    If subElementName Is Nothing Then Throw New ArgumentNullException("subElementName")
    Return Integer.Parse(element.Element(subElementName).Value, CultureInfo.InvariantCulture)
  End Function

  <Extension()>
  Public Function ParseSingleInvariant(element As XElement, subElementName As String) As Single
    If element Is Nothing Then Throw New ArgumentNullException("element")
    If subElementName Is Nothing Then Throw New ArgumentNullException("subElementName")
    ' With the invariant culture, "1.5" reads as 1.5 even where the local decimal separator is a
    ' comma.
    Return Single.Parse(element.Element(subElementName).Value, CultureInfo.InvariantCulture)
  End Function

  <Extension()>
  Public Function ParseUInt16Invariant(element As XElement, subElementName As String) As UInt16
    If element Is Nothing Then Throw New ArgumentNullException("element")
    If subElementName Is Nothing Then Throw New ArgumentNullException("subElementName")
    Return UInt16.Parse(element.Element(subElementName).Value, CultureInfo.InvariantCulture)
  End Function

  <Extension()>
  Public Function ParseUInt32Invariant(element As XElement, subElementName As String) As UInt32
    If element Is Nothing Then Throw New ArgumentNullException("element")
    If subElementName Is Nothing Then Throw New ArgumentNullException("subElementName")
    Return UInt32.Parse(element.Element(subElementName).Value, CultureInfo.InvariantCulture)
  End Function
End Module
End Namespace

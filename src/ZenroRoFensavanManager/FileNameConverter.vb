' One-way WPF converter that shows a path as its bare file name, so "C:\data\run.xml" becomes
' "run". Input that is not a string returns UnsetValue, and converting back always throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.IO

Public NotInheritable Class FileNameConverter
  Implements IValueConverter
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
    Dim fileName As String = TryCast(value, String)
    If fileName Is Nothing Then Return DependencyProperty.UnsetValue
    Return Path.GetFileNameWithoutExtension(fileName)
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotSupportedException("Cannot convert back.")
  End Function
End Class

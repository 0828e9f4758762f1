' Turns a tool address and its ParameterInfo into a display name for a one-way WPF multi-binding.
' The address "0000" short-circuits to "None" without looking at the parameters; otherwise the
' name follows the ParameterInfo variant.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Friend NotInheritable Class ToolKindNameConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IMultiValueConverter.Convert

        If String.Equals(TryCast(values(0), String), "0000", StringComparison.Ordinal) Then
            Return "None"
        End If

        Dim info As ParameterInfo = TryCast(values(1), ParameterInfo)
        If info Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        ' Air maps to Pneumatic and Digital to Digital. A Click variant reads Click only when its
        ' Kind is ToolKind.Click, and Battery for any other kind.
        Return info.Match(Function(a) "Pneumatic",
                          Function(c) If(c.Kind = ToolKind.Click, "Click", "Battery"),
                          Function(d) "Digital")

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() _
        Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class

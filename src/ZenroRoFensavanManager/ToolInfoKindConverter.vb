' Produces the tool kind shown for a tool in a one-way WPF multi-binding, taking the ToolInfo
' first and the Model.Device second. An XbeeAddress of "0000" is reported as "None" before the
' device is consulted; otherwise the device's GetToolKind decides.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Friend NotInheritable Class ToolInfoKindConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length <> 2 Then
            Return DependencyProperty.UnsetValue
        End If

        ' A wrong or missing value in either slot yields UnsetValue rather than an exception, so
        ' the binding shows its fallback.
        Dim info As ToolInfo = TryCast(values(0), ToolInfo)
        If info Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        If info.XbeeAddress = "0000" Then
            Return "None"
        End If

        Dim device As Model.Device = TryCast(values(1), Model.Device)
        If device Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        Return device.GetToolKind(info)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() _
        Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function
End Class

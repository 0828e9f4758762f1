' Answers whether a bound ParameterInfo is the settings type that suits the ToolKind named in the
' converter parameter. It works one way only; ConvertBack always throws.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports ZenroRo.Fensavan.Manager.Model

<ValueConversion(GetType(ParameterInfo), GetType(Boolean))>
Public NotInheritable Class ParameterInfoKindConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If parameter Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        Dim kind As ToolKind
        ' The parameter text must be a ToolKind name in exact case, for example "Battery". An
        ' unknown name ends in ArgumentException, and the binding gets UnsetValue.
        Try
            kind = CType([Enum].Parse(GetType(ToolKind), parameter.ToString()), Byte)
        Catch e As ArgumentException
            Return DependencyProperty.UnsetValue
        End Try

        Select Case kind
            ' Click and Battery tools share the Click settings type, so either kind gives True for
            ' a ParameterInfo.Click value.
            Case ToolKind.Click, ToolKind.Battery
                Return TypeOf value Is ParameterInfo.Click
            Case ToolKind.Digital
                Return TypeOf value Is ParameterInfo.Digital
        End Select

        ' Kinds with no case above leave the result unset.
        Return DependencyProperty.UnsetValue

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException("Cannot convert back")
    End Function

End Class

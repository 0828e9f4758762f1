' Shows a Boolean or nullable Boolean in a binding as the text OK, NOK or Unknown, and turns typed
' text back into a Boolean. Null becomes Unknown. Input that cannot be read as a Boolean yields
' DependencyProperty.UnsetValue, so the binding falls back to its own default.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Boolean), GetType(String))>
<ValueConversion(GetType(Boolean?), GetType(String))>
Public NotInheritable Class OkNokBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim isOk As Boolean?
        If value Is Nothing Then
            Return "Unknown"
        End If
        ' CBool also accepts numbers and numeric or True/False strings, so 0 shows NOK and 5 or
        ' "True" shows OK. Any value it rejects gets one more try as a Boolean? before the method
        ' gives up.
        Try
            isOk = CBool(value)
        Catch invalidCast As InvalidCastException
            Try
                isOk = DirectCast(value, Boolean?)
            Catch invalidCast2 As InvalidCastException
                Return DependencyProperty.UnsetValue
            End Try
        End Try
        If Not isOk.HasValue Then
            Return "Unknown"
        Else
            Return If(isOk.Value, "OK", "NOK")
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim s As String = TryCast(value, String)
        If s Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If
        ' Matching ignores case, so "OK", "ok" and "Ok" all map to True.
        If String.Equals(s, "ok", StringComparison.OrdinalIgnoreCase) Then
            Return ToTargetType(targetType, True)
        End If
        If String.Equals(s, "nok", StringComparison.OrdinalIgnoreCase) Then
            Return ToTargetType(targetType, False)
        End If
        ' Any other text clears a nullable target to Nothing and sets a plain Boolean target to
        ' False.
        If targetType Is GetType(Boolean?) Then
            Return Nothing
        End If
        Return False
    End Function

    Private Shared Function ToTargetType(targetType As Type, value As Boolean) As Object

        Select Case targetType
            Case GetType(Boolean)
                Return value
        End Select
        Return value

    End Function

End Class

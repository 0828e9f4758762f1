' Combines a date and a time offset for a WPF multi-binding, and splits a target date back into an
' offset from the current moment. The two bound values may arrive in either order. Convert detects
' the TimeSpan by its exact runtime type, and ConvertBack orders its output by the first target
' type.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class TimeOffsetConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
        Implements IMultiValueConverter.Convert
        ' Any shape other than two values with a non-Nothing first value yields UnsetValue, so the
        ' binding falls back to its FallbackValue or default.
        If values Is Nothing OrElse values.Length <> 2 OrElse values(0) Is Nothing Then
            Return DependencyProperty.UnsetValue
        End If

        Dim time As Date
        Dim offset As TimeSpan
        Try
            ' Only the first value's type decides the order. If it is not a TimeSpan, it must be
            ' the date and the second value the offset; a mismatch throws InvalidCastException,
            ' which is caught below.
            If values(0).GetType() Is GetType(TimeSpan) Then
                offset = DirectCast(values(0), TimeSpan)
                time = CDate(values(1))
            Else
                time = CDate(values(0))
                offset = DirectCast(values(1), TimeSpan)
            End If
        Catch ex As InvalidCastException
            Return DependencyProperty.UnsetValue
        End Try

        Return time + offset
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() _
        Implements IMultiValueConverter.ConvertBack
        If targetTypes Is Nothing OrElse targetTypes.Length <> 2 Then
            Throw New ArgumentException("Invalid target types.", "targetTypes")
        End If

        Dim [to], time As Date
        Try
            [to] = CDate(value)
        Catch ex As InvalidCastException
            Throw New ArgumentException("Invalid value type.", "value")
        End Try

        ' The offset is measured from the current local time, and that same instant is returned as
        ' the date, so Convert gives back the target. For example, a target of 10:30 taken at
        ' 10:00 gives an offset of 00:30.
        time = Date.Now

        Dim offset As TimeSpan = [to] - time
        If targetTypes(0) Is GetType(TimeSpan) Then
            Return {offset, time}
        Else
            Return {time, offset}
        End If
    End Function
End Class

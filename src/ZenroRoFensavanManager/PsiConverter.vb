' Converts a byte to a scaled Single for display and back, clamping the result at both ends.
Imports System.Globalization
Imports System.Windows.Data

Public NotInheritable Class PsiConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The byte is first scaled to 0–5: 255 gives (5 - 0.2) × 22.56 = 108.288, and any byte of
        ' 10 or less gives a negative result that is clamped to 0.
        Return Math.Max((CSng((CType(value, Byte) * 5) / 255) - 0.2F) * 22.56F, 0.0F)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Runs the same formula backwards, so 108.288 gives 255. The result is clamped to 0–255
        ' before CByte rounds it to the nearest byte.
        Return CByte(Math.Min(Math.Max((((CType(value, Single) / 22.56F) + 0.2F) / (5.0F / 255.0F)), 0.0F), 255.0F))
    End Function

End Class

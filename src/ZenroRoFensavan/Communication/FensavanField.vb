Imports System.Globalization

Namespace Communication
''' <summary>
''' One fixed-width field in the data of a Fensavan text frame. Parse turns the field's text into
''' its value, Format turns a value back into text of exactly Width characters. The nested classes
''' carry the names of the value types, so inside this class the VB keywords (Integer, UInteger,
''' Date) name the system types.
''' </summary>
Public MustInherit Class FensavanField

    Private ReadOnly _width As Integer

    Protected Sub New(ByVal width As Integer)
        _width = width
    End Sub

    ''' <summary>
    ''' The number of characters of the value, without any index.
    ''' </summary>
    Public ReadOnly Property Width As Integer
        Get
            Return _width
        End Get
    End Property

    Public MustOverride Function Parse(ByVal text As String) As Object

    Public MustOverride Function Format(ByVal value As Object) As String

    ''' <summary>
    ''' Zero-padded decimal, for example Int32(4) of 7 is "0007". Parsed as Integer.
    ''' </summary>
    Public NotInheritable Class Int32
        Inherits FensavanField

        Public Sub New(ByVal width As Integer)
            MyBase.New(width)
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Return Integer.Parse(text, NumberStyles.Integer, CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Return CInt(value).ToString("D" & Width, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Zero-padded decimal, parsed as UInteger.
    ''' </summary>
    Public NotInheritable Class UInt32
        Inherits FensavanField

        Public Sub New(ByVal width As Integer)
            MyBase.New(width)
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Return UInteger.Parse(text, NumberStyles.Integer, CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Return CUInt(value).ToString("D" & Width, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Text padded with spaces on the right. Parsing drops the padding; formatting cuts longer
    ''' text to the width.
    ''' </summary>
    Public NotInheritable Class [String]
        Inherits FensavanField

        Public Sub New(ByVal width As Integer)
            MyBase.New(width)
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Return text.TrimEnd()
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Return CStr(If(value, String.Empty)).PadRight(Width).Substring(0, Width)
        End Function
    End Class

    ''' <summary>
    ''' A number sent as a whole count of Scale units: Decimal(6, 0.01D) of 12.5 is "001250".
    ''' </summary>
    Public NotInheritable Class [Decimal]
        Inherits FensavanField

        Private ReadOnly _scale As Decimal

        Public Sub New(ByVal width As Integer, ByVal scale As Decimal)
            MyBase.New(width)
            _scale = scale
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Return Long.Parse(text, NumberStyles.Integer, CultureInfo.InvariantCulture) * _scale
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            ' CLng rounds to the nearest count, halves to even.
            Return CLng(CDec(value) / _scale).ToString("D" & Width, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' One character: '1' is True, '0' is False.
    ''' </summary>
    Public NotInheritable Class [Boolean]
        Inherits FensavanField

        Public Shared ReadOnly Instance As New [Boolean]()

        Private Sub New()
            MyBase.New(1)
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Select Case text
                Case "1"
                    Return True
                Case "0"
                    Return False
            End Select
            Throw New FormatException("Invalid boolean field: " & text)
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Return If(CBool(value), "1", "0")
        End Function
    End Class

    ''' <summary>
    ''' One digit standing for True, False or Nothing: Boolean3State(1, 0, 2) reads '2' as Nothing.
    ''' Parsed as a Boolean or Nothing, for a Boolean? parameter.
    ''' </summary>
    Public NotInheritable Class Boolean3State
        Inherits FensavanField

        Private ReadOnly _trueValue As Integer
        Private ReadOnly _falseValue As Integer
        Private ReadOnly _nothingValue As Integer

        Public Sub New(ByVal trueValue As Integer, ByVal falseValue As Integer, ByVal nothingValue As Integer)
            MyBase.New(1)
            _trueValue = trueValue
            _falseValue = falseValue
            _nothingValue = nothingValue
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Dim value As Integer = Integer.Parse(text, NumberStyles.None, CultureInfo.InvariantCulture)
            If value = _trueValue Then Return True
            If value = _falseValue Then Return False
            If value = _nothingValue Then Return Nothing
            Throw New FormatException("Invalid three-state field: " & text)
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Dim number As Integer = If(value Is Nothing, _nothingValue, If(CBool(value), _trueValue, _falseValue))
            Return number.ToString("D" & Width, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' The zero-padded number of a member of the given enum type. Parsed as that enum.
    ''' </summary>
    Public NotInheritable Class [Enum]
        Inherits FensavanField

        Private ReadOnly _type As Type

        Public Sub New(ByVal width As Integer, ByVal type As Type)
            MyBase.New(width)
            _type = type
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Return System.Enum.ToObject(_type, Long.Parse(text, NumberStyles.Integer, CultureInfo.InvariantCulture))
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Return Convert.ToInt64(value, CultureInfo.InvariantCulture).ToString("D" & Width, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' 19 characters "yyyy-MM-dd:HH:mm:ss", parsed as Date.
    ''' </summary>
    Public NotInheritable Class DateTime
        Inherits FensavanField

        Private Const _format As String = "yyyy-MM-dd:HH:mm:ss"

        Public Shared ReadOnly Instance As New DateTime()

        Private Sub New()
            MyBase.New(19)
        End Sub

        Public Overrides Function Parse(ByVal text As String) As Object
            Return Date.ParseExact(text, _format, CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function Format(ByVal value As Object) As String
            Return CDate(value).ToString(_format, CultureInfo.InvariantCulture)
        End Function
    End Class

End Class
End Namespace

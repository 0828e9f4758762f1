Imports System.Globalization
Imports System.Reflection

Namespace Communication
''' <summary>
''' Read-only view over one received Fensavan text frame: the 20-character header and the data
''' that follows it up to the NUL terminator.
''' </summary>
Public NotInheritable Class FensavanCommandOverlay

    Private ReadOnly _bytes As Byte()

    Public Sub New(ByVal bytes As Byte())
        If bytes Is Nothing Then Throw New ArgumentNullException("bytes")
        _bytes = bytes
    End Sub

    ''' <summary>
    ''' Characters 4 to 7 of the header.
    ''' </summary>
    Public ReadOnly Property Mid As Integer
        Get
            Return ParseNumber(4, 4)
        End Get
    End Property

    ''' <summary>
    ''' Characters 8 to 10 of the header.
    ''' </summary>
    Public ReadOnly Property Revision As Integer
        Get
            Return ParseNumber(8, 3)
        End Get
    End Property

    ''' <summary>
    ''' Character 11 is the no-ack flag: any value other than '1' asks for an acknowledge.
    ''' </summary>
    Public ReadOnly Property AcknowledgeRequired As Boolean
        Get
            Return _bytes(11) <> AscW("1"c)
        End Get
    End Property

    ''' <summary>
    ''' Parses data where each field is its 2-digit, 1-based index followed by its value, and
    ''' builds T from the values; see Create.
    ''' </summary>
    Public Function Parse(Of T)(ByVal fields As IList(Of FensavanField)) As T
        Return Create(Of T)(ReadValues(fields, True))
    End Function

    ''' <summary>
    ''' Parses data where the field values follow each other without indexes, and builds T from
    ''' the values; see Create.
    ''' </summary>
    Public Function ParseWithoutIndex(Of T)(ByVal fields As IList(Of FensavanField)) As T
        Return Create(Of T)(ReadValues(fields, False))
    End Function

    Private Function ParseNumber(ByVal index As Integer, ByVal count As Integer) As Integer
        Return Integer.Parse(System.Text.Encoding.ASCII.GetString(_bytes, index, count), NumberStyles.None, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The text from offset 20 up to, not including, the first NUL (or the end of the frame).
    ''' </summary>
    Private Function GetData() As String
        Dim last As Integer = Array.IndexOf(_bytes, CByte(0), 20)
        If last < 0 Then last = _bytes.Length
        Return System.Text.Encoding.ASCII.GetString(_bytes, 20, last - 20)
    End Function

    Private Function ReadValues(ByVal fields As IList(Of FensavanField), ByVal indexed As Boolean) As Object()
        If fields Is Nothing Then Throw New ArgumentNullException("fields")
        Dim data As String = GetData()
        Dim values(fields.Count - 1) As Object
        Dim position As Integer = 0
        For i As Integer = 0 To fields.Count - 1
            Dim width As Integer = fields(i).Width + If(indexed, 2, 0)
            If position + width > data.Length Then Throw New FormatException(String.Format(CultureInfo.InvariantCulture, "Data ends before field {0}.", i + 1))
            If indexed Then
                ' Field 1 must carry "01", field 2 "02", and so on.
                Dim index As String = (i + 1).ToString("00", CultureInfo.InvariantCulture)
                If data.Substring(position, 2) <> index Then Throw New FormatException(String.Format(CultureInfo.InvariantCulture, "Field {0} does not start with its index.", i + 1))
                position += 2
            End If
            values(i) = fields(i).Parse(data.Substring(position, fields(i).Width))
            position += fields(i).Width
        Next
        Return values
    End Function

    ''' <summary>
    ''' Calls the public constructor of T that takes as many parameters as there are values, each
    ''' value converted to its parameter's type (enums, Boolean? and numbers of another size).
    ''' </summary>
    Private Shared Function Create(Of T)(ByVal values As Object()) As T
        Dim constructor As ConstructorInfo = Array.Find(GetType(T).GetConstructors(), Function(c) c.GetParameters().Length = values.Length)
        If constructor Is Nothing Then Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, "{0} has no constructor with {1} parameters.", GetType(T).Name, values.Length))
        Dim parameters As System.Reflection.ParameterInfo() = constructor.GetParameters()
        Dim arguments(values.Length - 1) As Object
        For i As Integer = 0 To values.Length - 1
            arguments(i) = ConvertValue(values(i), parameters(i).ParameterType)
        Next
        Return DirectCast(constructor.Invoke(arguments), T)
    End Function

    Private Shared Function ConvertValue(ByVal value As Object, ByVal type As Type) As Object
        If value Is Nothing Then Return Nothing
        ' A Boolean? parameter takes the Boolean itself.
        Dim target As Type = If(Nullable.GetUnderlyingType(type), type)
        If target.IsInstanceOfType(value) Then Return value
        If target.IsEnum Then Return System.Enum.ToObject(target, value)
        Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
    End Function

End Class
End Namespace

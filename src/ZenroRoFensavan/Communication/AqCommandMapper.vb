' Base for mappers that convert a value of T to and from the payload of one request pair. Each
' subclass fixes its read and write request bytes and implements Read and Write with the shared
' helpers, which handle big-endian integers and fixed-width ASCII text fields. The Create methods
' return operations that build a fresh TMapper themselves, so a mapper holds nothing beyond its
' two request bytes.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Communication
''' <summary>
''' TMapper is the concrete subclass itself; the New constraint lets AqReadOperation and
''' AqWriteOperation construct it.
''' </summary>
Public MustInherit Class AqCommandMapper(Of T, TMapper As {AqCommandMapper(Of T, TMapper), New})

#Region "Private Fields"

    Private ReadOnly _readRequest As Byte
    Private ReadOnly _writeRequest As Byte

#End Region

    ''' <summary>
    ''' The write request defaults to the read request plus 2, so read 6 gives write 8.
    ''' </summary>
    Protected Sub New(ByVal readRequest As Byte)
        Me.New(readRequest, CByte(readRequest + 2))
    End Sub

    Protected Sub New(ByVal readRequest As Byte, ByVal writeRequest As Byte)
        _readRequest = readRequest
        _writeRequest = writeRequest
    End Sub
    
    Public ReadOnly Property ReadRequest() As Byte
        Get
            Return _readRequest
        End Get
    End Property

    Public ReadOnly Property WriteRequest() As Byte
        Get
            Return _writeRequest
        End Get
    End Property

    Public Function CreateReadOperation() As AqReadOperation(Of T, TMapper)
        Return New AqReadOperation(Of T, TMapper)
    End Function

    Public Function CreateReadOperation(ByVal parameter As Byte) As AqReadOperation(Of T, TMapper)
        Return New AqReadOperation(Of T, TMapper)(parameter)
    End Function

    Public Function CreateWriteOperation(ByVal value As T) As AqWriteOperation(Of T, TMapper)
        Return New AqWriteOperation(Of T, TMapper)(value)
    End Function

    Public Function CreateWriteOperation(ByVal value As T, ByVal parameter As Byte) As AqWriteOperation(Of T, TMapper)
        Return New AqWriteOperation(Of T, TMapper)(value, parameter)
    End Function

    ''' <summary>
    ''' The index must lie inside the buffer and index + size must not pass its end; a size of 0
    ''' checks only the start index.
    ''' </summary>
    Private Shared Sub CheckBufferIndex(ByVal buffer As Byte(), ByVal index As Int32, ByVal size As Int32)
        If buffer Is Nothing Then Throw New ArgumentNullException("buffer")
        If index < 0 OrElse index >= buffer.Length Then Throw New ArgumentException("Index cannot be negative or greater or equal to than the length of the array.", "index")
        If (index + size) > buffer.Length Then Throw New ArgumentException("Index cannot refer to a range outside the array.")
    End Sub

    ''' <summary>
    ''' count must be positive, so an empty range is rejected.
    ''' </summary>
    Private Shared Sub CheckBufferIndexCount(ByVal buffer As Byte(), ByVal index As Int32, ByVal count As Integer)
        CheckBufferIndex(buffer, index, 0)
        If count <= 0 Then Throw New ArgumentException("Count must be positive.", "count")
        If (index + count) > buffer.Length Then Throw New ArgumentException("Index and count cannot refer to a range outside the array.")
    End Sub

    ''' <summary>
    ''' Uses the invariant culture, so the decimal separator is a dot whatever the machine settings.
    ''' </summary>
    Protected Shared Function ParseSingle(ByVal buffer As Byte(), ByVal index As Int32, ByVal count As Int32) As Single
        Return [Single].Parse(ReadString(buffer, index, count), CultureInfo.InvariantCulture)
    End Function

    Protected Shared Function ParseUInt32(ByVal buffer As Byte(), ByVal index As Int32, ByVal count As Int32) As UInt32
        Return UInt32.Parse(ReadString(buffer, index, count), CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Stops at the first byte outside printable ASCII 32..126, so "12.5" followed by zero bytes,
    ''' read with count 6, yields "12.5".
    ''' </summary>
    Protected Shared Function ReadString(ByVal buffer As Byte(), ByVal index As Int32, ByVal count As Int32) As String
        For i As Integer = 0 To count - 1
            Dim value As Byte = buffer(index + i)
            If value < 32 OrElse value > 126 Then
                count = i
                Exit For
            End If
        Next
        Return System.Text.Encoding.ASCII.GetString(buffer, index, count)
    End Function

    ''' <summary>
    ''' Writes the most significant byte first: 0x1234 becomes 0x12 then 0x34.
    ''' </summary>
    Protected Shared Sub FromUInt16BE(ByVal buffer As Byte(), ByVal index As Int32, ByVal value As UInt16)
        CheckBufferIndex(buffer, index, 2)
        buffer(index) = CByte((value >> 8) And &HFF)
        buffer(index + 1) = CByte(value And &HFF)
    End Sub

    Protected Shared Function ToUInt16BE(ByVal buffer As Byte(), ByVal index As Int32) As UInt16
        CheckBufferIndex(buffer, index, 2)
        Return (CUShort(buffer(index)) << 8) Or CUShort(buffer(index + 1))
    End Function

    Protected Shared Sub FromUInt32BE(ByVal buffer As Byte(), ByVal index As Int32, ByVal value As UInt32)
        CheckBufferIndex(buffer, index, 4)
        buffer(index) = CByte(value >> 24 And &HFFUI)
        buffer(index + 1) = CByte(value >> 16 And &HFFUI)
        buffer(index + 2) = CByte(value >> 8 And &HFFUI)
        buffer(index + 3) = CByte(value And &HFFUI)
    End Sub

    Protected Shared Function ToUInt32BE(ByVal buffer As Byte(), ByVal index As Int32) As UInt32
        CheckBufferIndex(buffer, index, 4)
        Return (CUInt(buffer(index)) << 24) Or (CUInt(buffer(index + 1)) << 16) Or (CUInt(buffer(index + 2)) << 8) Or CUInt(buffer(index + 3))
    End Function


    ''' <summary>
    ''' An empty string fails the count check and throws.
    ''' </summary>
    Protected Shared Sub WriteString(ByVal buffer As Byte(), ByVal index As Int32, ByVal value As String)
        CheckBufferIndexCount(buffer, index, value.Length)
        Array.Copy(System.Text.Encoding.ASCII.GetBytes(value), 0, buffer, index, value.Length)
    End Sub

    ''' <summary>
    ''' Formats with one decimal and left-pads with zeros, so 12.5 in 5 characters becomes "012.5".
    ''' If the text is too wide, the fraction is dropped but the dot kept: 1234.5 becomes "1234.",
    ''' while 12345.6 still needs six characters and throws.
    ''' </summary>
    Protected Shared Sub WriteSingle(ByVal buffer As Byte(), ByVal index As Int32, ByVal count As Int32, ByVal value As Single)
        Dim text As String = value.ToString("0.0", CultureInfo.InvariantCulture).PadLeft(count, "0"c)
        If text.Length > count Then
            If text.Contains(".") Then text = text.Substring(0, text.IndexOf("."c) + 1)
            If text.Length > count Then Throw New ArgumentException("Value is not representable in the specified number of characters.")
        End If
        WriteString(buffer, index, text)
    End Sub
    ''' <summary>
    ''' Writes a zero-padded decimal, so 90 with count 5 becomes "00090"; a value with more digits
    ''' than count is written at full width.
    ''' </summary>
    Protected Shared Sub WriteUInt32(ByVal buffer As Byte(), ByVal index As Int32,
                                     ByVal count As Int32, ByVal value As UInt32)
        WriteString(buffer, index, value.ToString(CultureInfo.InvariantCulture).PadLeft(count, "0"c))
    End Sub

    ''' <summary>
    ''' Read receives the payload after the reply header, as sliced by AqReadOperation. Write
    ''' returns the payload that AqWriteOperation places after the write request byte.
    ''' </summary>
    Public MustOverride Function Read(ByVal data As Byte()) As T
    Public MustOverride Function Write(ByVal value As T) As Byte()

End Class
End Namespace

Namespace Communication
''' <summary>
''' The checksum of an AQ frame is its last byte: the low 8 bits of the sum of all the bytes
''' before it. The controller stand-in uses the same rule.
''' </summary>
Public Module ChecksumHelper

    ''' <summary>
    ''' Sets the last byte of the frame to the checksum of the preceding bytes.
    ''' </summary>
    Public Sub FillChecksum(ByVal frame() As Byte)
        If frame Is Nothing Then Throw New ArgumentNullException("frame")
        frame(frame.Length - 1) = Compute(frame)
    End Sub

    ''' <summary>
    ''' True when the last byte equals the checksum of the preceding bytes. An empty buffer fails.
    ''' </summary>
    Public Function ValidateChecksum(ByVal buffer As IList(Of Byte)) As Boolean
        If buffer Is Nothing OrElse buffer.Count = 0 Then Return False
        Return buffer(buffer.Count - 1) = Compute(buffer)
    End Function

    Private Function Compute(ByVal frame As IList(Of Byte)) As Byte
        Dim sum As Integer = 0
        For i As Integer = 0 To frame.Count - 2
            sum += frame(i)
        Next
        Return CByte(sum And &HFF)
    End Function

End Module
End Namespace

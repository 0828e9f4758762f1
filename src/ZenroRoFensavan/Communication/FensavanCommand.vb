Imports System.Globalization

Namespace Communication
''' <summary>
''' Builds Fensavan text frames: a 20-character ASCII header, the data, and a NUL terminator.
''' Header: length (4 digits, header plus data, without the NUL), MID (4), revision (3), the
''' no-ack flag ('0' = acknowledge wanted), station "00", spindle "00" and four spaces.
''' </summary>
Public Module FensavanCommand

    ''' <summary>
    ''' A header-only frame, so the length is always 0020. For example MID 60 revision 3 gives
    ''' "00200060003000000    " followed by a NUL, 21 bytes in all.
    ''' </summary>
    Public Function FromCommand(ByVal mid As Integer, ByVal revision As Integer) As Byte()
        Return FromCommand(mid, revision, String.Empty)
    End Function

    ''' <summary>
    ''' The header followed by the data; the length counts the data too.
    ''' </summary>
    Public Function FromCommand(ByVal mid As Integer, ByVal revision As Integer, ByVal data As String) As Byte()
        ' Length, MID and revision, then the ack flag, station, spindle and spare fields.
        Dim text As String = String.Format(CultureInfo.InvariantCulture, "{0:0000}{1:0000}{2:000}" & "0" & "00" & "00" & "    ", 20 + data.Length, mid, revision) & data
        ' One byte more than the text: the last stays 0, the NUL terminator.
        Dim frame(text.Length) As Byte
        System.Text.Encoding.ASCII.GetBytes(text, 0, text.Length, frame, 0)
        Return frame
    End Function

End Module
End Namespace

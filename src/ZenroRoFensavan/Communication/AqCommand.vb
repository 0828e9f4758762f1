' Wraps payload bytes into an outgoing frame: start byte A0, total frame length, two zero bytes,
' the payload from offset 4, and a checksum filled in by ChecksumHelper.
Namespace Communication
Public Module AqCommand

    Public Function FromData(ByVal ParamArray data As Byte()) As Byte()
        If data Is Nothing Then Throw New ArgumentNullException("data")
        ' The frame is five bytes longer than the payload, so a single command byte gives a 6-byte
        ' frame.
        Dim cmd(data.Length + 5 - 1) As Byte
        cmd(0) = &HA0
        cmd(1) = CByte(cmd.Length)
        Array.Copy(data, 0, cmd, 4, data.Length)
        ChecksumHelper.FillChecksum(cmd)
        Return cmd
    End Function

    Public Function FromCommand(ByVal command As Byte) As Byte()
        Return FromData(New Byte() {command})
    End Function

    Public Function FromCommandAndParameter(ByVal command As Byte, ByVal parameter As Byte) As Byte()
        Return FromData(New Byte() {command, parameter})
    End Function

End Module
End Namespace

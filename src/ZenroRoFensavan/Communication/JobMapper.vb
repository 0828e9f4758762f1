' Converts a job record to and from its byte payload. Read decodes a timing header, a flag byte, a
' tool-loosening code and a counted list of five-byte task entries, and Write builds the same
' layout in reverse. The two timing fields use the base mapper's big-endian helpers.
Namespace Communication

    Public Class JobMapper
        Inherits AqCommandMapper(Of JobInfo, JobMapper)

        Public Sub New()
            MyBase.New(&H5C)
        End Sub

        Public Overrides Function Read(data() As Byte) As JobInfo
            If data Is Nothing Then Throw New ArgumentNullException("data")

            Dim result As New JobInfo
            result.TFirst = MyBase.ToUInt16BE(data, 1)
            result.TComplete = MyBase.ToUInt32BE(data, 3)
            ' Bits 0 to 3 of byte 7 hold the four job switches, and any higher bits are ignored.
            Dim flags As Integer = data(7)
            result.CountNok = ((flags And 1) <> 0)
            result.LockOnDone = ((flags And 2) <> 0)
            result.UseLineControl = ((flags And 4) <> 0)
            result.Repeat = ((flags And 8) <> 0)
            result.ToolLoosening = CType(data(8), ToolLoosening)

            Dim taskCount As Integer = data(9)
            ' Byte 9 counts the tasks, and each task takes five bytes after the ten-byte header,
            ' so three tasks need at least 25 bytes.
            If data.Length < (10 + taskCount * 5) Then
                Throw New ArgumentException("Not enough data for the specified number of tasks.", "data")
            End If
            Dim offset As Integer = 10
            For i As Integer = 0 To taskCount - 1
                Dim task As New JobParameterInfo
                task.Parameter = data(offset)
                task.ChannelId = data(offset + 1)
                flags = data(offset + 2)
                task.AutoSequence = ((flags And 1) <> 0)
                task.Batch = data(offset + 3)
                Dim socket As Byte = data(offset + 4)
                ' A socket byte of &HFF is read back as 0.
                task.Socket = If(socket = &HFF, CByte(0), socket)
                result.Parameters.Add(task)
                offset = offset + 5
            Next

            Return result
        End Function

        Public Overrides Function Write(value As JobInfo) As Byte()
            If value Is Nothing Then Throw New ArgumentNullException("value")
            ' The count has to fit in byte 9, and at 30 tasks the payload is 160 bytes.
            If value.Parameters.Count > 30 Then Throw New ArgumentException("Too many tasks for the job.")

            ' The array bound is the length minus one, so one task gives a 15-byte buffer.
            Dim result(10 + (value.Parameters.Count * 5) - 1) As Byte
            ' Read skips byte 0, but Write always sets it to 1.
            result(0) = &H1
            MyBase.FromUInt16BE(result, 1, value.TFirst)
            MyBase.FromUInt32BE(result, 3, value.TComplete)
            Dim flags As Integer = &H0
            If value.CountNok Then flags = flags Or &H1
            If value.LockOnDone Then flags = flags Or &H2
            If value.UseLineControl Then flags = flags Or &H4
            If value.Repeat Then flags = flags Or &H8

            result(7) = CByte(flags)
            result(8) = CByte(value.ToolLoosening)
            result(9) = CByte(value.Parameters.Count)
            Dim offset As Integer = 10
            For Each task As JobParameterInfo In value.Parameters
                result(offset) = task.Parameter
                result(offset + 1) = task.ChannelId
                flags = 0
                If task.AutoSequence Then flags = flags Or &H1
                result(offset + 2) = CByte(flags)
                result(offset + 3) = task.Batch
                result(offset + 4) = task.Socket
                offset = offset + 5
            Next

            Return result
        End Function

    End Class

End Namespace

' Stand-in for the maker's ZenroRo.Reactive.Communication library: splits a byte stream into packets.
Namespace ZenroRo.Reactive.Communication
    Public NotInheritable Class Packetizer
        Private ReadOnly _packetizers As IPacketizer()

        Private Sub New(packetizers As IPacketizer())
            _packetizers = packetizers
        End Sub

        Public Shared Function FromList(ParamArray packetizers As IPacketizer()) As Packetizer
            Return New Packetizer(packetizers)
        End Function

        ''' <summary>
        ''' Takes the whole packets out of buffer and returns them. Bytes before a packet start and
        ''' rejected starts are dropped; an unfinished packet stays in buffer.
        ''' </summary>
        Public Function Extract(buffer As List(Of Byte)) As List(Of Byte())
            Dim packets As New List(Of Byte())
            Dim i As Integer = 0
            Do While i < buffer.Count
                Dim length As Integer = 0
                Dim waiting As Boolean = False
                For Each p In _packetizers
                    If Not p.IsPacketStart(buffer(i)) Then Continue For
                    Dim n As Integer = 2
                    Do While i + n <= buffer.Count
                        Dim state = p.PacketState(buffer.GetRange(i, n))
                        If state = WindowState.Complete Then length = n
                        If state <> WindowState.Valid Then Exit Do
                        n += 1
                    Loop
                    If length > 0 Then Exit For
                    If i + n > buffer.Count Then waiting = True
                Next
                If length > 0 Then
                    packets.Add(buffer.GetRange(i, length).ToArray())
                    i += length
                ElseIf waiting Then
                    Exit Do
                Else
                    i += 1
                End If
            Loop
            buffer.RemoveRange(0, i)
            Return packets
        End Function
    End Class
End Namespace

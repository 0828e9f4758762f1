' Recognises AQ frames in a received byte stream: a frame starts with A0, and its second byte
' gives the total length.
Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication
Imports System.Collections.Generic

Namespace Communication
Public NotInheritable Class AqPacketizer
    Implements IPacketizer


    Public Function IsPacketStart(ByVal value As Byte) As Boolean Implements IPacketizer.IsPacketStart
        Return value = &HA0
    End Function

    ''' <summary>
    ''' At two bytes, a length under 6 is rejected. Shorter buffers stay Valid, and at exactly the
    ''' length the checksum decides between Complete and Invalid.
    ''' </summary>
    Public Function PacketState(ByVal buffer As IList(Of Byte)) As WindowState Implements IPacketizer.PacketState
        Dim Length As Byte = buffer(1)
        If buffer.Count = 2 Then
            If Length < 6 Then Return WindowState.Invalid
            Return WindowState.Valid
        ElseIf buffer.Count < Length Then
            Return WindowState.Valid
        ElseIf buffer.Count = Length Then
            If ChecksumHelper.ValidateChecksum(buffer) Then Return WindowState.Complete
        End If
        Return WindowState.Invalid
    End Function
    
End Class
End Namespace

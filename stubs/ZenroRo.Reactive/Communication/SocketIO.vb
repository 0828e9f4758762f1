' Stand-in for the maker's ZenroRo.Reactive.Communication library: a TCP socket as the transceiver's byte channel.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

Namespace ZenroRo.Reactive.Communication
    Public NotInheritable Class SocketIO
        Implements IProtocolIO

        Private ReadOnly _socketFactory As Func(Of Socket)
        Private ReadOnly _endPoint As EndPoint
        Private _socket As Socket

        Public Sub New(socketFactory As Func(Of Socket), endPoint As EndPoint)
            _socketFactory = socketFactory
            _endPoint = endPoint
        End Sub

        Public Function ConnectAsync() As Task Implements IProtocolIO.ConnectAsync
            _socket = _socketFactory()
            Return _socket.ConnectAsync(_endPoint)
        End Function

        Public Sub Write(data() As Byte) Implements IProtocolIO.Write
            SyncLock _socket
                _socket.Send(data)
            End SyncLock
        End Sub

        Public Function ReadAsync(buffer() As Byte) As Task(Of Integer) Implements IProtocolIO.ReadAsync
            Return _socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), SocketFlags.None)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _socket IsNot Nothing Then _socket.Dispose()
        End Sub
    End Class
End Namespace

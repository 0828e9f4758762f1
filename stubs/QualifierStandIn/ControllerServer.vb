' Stand-in for the controller hardware (the qualifier), not the real device: its TCP port on
' 127.0.0.1 (AQ frames and the Fensavan text protocol on one stream) and its UDP find answer.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports ZenroRo.Fensavan.Communication

Public Class ControllerServer
    Implements IDisposable

    Private Class Connection
        Public Client As TcpClient
        Public Subscribed As Boolean
        Public AckWanted As Boolean

        Public Sub Send(data As Byte())
            SyncLock Me
                Client.GetStream().Write(data, 0, data.Length)
            End SyncLock
        End Sub
    End Class

    Private ReadOnly _controller As Controller
    Private ReadOnly _connections As New List(Of Connection)
    Private _listener As TcpListener
    Private _udp As UdpClient

    Public Sub New(controller As Controller)
        _controller = controller
        AddHandler _controller.Tightened, AddressOf Push
    End Sub

    Private Shared Sub Log(text As String)
        Console.WriteLine(text)
    End Sub

    ''' <summary>Listens on 127.0.0.1:port (0 = any free port) and returns the bound port.</summary>
    Public Function Start(port As Integer) As Integer
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim bound As Integer = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Run(Sub()
                Try
                    Do
                        Dim conn As New Connection With {.Client = _listener.AcceptTcpClient()}
                        SyncLock _connections
                            _connections.Add(conn)
                        End SyncLock
                        Log("connection from " & conn.Client.Client.RemoteEndPoint.ToString())
                        Run(Sub() Serve(conn))
                    Loop
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                End Try
            End Sub)
        Log("listening on 127.0.0.1:" & bound)
        Return bound
    End Function

    ''' <summary>How many connections are subscribed to results now.</summary>
    Public ReadOnly Property SubscriberCount As Integer
        Get
            SyncLock _connections
                Return _connections.Where(Function(c) c.Subscribed).Count()
            End SyncLock
        End Get
    End Property

    ''' <summary>Answers the UDP find request (0x88) on ip:4545, to the sender only.</summary>
    Public Sub StartFind(ip As IPAddress)
        _udp = New UdpClient(New IPEndPoint(ip, 4545))
        Run(Sub()
                Try
                    Do
                        Dim sender As IPEndPoint = Nothing
                        Dim frame As Byte() = _udp.Receive(sender)
                        If frame.Length >= 6 AndAlso frame(0) = &HA0 AndAlso frame(4) = &H88 AndAlso ChecksumHelper.ValidateChecksum(frame) Then
                            Dim reply As Byte() = _controller.Answer(frame)
                            _udp.Send(reply, reply.Length, sender)
                            Log("find answered to " & sender.ToString())
                        End If
                    Loop
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                End Try
            End Sub)
        Log("find on udp " & ip.ToString() & ":4545")
    End Sub

    Private Shared Sub Run(work As ThreadStart)
        Dim thread As New Thread(work) With {.IsBackground = True}
        thread.Start()
    End Sub

    Private Sub Serve(conn As Connection)
        Dim buffer As New List(Of Byte)
        Dim chunk(4095) As Byte
        Try
            Do
                Dim n As Integer = conn.Client.GetStream().Read(chunk, 0, chunk.Length)
                If n <= 0 Then Exit Do
                buffer.AddRange(chunk.Take(n))
                Do While buffer.Count > 0
                    Dim size As Integer = FrameSize(buffer)
                    If size < 0 Then
                        buffer.RemoveAt(0)
                    ElseIf size = 0 OrElse buffer.Count < size Then
                        Exit Do
                    Else
                        Dim frame As Byte() = buffer.GetRange(0, size).ToArray()
                        buffer.RemoveRange(0, size)
                        Handle(conn, frame)
                    End If
                Loop
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
        End Try
        SyncLock _connections
            _connections.Remove(conn)
        End SyncLock
        conn.Client.Close()
        Log("connection closed")
    End Sub

    ''' <summary>Size of the frame at the start of the buffer: -1 drops the first byte (junk, NUL), 0 waits for more.</summary>
    Private Shared Function FrameSize(buffer As List(Of Byte)) As Integer
        If buffer(0) = &HA0 Then
            If buffer.Count < 2 Then Return 0
            Return If(buffer(1) < 6, -1, CInt(buffer(1)))
        ElseIf buffer(0) >= AscW("0"c) AndAlso buffer(0) <= AscW("9"c) Then
            If buffer.Count < 4 Then Return 0
            Dim length As Integer
            If Not Integer.TryParse(Encoding.ASCII.GetString(buffer.GetRange(0, 4).ToArray()), length) OrElse length < 20 Then Return -1
            Return length
        End If
        Return -1
    End Function

    Private Sub Handle(conn As Connection, frame As Byte())
        If frame(0) <> &HA0 Then
            HandleFensavan(conn, frame)
        ElseIf Not ChecksumHelper.ValidateChecksum(frame) Then
            Log("aq frame with bad checksum dropped")
        Else
            Dim reply As Byte() = Nothing
            Try
                reply = _controller.Answer(frame)
            Catch ex As Exception
                Log("aq " & frame(4).ToString("X2") & " failed: " & ex.Message)
            End Try
            If reply Is Nothing Then
                Log("aq " & frame(4).ToString("X2") & " not answered")
            Else
                conn.Send(reply)
                Log("aq " & frame(4).ToString("X2") & " answered")
            End If
        End If
    End Sub

    Private Sub HandleFensavan(conn As Connection, frame As Byte())
        Dim command As New FensavanCommandOverlay(frame)
        Dim data As String = Encoding.ASCII.GetString(frame, 20, frame.Length - 20)
        Select Case command.Mid
            Case 1
                conn.Send(Controller.FensavanFrame(2, 1, ""))
            Case 3
                conn.Send(Controller.FensavanFrame(5, 1, "0003"))
            Case 60
                conn.AckWanted = command.AcknowledgeRequired
                conn.Subscribed = True
                conn.Send(Controller.FensavanFrame(5, 1, "0060"))
            Case 62
                Log("result acknowledged")
                Return
            Case 63
                conn.Subscribed = False
                conn.Send(Controller.FensavanFrame(5, 1, "0063"))
            Case 64
                Dim id As UInteger = 0
                UInteger.TryParse(data.Trim(), id)
                Dim result As TighteningRecord = _controller.FindResult(id)
                If result Is Nothing Then
                    conn.Send(Controller.FensavanFrame(4, 1, "0064" & "01"))
                Else
                    conn.Send(Controller.FensavanFrame(65, 3, result.OldRev3Data()))
                End If
            Case Else
                Log("mid " & command.Mid & " not answered")
                Return
        End Select
        Log("mid " & command.Mid & " answered")
    End Sub

    Private Sub Push(result As TighteningRecord)
        Dim sent As Integer = 0
        SyncLock _connections
            For Each conn As Connection In _connections.Where(Function(c) c.Subscribed)
                Try
                    conn.Send(Controller.FensavanFrame(61, 3, result.Rev3Data(), Not conn.AckWanted))
                    sent += 1
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                End Try
            Next
        End SyncLock
        Log("result " & result.TighteningId & " sent to " & sent & " connection(s)")
    End Sub

    Public Sub [Stop]()
        RemoveHandler _controller.Tightened, AddressOf Push
        If _listener IsNot Nothing Then _listener.Stop()
        If _udp IsNot Nothing Then _udp.Close()
        SyncLock _connections
            For Each conn As Connection In _connections.ToList()
                conn.Client.Close()
            Next
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class

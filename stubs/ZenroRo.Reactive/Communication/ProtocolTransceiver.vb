' Stand-in for the maker's ZenroRo.Reactive.Communication library: the session that runs protocol operations over an IProtocolIO.
Imports System.IO
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Subjects
Imports System.Threading
Imports System.Threading.Tasks

Namespace ZenroRo.Reactive.Communication
    ''' <summary>
    ''' Connects on the first operation, runs operations one at a time, splits incoming bytes with
    ''' the innermost running operation's packetizer, hands each packet to the first waiting
    ''' command whose operation accepts it, and the rest to UnsolicitedPackets.
    ''' </summary>
    Public NotInheritable Class ProtocolTransceiver
        Implements IDisposable

        Private ReadOnly _io As IProtocolIO
        Private ReadOnly _gate As New Object
        Private ReadOnly _queue As New SemaphoreSlim(1, 1)
        Private ReadOnly _buffer As New List(Of Byte)
        Private ReadOnly _running As New List(Of IProtocolOperation)
        Private ReadOnly _pending As New List(Of PendingCommand)
        Private ReadOnly _unsolicited As New Subject(Of Byte())
        Private _packetizer As Packetizer
        Private _connect As Task
        ''' <summary>Set once with the error that ended the connection.</summary>
        Private ReadOnly _closing As New TaskCompletionSource(Of Exception)(TaskCreationOptions.RunContinuationsAsynchronously)

        Private NotInheritable Class PendingCommand
            Public Command As Byte()
            Public Operation As IProtocolOperation
            Public ReadOnly Reply As New TaskCompletionSource(Of Byte())(TaskCreationOptions.RunContinuationsAsynchronously)
        End Class

        Public Sub New(io As IProtocolIO)
            If io Is Nothing Then Throw New ArgumentNullException(NameOf(io))
            _io = io
        End Sub

        Public Function PerformOperationAsync(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T)
            Return Observable.Create(Of T)(Function(obs As IObserver(Of T)) As IDisposable
                                               Dim cancel As New CancellationDisposable
                                               Task.Run(Function() RunAsync(operation, obs, cancel.Token))
                                               Return cancel
                                           End Function)
        End Function

        ''' <summary>
        ''' Values of Execute then of Shutdown go to obs; it ends after Shutdown has run. When the
        ''' subscription is disposed, Execute is left and Shutdown still runs before the next operation.
        ''' </summary>
        Private Async Function RunAsync(Of T)(operation As IProtocolOperation(Of T), obs As IObserver(Of T), token As CancellationToken) As Task
            Try
                Await _queue.WaitAsync(token)
            Catch ex As OperationCanceledException
                Return
            End Try
            Dim failure As Exception = Nothing
            Try
                Await Connect()
                Enter(operation)
                Dim finished As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                Using execution = operation.Execute(New Methods(Me, operation)).Subscribe(
                        AddressOf obs.OnNext,
                        Sub(ex)
                            failure = ex
                            finished.TrySetResult(True)
                        End Sub,
                        Sub() finished.TrySetResult(True)),
                      registration = token.Register(Sub() finished.TrySetResult(True))
                    ' An operation that only waits on unsolicited packets ends with the connection.
                    Await Task.WhenAny(finished.Task, _closing.Task)
                    If Not finished.Task.IsCompleted Then Throw _closing.Task.Result
                End Using
                Dim send As Func(Of Byte(), CancellationToken, Task(Of Byte())) = Function(c, ct) SendCommandAsync(operation, c, ct)
                Await operation.Shutdown(send).ForEachAsync(AddressOf obs.OnNext)
                Leave(operation)
            Catch ex As Exception
                Leave(operation)
                failure = ex
            Finally
                _queue.Release()
            End Try
            ' The queue is free before the observer hears the end, so disposing the transceiver
            ' from there does not wait on this operation.
            If failure IsNot Nothing Then obs.OnError(failure) Else obs.OnCompleted()
        End Function

        Private Function Connect() As Task
            SyncLock _gate
                If _connect Is Nothing Then _connect = ConnectAndReadAsync()
                Return _connect
            End SyncLock
        End Function

        Private Async Function ConnectAndReadAsync() As Task
            Await _io.ConnectAsync()
            Dim reading = ReadLoopAsync()
        End Function

        Private Async Function ReadLoopAsync() As Task
            Dim chunk(4095) As Byte
            Dim failure As Exception
            Try
                Do
                    Dim count As Integer = Await _io.ReadAsync(chunk)
                    If count = 0 Then Exit Do
                    Dim packets As List(Of Byte())
                    SyncLock _gate
                        _buffer.AddRange(New ArraySegment(Of Byte)(chunk, 0, count))
                        If _packetizer Is Nothing Then Continue Do
                        packets = _packetizer.Extract(_buffer)
                    End SyncLock
                    For Each packet In packets
                        Dispatch(packet)
                    Next
                Loop
                failure = New IOException("The connection was closed.")
            Catch ex As Exception
                failure = ex
            End Try
            SyncLock _gate
                _closing.TrySetResult(failure)
                For Each p In _pending
                    p.Reply.TrySetException(failure)
                Next
                _pending.Clear()
            End SyncLock
        End Function

        Private Sub Dispatch(packet As Byte())
            Dim claimed As PendingCommand = Nothing
            SyncLock _gate
                For Each p In _pending
                    If Accepts(p, packet) Then
                        claimed = p
                        Exit For
                    End If
                Next
                If claimed IsNot Nothing Then _pending.Remove(claimed)
            End SyncLock
            If claimed IsNot Nothing Then
                claimed.Reply.TrySetResult(packet)
            Else
                _unsolicited.OnNext(packet)
            End If
        End Sub

        Private Shared Function Accepts(p As PendingCommand, packet As Byte()) As Boolean
            Try
                Return p.Operation.CheckResponse(p.Command, packet)
            Catch ex As IndexOutOfRangeException
                ' A packet too short for this operation's check is not its reply.
                Return False
            End Try
        End Function

        ''' <summary>Sends command and waits for its reply; resends after each Timeout, MaxTries sends in all.</summary>
        Private Async Function SendCommandAsync(operation As IProtocolOperation, command As Byte(), token As CancellationToken) As Task(Of Byte())
            For attempt As Integer = 1 To Math.Max(1, operation.MaxTries)
                Dim p As New PendingCommand With {.Command = command, .Operation = operation}
                SyncLock _gate
                    If _closing.Task.IsCompleted Then Throw New IOException("The connection is closed.", _closing.Task.Result)
                    _pending.Add(p)
                End SyncLock
                Try
                    _io.Write(command)
                    Return Await p.Reply.Task.WaitAsync(operation.Timeout, token)
                Catch ex As TimeoutException
                    ' No reply in time: send again.
                Finally
                    SyncLock _gate
                        _pending.Remove(p)
                    End SyncLock
                End Try
            Next
            Throw New TimeoutException("No response to the command.")
        End Function

        Private Function ExecuteNested(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T)
            Return Observable.Defer(Function()
                                        Enter(operation)
                                        Try
                                            Return operation.Execute(New Methods(Me, operation)).Finally(Sub() Leave(operation))
                                        Catch
                                            Leave(operation)
                                            Throw
                                        End Try
                                    End Function)
        End Function

        ''' <summary>The innermost running operation's packetizer splits the incoming bytes.</summary>
        Private Sub Enter(operation As IProtocolOperation)
            SyncLock _gate
                _running.Add(operation)
                _packetizer = operation.Packetizer
            End SyncLock
        End Sub

        Private Sub Leave(operation As IProtocolOperation)
            SyncLock _gate
                Dim index = _running.LastIndexOf(operation)
                If index >= 0 Then _running.RemoveAt(index)
                If _running.Count > 0 Then _packetizer = _running(_running.Count - 1).Packetizer
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A running operation's Shutdown (for example an unsubscribe) goes out before the
            ' connection closes.
            If _queue.Wait(TimeSpan.FromSeconds(5)) Then _queue.Release()
            _io.Dispose()
        End Sub

        Private NotInheritable Class Methods
            Implements IProtocolOperationMethods

            Private ReadOnly _owner As ProtocolTransceiver
            Private ReadOnly _operation As IProtocolOperation

            Public Sub New(owner As ProtocolTransceiver, operation As IProtocolOperation)
                _owner = owner
                _operation = operation
            End Sub

            Public Function SendCommand(command() As Byte, cancellationToken As CancellationToken) As Task(Of Byte()) Implements IProtocolOperationMethods.SendCommand
                Return _owner.SendCommandAsync(_operation, command, cancellationToken)
            End Function

            Public Sub WriteData(data() As Byte) Implements IProtocolOperationMethods.WriteData
                _owner._io.Write(data)
            End Sub

            Public ReadOnly Property UnsolicitedPackets As IObservable(Of Byte()) Implements IProtocolOperationMethods.UnsolicitedPackets
                Get
                    Return _owner._unsolicited.AsObservable()
                End Get
            End Property

            Public Function ExecuteNestedOperation(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T) Implements IProtocolOperationMethods.ExecuteNestedOperation
                Return _owner.ExecuteNested(operation)
            End Function
        End Class
    End Class
End Namespace

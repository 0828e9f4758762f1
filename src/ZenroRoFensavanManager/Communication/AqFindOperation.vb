' Discovers devices over UDP. Each subscription binds port 4545 and sends command &H88 to Target
' twice. It turns every complete reply whose bytes 4 and 5 are &H89 and &HB into a FoundDevice
' holding the sender's address and a name. The stream completes once the duration has passed.
' Disposing it cancels the pending receive, ends the subscription and closes the client.
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.Reactive
Imports ZenroRo.Extensions
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Reactive.Subjects

Namespace Communication
  Friend NotInheritable Class AqFindOperation

    ''' <summary>
    ''' EndReceive returns the remote endpoint through a ByRef argument, which a Func delegate
    ''' cannot express.
    ''' </summary>
    Private Delegate Function RefFunc(Of T1, TRef, TResult)(arg As T1, ByRef refArg As TRef) As TResult

    ''' <summary>
    ''' Shared by all instances and used only to check whether a received packet is complete.
    ''' </summary>
    Private Shared ReadOnly _packetizer As New AqPacketizer

    Private ReadOnly _duration As TimeSpan

    ''' <summary>
    ''' Where the request goes: the broadcast address unless the settings name another.
    ''' </summary>
    Public Property Target As IPAddress = IPAddress.Broadcast

    Public Sub New()
      Me.New(TimeSpan.FromSeconds(10))
    End Sub

    Public Sub New(duration As TimeSpan)
      ' Zero is allowed; only negative durations are rejected.
      If duration < TimeSpan.Zero Then
        Throw New ArgumentException("Duration cannot be negative.", "duration")
      End If

      _duration = duration
    End Sub

    Public Function Execute() As IObservable(Of FoundDevice)
      ' Every subscription creates its own socket, cancellation and timers, so nothing is shared
      ' between runs.
      Return Observable.Create(Function(o As IObserver(Of FoundDevice))
                                 Dim cancel As New CancellationDisposable

                                 ' Binding fails if local port 4545 is already taken, for example
                                 ' by another subscription that is still running.
                                 Dim client As New UdpClient(4545, AddressFamily.InterNetwork)
                                 Dim cmd = AqCommand.FromCommand(&H88)
                                 Dim point As New IPEndPoint(Target, 4545)

                                 ' Defer starts a fresh BeginReceive on each resubscription.
                                 ' Repeat resubscribes after each single-reply result completes,
                                 ' forming a continuous receive loop. Left values carry devices;
                                 ' Right values mark send ticks.
                                 Dim response = Observable _
                                     .Defer(
                                         FromAsyncPatternWithRef(Of IPEndPoint, Byte())(AddressOf client.BeginReceive,
                                                                 AddressOf client.EndReceive,
                                                                 cancel.Token)) _
                                     .Do(Sub(v)
                                         End Sub) _
                                     .Repeat _
                                     .Where(Function(t As Tuple(Of IPEndPoint, Byte())) _
                                                _packetizer.PacketState(t.Item2) = WindowState.Complete _
                                                    AndAlso t.Item2(4) = &H89 _
                                                    AndAlso t.Item2(5) = &HB) _
                                     .Select(Function(t As Tuple(Of IPEndPoint, Byte())) _
                                                 Either.Left(Of FoundDevice, Long)(New FoundDevice(New DeviceAddress(t.Item1),
                                                                                                   GetName(t.Item2))))

                                 ' StartWith(-1) fires at once and the interval adds one tick at
                                 ' half the duration; Take(2) stops there. With the default 10
                                 ' seconds, requests go out at 0 s and 5 s.
                                 Dim trigger = Observable.Interval(TimeSpan.FromSeconds(_duration.TotalSeconds / 2)) _
                                                   .StartWith(-1L) _
                                                   .Take(2) _
                                                   .Select(Function(i As Long) _
                                                               Either.Right(Of FoundDevice, Long)(i))

                                 ' TakeUntil ends the merged stream at the full duration, which
                                 ' also calls the observer's OnCompleted.
                                 Dim subscription = response _
                                     .Merge(trigger) _
                                     .TakeUntil(Observable.Timer(_duration)) _
                                     .Subscribe(Sub(e As Either(Of FoundDevice, Long))
                                                  ' Found devices go to the observer, while each
                                                  ' trigger tick sends the command to Target.
                                                  e.Switch(AddressOf o.OnNext,
                                                           Sub(r As Long) client.Send(cmd, cmd.Length, point))
                                                End Sub,
                                                AddressOf o.OnError,
                                                AddressOf o.OnCompleted)
                                 ' Cancellation is disposed first, so a receive callback that
                                 ' fires during teardown skips EndReceive before the client
                                 ' closes.
                                 Return New CompositeDisposable(cancel, subscription, client)
                               End Function)
    End Function

    ''' <summary>
    ''' Returns a factory, not an observable: each call starts exactly one begin call, and its
    ''' AsyncSubject replays that single result to late subscribers.
    ''' </summary>
    Private Shared Function FromAsyncPatternWithRef(Of TRef, TResult)(begin As Func(Of AsyncCallback, Object, IAsyncResult),
                                                                      [end] As RefFunc(Of IAsyncResult, TRef, TResult),
                                                                      cancellationToken As CancellationToken) As Func(Of IObservable(Of Tuple(Of TRef, TResult)))

      If begin Is Nothing Then
        Throw New ArgumentNullException("begin")
      End If

      If [end] Is Nothing Then
        Throw New ArgumentNullException("end")
      End If

      Return Function()
               ' Filled through the ByRef argument of end, here the sender's endpoint, and paired
               ' with the result.
               Dim arg As TRef

               Dim asyncSubject = New AsyncSubject(Of Tuple(Of TRef, TResult))()

               Try
                 begin(Sub(ar)
                               ' After cancellation no result is produced; the subject only
                               ' completes.
                               If Not cancellationToken.IsCancellationRequested Then
                                 Dim res As TResult
                                 Try
                                   res = [end](ar, arg)
                                 Catch exception As Exception
                                   asyncSubject.OnError(exception)
                                   ' Returning here skips OnCompleted, because the subject already
                                   ' ended with the error.
                                   Return
                                 End Try

                                 asyncSubject.OnNext(Tuple.Create(arg, res))
                               End If

                               asyncSubject.OnCompleted()
                             End Sub,
                             Nothing)
               Catch exception As Exception
                 ' A begin call that throws synchronously becomes an error observable instead of
                 ' an exception escaping the factory.
                 Return Observable.Throw(Of Tuple(Of TRef, TResult))(exception)
               End Try

               Return asyncSubject.AsObservable()
             End Function
    End Function

    ''' <summary>
    ''' The name starts at byte 6 and excludes the last byte: a 20-byte reply yields 13 bytes from
    ''' offsets 6 to 18, then trailing spaces are trimmed. Replies of 7 bytes or fewer give an empty
    ''' name.
    ''' </summary>
    Private Shared Function GetName(response As Byte()) As String
      If response.Length > 7 Then
        Return response.GetString(6, response.Length - 7).TrimEnd()
      Else
        Return String.Empty
      End If
    End Function
  End Class
End Namespace

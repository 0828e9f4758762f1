Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Reactive
Imports System
Imports System.Threading.Tasks
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions


Namespace Communication

Public MustInherit Class AqTaskOperation(Of T)
    Inherits AqOperation(Of T)

    ''' <summary>
    ''' Subclasses implement this task form. The observable Execute is sealed and wraps it.
    ''' </summary>
    Protected Overloads MustOverride Function Execute(ByVal methods As IProtocolOperationMethods, ByVal cancellationToken As CancellationToken, ByVal progress As Action(Of T)) As Task

    Public NotOverridable Overrides Function Execute(ByVal methods As IProtocolOperationMethods) As IObservable(Of T)
        ' DirectCast selects the protected three-argument overload so that ToObservable can adapt
        ' it.
        Return DirectCast(AddressOf Execute, Func(Of IProtocolOperationMethods, CancellationToken, Action(Of T), Task)).ToObservable().Invoke(methods)
    End Function

End Class


''' <summary>
''' Provides a base class for a Fensavan operation that will trigger a subscription or unsubscribe to a value.
''' </summary>
''' <typeparam name="T">The type of data returned by the subscription.</typeparam>
Public MustInherit Class FensavanSubscriptionOperation(Of T)
    Inherits FensavanOperation(Of T)

    ''' <summary>
    ''' Set only when the subscribe handshake ran to completion, and Shutdown sends the unsubscribe
    ''' only when it is True. It belongs to the instance, so all subscriptions to one operation
    ''' share it.
    ''' </summary>
    Private _subscriptionEstablished As Boolean = False

    Protected MustOverride Function ParseCommand(ByVal command As FensavanCommandOverlay) As T


    ''' <summary>
    ''' The Message Id of the command to send to the tool to subscribe to a value.
    ''' </summary>
    ''' <remarks>The unsubscribe command will have the MessageId + 3, and the value will have a MessageId + 1.</remarks>
    Protected MustOverride ReadOnly Property SubscribeMid() As Integer
    ''' <summary>
    ''' The Message Id of the command to receive from the tool when a value is sent.
    ''' </summary>
    Protected Overridable ReadOnly Property ValueMid() As Integer
        Get
            Return SubscribeMid + 1
        End Get
    End Property
    ''' <summary>
    ''' The Message Id of the command to send to the tool to acknowledge receipt of a value.
    ''' </summary>
    Protected Overridable ReadOnly Property AcknowledgeMid() As Integer
        Get
            Return ValueMid + 1
        End Get
    End Property
    ''' <summary>
    ''' The Message Id of the command used to unsubscribe from a value.
    ''' </summary>
    Protected Overridable ReadOnly Property UnsubscribeMid() As Integer
        Get
            ' This MID is derived from SubscribeMid, not from AcknowledgeMid, so overriding
            ' ValueMid moves the acknowledge MID but not this one. With the defaults and
            ' SubscribeMid 60: value 61, acknowledge 62, unsubscribe 63.
            Return SubscribeMid + 3
        End Get
    End Property
    ''' <summary>
    ''' The revision of the subscription command to send to the tool.
    ''' </summary>
    Protected Overridable ReadOnly Property Revision() As Integer
        Get
            Return 1
        End Get
    End Property
    ''' <summary>
    ''' Set this to true if each new value sent by the instrument must be acknowledged, or false if the acknowledge is not needed.
    ''' </summary>
    Protected Overridable ReadOnly Property AcknowledgeValues() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function Execute(ByVal methods As IProtocolOperationMethods) As IObservable(Of T)
        Return  Observable.Create(Of T)(Function(obs As IObserver(Of T))
                                      ' This token is passed to both handshake sends; disposing
                                      ' the subscription cancels them.
                                      Dim disposable As New CancellationDisposable
                                      ' First subscribe.
                                      methods.SendCommand(FensavanCommand.FromCommand(1, 1), disposable.Token).
                                          Then(Function(b)
                                                   Dim command As Byte() = FensavanCommand.FromCommand(SubscribeMid, Revision)
                                                   ' Byte 11 is overwritten only when AcknowledgeValues
                                                   ' is False. With the default True the frame is sent
                                                   ' as built.
                                                   If Not AcknowledgeValues Then command(11) = 49
                                                   Return methods.SendCommand(command, disposable.Token)
                                               End Function).
                                          ContinueWith(Sub(t As Task)
                                                           ' Canceled matches no case: no error is raised and
                                                           ' the flag stays False, so Shutdown skips the
                                                           ' unsubscribe.
                                                           Select Case t.Status
                                                               Case TaskStatus.RanToCompletion
                                                                   _subscriptionEstablished = True
                                                               Case TaskStatus.Faulted
                                                                   ' The observer receives the AggregateException that
                                                                   ' wraps the failure.
                                                                   obs.OnError(t.Exception)
                                                           End Select
                                                       End Sub)

                                      ' The packet stream is subscribed straight away, not after
                                      ' the handshake, so values that arrive before the subscribe
                                      ' reply is handled are still delivered. The acknowledge is
                                      ' written before parsing, and only when the packet asks for
                                      ' one.
                                      Dim d As IDisposable = methods.
                                          UnsolicitedPackets.
                                          Select(Function(b) New FensavanCommandOverlay(b)).
                                          Where(Function(c) c.Mid = ValueMid AndAlso c.Revision = Revision).
                                          Do(Sub(c) If c.AcknowledgeRequired Then methods.WriteData(FensavanCommand.FromCommand(AcknowledgeMid, Revision))).
                                          Select(AddressOf ParseCommand).
                                          Subscribe(obs)
                                      ' Disposal cancels pending sends and detaches from the
                                      ' packets. It sends no unsubscribe; that is left to
                                      ' Shutdown.
                                      Return New CompositeDisposable(disposable, d)
                                  End Function)
    End Function


    ''' <summary>
    ''' Emits no values, only completion or an error, after the unsubscribe and command 3 revision 1
    ''' have been sent.
    ''' </summary>
    Public Overrides Function Shutdown(ByVal send As Func(Of Byte(), CancellationToken, Task(Of Byte()))) As IObservable(Of T)
        Return Observable.Create(Of T)(Function(obs As IObserver(Of T))
                                     Dim disposable As New CancellationDisposable
                                     Dim unsubscribeTask As Task = Nothing
                                     ' unsubscribeTask stays Nothing when no subscription was established and is
                                     ' passed to NowOrThen as it is.
                                     If _subscriptionEstablished Then unsubscribeTask = send.Invoke(FensavanCommand.FromCommand(UnsubscribeMid, Revision), disposable.Token)

                                     unsubscribeTask.NowOrThen(Function() send.Invoke(FensavanCommand.FromCommand(3, 1), disposable.Token)).ContinueWith(Sub(finished As Task)
                                                                                                                                           ' A canceled send is not IsFaulted, so it completes
                                                                                                                                           ' the observable instead of raising an error.
                                                                                                                                           If finished.IsFaulted Then
                                                                                                                                               obs.OnError(finished.Exception)
                                                                                                                                           Else
                                                                                                                                               obs.OnCompleted()
                                                                                                                                           End If
                                                                                                                                       End Sub)
                                     ' Disposing cancels the token given to both sends.
                                     Return disposable
                                 End Function)
    End Function

End Class
End Namespace

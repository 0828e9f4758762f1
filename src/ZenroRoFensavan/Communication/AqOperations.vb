' Turns a mapper into request/response operations over IProtocolOperationMethods. A read sends the
' read request byte, optionally followed by a parameter byte, then strips the reply's header and
' last byte and passes the rest to the mapper. A write builds the write request, the optional
' parameter and the mapper payload once at construction and sends them on each execution. Both are
' created with Observable.Create, so nothing is sent until subscription, and disposing cancels the
' pending command.
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive
Imports ZenroRo.Reactive.Communication

Namespace Communication
Public Class AqReadOperation(Of T, TMapper As {AqCommandMapper(Of T, TMapper), New})
    Inherits AqOperation(Of T)

    ''' <summary>
    ''' Empty when built with the parameterless constructor; then no parameter byte is sent or
    ''' skipped.
    ''' </summary>
    Private ReadOnly _parameter As Byte?

    Public Sub New()
    End Sub

    Public Sub New(ByVal parameter As Byte)
        _parameter = parameter
    End Sub

    Public Overrides Function Execute(ByVal methods As IProtocolOperationMethods) As IObservable(Of T)
        Return Observable.Create(Of T)(Function(obs As IObserver(Of T))
                                     Dim mapper As New TMapper
                                     Dim disposable As New CancellationDisposable
                                     Dim data As Byte() = If(_parameter.HasValue, AqCommand.FromCommandAndParameter(mapper.ReadRequest, _parameter.Value), AqCommand.FromCommand(mapper.ReadRequest))
                                     Dim d As IDisposable = methods.SendCommand(data, disposable.Token).ToCancellableObservable.Select(Function(response) As T
                                                                                                                                           ' The payload starts after the 4-byte header and the
                                                                                                                                           ' command byte, plus the parameter byte when one was
                                                                                                                                           ' sent; the final byte is dropped. A 20-byte reply
                                                                                                                                           ' with a parameter yields bytes 6 through 18, 13 in
                                                                                                                                           ' all.
                                                                                                                                           Dim start As Integer = If(_parameter.HasValue, 6, 5)
                                                                                                                                           Dim relevant(response.Length - (start + 1) - 1) As Byte
                                                                                                                                           Array.Copy(response, start, relevant, 0, relevant.Length)
                                                                                                                                           Return mapper.Read(relevant)
                                                                                                                                       End Function).Subscribe(obs)
                                     ' Disposing cancels the token passed to SendCommand and also
                                     ' ends the subscription.
                                     Return New CompositeDisposable(disposable, d)
                                 End Function)
    End Function

End Class

Public Class AqWriteOperation(Of T, TMapper As {AqCommandMapper(Of T, TMapper), New})
    Inherits AqOperation(Of Unit)

    Private ReadOnly _data As Byte()

    ''' <summary>
    ''' This form sends no parameter byte, the same layout as the parameterless read.
    ''' </summary>
    Public Sub New(ByVal value As T)
        Me.New(value, New Byte?())
    End Sub

    Public Sub New(ByVal value As T, ByVal parameter As Byte)
        Me.New(value, New Byte?(parameter))
    End Sub

    ''' <summary>
    ''' With a parameter, a 55-byte payload gives 57 bytes here, and FromData later frames them into
    ''' 62.
    ''' </summary>
    Private Sub New(ByVal value As T, ByVal parameter As Byte?)
        Dim mapper As New TMapper
        Dim data As Byte() = mapper.Write(value)
        Dim start As Integer = If(parameter.HasValue, 2, 1)
        _data = New Byte(start + (data.Length - 1) + 1 - 1) {}
        _data(0) = mapper.WriteRequest
        If parameter.HasValue Then _data(1) = parameter.Value
        Array.Copy(data, 0, _data, start, data.Length)
    End Sub

    Public Overrides Function Execute(ByVal methods As IProtocolOperationMethods) As IObservable(Of Unit)
        Return Observable.Create(Of Unit)(Function(obs As IObserver(Of Unit))
                                     Dim disposable As New CancellationDisposable
                                     ' The reply content is ignored; each response is mapped to
                                     ' Unit.
                                     Dim d As IDisposable = methods.SendCommand(AqCommand.FromData(_data), disposable.Token).ToCancellableObservable.Select(Function(response) Unit.Default).Subscribe(obs)
                                     Return New CompositeDisposable(disposable, d)
                                 End Function)
    End Function

End Class
End Namespace

Imports ZenroRo.Reactive.Communication
Imports System.Reactive.Linq

''' <summary>
''' Provides methods to create <see cref="IProtocolOperation(Of T)"/> instances to be used with an
''' <see cref="IProtocolSession(Of T)"/>.
''' </summary>
Public Module ProtocolOperation

    ''' <summary>
    ''' Create a new <see cref="IProtocolOperation(Of T)"/> instance that concatenates multiple operations with
    ''' the same output type together so they are executed sequentially.
    ''' </summary>
    ''' <typeparam name="T">The output type of all operations.</typeparam>
    ''' <param name="first">The first operation to execute.</param>
    ''' <param name="second">The second operation to execute.</param>
    ''' <returns>The created operation.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Concat(Of T)(first As IProtocolOperation(Of T), second As IProtocolOperation(Of T)) As IProtocolOperation(Of T)
        If first Is Nothing Then
            Throw New ArgumentNullException(NameOf(first))
        End If
        If second Is Nothing Then
            Throw New ArgumentNullException(NameOf(second))
        End If
        ' Delegates to the sequence overload, so both operations run in order with the same
        ' nesting rules.
        Return Concat(New IProtocolOperation(Of T)() {first, second})
    End Function

    ''' <summary>
    ''' Create a new <see cref="IProtocolOperation(Of T)"/> instance that concatenates multiple operations with
    ''' the same output type together so they are executed sequentially.
    ''' </summary>
    ''' <typeparam name="T">The output type of all operations.</typeparam>
    ''' <param name="operations">The operations to concatenate.</param>
    ''' <returns>The created operation.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Concat(Of T)(operations As IEnumerable(Of IProtocolOperation(Of T))) As IProtocolOperation(Of T)
        If operations Is Nothing Then
            Throw New ArgumentNullException(NameOf(operations))
        End If
        ' The composite sends nothing itself. Each child runs through the session's nested
        ' execution.
        Return New AnonymousOperation(Of T)(
            Function(methods)
                ' Rx Concat pulls the next element of the lazy Select only after the previous
                ' sequence completes. Each later operation is therefore started only after the
                ' one before it finishes. An error stops the remaining ones. An empty list
                ' completes at once with no values. The enumerable is enumerated again on each
                ' execution.
                Return Observable.Concat(operations.[Select](Function(o) methods.ExecuteNestedOperation(o)))
            End Function)
    End Function

    ''' <summary>
    ''' Create a new operation that executes an arbitrary list of operations in sequence. The operations are
    ''' tuples with a progress result and operation that is executed when the progress reaches the specificed
    ''' value.
    ''' </summary>
    ''' <typeparam name="TProgress">The type of the reported progress.</typeparam>
    ''' <typeparam name="TResult">The result of the operations.</typeparam>
    ''' <param name="operations">The operations to execute in sequence.</param>
    ''' <returns>The created operation.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Concat(Of TProgress, TResult)(operations As IEnumerable(Of Tuple(Of TProgress, IProtocolOperation(Of TResult)))) As IProtocolOperation(Of Either(Of TProgress, TResult))
        If operations Is Nothing Then
            Throw New ArgumentNullException(NameOf(operations))
        End If
        Return New AnonymousOperation(Of Either(Of TProgress, TResult))(
            Function(methods)
                Return Observable.Concat(operations.[Select](
                    Function(po)
                        ' The progress value is emitted before its operation starts, then that
                        ' operation's results follow. For example, (10, a) and (50, b) yield
                        ' Left 10, a's results as Right, Left 50, then b's results as Right.
                        Return methods.ExecuteNestedOperation(po.Item2). _
                            Select(Function(r) Either(Of TProgress, TResult).Right(r)). _
                            StartWith(Either(Of TProgress, TResult).Left(po.Item1))
                    End Function))
            End Function)
    End Function

    ''' <summary>
    ''' Create a merged operation that combines two operations with different output types into a single
    ''' operation with an <see cref="Either(Of TLeft, TRight)"/> output type.
    ''' </summary>
    ''' <typeparam name="TLeft">The output type of the first operation.</typeparam>
    ''' <typeparam name="TRight">The output type of the second operation.</typeparam>
    ''' <param name="first">The first operation to execute.</param>
    ''' <param name="second">The second operation to execute.</param>
    ''' <returns>The created operation.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ConcatEither(Of TLeft, TRight)(first As IProtocolOperation(Of TLeft), second As IProtocolOperation(Of TRight)) As IProtocolOperation(Of Either(Of TLeft, TRight))
        ' Has no null checks of its own. A null argument makes Select throw
        ' ArgumentNullException naming "operation". All Left values from the first operation
        ' precede the Right values from the second.
        Return Concat(first.Select(Function(value) Either(Of TLeft, TRight).Left(value)), second.Select(Function(value) Either(Of TLeft, TRight).Right(value)))
    End Function

    ''' <summary>
    ''' Create a new <see cref="IProtocolOperation(Of T)"/> instance by transforming the output of
    ''' another operation.
    ''' </summary>
    ''' <typeparam name="T">The output type of the source operation.</typeparam>
    ''' <typeparam name="TResult">The output type of the new operation.</typeparam>
    ''' <param name="operation">The original operation to execute.</param>
    ''' <param name="transformer">A function to transform the original operation into the new output.</param>
    ''' <returns>The new operation with the transformed output type.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Transform(Of T, TResult)(operation As IProtocolOperation(Of T), transformer As Func(Of IObservable(Of T), IObservable(Of TResult))) As IProtocolOperation(Of TResult)
        If operation Is Nothing Then
            Throw New ArgumentNullException(NameOf(operation))
        End If
        If transformer Is Nothing Then
            Throw New ArgumentNullException(NameOf(transformer))
        End If
        Return New AnonymousOperation(Of TResult)(
            Function(methods)
                ' The transformer receives the nested execution's observable, so it may add,
                ' drop or reorder values and errors.
                Return transformer(methods.ExecuteNestedOperation(operation))
            End Function)
    End Function

    ''' <summary>
    ''' Create a new <see cref="IProtocolOperation(Of T)"/> instance that transforms the output of
    ''' another operation using a selector function.
    ''' </summary>
    ''' <typeparam name="T">The output type of the source operation.</typeparam>
    ''' <typeparam name="TResult">The output type of the new operation.</typeparam>
    ''' <param name="operation">The original operation to execute.</param>
    ''' <param name="selector">The selector function to select transformed output values.</param>
    ''' <returns>The new operation with the transformed output type.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function [Select](Of T, TResult)(operation As IProtocolOperation(Of T), selector As Func(Of T, TResult)) As IProtocolOperation(Of TResult)
        If operation Is Nothing Then
            Throw New ArgumentNullException(NameOf(operation))
        End If
        If selector Is Nothing Then
            Throw New ArgumentNullException(NameOf(selector))
        End If
        Return operation.Transform(Function(o) o.Select(selector))
    End Function

    ''' <summary>
    ''' The methods object handed to composite operations. Only nested execution is forwarded.
    ''' Direct sends and writes throw, so a composite can act only through child operations.
    ''' </summary>
    Private NotInheritable Class AnonymousOperationMethods
        Implements IProtocolOperationMethods

        Private ReadOnly _wrapped As IProtocolOperationMethods

        Public Sub New(wrapped As IProtocolOperationMethods)
            _wrapped = wrapped
        End Sub

        Public Function ExecuteNestedOperation(Of T)(operation As IProtocolOperation(Of T)) As System.IObservable(Of T) Implements IProtocolOperationMethods.ExecuteNestedOperation
            Return _wrapped.ExecuteNestedOperation(operation)
        End Function

        Public Function SendCommand(command() As Byte, cancellationToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Byte()) Implements IProtocolOperationMethods.SendCommand
            Throw New NotSupportedException("Anonymous operations cannot directly send commands.")
        End Function

        ''' <summary>
        ''' Composites never receive unsolicited packets. The sequence never emits and never
        ''' completes.
        ''' </summary>
        Public ReadOnly Property UnsolicitedPackets As IObservable(Of Byte()) Implements IProtocolOperationMethods.UnsolicitedPackets
            Get
                Return Observable.Never(Of Byte())()
            End Get
        End Property

        Public Sub WriteData([data]() As Byte) Implements IProtocolOperationMethods.WriteData
            Throw New NotSupportedException("Anonymous operations cannot directly write data.")
        End Sub

    End Class

    ''' <summary>
    ''' Operation built from a delegate over the wrapped methods. Its packetizer, response check
    ''' and retry count describe an operation that recognizes no packet and accepts no response
    ''' of its own.
    ''' </summary>
    Private NotInheritable Class AnonymousOperation(Of T)
        Implements IProtocolOperation(Of T)

        ''' <summary>
        ''' Never marks a byte as a packet start and rejects every buffer, so no packet is ever
        ''' framed for this operation.
        ''' </summary>
        Private NotInheritable Class NeverPacketizer
            Implements IPacketizer

            Public Function IsPacketStart(value As Byte) As Boolean Implements IPacketizer.IsPacketStart
                Return False
            End Function

            Public Function PacketState(buffer As System.Collections.Generic.IList(Of Byte)) As Reactive.WindowState Implements IPacketizer.PacketState
                Return Reactive.WindowState.Invalid
            End Function
        End Class

        Private ReadOnly _execute As Func(Of IProtocolOperationMethods, IObservable(Of T))

        ''' <summary>
        ''' Shared in a generic class, so there is one instance per closed type T.
        ''' </summary>
        Private Shared ReadOnly _packetizer As Packetizer = Reactive.Communication.Packetizer.FromList(New NeverPacketizer())

        Public Sub New(execute As Func(Of IProtocolOperationMethods, IObservable(Of T)))
            _execute = execute
        End Sub

        Public Function Execute(methods As IProtocolOperationMethods) As IObservable(Of T) Implements IProtocolOperation(Of T).Execute
            ' The methods are wrapped on each execution so that the delegate can never send or
            ' write directly.
            Return _execute.Invoke(New AnonymousOperationMethods(methods))
        End Function

        Public ReadOnly Property MaxTries As Integer Implements IProtocolOperation(Of T).MaxTries
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property Packetizer As Packetizer Implements IProtocolOperation(Of T).Packetizer
            Get
                Return AnonymousOperation(Of T)._packetizer
            End Get
        End Property

        Public ReadOnly Property Timeout As TimeSpan Implements IProtocolOperation(Of T).Timeout
            Get
                Return TimeSpan.FromMilliseconds(500)
            End Get
        End Property

        Public Function CheckResponse(command() As Byte, response() As Byte) As Boolean Implements IProtocolOperation(Of T).CheckResponse
            Return False
        End Function

        Public Function Shutdown(send As Func(Of Byte(), Threading.CancellationToken, Threading.Tasks.Task(Of Byte()))) As System.IObservable(Of T) Implements IProtocolOperation(Of T).Shutdown
            Return Observable.Empty(Of T)()
        End Function
    End Class
End Module

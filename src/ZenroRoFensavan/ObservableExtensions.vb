Imports System.Reactive.Linq

''' <summary>
''' Extension methods over Rx observable sequences.
''' </summary>
Public Module ObservableExtensions
    ''' <summary>
    ''' Transform the observable sequence to a sequence of <see cref="Unit"/> instances by ignoring the values
    ''' produced by the source observable. Errors and the completion event are passed thru like in the source
    ''' observable.
    ''' </summary>
    ''' <typeparam name="T">Underlying data type of source observable.</typeparam>
    ''' <param name="source">The source observable to transform.</param>
    ''' <returns>Observable sequence ignoring the data produced by the source observable.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToUnit(Of T)(source As IObservable(Of T)) As IObservable(Of System.Reactive.Unit)
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        ' Every value becomes the single Unit.Default, so only the number and timing of values
        ' remain. OnError and OnCompleted pass through Select unchanged.
        Return source.Select(Function(v) System.Reactive.Unit.Default)
    End Function
End Module

' Stand-in for the Rxx library (reactive extras for WPF): turns a routed command on an element into
' an observable, and keeps only the Right values of an Either sequence.
Imports System.Reactive
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports ZenroRo.Reactive

Namespace Rxx
  Public Module CommandObservable
    ''' <summary>
    ''' While subscribed, a CommandBinding for command sits in element.CommandBindings. Each
    ''' CanExecute query is pushed as Left (the subscriber may set CanExecute) and each execution
    ''' as Right. Disposing the subscription removes the binding.
    ''' </summary>
    <Extension>
    Public Function AsObservable(command As RoutedCommand, element As UIElement) As IObservable(Of Either(Of EventPattern(Of CanExecuteRoutedEventArgs), EventPattern(Of ExecutedRoutedEventArgs)))
      If command Is Nothing Then Throw New ArgumentNullException("command")
      If element Is Nothing Then Throw New ArgumentNullException("element")

      Return Observable.Create(Of Either(Of EventPattern(Of CanExecuteRoutedEventArgs), EventPattern(Of ExecutedRoutedEventArgs)))(
        Function(observer)
          Dim binding = New CommandBinding(command)
          AddHandler binding.CanExecute, Sub(sender, e) observer.OnNext(Either(Of EventPattern(Of CanExecuteRoutedEventArgs), EventPattern(Of ExecutedRoutedEventArgs)).Left(New EventPattern(Of CanExecuteRoutedEventArgs)(sender, e)))
          AddHandler binding.Executed, Sub(sender, e) observer.OnNext(Either(Of EventPattern(Of CanExecuteRoutedEventArgs), EventPattern(Of ExecutedRoutedEventArgs)).Right(New EventPattern(Of ExecutedRoutedEventArgs)(sender, e)))
          element.CommandBindings.Add(binding)
          Return Disposable.Create(Sub() element.CommandBindings.Remove(binding))
        End Function)
    End Function

    ''' <summary>
    ''' Drops Left values and projects each Right value with selector.
    ''' </summary>
    <Extension>
    Public Function SelectRight(Of TLeft, TRight, TResult)(source As IObservable(Of Either(Of TLeft, TRight)), selector As Func(Of TRight, TResult)) As IObservable(Of TResult)
      If source Is Nothing Then Throw New ArgumentNullException("source")
      If selector Is Nothing Then Throw New ArgumentNullException("selector")

      Return source.Where(Function(e) Not e.IsLeft).Select(Function(e) e.Switch(Of TResult)(Function(l) Nothing, selector))
    End Function
  End Module
End Namespace

' Stand-in for the maker's ZenroRo.Extensions library: chaining helpers on tasks and the task-to-observable adapters.
Imports System.Reactive.Disposables
Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Reactive.Communication

Namespace ZenroRo.Extensions
    Public Module TaskExtensions
        ''' <summary>Runs continuation with the result once task succeeds; faults and cancellation pass through.</summary>
        <Extension()>
        Public Async Function [Then](Of T, TResult)(task As Task(Of T), continuation As Func(Of T, Task(Of TResult))) As Task(Of TResult)
            Return Await continuation(Await task)
        End Function

        <Extension()>
        Public Async Function [Then](task As Task, continuation As Func(Of Task)) As Task
            Await task
            Await continuation()
        End Function

        <Extension()>
        Public Async Function [Do](Of T)(task As Task(Of T), action As Action(Of T)) As Task
            action(Await task)
        End Function

        ''' <summary>Runs continuation now when task is Nothing, else after task succeeds.</summary>
        <Extension()>
        Public Function NowOrThen(task As Task, continuation As Func(Of Task)) As Task
            If task Is Nothing Then Return continuation()
            Return task.Then(continuation)
        End Function

        ''' <summary>The task's result as one value; a cancelled task just completes.</summary>
        <Extension()>
        Public Function ToCancellableObservable(Of T)(task As Task(Of T)) As IObservable(Of T)
            Return task.ToObservable().Catch(Function(ex As OperationCanceledException) Observable.Empty(Of T)())
        End Function

        ''' <summary>
        ''' Adapts a task-form operation: each progress call is a value, the end of the task completes
        ''' (a fault is the error), and disposing the subscription cancels the token.
        ''' </summary>
        <Extension()>
        Public Function ToObservable(Of T)(execute As Func(Of IProtocolOperationMethods, CancellationToken, Action(Of T), Task)) As Func(Of IProtocolOperationMethods, IObservable(Of T))
            Return Function(methods) Observable.Create(Of T)(
                Function(obs As IObserver(Of T)) As IDisposable
                    Dim cancel As New CancellationDisposable
                    Dim running As Task
                    Try
                        running = execute(methods, cancel.Token, AddressOf obs.OnNext)
                    Catch ex As Exception
                        obs.OnError(ex)
                        Return cancel
                    End Try
                    running.ContinueWith(Sub(finished)
                                             If finished.IsFaulted Then obs.OnError(finished.Exception.InnerException) Else obs.OnCompleted()
                                         End Sub)
                    Return cancel
                End Function)
        End Function
    End Module
End Namespace

' Streams tightening results into a bindable collection while subscribed and exposes the last
' stream error as ErrorMessage. The constructor subscribes immediately through Resume. Suspend
' drops the subscription, and a later Resume subscribes again, calling the results factory anew
' because the source is deferred. Each arriving result clears any error, and Columns is passed
' through for the view.
Imports System.Collections.ObjectModel
Imports System.Reactive
Imports System.Reactive.Disposables
Imports System.Reactive.Linq

Namespace ViewModel
    Friend NotInheritable Class ResultViewModel
        Inherits ViewModelBase
        Implements IDisposable

        Public Sub New(results As Func(Of IObservable(Of Communication.TighteningResult)), columns As IList(Of String))
            If results Is Nothing Then Throw New ArgumentNullException("results")
            If columns Is Nothing Then Throw New ArgumentNullException("columns")
            ' A read-only columns list is rejected with ArgumentException.
            If columns.IsReadOnly Then Throw New ArgumentException("Columns list cannot be readonly.", "columns")

            ' Defer runs the factory on every subscription, so each Resume after Suspend gets a
            ' fresh stream instead of reusing one that has ended.
            _resultSource = Observable.Defer(results)
            Me.[Resume]()
            _columns = columns
        End Sub

#Region "IDisposable"
        Private disposedValue As Boolean

        Private Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If _resultSub IsNot Nothing Then
                        _resultSub.Dispose()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        Private ReadOnly _resultSource As IObservable(Of Communication.TighteningResult)
        Private _resultSub As IDisposable

        Private ReadOnly _results As ObservableCollection(Of Communication.TighteningResult) = New ObservableCollection(Of Communication.TighteningResult)()
        Private ReadOnly _columns As IList(Of String)

        Public ReadOnly Property Results As ObservableCollection(Of Communication.TighteningResult)
            Get
                Return _results
            End Get
        End Property

        Public ReadOnly Property Columns As IList(Of String)
            Get
                Return _columns
            End Get
        End Property

        Private _errorMessage As String
        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Private Set(value As String)
                ' The comparison ignores case, so a new error whose text differs only in letter
                ' case keeps the old text and raises no change.
                If Not String.Equals(value, _errorMessage, StringComparison.OrdinalIgnoreCase) Then
                    _errorMessage = value
                    OnPropertyChanged("ErrorMessage")
                End If
            End Set
        End Property

        Public Sub ClearError()
            Me.ErrorMessage = Nothing
        End Sub

        ''' <summary>
        ''' Results already received stay in the collection; only new results stop arriving.
        ''' </summary>
        Public Sub Suspend()
            If _resultSub IsNot Nothing Then
                _resultSub.Dispose()
                _resultSub = Nothing
            End If
        End Sub

        Public Sub [Resume]()
            ' An error ends the stream but leaves _resultSub set, so after an error Resume alone
            ' does nothing. Calling Suspend and then Resume starts a new stream.
            If _resultSub Is Nothing Then
                _resultSub = _resultSource.Subscribe(Sub(r)
                                                         _results.Add(r)
                                                         Me.ErrorMessage = Nothing
                                                     End Sub, Sub(ex)
                                                                  ' Flatten unwraps nested aggregates, and
                                                                  ' InnerException is the first inner exception.
                                                                  ' Example: an AggregateException holding another one
                                                                  ' that holds a TimeoutException shows the
                                                                  ' TimeoutException's message.
                                                                  Dim agg = TryCast(ex, AggregateException)
                                                                  If agg Is Nothing Then
                                                                      Me.ErrorMessage = ex.Message
                                                                  Else
                                                                      Me.ErrorMessage = agg.Flatten().InnerException.Message
                                                                  End If
                                                              End Sub, Sub()
                                                                       End Sub)
            End If
        End Sub


    End Class
End Namespace

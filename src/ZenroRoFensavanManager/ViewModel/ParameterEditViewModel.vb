' Presents the parameters with 1-based positions and a current selection, alongside a tool list
' that the view re-reads whenever toolsUpdated signals. The subscription to toolsUpdated lasts
' until Dispose, which is the only place it ends.
Imports System.Reactive

Namespace ViewModel
    Friend NotInheritable Class ParameterEditViewModel
        Inherits ViewModelBase
        Implements IDisposable

        Public Sub New(parameters As IList(Of Model.Parameter), tools As IEnumerable(Of ToolInfo), toolsUpdated As IObservable(Of Unit))
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
            If tools Is Nothing Then Throw New ArgumentNullException("tools")
            If toolsUpdated Is Nothing Then Throw New ArgumentNullException("toolsUpdated")

            _parameters = parameters.Select(Function(p, i) New Indexed(Of Model.Parameter)(i + 1, p)).ToList()
            ' First throws InvalidOperationException when parameters is empty.
            _currentParameter = _parameters.First()
            _tools = tools
            ' The signal's value is ignored; it only re-raises PropertyChanged for Tools. The same
            ' enumerable is kept, so the view sees new tools only if enumerating it again yields
            ' them.
            _toolUpdateSub = toolsUpdated.Subscribe(Sub(v)
                                                        Me.OnPropertyChanged("Tools")
                                                    End Sub)
        End Sub

        Private disposedValue As Boolean

        Private Sub Dispose(disposing As Boolean)
            ' The flag makes repeat calls harmless, because the subscription is disposed at most
            ' once.
            If Not Me.disposedValue Then
                If disposing Then
                    If _toolUpdateSub IsNot Nothing Then
                        _toolUpdateSub.Dispose()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

        Private ReadOnly _parameters As IList(Of Indexed(Of Model.Parameter))
        Private _currentParameter As Indexed(Of Model.Parameter)
        Private ReadOnly _toolUpdateSub As IDisposable
        Private ReadOnly _tools As IEnumerable(Of ToolInfo)

        Public ReadOnly Property Parameters As IList(Of Indexed(Of Model.Parameter))
            Get
                Return _parameters
            End Get
        End Property

        Public Property CurrentParameter As Indexed(Of Model.Parameter)
            Get
                Return _currentParameter
            End Get
            Set(value As Indexed(Of Model.Parameter))
                ' This is a reference comparison, so another wrapper around the same parameter
                ' still counts as a change.
                If value IsNot _currentParameter Then
                    _currentParameter = value
                    OnPropertyChanged("CurrentParameter")
                End If
            End Set
        End Property

        Public ReadOnly Property Tools As IEnumerable(Of ToolInfo)
            Get
                Return _tools
            End Get
        End Property

    End Class
End Namespace

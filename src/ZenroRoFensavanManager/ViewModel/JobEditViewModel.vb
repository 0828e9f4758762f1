' Holds the jobs and parameters for an edit screen, each wrapped with a 1-based position, together
' with the currently chosen job and parameter. It raises PropertyChanged when either choice moves
' to another wrapper. The constructor copies both inputs into new lists, so later changes to the
' caller's lists are not seen here.
Imports Rxx

Namespace ViewModel
    Friend NotInheritable Class JobEditViewModel
        Inherits ViewModelBase

        Public Sub New(jobs As IList(Of Model.Job), parameters As IList(Of Model.Parameter))
            If jobs Is Nothing Then Throw New ArgumentNullException("jobs")
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")

            ' Example: jobs [A, B] become (1, A) and (2, B). First throws
            ' InvalidOperationException on an empty list, so both lists need at least one item.
            _jobs = jobs.Select(Function(j, i) New Indexed(Of Model.Job)(i + 1, j)).ToList()
            _currentJob = _jobs.First()

            _parameters = parameters.Select(Function(p, i) New Indexed(Of Model.Parameter)(i + 1, p)).ToList()
            _currentParameter = _parameters.First()
        End Sub

        Private ReadOnly _parameters As IList(Of Indexed(Of Model.Parameter))
        Private _currentParameter As Indexed(Of Model.Parameter)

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
                ' This is a reference comparison. A different Indexed wrapper around the same parameter
                ' still counts as a change.
                If value IsNot _currentParameter Then
                    _currentParameter = value
                    OnPropertyChanged("CurrentParameter")
                End If
            End Set
        End Property

        Private ReadOnly _jobs As IList(Of Indexed(Of Model.Job))
        Private _currentJob As Indexed(Of Model.Job)

        Public ReadOnly Property Jobs As IList(Of Indexed(Of Model.Job))
            Get
                Return _jobs
            End Get
        End Property

        Public Property CurrentJob As Indexed(Of Model.Job)
            Get
                Return _currentJob
            End Get
            Set(value As Indexed(Of Model.Job))
                ' Uses the same reference comparison as CurrentParameter. Setting the current
                ' wrapper again raises nothing.
                If value IsNot _currentJob Then
                    _currentJob = value
                    OnPropertyChanged("CurrentJob")
                End If
            End Set
        End Property

    End Class
End Namespace

' Bindable status, progress and error text for a running operation. Each setter raises
' PropertyChanged only when its value actually changes.
Namespace ViewModel
    Friend NotInheritable Class OperationStatusViewModel
        Inherits ViewModelBase

        Private _currentStatus As String
        Private _currentProgress As Integer
        Private _errorMessage As String

        Public Property CurrentStatus As String
            Get
                Return _currentStatus
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so switching
                ' between them raises no change.
                If value <> _currentStatus Then
                    _currentStatus = value
                    OnPropertyChanged("CurrentStatus")
                End If
            End Set
        End Property

        Public Property CurrentProgress As Integer
            Get
                Return _currentProgress
            End Get
            Set(value As Integer)
                ' No range is enforced, so any Integer is stored and reported.
                If value <> _currentProgress Then
                    _currentProgress = value
                    OnPropertyChanged("CurrentProgress")
                End If
            End Set
        End Property

        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Set(value As String)
                ' The comparison is ordinal and case-sensitive, so a message that differs only in
                ' letter case counts as a change.
                If Not String.Equals(value, _errorMessage, StringComparison.Ordinal) Then
                    _errorMessage = value
                    OnPropertyChanged("ErrorMessage")
                End If
            End Set
        End Property

    End Class
End Namespace

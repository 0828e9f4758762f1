Namespace Communication
''' <summary>
''' Progress of a long operation: a percentage and a text for the user.
''' </summary>
Public NotInheritable Class FensavanOperationStatus

    Private ReadOnly _progressPercentage As Integer
    Private ReadOnly _message As String

    Public Sub New(ByVal percent As Integer, ByVal message As String)
        _progressPercentage = percent
        _message = message
    End Sub

    Public ReadOnly Property ProgressPercentage As Integer
        Get
            Return _progressPercentage
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

End Class
End Namespace

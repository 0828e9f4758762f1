' Wraps a fixed value with a selection flag that lists can bind to; the flag starts unselected
' unless the constructor says otherwise. Only the flag can change after construction, and changing
' it raises PropertyChanged with the name Selected. Setting the same flag again raises nothing.
Imports System.ComponentModel

Public NotInheritable Class Selected(Of T)
    Implements INotifyPropertyChanged

    Private _selected As Boolean
    Private ReadOnly _value As T

    Public Sub New(value As T)
        Me.New(value, False)
    End Sub

    Public Sub New(value As T, selected As Boolean)
        _value = value
        _selected = selected
    End Sub

    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            If value <> _selected Then
                _selected = value
                OnPropertyChanged("Selected")
            End If
        End Set
    End Property

    Public ReadOnly Property Value As T
        Get
            Return _value
        End Get
    End Property

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

End Class

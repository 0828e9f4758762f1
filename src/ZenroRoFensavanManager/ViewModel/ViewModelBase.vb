' Base class for the view models. It raises PropertyChanged for derived setters and answers WPF's
' per-property IDataErrorInfo queries from an optional table of validators, which a subclass
' supplies by overriding Validators.
Imports System.ComponentModel

Namespace ViewModel
    Friend MustInherit Class ViewModelBase
        Implements INotifyPropertyChanged, IDataErrorInfo

        Protected Sub New()
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Nothing means no validation. Keys are property names, and each function receives this
        ''' view model and returns the error text, with an empty string meaning valid. The table is
        ''' read again on every lookup.
        ''' </summary>
        Public Overridable ReadOnly Property Validators As Dictionary(Of String, Func(Of ViewModelBase, String))
            Get
                Return Nothing
            End Get
        End Property

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                ' Whole-object validation is not offered, so reading Error always throws.
                Throw New NotSupportedException("This class does not support total object validation.")
            End Get
        End Property

        Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Dim validatorTable = Me.Validators
                If validatorTable Is Nothing Then
                    Return String.Empty
                Else
                    Dim validator As Func(Of ViewModelBase, String) = Nothing
                    ' A property without a validator reports no error.
                    If Not validatorTable.TryGetValue(columnName, validator) Then
                        Return String.Empty
                    Else
                        Return validator(Me)
                    End If
                End If
            End Get
        End Property

    End Class
End Namespace

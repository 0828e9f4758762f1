' Modal window showing the progress of a device operation supplied as an observable status stream.
' Each status value updates the view model's progress and message, an error shows its message, and
' completion closes the window. Closing by any route disposes the subscription.
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports ZenroRo.Fensavan.Communication
Imports System.Windows

Namespace View

    ''' <summary>
    ''' Interaction logic for OperationStatusWindow.xaml
    ''' </summary>
    Partial Class OperationStatusWindow

        ''' <summary>
        ''' Kept so the subscription ends when the window closes, stopping updates to a closed
        ''' window.
        ''' </summary>
        Private ReadOnly _statusSub As IDisposable

        Public Sub New( _
            status As IObservable(Of FensavanOperationStatus), isRead As Boolean)
            If status Is Nothing Then Throw New ArgumentNullException("status")
            InitializeComponent()
            Dim vm As New OperationStatusViewModel()
            DataContext = vm
            ' Only read operations change the title; otherwise the XAML title stays.
            If isRead Then Title = "Reading Device"
            _statusSub = _
                status.Subscribe( _
                    Sub(v)
                        vm.CurrentProgress = v.ProgressPercentage
                        vm.CurrentStatus = v.Message
                    End Sub,
                    Sub(ex) vm.ErrorMessage = "Error: " & ex.Message,
                    Sub() Close())
        End Sub

        Private Sub OperationStatusWindow_Closed(sender As Object, e As EventArgs) _
            Handles MyClass.Closed
            If _statusSub IsNot Nothing Then _statusSub.Dispose()
        End Sub

        Private Sub CancelDialog(sender As Object, e As RoutedEventArgs)
            ' Setting DialogResult requires the window to have been shown with ShowDialog; closing
            ' raises Closed, which disposes the subscription.
            Me.DialogResult = False
            Close()
        End Sub
    End Class

End Namespace

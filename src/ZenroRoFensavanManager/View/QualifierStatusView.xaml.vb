' Code-behind for the qualifier status view, which reads the device status into the shared
' application device and writes it back. The commands are enabled only when a device exists and no
' other operation is running. A CurrentTime dependency property holds a time value that SetTimeNow
' refreshes.
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.Model


Namespace View
Partial Friend Class QualifierStatusView
    Private ReadOnly _app As Application = Application.Current

    ''' <summary>
    ''' The default Date.Now is evaluated once, when the shared field initialises, so every instance
    ''' starts with that same time.
    ''' </summary>
    Public Shared ReadOnly CurrentTimeProperty As DependencyProperty = DependencyProperty.Register("CurrentTime",
                                                                                                   GetType(Date),
                                                                                                   GetType(QualifierStatusView),
                                                                                                   New FrameworkPropertyMetadata(Date.Now))

    Public Property CurrentTime As Date
        Get
            Return GetValue(CurrentTimeProperty)
        End Get
        Set(value As Date)
            SetValue(CurrentTimeProperty, value)
        End Set
    End Property

    Private Sub CanExecuteStatus(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Both handlers dereference _app.Device, so the command is disabled while it is Nothing.
        e.CanExecute = Not _app.OperationInProgress AndAlso _app.Device IsNot Nothing
    End Sub

    Private Sub ExecuteReadStatus(sender As Object, e As ExecutedRoutedEventArgs)
        _app.RunOperationWithStatus(New Fensavan.QualifierStatusReadOperation, True, Sub(value) _app.Device.Status = value)
    End Sub

    Private Sub ExecuteWriteStatus(sender As Object, e As ExecutedRoutedEventArgs)
        ' Each value the write emits is wrapped as the Left case of an Either whose Right is Unit,
        ' so RunOperationWithStatus receives progress statuses and no result.
        _app.RunOperationWithStatus(ProtocolOperation.Transform(New Fensavan.QualifierStatusWriteOperation(_app.Device.Status), Function(o) o.Select(Function(v) Either(Of Fensavan.Communication.FensavanOperationStatus, System.Reactive.Unit).Left(v))), False)
    End Sub

    Private Sub SetTimeNow(sender As Object, e As RoutedEventArgs)
        If _app.Device IsNot Nothing AndAlso _app.Device.Status IsNot Nothing Then
            ' The offset goes back to zero and CurrentTime takes the present time; nothing happens
            ' without a device and its status.
            _app.Device.Status.TimeOffset = TimeSpan.Zero
            CurrentTime = Date.Now
        End If
    End Sub
End Class
End Namespace

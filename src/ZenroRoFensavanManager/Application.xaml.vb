Imports System.ComponentModel
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Fensavan.Manager.View
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports ZenroRo.Reactive.Communication

''' <summary>
''' Holds the open device and the settings, opens the main window on the find-device page, and runs
''' protocol operations against the device, each over its own transceiver.
''' </summary>
Partial Friend Class Application
    Implements INotifyPropertyChanged

    Public Property Device As Model.Device
    Public Property DeviceFileName As String
    Public Property Settings As Settings

    Private _operationCount As Integer

    ''' <summary>
    ''' True while at least one operation runs.
    ''' </summary>
    Public ReadOnly Property OperationInProgress As Boolean
        Get
            Return _operationCount > 0
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Settings = Settings.Load()
        Dim win As New NavigationWindow()
        win.Title = PathHelper.MessageBoxTitle
        ' Pages move on with their own buttons.
        win.ShowsNavigationUI = False
        AddHandler win.Navigating, AddressOf Window_Navigating
        win.Navigate(CreateFindDevicePage())
        win.Show()
    End Sub

    ''' <summary>
    ''' Back and Forward by key or mouse may not bring back a page while no device is open: the
    ''' edit and results pages need one.
    ''' </summary>
    Private Sub Window_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If Device Is Nothing AndAlso (e.NavigationMode = NavigationMode.Back OrElse e.NavigationMode = NavigationMode.Forward) Then e.Cancel = True
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        If Settings IsNot Nothing Then Settings.Save()
    End Sub

    Public Function CreateFindDevicePage() As FindDevicePage
        Return New FindDevicePage(New FindDeviceViewModel(Settings.RecentDevices))
    End Function

    ''' <summary>
    ''' Shows the status window with the Left values of the operation and hands each Right value
    ''' to onValue on the UI thread.
    ''' </summary>
    Public Sub RunOperationWithStatus(Of T)(op As IProtocolOperation(Of Either(Of FensavanOperationStatus, T)), isRead As Boolean, Optional onValue As Action(Of T) = Nothing)
        ShowStatus(RunOperationWithoutStatus(op), isRead, onValue)
    End Sub

    ''' <summary>
    ''' Shows the status window with the one message while the operation runs, and hands each value
    ''' to onValue on the UI thread.
    ''' </summary>
    Public Sub RunOperation(Of T)(message As String, op As IProtocolOperation(Of T), isRead As Boolean, Optional onValue As Action(Of T) = Nothing)
        Dim values = Observable.Return(Either(Of FensavanOperationStatus, T).Left(New FensavanOperationStatus(0, message))) _
            .Concat(RunOperationWithoutStatus(op).Select(Function(v) Either(Of FensavanOperationStatus, T).Right(v)))
        ShowStatus(values, isRead, onValue)
    End Sub

    ''' <summary>
    ''' The operation starts on each subscription, over a new transceiver that is disposed when it
    ''' ends; values arrive on the UI thread.
    ''' </summary>
    Public Function RunOperationWithoutStatus(Of T)(op As IProtocolOperation(Of T)) As IObservable(Of T)
        Return Observable.Defer(
            Function()
                SetOperationCount(1)
                Return Observable.Using(Function() New ProtocolTransceiver(Device.Address.Io),
                                        Function(trans) trans.PerformOperationAsync(op))
            End Function) _
            .ObserveOn(Dispatcher) _
            .Finally(Sub() SetOperationCount(-1))
    End Function

    Private Sub ShowStatus(Of T)(values As IObservable(Of Either(Of FensavanOperationStatus, T)), isRead As Boolean, onValue As Action(Of T))
        Dim status = values.SelectMany(Function(v) v.Switch(
            Function(l) Observable.Return(l),
            Function(r)
                If onValue IsNot Nothing Then onValue(r)
                Return Observable.Empty(Of FensavanOperationStatus)()
            End Function))
        Dim win As New OperationStatusWindow(status, isRead)
        win.Owner = MainWindow
        win.ShowDialog()
    End Sub

    Private Sub SetOperationCount(change As Integer)
        _operationCount += change
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OperationInProgress"))
        CommandManager.InvalidateRequerySuggested()
    End Sub
End Class

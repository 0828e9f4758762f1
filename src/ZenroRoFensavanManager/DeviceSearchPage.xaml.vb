' Lets the user pick a discovered device and open it. The injected view model is the data context.
' The Open command is available only when its parameter is a FoundDevice. Executing it stores a
' new Model.Device on the application, then navigates to the edit page.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Class DeviceSearchPage
    Inherits Page

    Private ReadOnly _vm As ViewModel.DeviceSearchViewModel
    Private ReadOnly _app As Application = DirectCast(Application.Current, Application)

    ''' <summary>
    ''' A null view model is rejected before InitializeComponent, so the page never runs without a
    ''' data context.
    ''' </summary>
    Public Sub New(viewModel As ViewModel.DeviceSearchViewModel)
        If viewModel Is Nothing Then
            Throw New ArgumentNullException("viewModel")
        End If
        InitializeComponent()
        _vm = viewModel
        DataContext = _vm
    End Sub

    ''' <summary>
    ''' The view model is disposed on every unload, and the page has no means to recreate it.
    ''' </summary>
    Private Sub DeviceSearchPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If (_vm IsNot Nothing) Then
            _vm.Dispose()
        End If
    End Sub

    Private Sub CanExecuteOpen(sender As Object, e As CanExecuteRoutedEventArgs)
        ' If an item is selected then this button can be clicked.
        e.CanExecute = TypeOf (e.Parameter) Is FoundDevice
    End Sub

    Private Sub OnExecuteOpen(sender As Object, e As ExecutedRoutedEventArgs)
        Dim device = TryCast(e.Parameter, FoundDevice)
        If (device IsNot Nothing) Then
            ' The address seeds the application-wide device and the name goes into its status,
            ' both before EditPage is constructed.
            _app.Device = New Model.Device(device.Address)
            _app.Device.Status.ControllerName = device.Name
            NavigationService.Navigate(New View.EditPage())
        End If
    End Sub

    Private Sub ConnectToNone(sender As Object, e As RoutedEventArgs)
        NavigationService.Navigate(_app.CreateFindDevicePage())
    End Sub

End Class

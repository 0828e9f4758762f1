' Start page where the user chooses a device. On load it clears the current device and file name
' and fills the IP and port boxes from the most recent device, or from a fixed default. The user
' can then open a saved .adx setup, go to a network search, or connect to the typed address. A
' successful open or connect stores a Device in the shared application object and navigates to a
' new EditPage. A failed connect offers offline mode instead. The Connecting property blocks a
' second attempt and is cleared when the connect operation ends.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Reactive.Linq
Imports System.Xml.Linq
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.Fensavan.Manager.Serialization
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.UI
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Namespace View
Partial Friend Class FindDevicePage

	Private ReadOnly _app As Application = CType(Application.Current, Application)
	Private ReadOnly _viewModel As FindDeviceViewModel
	''' <summary>
	''' Holds the subscription of the pending connect; the Finally step disposes it and sets it back
	''' to Nothing.
	''' </summary>
	Private _connectOp As IDisposable

	Public Sub New(viewModel As FindDeviceViewModel)
		If viewModel Is Nothing Then
			Throw New ArgumentNullException("viewModel")
		End If

		InitializeComponent()

		_viewModel = viewModel
		DataContext = _viewModel
	End Sub

    ''' <summary>
    ''' Runs each time the page is shown, including after ChangeDevice on the edit page, so the
    ''' previous device and file name are dropped.
    ''' </summary>
    Private Sub FindDevicePage_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
		Dim ip As IPAddress = Nothing
		_app.DeviceFileName = Nothing
		_app.Device = Nothing

		Dim port As Integer
		If _viewModel.RecentDevices.Count > 0 Then
			Dim addr As DeviceAddress = Nothing
			' Only the newest recent entry is used; if its address does not parse, the default
			' below applies.
			If DeviceAddress.TryParse(_viewModel.RecentDevices(0).Address, addr) Then
				ip = addr.Address
				port = addr.Port
			End If
		End If

		If ip Is Nothing Then
			ip = New IPAddress(New Byte() {192,168,1,68})
			port = 4545
		End If

		' Only a dotted four-part form fills the four boxes; any other form leaves them unchanged,
		' though the port box is still set.
		Dim parts = ip.ToString().Split("."c)
		If parts.Length = 4 Then
			Me.txtIp0.Text = parts(0)
			Me.txtIp1.Text = parts(1)
			Me.txtIp2.Text = parts(2)
			Me.txtIp3.Text = parts(3)
		End If

		Me.txtPort.Text = port.ToString(CultureInfo.CurrentCulture)
    End Sub

	''' <summary>
	''' Dependency property, default False, so the markup can bind to the connecting state.
	''' </summary>
	Public Shared ReadOnly ConnectingProperty As DependencyProperty = DependencyProperty.Register("Connecting",GetType(Boolean),GetType(FindDevicePage), New FrameworkPropertyMetadata(False))
    Public Property Connecting As Boolean
       Get
           Return CBool(GetValue(ConnectingProperty))
       End Get
       Set
           SetValue(ConnectingProperty, value)
       End Set
    End Property

    Private Sub OpenDevice(sender As Object, e As ExecutedRoutedEventArgs)
		Dim fileName As String
		' A RecentDevice passed as the command parameter names the file; any other parameter opens
		' a file dialog.
		Dim recentDevice = TryCast(e.Parameter, RecentDevice)
		If recentDevice Is Nothing Then
			Dim dlg = New Microsoft.Win32.OpenFileDialog()
			dlg.Title = "Open Device Setup"
			dlg.Filter = "XPAQ/FENSAVAN Device Setup (*.adx)|*.adx"
			If Not dlg.ShowDialog() Then
				Return
			End If
			fileName = dlg.FileName
		Else
			' A missing recent file only asks whether to drop the entry; either way the page
			' stays.
			If Not File.Exists(recentDevice.FileName) Then
				
				If MessageBox.Show(My.Resources.Resources.RecentFileNotFound, PathHelper.MessageBoxTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
					_app.Settings.RecentDevices.Remove(recentDevice)
				End If

				Return
			End If
			fileName = recentDevice.FileName
		End If

		' Any load or parse failure is shown as a message and the page stays; navigation happens
		' only after the device, file name and recent list are updated.
		Try
			_app.Device = DeviceSerializer.Deserialize(XElement.Load(fileName))
			_app.DeviceFileName = fileName
			_app.Settings.AddRecentDevice(_app.DeviceFileName, _app.Device.Address)
		Catch ex As Exception
			MessageBox.Show(String.Format(CultureInfo.CurrentCulture, "Device setup could not be loaded because:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return
		End Try
		
		GoToEdit()
	End Sub

	Private Sub FindEthernet(sender As Object, e As RoutedEventArgs)
		NavigationService.Navigate(New DeviceSearchPage(New DeviceSearchViewModel(_app.Settings.FindAddress)))
	End Sub

	Private Sub ConnectEthernet(sender As Object, e As RoutedEventArgs)
		If Connecting Then
			Return
		End If

		Dim ip As IPAddress
		Dim port As UShort
		Dim addr As DeviceAddress

		Try
			' Each box is parsed as a Byte (0 to 255) and the port as a UShort (0 to 65535); text
			' such as "256" or an empty box fails and gives the single message below.
			ip = new IPAddress(New Byte() {Byte.Parse(Me.txtIp0.Text, CultureInfo.CurrentCulture), Byte.Parse(Me.txtIp1.Text, CultureInfo.CurrentCulture), Byte.Parse(Me.txtIp2.Text, CultureInfo.CurrentCulture), Byte.Parse(Me.txtIp3.Text, CultureInfo.CurrentCulture)})
			port = UShort.Parse(Me.txtPort.Text, CultureInfo.CurrentCulture)
			addr = new DeviceAddress(ip, port)
		Catch ex As Exception
			MessageBox.Show("IP address could not be parsed.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return
		End Try

		Connecting = True
		Dim trans = New ProtocolTransceiver(addr.Io)
		Try
			' ObserveOn moves the callbacks onto the UI thread. Finally runs after success, error
			' or disposal: it disposes the transceiver and subscription and clears Connecting.
			' Success creates a new Device for the typed address and opens the edit page.
			_connectOp = trans.PerformOperationAsync(New AqConnectOperation(addr)).ObserveOn(Me.Dispatcher).Finally(
				Sub()
					If trans IsNot Nothing Then
						trans.Dispose()
						trans = Nothing
					End If
					If _connectOp IsNot Nothing Then
						_connectOp.Dispose()
						_connectOp = Nothing
					End If
					Connecting = False
				End Sub).Subscribe(
					Sub(v)
						_app.Device = New Device(addr)
						GoToEdit()
					End Sub,
					Sub(ex) PromptRunOffline())
		Catch
			' A synchronous failure while starting the operation releases the transceiver, lets
			' the next click connect again and also offers offline mode.
			If trans IsNot Nothing Then
				trans.Dispose()
			End If
			Connecting = False
			PromptRunOffline()
		End Try
	End Sub

	Private Sub GoToEdit()
		NavigationService.Navigate(New EditPage())
	End Sub

	Private Sub PromptRunOffline()
		If MessageBox.Show(My.Resources.Resources.ConnectFailureMessage, PathHelper.MessageBoxTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
			' Offline mode uses a device with DeviceAddress.None and still opens the edit page.
			_app.Device = New Device(DeviceAddress.None)
			GoToEdit()
		End If
	End Sub

End Class
End Namespace

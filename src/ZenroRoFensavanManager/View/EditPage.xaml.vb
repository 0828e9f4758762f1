' Code-behind for the page that edits the device setup held by the shared application object. On
' load it builds the parameter and job view models from that device and opens the upload window at
' once when no job has any parameters yet. Commands save the setup to an .adx file and open modal
' windows that read from or write to the device. Other handlers show the about box, rename a tool
' directly on the controller, and navigate to the device search or results pages. The three
' expanders act as an accordion once the page has loaded.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.Fensavan.Manager.Serialization
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports ZenroRo.UI

Namespace View
Partial Friend Class EditPage
	''' <summary>
	''' Every handler reaches the shared device, file name, settings and operation runner through
	''' this cast, which throws if the running application is of another type.
	''' </summary>
	Private ReadOnly _app as Application = CType(Application.Current, Application)

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub EditPage_Loaded(sender As Object,  e As RoutedEventArgs) Handles Me.Loaded
		' Turns the device's PropertyChanged event into a stream that emits only for the "Tools"
		' property (ordinal match), so the parameter view model can follow tool list changes; the
		' handler is attached on subscription and removed on disposal.
		Dim toolsChanged = Observable.FromEventPattern(Of PropertyChangedEventHandler, PropertyChangedEventArgs)(Sub(h) AddHandler _app.Device.PropertyChanged, h, Sub(h) RemoveHandler _app.Device.PropertyChanged, h).Where(Function(ep) String.Equals(ep.EventArgs.PropertyName,"Tools",StringComparison.Ordinal)).ToUnit()
		tiParams.DataContext = new ParameterEditViewModel(_app.Device.Parameters, _app.Device.Tools, toolsChanged)
		tiJobs.DataContext = New JobEditViewModel(_app.Device.Jobs, _app.Device.Parameters)

		' Any returns False for an empty job list too, so a device with no jobs also triggers the
		' read; the call skips CanExecuteReadAll and passes no event args, which ExecuteReadAll
		' never reads.
		If Not _app.Device.Jobs.Any(Function(j) j.Parameters.Count > 0) Then
			ExecuteReadAll(Me, Nothing)
		End If
	End Sub

	Private Sub ChangeDevice(sender As Object, e As RoutedEventArgs)
	    NavigationService.Navigate(_app.CreateFindDevicePage())
	End Sub

    Private Sub ExecuteSave(sender As Object, e As ExecutedRoutedEventArgs)
		Save(False)
    End Sub

    Private Sub ExecuteSaveAs(sender As Object, e As ExecutedRoutedEventArgs)
		Save(True)
    End Sub

	''' <summary>
	''' showDialog forces a file choice (Save As); otherwise the dialog appears only while no file
	''' name is known, and Cancel returns without saving or changing the name.
	''' </summary>
	Private Sub Save(showDialog As Boolean)
		If showDialog OrElse String.IsNullOrWhiteSpace(_app.DeviceFileName) Then
			Dim dlg = New Microsoft.Win32.SaveFileDialog()
			dlg.Title = "Save Device Setup"
			dlg.Filter = "XPAQ/FENSAVAN Device Setup (*.adx)|*.adx"
			If Not dlg.ShowDialog() Then
				Return
			End If
			_app.DeviceFileName = dlg.FileName
		End If

		If Not String.IsNullOrWhiteSpace(_app.DeviceFileName) Then
			Try
				' On success the file and device address go to the recent list; any exception here
				' is shown as a message and not rethrown, while the chosen file name stays set.
				DeviceSerializer.Serialize(_app.Device).Save(_app.DeviceFileName)
				_app.Settings.AddRecentDevice(_app.DeviceFileName, _app.Device.Address)
			Catch ex as Exception
				MessageBox.Show(String.Format(CultureInfo.CurrentCulture, "Device setup could not be saved because:{0}{1}", Environment.NewLine, ex.Message), PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			End Try
		End If
	End Sub

    Private Sub CanExecuteReadAll(sender As Object, e As CanExecuteRoutedEventArgs)
		' Read all and Write all use the same rule: they are disabled when there is no device or
		' while another operation runs.
		e.CanExecute = _app.Device IsNot Nothing AndAlso Not _app.OperationInProgress
    End Sub

    Private Sub ExecuteReadAll(sender As Object, e As ExecutedRoutedEventArgs)
		Dim win = CreateSyncWindow(SyncDirection.Read)
		win.Title = "Upload from Device"
		win.ShowDialog()
    End Sub

    Private Sub CanExecuteWriteAll(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = _app.Device IsNot Nothing AndAlso Not _app.OperationInProgress
    End Sub

    Private Sub ExecuteWriteAll(sender As Object, e As ExecutedRoutedEventArgs)
		Dim win = CreateSyncWindow(SyncDirection.Write)
		win.Title = "Download to Device"
		win.ShowDialog()
    End Sub

	''' <summary>
	''' Both directions share one view model type over the current device; ShowDialog is modal, so
	''' the command handlers return only after the window closes.
	''' </summary>
	Private Function CreateSyncWindow(direction As SyncDirection) As DeviceSyncWindow
		Return New DeviceSyncWindow(New DeviceSyncViewModel(direction, _app.Device))
	End Function

    Private Sub ExecuteHelp(sender As Object, e As ExecutedRoutedEventArgs)
		Dim dlg = New AboutWindow()
		dlg.Description = My.Resources.Resources.AboutDescription
		' The about box borrows the icon of the window that directly hosts this page.
		dlg.Image = CType(Parent, Window).Icon
		dlg.ShowDialog()
    End Sub

    Private Sub ExecuteRenameTool(sender As Object, e As ExecutedRoutedEventArgs)
		' Renames the tool of the task chosen in the task form.
		Dim tool = CType(tiParams.DataContext, ParameterEditViewModel).CurrentParameter.Value.Tool
		Dim vm = New ToolEditViewModel(tool.Name)
		Dim win = New ToolEditWindow(vm) With {.Owner = Window.GetWindow(Me)}
		' The controller keeps 1 to 8 characters; an empty name counts as Cancel.
		If Not win.ShowDialog() OrElse String.IsNullOrEmpty(vm.NewName) OrElse String.Equals(vm.NewName, vm.OldName, StringComparison.Ordinal) Then Return
		' The controller keeps its tools in 16 slots (0 to 15), as Read all reads them. Device.Tools
		' keeps no slot numbers (task tools come first, empty slots are left out), so the slot and
		' kind of the tool's address and channel are read from the controller.
		Dim mapper As New ToolInfoMapper()
		' slot, kind and i are captured by the read callback, which sees the 16 reads in order 0
		' to 15, so i equals the slot number of each result; when several slots match, the last
		' one wins, e.g. matches at 3 and 9 give slot 9.
		Dim slot = -1, kind = ToolKind.None, i = 0
		_app.RunOperation("Reading tools.", ProtocolOperation.Concat(Of Tuple(Of ToolKind, ToolInfo))(Enumerable.Range(0, 16).Select(Function(n) mapper.CreateReadOperation(CByte(n)))), True,
			Sub(t)
				' Kind None marks an empty slot; a match is made on address and channel only,
				' never on name.
				If t.Item1 <> ToolKind.None AndAlso t.Item2.XbeeAddress = tool.XbeeAddress AndAlso t.Item2.XbeeChannel = tool.XbeeChannel Then slot = i : kind = t.Item1
				i += 1
			End Sub)
		' slot stays -1 when no read matched.
		If slot < 0 Then
			MessageBox.Show("The tool was not found on the device.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
			Return
		End If
		' The write sends a copy, so the model keeps the old name until the write callback runs.
		Dim renamed = New ToolInfo()
		tool.CopyTo(renamed)
		renamed.Name = vm.NewName
		' Once written, every entry of the device's tool list with this address and channel, and
		' the task's own tool, take the new name.
		_app.RunOperation("Writing tool.", mapper.CreateWriteOperation(Tuple.Create(kind, renamed), CByte(slot)), False,
			Sub(u)
				For Each t In _app.Device.Tools.Concat({tool}).Where(Function(x) x.XbeeAddress = tool.XbeeAddress AndAlso x.XbeeChannel = tool.XbeeChannel)
					t.Name = vm.NewName
				Next
			End Sub)
    End Sub

    Private Sub StartLogging(sender As Object,e As RoutedEventArgs)

		' The view model gets a factory that starts a tighting result subscription without status
		' display, plus the stored result columns; logging then belongs to the results page.
		Dim viewModel As ResultViewModel = New ResultViewModel(Function() _app.RunOperationWithoutStatus(New TighteningResultSubscriptionOperation()), _app.Settings.ResultColumns)

		NavigationService.Navigate(New ResultsPage(viewModel))
    End Sub

	#Region "TreeViewItem Expander Behavior"

    ''' <summary>
    ''' Each Expanded handler closes the other two; the IsLoaded check lets the expansion states set
    ''' while the page loads stand without collapsing each other.
    ''' </summary>
    Private Sub sbParams_Expanded(sender As Object, e As RoutedEventArgs) Handles sbParams.Expanded
		If Me.IsLoaded Then
			sbJobs.IsExpanded = False
			sbStatus.IsExpanded = False
		End If
    End Sub

    Private Sub sbJobs_Expanded(sender As Object, e As RoutedEventArgs) Handles sbJobs.Expanded
		If Me.IsLoaded Then
			sbParams.IsExpanded = False
			sbStatus.IsExpanded = False
		End If
    End Sub

    Private Sub sbStatus_Expanded(sender As Object, e As RoutedEventArgs) Handles sbStatus.Expanded
		If Me.IsLoaded Then
			sbParams.IsExpanded = False
			sbJobs.IsExpanded = False
		End If
    End Sub
	#End Region

	#Region "ListView GotFocus Behavior"
    ''' <summary>
    ''' Focus in the job list opens the job expander, whose own Expanded handler then closes the
    ''' other two.
    ''' </summary>
    Private Sub lstJobs_GotFocus(sender As Object, e As RoutedEventArgs)
		If Me.IsLoaded Then
			sbJobs.IsExpanded = True
		End If
    End Sub
	#End Region

End Class
End Namespace

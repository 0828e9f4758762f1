' Shows tightening results in a grid whose columns come from the view model's column names. The
' user can save the results to CSV, load saved results through an application operation, and
' choose columns. Loading suspends the view model and subscribes to an observable that yields
' status messages and results. A second click on the same button disposes that subscription to
' cancel. ClearSubscription restores the button and resumes the view model after either path. The
' application's PropertyChanged is handled only between Loaded and Unloaded.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports System.Reflection

Namespace View
    Partial Class ResultsPage
        Inherits Page

        Private ReadOnly _vm As ResultViewModel
        Private ReadOnly _app As Application = DirectCast(Application.Current, Application)
        Private _savedResultSubscrip As IDisposable
        ''' <summary>
        ''' Shared by the CSV save loop and the load subscription, so results are not added while
        ''' being enumerated.
        ''' </summary>
        Private _resultLock As New Object()

        Public Sub New(viewModel As ResultViewModel)
            If (viewModel Is Nothing) Then
                Throw New ArgumentNullException("viewModel")
            End If
            InitializeComponent()
            _vm = viewModel
            ' Columns are built from _vm directly, before DataContext is assigned.
            RefreshColumns()
            DataContext = viewModel
        End Sub

        Private Sub ResultsPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
            ' Attached while the page is shown; Unloaded detaches it.
            AddHandler _app.PropertyChanged, AddressOf AppPropertyChanged
        End Sub

        Private Sub ResultsPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
            _vm.Dispose()
            ' When the user leaves this screen, the OperationInProgress property may change.
            ' It is not data bound so we explicitly enable or disable Load Results as is appropriate.
            btnLoadResults.IsEnabled = Not _app.OperationInProgress
            btnSaveResults.IsEnabled = Not _app.OperationInProgress
            RemoveHandler _app.PropertyChanged, AddressOf AppPropertyChanged
        End Sub

        Private Sub btnSaveResults_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveResults.Click
            Dim dialog As New Microsoft.Win32.SaveFileDialog
            dialog.Filter = "CSV file (*.csv)|*.csv"
            dialog.Title = "Save Results"
            ' ShowDialog returns a nullable Boolean; a cancelled dialog gives False and nothing is
            ' written.
            If dialog.ShowDialog() = False Then
                Return
            End If
            ' The file gets CsvHeader first, then each result's ToString on its own line, in
            ' collection order.
            Using writer As New StreamWriter(dialog.FileName)
                writer.WriteLine(TighteningResult.CsvHeader)
                SyncLock _resultLock
                    For Each result In _vm.Results
                        writer.WriteLine(result.ToString())
                    Next
                End SyncLock
            End Using
        End Sub

        Private Sub btnLoadResults_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadResults.Click
            ' A null subscription means no load is running, so this click starts one; otherwise
            ' the same button cancels.
            If (_savedResultSubscrip Is Nothing) Then
                ' if we are not currently canceling
                Dim count = 0
                Dim failure As Exception = Nothing
                _vm.Suspend()
                ' Suspend logging of incoming results for the duration of the operation
                _vm.ClearError()
                ' Load Saved Results and Cancel Load Results buttons should have no effect on error state.  Error Clear button only.
                _savedResultSubscrip = _
                    _app.RunOperationWithoutStatus( _
                        New OldResultsOperation()) _
                    .Finally(Sub()
                                 ' Finally runs after completion or error, once OnError has stored
                                 ' failure, and also on disposal. For example, three results
                                 ' followed by an error show "Load failed after 3 results: " plus
                                 ' the message.
                                 tbStatus.Text = If(failure Is Nothing, String.Format(CultureInfo.CurrentCulture, "Load completed: {0} results retrieved.", count),
                                                    String.Format(CultureInfo.CurrentCulture, "Load failed after {0} results: {1}", count, failure.Message))
                                 ClearSubscription()
                             End Sub) _
                    .Subscribe( _
                        Sub(ei)
                            ' Each item is either a status or a result. Switch sends statuses to
                            ' the text block and adds results to the view model under the lock,
                            ' counting each one.
                            ei.Switch( _
                                Sub(status)
                                    tbStatus.Text = status.Message
                                End Sub, _
                                Sub(v)
                                    SyncLock _resultLock
                                        _vm.Results.Add(v)
                                    End SyncLock
                                    count += 1
                                End Sub)
                        End Sub, _
                        Sub(ex)
                            ' Kept for the status line that Finally writes next.
                            failure = ex
                        End Sub)
                ' Until ClearSubscription resets it, the button acts as cancel.
                btnLoadResults.Content = "Cancel Load Results"
            Else
                ' we are currently canceling
                _savedResultSubscrip.Dispose()
                ' After disposal, the field is reset so the next click starts a fresh load.
                ClearSubscription()
            End If
        End Sub

        ''' <summary>
        ''' Shared reset for finished and cancelled loads; Resume pairs with the Suspend made at
        ''' load start.
        ''' </summary>
        Private Sub ClearSubscription()
            _savedResultSubscrip = Nothing
            btnLoadResults.Content = "Load Saved Results"
            _vm.Resume()
        End Sub

        Private Sub ClearError(sender As Object, e As RoutedEventArgs)
            _vm.ClearError()
        End Sub

        Private Sub GoToEdit(sender As Object, e As RoutedEventArgs)
            NavigationService.GoBack()
        End Sub

        Private Sub PickColumns(sender As Object, e As RoutedEventArgs)
            ' The picker receives the current columns and every public property name of
            ' TighteningResult as candidates.
            Dim columnPicker As New ColumnPickerWindow(_vm.Columns, GetType(TighteningResult).GetProperties().Select(Function(p) p.Name))
            If columnPicker.ShowDialog() = False Then
                Return
            End If
            ' A confirmed selection replaces the column list wholesale, then the grid is rebuilt
            ' from it.
            _vm.Columns.Clear()
            For Each column In columnPicker.SelectedColumns
                _vm.Columns.Add(column)
            Next
            RefreshColumns()
        End Sub

        Private Sub RefreshColumns()
            ' CType throws if the view is some other type; only a missing view returns early.
            Dim gridView = CType(lvwResults.View, GridView)
            If (gridView Is Nothing) Then
                Return
            End If
            gridView.Columns.Clear()
            If (_vm.Columns Is Nothing) Then
                Return
            End If
            For Each columnName In _vm.Columns
                Dim converter As IValueConverter = Nothing

                ' A name that matches no TighteningResult property still gets a column, with no
                ' converter.
                Dim prop = GetType(TighteningResult).GetProperty(columnName)
                Dim attributes = If(prop IsNot Nothing, prop.GetCustomAttributes(GetType(ResultViewConverterAttribute), False), Nothing)
                If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
                    Dim attrib As ResultViewConverterAttribute = TryCast(attributes(0), ResultViewConverterAttribute)
                    If attrib IsNot Nothing Then
                        ' The converter type named by the attribute is instantiated anew for each
                        ' column on every refresh, so it needs a parameterless constructor.
                        converter = DirectCast(Activator.CreateInstance(attrib.Converter), IValueConverter)
                    End If
                End If

                ' The binding path is the column name itself, so a column named X shows each row's
                ' X property.
                gridView.Columns.Add(New GridViewColumn() With {.Header = columnName, .DisplayMemberBinding = New Binding(columnName) With {.Converter = converter}})
            Next
        End Sub

        Private Sub AppPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' The OperationInProgress property is not data bound so implementing INotifyPropertyChanged is pointless.
            ' We handle it here by explicitly enabling or disabling Load Results as is appropriate.
            If String.Equals(e.PropertyName, "OperationInProgress", StringComparison.Ordinal) Then
                ' While this page's own load runs, the button stays enabled so it can cancel.
                ' Otherwise it is enabled only when no operation is in progress.
                btnLoadResults.IsEnabled = _savedResultSubscrip IsNot Nothing OrElse Not _app.OperationInProgress
            End If
        End Sub
    End Class
End Namespace

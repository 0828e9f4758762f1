' Code-behind for the job editing view: it follows the JobEditViewModel set as DataContext and
' handles routed commands that copy a job, read or write a job on the device, and add, remove or
' reorder the current job's parameters. Device work is built as two protocol operations, job data
' plus job name, joined and handed to the application's RunOperation. When the DataContext
' changes, the handler detaches from the old view model, attaches to the new one's PropertyChanged
' and re-hooks the current job's parameter collection. That collection is tracked through
' _currentJob so that each added parameter scrolls the list to its end.
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports System.Collections.ObjectModel
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Fensavan.Manager.Communication
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reactive
Imports System.Windows
Imports System.Windows.Input

Namespace View

    ''' <summary>
    ''' Interaction logic for JobEditView.xaml
    ''' </summary>
    Partial Class JobEditView

        ''' <summary>
        ''' Application instance used to look up shared templates and to run device operations.
        ''' </summary>
        Private ReadOnly _app As Application = CType(Application.Current, Application)
        Private _vm As JobEditViewModel
        Private ReadOnly _mapper As New JobMapper()
        ''' <summary>
        ''' Job whose Parameters collection has OnJobParametersChanged attached, or Nothing when
        ''' none is attached; kept so the handler is removed from the same collection it was added
        ''' to, even after the view model's CurrentJob has moved on.
        ''' </summary>
        Private _currentJob As Job

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub JobEditView_Unloaded(sender As Object, e As RoutedEventArgs) _
            Handles MyClass.Unloaded
            ' Detaches the collection handler so the job's collection no longer holds a reference
            ' to this view.
            RemoveOldHandlers()
        End Sub

        Private Sub JobEditView_DataContextChanged(sender As Object, _
                                                   e As DependencyPropertyChangedEventArgs) _
            Handles MyClass.DataContextChanged
            ' Detach from the previous view model first; otherwise its CurrentJob changes would
            ' keep re-hooking handlers here.
            If _vm IsNot Nothing Then
                RemoveOldHandlers()
                RemoveHandler _vm.PropertyChanged, AddressOf ViewModelPropertyChanged
            End If
            _vm = TryCast(DataContext, JobEditViewModel)
            If _vm IsNot Nothing Then
                AddHandler _vm.PropertyChanged, AddressOf ViewModelPropertyChanged
                AddNewHandlers()
                ViewModelPropertyChanged(_vm, New PropertyChangedEventArgs("CurrentJob"))
            End If
        End Sub

#Region "Command handlers"
        Private Sub CanExecuteCopy(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim item = TryCast(e.Parameter, Indexed(Of Job))
            e.CanExecute = _vm IsNot Nothing AndAlso _vm.Jobs IsNot Nothing AndAlso _
                item IsNot Nothing AndAlso item.Value IsNot Nothing
        End Sub

        Private Sub ExecuteCopy(sender As Object, e As ExecutedRoutedEventArgs)
            If _vm Is Nothing OrElse _vm.Parameters Is Nothing Then Return
            Dim item = TryCast(e.Parameter, Indexed(Of Job))
            If item Is Nothing Then Return
            ' The dialog receives the chosen job and the full job list, and runs modally until
            ' closed.
            Dim copyWindow As New CopyWindow(Of Job)(item, _vm.Jobs, -1)
            copyWindow.ItemTemplate = _
                CType(_app.FindResource("IndexedJobTemplate"), DataTemplate)
            copyWindow.ShowDialog()
        End Sub

        Private Sub CanExecuteJob(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim item = TryCast(e.Parameter, Indexed(Of Job))
            e.CanExecute = item IsNot Nothing AndAlso item.Value IsNot Nothing
        End Sub

        Private Sub ExecuteReadJob(sender As Object, e As ExecutedRoutedEventArgs)
            Dim item = TryCast(e.Parameter, Indexed(Of Job))
            If item Is Nothing Then Return
            ' Parameter values are captured when the command runs, so UpdateFrom maps the device
            ' data against this snapshot.
            Dim parameters = _vm.Parameters.Select(Function(i) i.Value).ToList()
            ' Reads job data and then the job name; ConcatEither yields each result as either
            ' JobInfo or String, and the callback's Switch dispatches on it. CByte throws
            ' OverflowException for an index outside 0–255.
            Dim op = _
                ProtocolOperation.ConcatEither(Of JobInfo, String)( _
                    _mapper.CreateReadOperation(CByte(item.Index)), _
                    New NameReadOperation(NameField.Job, CByte(item.Index)))
            _app.RunOperation( _
                String.Format(CultureInfo.CurrentCulture, "Reading job {0}.", item.Index), _
                op, True, _
                Sub(value) value.Switch( _
                    Sub(info) item.Value.UpdateFrom(info, parameters), _
                    Sub(n) item.Value.Name = n))
        End Sub

        Private Sub ExecuteWriteJob(sender As Object, e As ExecutedRoutedEventArgs)
            Dim item = TryCast(e.Parameter, Indexed(Of Job))
            If item Is Nothing Then Return
            ' Writes job data and then the name; both steps return Unit, so Concat needs no result
            ' callback.
            Dim op = _
                ProtocolOperation.Concat(Of Unit)( _
                    _mapper.CreateWriteOperation(item.Value.ToJobInfo(), CByte(item.Index)), _
                    New NameWriteOperation(NameField.Job, CByte(item.Index), item.Value.Name))
            _app.RunOperation( _
                String.Format(CultureInfo.CurrentCulture, "Writing job {0}.", item.Index), _
                op, False)
        End Sub

        ''' <summary>
        ''' Enabled only when the parameter's tool has a non-blank XbeeAddress and the current job
        ''' holds fewer than 30 parameters; at 29 one more can be added, at 30 the command is
        ''' disabled.
        ''' </summary>
        Private Sub CanExecuteAddParameter(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim item = TryCast(e.Parameter, Indexed(Of Parameter))
            e.CanExecute = item IsNot Nothing AndAlso item.Value IsNot Nothing AndAlso _
                Not String.IsNullOrWhiteSpace(item.Value.Tool.XbeeAddress) AndAlso _
                _vm.CurrentJob IsNot Nothing AndAlso _vm.CurrentJob.Value IsNot Nothing AndAlso _
                _vm.CurrentJob.Value.Parameters.Count < 30
        End Sub

        Private Sub ExecuteAddParameter(sender As Object, e As ExecutedRoutedEventArgs)
            Dim item = TryCast(e.Parameter, Indexed(Of Parameter))
            If item Is Nothing OrElse item.Value Is Nothing OrElse _
               String.IsNullOrWhiteSpace(item.Value.Tool.XbeeAddress) OrElse _
               _vm.CurrentJob Is Nothing OrElse _vm.CurrentJob.Value Is Nothing Then Return
            ' Adding to the job's parameters raises CollectionChanged, which scrolls the list to
            ' the end.
            _vm.CurrentJob.Value.AddParameter(item)
        End Sub

        Private Sub CanExecuteRemoveParameter(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim item = TryCast(e.Parameter, JobParameter)
            e.CanExecute = item IsNot Nothing AndAlso _
                _vm.CurrentJob.Value.Parameters.Contains(item)
        End Sub

        Private Sub ExecuteRemoveParameter(sender As Object, e As ExecutedRoutedEventArgs)
            Dim item = TryCast(e.Parameter, JobParameter)
            If item Is Nothing OrElse _vm.CurrentJob Is Nothing OrElse _
                _vm.CurrentJob.Value Is Nothing Then Return
            _vm.CurrentJob.Value.Parameters.Remove(item)
        End Sub

        Private Sub CanExecuteMoveParameterUp(sender As Object, e As CanExecuteRoutedEventArgs)
            Dim item = TryCast(e.Parameter, JobParameter)
            ' IndexOf returns -1 for an item not in the list, so such items are disabled along
            ' with the first one.
            e.CanExecute = item IsNot Nothing AndAlso _
                _vm.CurrentJob.Value.Parameters.IndexOf(item) > 0
        End Sub

        Private Sub ExecuteMoveParameterUp(sender As Object, e As ExecutedRoutedEventArgs)
            Dim item = TryCast(e.Parameter, JobParameter)
            If item Is Nothing OrElse _vm.CurrentJob Is Nothing OrElse _
                _vm.CurrentJob.Value Is Nothing Then Return
            Dim index As Integer = _vm.CurrentJob.Value.Parameters.IndexOf(item)
            ' Swaps the item with its predecessor, e.g. index 2 moves to 1.
            If index > 0 Then _vm.CurrentJob.Value.Parameters.Move(index, index - 1)
        End Sub

        Private Sub CanExecuteMoveParameterDown(sender As Object, _
                                                e As CanExecuteRoutedEventArgs)
            Dim item = TryCast(e.Parameter, JobParameter)
            If item Is Nothing Then
                e.CanExecute = False
                Return
            End If
            Dim index As Integer = _vm.CurrentJob.Value.Parameters.IndexOf(item)
            ' With four parameters, indexes 0–2 can move down and index 3 cannot; -1 (not found)
            ' is excluded.
            e.CanExecute = index >= 0 AndAlso index < _vm.CurrentJob.Value.Parameters.Count - 1
        End Sub

        Private Sub ExecuteMoveParameterDown(sender As Object, e As ExecutedRoutedEventArgs)
            Dim item = TryCast(e.Parameter, JobParameter)
            If item Is Nothing OrElse _vm.CurrentJob Is Nothing OrElse _
                _vm.CurrentJob.Value Is Nothing Then Return
            Dim index As Integer = _vm.CurrentJob.Value.Parameters.IndexOf(item)
            If index >= 0 AndAlso index < _vm.CurrentJob.Value.Parameters.Count - 1 Then
                _vm.CurrentJob.Value.Parameters.Move(index, index + 1)
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Removes the handler from the remembered job rather than _vm.CurrentJob, because the view
        ''' model may already point to a different job.
        ''' </summary>
        Private Sub RemoveOldHandlers()
            If _currentJob Is Nothing Then Return
            RemoveHandler _currentJob.Parameters.CollectionChanged, _
                AddressOf OnJobParametersChanged
            _currentJob = Nothing
        End Sub

        ''' <summary>
        ''' Remembers the job so the later removal targets the same collection.
        ''' </summary>
        Private Sub AddNewHandlers()
            If _vm.CurrentJob Is Nothing OrElse _vm.CurrentJob.Value Is Nothing Then Return
            _currentJob = _vm.CurrentJob.Value
            AddHandler _currentJob.Parameters.CollectionChanged, _
                AddressOf OnJobParametersChanged
        End Sub

        Private Sub ViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only a CurrentJob change requires re-hooking; other property changes are ignored.
            If String.Equals(e.PropertyName, "CurrentJob") Then
                RemoveOldHandlers()
                AddNewHandlers()
            End If
        End Sub

        Private Sub OnJobParametersChanged( _
            sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            ' An event from a collection other than the tracked one comes from a stale
            ' subscription; the handler detaches itself from that sender and ignores the event.
            If sender IsNot _currentJob.Parameters Then
                RemoveHandler DirectCast(sender, ObservableCollection(Of JobParameter)). _
                    CollectionChanged, AddressOf OnJobParametersChanged
                Return
            End If
            ' Only additions scroll, so a new parameter is visible; removals and moves keep the
            ' scroll position.
            If e.Action = Specialized.NotifyCollectionChangedAction.Add Then _
                scrParameters.ScrollToEnd()
        End Sub

        Private Sub cmbLoosening_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' A cleared selection (Nothing) leaves the job's loosening unchanged.
            If cmbLoosening.SelectedValue IsNot Nothing Then TrySetLoosening(CType(cmbLoosening.SelectedValue, ToolLoosening))
        End Sub

        Private Sub TrySetLoosening(value As ToolLoosening)
            ' With no current job, the selected value is dropped.
            If _vm Is Nothing OrElse _vm.CurrentJob Is Nothing OrElse _
                _vm.CurrentJob.Value Is Nothing Then Return
            _vm.CurrentJob.Value.ToolLoosening = value
        End Sub
    End Class

End Namespace

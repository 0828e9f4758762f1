' Code-behind for the parameter editing view, which reads and writes one name per parameter task
' on the device. It keeps the view model taken from the DataContext in a field and disposes it
' when the view unloads. The read and write commands each turn every parameter into a pair of a
' progress status and a device operation. They join these pairs into one sequence with Concat and
' pass it to the application's RunOperationWithStatus.
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.Model


Namespace View
Partial Friend Class ParameterEditView
  Private ReadOnly _app As Application = Application.Current
  Private _vm As ViewModel.ParameterEditViewModel

  Private Sub ParameterEditView_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
      ' Rows are labelled from one, so the item at index 0 shows "1".
      DirectCast(lvwTaskNames.View, UI.LabeledGridView).LabelGenerator = Function(item, index) (index + 1).ToString()
  End Sub

  Private Sub ParameterEditView_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    ' The field stays Nothing when the DataContext is not a ParameterEditViewModel, so this check
    ' avoids a null dereference on unload.
    If _vm IsNot Nothing Then _vm.Dispose()
  End Sub

  Private Sub ParameterEditView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
      _vm = TryCast(Me.DataContext, ViewModel.ParameterEditViewModel)
  End Sub

  Private Sub CanExecuteReadParameter(sender As Object, e As CanExecuteRoutedEventArgs)
    e.CanExecute = True
  End Sub

  Private Sub ExecuteReadParameter(sender As Object, e As ExecutedRoutedEventArgs)
      ' Progress is param.Index * 100 \ NumberOfTasks with integer division: if NumberOfTasks were
      ' 8, index 4 gives 50. Each name read is paired with its parameter, so the result callback
      ' knows which entry to update.
      Dim operations = _
        From param In _vm.Parameters _
        Select Tuple.Create(New Fensavan.Communication.FensavanOperationStatus(param.Index * 100 \ Model.Device.NumberOfTasks, String.Format(Globalization.CultureInfo.CurrentCulture, "Reading task {0} name.", param.Index)), _
                            New NameReadOperation(NameField.Parameter, param.Index).Select(Function(n) Tuple.Create(param, n)))

      _app.RunOperationWithStatus(operations.Concat(),
                                  True,
                                  Sub(value)
                                      ' Item1 is the parameter and Item2 the name read from the
                                      ' device; the name is written back into the model.
                                      value.Item1.Value.Name = value.Item2
                                  End Sub)
  End Sub

  Private Sub CanExecuteWriteParameter(sender As Object, e As CanExecuteRoutedEventArgs)
    e.CanExecute = True
  End Sub

  Private Sub ExecuteWriteParameter(sender As Object, e As ExecutedRoutedEventArgs)
      Dim operations =
        From param In _vm.Parameters _
        Select Tuple.Create(New Fensavan.Communication.FensavanOperationStatus(param.Index * 100 \ Model.Device.NumberOfTasks, String.Format(Globalization.CultureInfo.CurrentCulture, "Writing task {0} name.", param.Index)), _
                            DirectCast(New NameWriteOperation(NameField.Parameter, param.Index, param.Value.Name), Reactive.Communication.IProtocolOperation(Of System.Reactive.Unit)))

      ' No result callback is passed, since write operations yield only Unit values.
      _app.RunOperationWithStatus(operations.Concat, False)
  End Sub
End Class
End Namespace

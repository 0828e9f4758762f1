' Dialog that lets the user choose which tasks and jobs, and whether the qualifier status, to sync
' between the device model and the connected device, in the direction the view model gives. The
' radio buttons and list boxes keep each other in step: typing a list selects "some", and choosing
' "all" or "none" clears the list. On OK, SyncSelected turns the choice into number lists, chains
' one protocol operation per task and job with progress statuses, and hands it to the application
' to run. Read results come back as ReadData objects, which a callback sorts by subclass and
' applies to the matching model object.
Imports System.Windows.Controls.Primitives
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.ViewModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Reactive
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.UI

Namespace View

    Friend Class DeviceSyncWindow

        ''' <summary>
        ''' The running application object; it runs the composed operations and owns the device that
        ''' read results for status and tools are applied to.
        ''' </summary>
        Private ReadOnly _app As Application = DirectCast(Application.Current, Application)
        ''' <summary>
        ''' Kept for Direction, which picks write or read, and for Device, whose tasks and jobs are
        ''' indexed by number minus one.
        ''' </summary>
        Private ReadOnly _vm As DeviceSyncViewModel


        ''' <summary>
        ''' Rejects a null view model before building the controls, since both the bindings and
        ''' SyncSelected depend on it.
        ''' </summary>
        Public Sub New(viewModel As DeviceSyncViewModel)
            If viewModel Is Nothing Then
                Throw New ArgumentNullException("viewModel")
            End If

            InitializeComponent()
            ' Bindings in the window's markup resolve against this view model.
            Me.DataContext = viewModel
            _vm = viewModel
        End Sub

#Region "XAML Event Handlers"

        ''' <summary>
        ''' OK closes the window with a true result only when SyncSelected returns True; on parse
        ''' errors, a refused prompt or an empty selection the dialog stays open so the user can
        ''' correct it.
        ''' </summary>
        Private Sub CloseDialog(sender As Object, e As RoutedEventArgs)
            If SyncSelected() Then
                Me.DialogResult = True
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Cancel starts no operation and reports a false dialog result.
        ''' </summary>
        Private Sub CancelDialog(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()
        End Sub

        ''' <summary>
        ''' Checked can fire while InitializeComponent is still building the controls, before the
        ''' text box field is set, hence the null check. Clearing the text raises TextChanged, but
        ''' blank text does not reselect "some".
        ''' </summary>
        Private Sub NotSomeParam_Checked(sender As Object, e As RoutedEventArgs) Handles rdoParamAll.Checked, rdoParamNone.Checked
            If txtParamList IsNot Nothing Then
                txtParamList.Text = String.Empty
            End If
        End Sub

        ''' <summary>
        ''' Moves the caret to the task list so the user can type the numbers right away.
        ''' </summary>
        Private Sub rdoParamSome_Checked(sender As Object, e As RoutedEventArgs) Handles rdoParamSome.Checked
            txtParamList.Focus()
        End Sub

        ''' <summary>
        ''' Same as the task handler: the null check covers Checked firing during
        ''' InitializeComponent, and the cleared text does not switch back to "some".
        ''' </summary>
        Private Sub NotSomeJob_Checked(sender As Object, e As RoutedEventArgs) Handles rdoJobAll.Checked, rdoJobNone.Checked
            If txtJobList IsNot Nothing Then
                txtJobList.Text = String.Empty
            End If
        End Sub

        ''' <summary>
        ''' Moves the caret to the job list so the user can type the numbers right away.
        ''' </summary>
        Private Sub rdoJobSome_Checked(sender As Object, e As RoutedEventArgs) Handles rdoJobSome.Checked
            txtJobList.Focus()
        End Sub

        ''' <summary>
        ''' Any non-blank text selects "some" for tasks, so a typed list is never ignored because
        ''' another option was left selected.
        ''' </summary>
        Private Sub txtParamList_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtParamList.TextChanged
            If Not String.IsNullOrWhiteSpace(txtParamList.Text) Then
                rdoParamSome.IsChecked = True
            End If
        End Sub

        ''' <summary>
        ''' Any non-blank text selects "some" for jobs, matching the task list behaviour.
        ''' </summary>
        Private Sub txtJobList_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtJobList.TextChanged
            If Not String.IsNullOrWhiteSpace(txtJobList.Text) Then
                rdoJobSome.IsChecked = True
            End If
        End Sub

#End Region

#Region "Sync Implementation"

        ''' <summary>
        ''' Returns False to keep the dialog open and True once the operation has been handed to the
        ''' application. Task and job numbers are 1-based throughout; the model lists are indexed
        ''' with number minus one.
        ''' </summary>
        Private Function SyncSelected() As Boolean
            Dim parameters As IList(Of Integer)
            ' An unchecked or indeterminate button counts as not selected, so the final Else also
            ' covers the case where no radio button is set.
            If Me.rdoParamAll.IsChecked.GetValueOrDefault() Then
                ' "All" expands to 1 through NumberOfTasks; for example, a count of 4 gives {1, 2,
                ' 3, 4}.
                parameters = Enumerable.ToList(Enumerable.Range(1, Model.Device.NumberOfTasks))
            ElseIf Me.rdoParamNone.IsChecked.GetValueOrDefault() Then
                ' "None" gives an empty list, so no task operation is built and no progress share
                ' is counted.
                parameters = New Integer() {}
            Else
                Try
                    ' Each entry must parse as an integer in the current culture. Any failure
                    ' aborts with a message and keeps the dialog open. Numbers outside 1 to 63 are
                    ' dropped without notice.
                    parameters = Enumerable.ToList(Enumerable.Where(Enumerable.Select(FloorRangeParser.Parse(Me.txtParamList.Text, FloorRangeOptions.None), Function(s As String) Integer.Parse(s, Globalization.CultureInfo.CurrentCulture)),
                                                              Function(i As Integer) i >= 1 AndAlso i < 64))
                Catch ex As Exception
                    MessageBox.Show("Could not determine which tasks to sync.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return False
                End Try
            End If

            ' Jobs follow the same three cases as tasks, with their own count and range.
            Dim jobs As IList(Of Integer)
            If Me.rdoJobAll.IsChecked.GetValueOrDefault() Then
                jobs = Enumerable.ToList(Enumerable.Range(1, Model.Device.NumberOfJobs))
            ElseIf Me.rdoJobNone.IsChecked.GetValueOrDefault() Then
                jobs = New Integer() {}
            Else
                ' As with tasks, one bad entry shows a message and keeps the dialog open, but here
                ' only numbers 1 to 99 are kept and others are dropped without notice.
                Try
                    jobs = Enumerable.ToList(Enumerable.Where(Enumerable.Select(FloorRangeParser.Parse(Me.txtJobList.Text, FloorRangeOptions.None), Function(s As String) Integer.Parse(s, Globalization.CultureInfo.CurrentCulture)),
                                                        Function(i As Integer) i > 0 AndAlso i < 100))
                Catch ex As Exception
                    MessageBox.Show("Could not determine which jobs to sync.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Return False
                End Try
            End If

            ' An indeterminate check box counts as unchecked.
            Dim qualifierStatus As Boolean = If(Me.chkQualStatus.IsChecked.HasValue, Me.chkQualStatus.IsChecked.Value, False)
            ' Total is the denominator for progress percentages. For 3 tasks, 2 jobs and the
            ' status box checked it is 3 + 2 + 3 = 8.
            Dim total As Integer = parameters.Count + jobs.Count
            If qualifierStatus Then
                ' The three extra units leave part of the progress range for the qualifier status
                ' step that runs after the tasks and jobs.
                total += 3
            End If

            Dim jobMapper As New JobMapper()
            ' One mapper builds every job operation in this run.
            ' Task tool and data go through ClickDigitalMapper (click, battery, digital) or AirMapper.
            Dim clickDigitalMapper As New ClickDigitalMapper()
            Dim airMapper As New AirMapper()
            ' Write sends the model's values to the device; any other direction reads them from
            ' the device into the model.
            If _vm.Direction = SyncDirection.Write Then
                ' Only the write path checks for tool or data errors; reads replace the data
                ' anyway.
                If Enumerable.Any(parameters, AddressOf ParameterHasErrors) Then
                    ' Answering No keeps the dialog open with nothing sent; Yes goes on without
                    ' the tasks that have errors.
                    If MessageBox.Show("One or more parameters have invalid data and will not be written.  Do you want to write the other parameters?", PathHelper.MessageBoxTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                        Return False
                    End If

                    ' Total was computed before this filter, so it still includes the removed
                    ' tasks.
                    parameters = Enumerable.ToList(Enumerable.Where(parameters, Function(p As Integer) Not ParameterHasErrors(p)))
                End If

                ' If nothing is left to send, the dialog stays open without a message. Because
                ' this check comes first, total is at least 1 whenever a percentage is divided by
                ' it.
                If parameters.Count = 0 AndAlso jobs.Count = 0 AndAlso Not qualifierStatus Then
                    Return False
                End If

                Dim writeOperation As IProtocolOperation(Of Either(Of FensavanOperationStatus, Unit))
                ' The indexed Select gives i as the zero-based position in the list, so each task
                ' gets its own progress step. For 3 tasks out of a total of 8, the steps are 0,
                ' 100 \ 8 = 12 and 200 \ 8 = 25.
                Dim parameterOp As IProtocolOperation(Of Either(Of FensavanOperationStatus, Unit)) = ProtocolOperation.Concat(Enumerable.Select(Of Integer, Tuple(Of FensavanOperationStatus, IProtocolOperation(Of Unit)))(parameters,
                    Function(param As Integer, i As Integer)
                        ' param comes from a 1-based list, so param - 1 is the model index.
                        Dim parameter As Model.Parameter = _vm.Device.Parameters(param - 1)
                        ' As with the jobs, the tool and data are written first and then the name.
                        ' A task with no tool ("NO TOOL" or never set: address "0000") writes its name only.
                        Dim nameOp As IProtocolOperation(Of Unit) = New NameWriteOperation(NameField.Parameter, CByte(param), parameter.Name)
                        ' Data.Match has three branches: the first sends the data alone to
                        ' airMapper, and the other two pair it with the task's tool for
                        ' clickDigitalMapper.
                        Dim dataOp As IProtocolOperation(Of Unit) = If(parameter.Tool.XbeeAddress = "0000", Nothing, parameter.Data.Match(Of IProtocolOperation(Of Unit))(Function(a) airMapper.CreateWriteOperation(a, CByte(param)),
                            Function(c) clickDigitalMapper.CreateWriteOperation(Tuple.Create(Of ToolInfo, ParameterInfo)(parameter.Tool, c), CByte(param)),
                            Function(d) clickDigitalMapper.CreateWriteOperation(Tuple.Create(Of ToolInfo, ParameterInfo)(parameter.Tool, d), CByte(param))))
                        ' The pair is a progress status and the task's operation: data then name,
                        ' or the name alone when no data operation was built.
                        Return Tuple.Create(Of FensavanOperationStatus, IProtocolOperation(Of Unit))(New FensavanOperationStatus(100 * i \ total, String.Format(Globalization.CultureInfo.CurrentCulture, "Writing task {0}.", param)), If(dataOp Is Nothing, nameOp, ProtocolOperation.Concat(Of Unit)(dataOp, nameOp)))
                    End Function))
                ' Task operations run first, then jobs. Job steps are offset by parameters.Count;
                ' in the 8-unit example, jobs 0 and 1 report 300 \ 8 = 37 and 400 \ 8 = 50. Each
                ' job writes its JobInfo through jobMapper, then its name.
                Dim jobOp As IProtocolOperation(Of Either(Of FensavanOperationStatus, Unit)) = ProtocolOperation.Concat(parameterOp, ProtocolOperation.Concat(Enumerable.Select(jobs,
                    Function(job As Integer, i As Integer) Tuple.Create(Of FensavanOperationStatus, IProtocolOperation(Of Unit))(New FensavanOperationStatus(100 * (i + parameters.Count) \ total, String.Format(Globalization.CultureInfo.CurrentCulture, "Writing job {0}.", job)), ProtocolOperation.Concat(Of Unit)(jobMapper.CreateWriteOperation(_vm.Device.Jobs(job - 1).ToJobInfo(), CByte(job)), New NameWriteOperation(NameField.Job, CByte(job), _vm.Device.Jobs(job - 1).Name))))))
                If Not qualifierStatus Then
                    writeOperation = jobOp
                Else
                    ' The qualifier status write comes last. Its own statuses are lifted as Left
                    ' values so they fit the same result type as the task and job steps.
                    writeOperation = ProtocolOperation.Concat(jobOp, ProtocolOperation.Select(Of FensavanOperationStatus, Either(Of FensavanOperationStatus, Unit))(New QualifierStatusWriteOperation(_vm.Device.Status), Function(s As FensavanOperationStatus) Either(Of FensavanOperationStatus, Unit).Left(s)))
                End If
                _app.RunOperationWithStatus(writeOperation, False)
            Else
                ' Reads have no error filter, but the same empty check keeps the dialog open and
                ' total above zero.
                If parameters.Count = 0 AndAlso jobs.Count = 0 AndAlso Not qualifierStatus Then
                    Return False
                End If

                Dim readOperation As IProtocolOperation(Of Either(Of FensavanOperationStatus, ReadData))
                ' Each task's read yields two ReadData results for the same model object: its tool
                ' and data, then its name.
                Dim parameterOp As IProtocolOperation(Of Either(Of FensavanOperationStatus, ReadData)) = ProtocolOperation.Concat(Enumerable.Select(Of Integer, Tuple(Of FensavanOperationStatus, IProtocolOperation(Of ReadData)))(parameters,
                    Function(param As Integer, i As Integer)
                        Dim parameter As Model.Parameter = _vm.Device.Parameters(param - 1)
                        ' The task's current data picks the mapper: air data comes from AirMapper
                        ' and keeps the task's tool, the other kinds come with their tool.
                        Dim dataOp As IProtocolOperation(Of ReadData) = If(TypeOf parameter.Data Is ParameterInfo.Air,
                            ProtocolOperation.Select(Of ParameterInfo.Air, ReadData)(airMapper.CreateReadOperation(CByte(param)), Function(a As ParameterInfo.Air) ReadData.Make(parameter, Tuple.Create(Of ToolInfo, ParameterInfo)(parameter.Tool, a))),
                            ProtocolOperation.Select(Of Tuple(Of ToolInfo, ParameterInfo), ReadData)(clickDigitalMapper.CreateReadOperation(CByte(param)), Function(t As Tuple(Of ToolInfo, ParameterInfo)) ReadData.Make(parameter, t)))
                        ' The data read is followed by the name read, each result bound to the
                        ' same Parameter so the callback knows where to store it.
                        Return Tuple.Create(Of FensavanOperationStatus, IProtocolOperation(Of ReadData))(New FensavanOperationStatus(100 * i \ total, String.Format(Globalization.CultureInfo.CurrentCulture, "Reading task {0}.", param)), ProtocolOperation.Concat(Of ReadData)(dataOp, ProtocolOperation.Select(Of String, ReadData)(New NameReadOperation(NameField.Parameter, CByte(param)), Function(n As String) ReadData.Make(parameter, n))))
                    End Function))
                ' Job reads start at progress step parameters.Count, as in the write path, and
                ' return the JobInfo then the name, both tied to the job's model object.
                Dim jobOp As IProtocolOperation(Of Either(Of FensavanOperationStatus, ReadData)) = ProtocolOperation.Concat(parameterOp, ProtocolOperation.Concat(Enumerable.Select(jobs,
                    Function(job As Integer, i As Integer)
                        Dim jobItem As Model.Job = _vm.Device.Jobs(job - 1)
                        Return Tuple.Create(Of FensavanOperationStatus, IProtocolOperation(Of ReadData))(New FensavanOperationStatus(100 * (i + parameters.Count) \ total, String.Format(Globalization.CultureInfo.CurrentCulture, "Reading job {0}.", job)), ProtocolOperation.Concat(Of ReadData)(ProtocolOperation.Select(Of JobInfo, ReadData)(jobMapper.CreateReadOperation(CByte(job)), Function(t As JobInfo) ReadData.Make(jobItem, t)), ProtocolOperation.Select(Of String, ReadData)(New NameReadOperation(NameField.Job, CByte(job)), Function(n As String) ReadData.Make(jobItem, n))))
                    End Function)))
                If Not qualifierStatus Then
                    readOperation = jobOp
                Else
                    ' The status read already reports Either values; Left statuses pass through as
                    ' progress, and the Right value is wrapped with ReadData.Make into a
                    ' StatusValue.
                    readOperation = ProtocolOperation.Concat(jobOp, ProtocolOperation.Select(Of Either(Of FensavanOperationStatus, QualifierStatus), Either(Of FensavanOperationStatus, ReadData))(New QualifierStatusReadOperation(), Function(e As Either(Of FensavanOperationStatus, QualifierStatus)) e.Switch(Of Either(Of FensavanOperationStatus, ReadData))(Function(l As FensavanOperationStatus) Either(Of FensavanOperationStatus, ReadData).Left(l), Function(r As QualifierStatus) Either(Of FensavanOperationStatus, ReadData).Right(ReadData.Make(r)))))
                    ' The controller's 16 tool slots follow as one QualifierTool; empty slots
                    ' (ToolKind.None) are left out, as the device keeps its own "NO TOOL" entry.
                    Dim toolMapper As New ToolInfoMapper()
                    ' Slots 0 to 15 are read one after another. Transform works on the whole
                    ' result stream, and ToList gathers it into a single list before one ReadData
                    ' is emitted.
                    Dim toolOp As IProtocolOperation(Of ReadData) = ProtocolOperation.Transform(Of Tuple(Of ToolKind, ToolInfo), ReadData)(ProtocolOperation.Concat(Enumerable.Select(Enumerable.Range(0, 16), Function(i As Integer) CType(toolMapper.CreateReadOperation(CByte(i)), IProtocolOperation(Of Tuple(Of ToolKind, ToolInfo))))),
                        Function(o As IObservable(Of Tuple(Of ToolKind, ToolInfo))) o.Where(Function(t) t.Item1 <> ToolKind.None).Select(Function(t) New ToolSelectionInfo(t.Item2, t.Item1)).ToList().Select(Function(l) ReadData.Make(l)))
                    ' The tool read follows the status read and runs only when the qualifier
                    ' status box is checked. It adds nothing to total, so it reports no percentage
                    ' of its own.
                    readOperation = ProtocolOperation.Concat(readOperation, ProtocolOperation.Select(Of ReadData, Either(Of FensavanOperationStatus, ReadData))(toolOp, Function(r As ReadData) Either(Of FensavanOperationStatus, ReadData).Right(r)))
                End If

                ' The callback gets every ReadData in order and finds its kind by trying each
                ' subclass in turn; each match updates the model and returns, so one result never
                ' reaches two branches.
                _app.RunOperationWithStatus(
                    readOperation,
                    True,
                    Sub(rd As ReadData)
                        Dim pv As ReadData.ParameterValue = TryCast(rd, ReadData.ParameterValue)
                        If pv IsNot Nothing Then
                            ' The tool and data are assigned inside the scope that UnlockTools
                            ' returns, which is disposed once both are set.
                            Using _app.Device.UnlockTools(ToolListOptions.KeepOld Or ToolListOptions.Normalize)
                                pv.Parameter.Tool = pv.Info.Item1
                                pv.Parameter.Data = pv.Info.Item2
                            End Using
                            Return
                        End If

                        Dim pnm As ReadData.ParameterName = TryCast(rd, ReadData.ParameterName)
                        If pnm IsNot Nothing Then
                            pnm.Parameter.Name = pnm.Name
                            Return
                        End If

                        Dim jv As ReadData.JobValue = TryCast(rd, ReadData.JobValue)
                        If jv IsNot Nothing Then
                            ' The job is updated from the read JobInfo together with the device's
                            ' task list.
                            jv.Job.UpdateFrom(jv.Info, _vm.Device.Parameters)
                            Return
                        End If

                        Dim jnm As ReadData.JobName = TryCast(rd, ReadData.JobName)
                        If jnm IsNot Nothing Then
                            jnm.Job.Name = jnm.Name
                            Return
                        End If

                        Dim sv As ReadData.StatusValue = TryCast(rd, ReadData.StatusValue)
                        If sv IsNot Nothing Then
                            ' The status is stored on the application's device.
                            _app.Device.Status = sv.Status
                            Return
                        End If

                        Dim qt As ReadData.QualifierTool = TryCast(rd, ReadData.QualifierTool)
                        If qt IsNot Nothing Then
                            ' The list holds only slots that were not ToolKind.None and is added
                            ' to the device's tools in one call.
                            _app.Device.AddTools(qt.Tools)
                        End If
                    End Sub)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Takes a 1-based task number. A task counts as having errors when its tool or its data
        ''' has a non-empty Error string.
        ''' </summary>
        Private Function ParameterHasErrors(index As Integer) As Boolean
            Dim p As Model.Parameter = _vm.Device.Parameters(index - 1)
            Return Not String.IsNullOrEmpty(p.Tool.Error) OrElse Not String.IsNullOrEmpty(p.Data.Error)
        End Function

        ''' <summary>
        ''' Tagged result type for read operations. The private constructor means only the nested
        ''' classes can derive from it, and the Make overloads pick the subclass from their argument
        ''' types, so callers never name a subclass.
        ''' </summary>
        Private MustInherit Class ReadData
            Private Sub New()
            End Sub
            Public Shared Function Make(parameter As Model.Parameter, info As System.Tuple(Of ToolInfo, ParameterInfo)) As ReadData
                Return New ParameterValue(parameter, info)
            End Function

            ''' <summary>
            ''' Chosen over the tuple overload when the second argument is a string, so a task's
            ''' name read yields a ParameterName.
            ''' </summary>
            Public Shared Function Make(parameter As Model.Parameter, name As String) As ReadData
                Return New ParameterName(parameter, name)
            End Function

            Public Shared Function Make(job As Model.Job, info As JobInfo) As ReadData
                Return New JobValue(job, info)
            End Function

            Public Shared Function Make(job As Model.Job, name As String) As ReadData
                Return New JobName(job, name)
            End Function

            Public Shared Function Make(status As QualifierStatus) As ReadData
                Return New StatusValue(status)
            End Function

            ''' <summary>
            ''' The tool list is kept as given, without a copy, and handed to AddTools by the read
            ''' callback.
            ''' </summary>
            Public Shared Function Make(tools As IEnumerable(Of ToolSelectionInfo)) As ReadData
                Return New QualifierTool(tools)
            End Function

            Public NotInheritable Class ParameterValue
                Inherits ReadData

                Private _parameter As Model.Parameter
                Private ReadOnly _info As Tuple(Of ToolInfo, ParameterInfo)

                Public Sub New(parameter As Model.Parameter, info As Tuple(Of ToolInfo, ParameterInfo))
                    _parameter = parameter
                    _info = info
                End Sub

                Public ReadOnly Property Parameter As Model.Parameter
                    Get
                        Return _parameter
                    End Get
                End Property

                Public ReadOnly Property Info As Tuple(Of ToolInfo, ParameterInfo)
                    Get
                        Return _info
                    End Get
                End Property
            End Class

            Public NotInheritable Class ParameterName
                Inherits ReadData

                Private ReadOnly _parameter As Model.Parameter
                Private ReadOnly _name As String

                Public Sub New(parameter As Model.Parameter, name As String)
                    _parameter = parameter
                    _name = name
                End Sub

                Public ReadOnly Property Parameter As Model.Parameter
                    Get
                        Return _parameter
                    End Get
                End Property

                Public ReadOnly Property Name As String
                    Get
                        Return _name
                    End Get
                End Property
            End Class

            Public NotInheritable Class JobValue
                Inherits ReadData

                Private ReadOnly _job As Model.Job
                Private ReadOnly _info As JobInfo

                Public Sub New(job As Model.Job, info As JobInfo)
                    _job = job
                    _info = info
                End Sub

                Public ReadOnly Property Job As Model.Job
                    Get
                        Return _job
                    End Get
                End Property

                Public ReadOnly Property Info As JobInfo
                    Get
                        Return _info
                    End Get
                End Property
            End Class

            Public NotInheritable Class JobName
                Inherits ReadData

                Private ReadOnly _job As Model.Job
                Private ReadOnly _name As String

                Public Sub New(job As Model.Job, name As String)
                    _job = job
                    _name = name
                End Sub

                Public ReadOnly Property Job As Model.Job
                    Get
                        Return _job
                    End Get
                End Property

                Public ReadOnly Property Name As String
                    Get
                        Return _name
                    End Get
                End Property
            End Class

            Public NotInheritable Class StatusValue
                Inherits ReadData

                Private ReadOnly _status As QualifierStatus

                Public Sub New(status As QualifierStatus)
                    _status = status
                End Sub

                Public ReadOnly Property Status As QualifierStatus
                    Get
                        Return _status
                    End Get
                End Property
            End Class

            Public NotInheritable Class QualifierTool
                Inherits ReadData

                Private ReadOnly _tools As IEnumerable(Of ToolSelectionInfo)

                Public Sub New(tools As IEnumerable(Of ToolSelectionInfo))
                    _tools = tools
                End Sub

                Public ReadOnly Property Tools As IEnumerable(Of ToolSelectionInfo)
                    Get
                        Return _tools
                    End Get
                End Property
            End Class
        End Class

#End Region

    End Class

End Namespace

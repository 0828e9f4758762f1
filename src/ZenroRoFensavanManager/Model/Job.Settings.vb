' Holds a job's editable settings and its ordered list of job parameters. It raises
' PropertyChanged only for fields that actually change, and the ObservableCollection raises
' collection events. ToJobInfo flattens the settings into a JobInfo, narrowing the integer times
' to unsigned types. UpdateFrom reads a JobInfo back, resolving each parameter entry against a
' caller-supplied list of Parameter objects. CopyTo writes each field, including Name, into
' another Job and gives it clones of the job parameters. Name moves only through CopyTo; ToJobInfo
' and UpdateFrom leave it alone.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Model

    Partial Public NotInheritable Class Job
        Implements INotifyPropertyChanged
        Implements ICopyable(Of Job)
        Implements Fensavan.INamed

        Private _name As String
        Private _tFirst As Integer
        Private _tComplete As Integer
        Private _countNok As Boolean
        Private _lockOnDone As Boolean
        Private _useLineControl As Boolean
        Private _repeat As Boolean
        ''' <summary>
        ''' New jobs start with TrueTorque loosening; the Boolean flags start False and both times
        ''' start at 0.
        ''' </summary>
        Private _toolLoosening As ToolLoosening = ToolLoosening.TrueTorque
        ''' <summary>
        ''' Created once and never replaced, so bindings to Parameters stay attached; UpdateFrom and
        ''' CopyTo refill it in place with Clear and Add.
        ''' </summary>
        Private ReadOnly _parameters As New ObservableCollection(Of JobParameter)

        Public Property Name As String Implements Fensavan.INamed.Name
            Get
                Return _name
            End Get
            Set(value As String)
                If value Is Nothing Then
                    Throw New ArgumentNullException("value")
                End If
                ' The comparison is ordinal, so a change of letter case alone still counts as a
                ' change and raises the event.
                If Not String.Equals(value, _name, StringComparison.Ordinal) Then
                    _name = value
                    OnPropertyChanged("Name")
                End If
            End Set
        End Property

        Public Property TFirst As Integer
            Get
                Return _tFirst
            End Get
            Set(value As Integer)
                ' The negative check sits inside the change test, so assigning the stored value
                ' again does nothing and raises no event.
                If value <> _tFirst Then
                    If value < 0 Then
                        Throw New ArgumentException("TFirst cannot be negative.", "value")
                    End If
                    _tFirst = value
                    OnPropertyChanged("TFirst")
                End If
            End Set
        End Property

        Public Property TComplete As Integer
            Get
                Return _tComplete
            End Get
            Set(value As Integer)
                If value <> _tComplete Then
                    If value < 0 Then
                        Throw New ArgumentException("TComplete cannot be negative.", "value")
                    End If
                    _tComplete = value
                    OnPropertyChanged("TComplete")
                End If
            End Set
        End Property

        Public Property CountNok() As Boolean
            Get
                Return _countNok
            End Get
            Set(value As Boolean)
                If value <> _countNok Then
                    _countNok = Value
                    OnPropertyChanged("CountNok")
                End If
            End Set
        End Property

        Public Property LockOnDone() As Boolean
            Get
                Return _lockOnDone
            End Get
            Set(value As Boolean)
                If value <> _lockOnDone Then
                    _lockOnDone = value
                    OnPropertyChanged("LockOnDone")
                End If
            End Set
        End Property

        Public Property UseLineControl() As Boolean
            Get
                Return _useLineControl
            End Get
            Set(value As Boolean)
                If value <> _useLineControl Then
                    _useLineControl = value
                    OnPropertyChanged("UseLineControl")
                End If
            End Set
        End Property

        Public Property Repeat As Boolean
            Get
                Return _repeat
            End Get
            Set(value As Boolean)
                If value <> _repeat Then
                    _repeat = value
                    OnPropertyChanged("Repeat")
                End If
            End Set
        End Property

        Public Property ToolLoosening As ToolLoosening
            Get
                Return _toolLoosening
            End Get
            Set(value As ToolLoosening)
                If value <> _toolLoosening Then
                    _toolLoosening = value
                    OnPropertyChanged("ToolLoosening")
                End If
            End Set
        End Property

        Public ReadOnly Property Parameters As ObservableCollection(Of JobParameter)
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' Wraps the indexed parameter in a new JobParameter, whose batch starts from the
        ''' parameter's own data, and appends it to the end of Parameters.
        ''' </summary>
        Public Sub AddParameter(parameter As Indexed(Of Parameter))
            If parameter Is Nothing Then Throw New ArgumentNullException("parameter")
            _parameters.Add(New JobParameter(parameter))
        End Sub

        Public Function ToJobInfo() As JobInfo
            Dim info As New JobInfo()
            ' TFirst goes out as UShort and TComplete as UInteger. The setters only rule out
            ' negatives, so TFirst must also stay at or below 65535 for this narrowing to succeed.
            info.TFirst = CType(TFirst, UShort)
            info.TComplete = CType(TComplete, UInteger)
            info.CountNok = CountNok
            info.LockOnDone = LockOnDone
            info.UseLineControl = UseLineControl
            info.Repeat = Repeat
            info.ToolLoosening = ToolLoosening
            ' Entries keep their list order, and each is converted by
            ' JobParameter.ToJobParameterInfo, which narrows index, batch and socket to bytes.
            For Each parameter In Parameters
                info.Parameters.Add(parameter.ToJobParameterInfo())
            Next
            Return info
        End Function

        ''' <summary>
        ''' Each assignment goes through the public setters, so only fields that differ raise
        ''' PropertyChanged and the setters' range checks run.
        ''' </summary>
        Public Sub UpdateFrom(info As JobInfo, parameters As IList(Of Parameter))
            If info Is Nothing Then Throw New ArgumentNullException("info")
            If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
            TFirst = info.TFirst
            TComplete = info.TComplete
            CountNok = info.CountNok
            LockOnDone = info.LockOnDone
            UseLineControl = info.UseLineControl
            Repeat = info.Repeat
            ToolLoosening = info.ToolLoosening
            ' Clearing first means the result mirrors info exactly, with no leftover entries;
            ' listeners see a Reset followed by one Add per entry.
            Me.Parameters.Clear()
            For Each p In info.Parameters
                ' info holds a 1-based index into the parameters list. For example, p.Parameter =
                ' 3 picks parameters(2) and keeps 3 as the Indexed index, while 0 falls back to
                ' parameters(0) and keeps index 0. The list must hold at least p.Parameter
                ' entries.
                Dim parameter = New JobParameter(New Indexed(Of Parameter)(p.Parameter, parameters(If(p.Parameter > 0, p.Parameter - 1, 0))))
                ' The JobParameter constructor has already set Batch from the parameter's data.
                ' These lines overwrite it, with Batch and Socket going through their
                ' range-checked setters.
                parameter.Batch = p.Batch
                parameter.Socket = p.Socket
                parameter.AutoSequence = p.AutoSequence
                Me.Parameters.Add(parameter)
            Next
        End Sub

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Values go through other's setters, so other raises PropertyChanged only for fields that
        ''' differ. The Name setter rejects Nothing, so this job's Name must be set before copying,
        ''' or the copy stops partway.
        ''' </summary>
        Public Sub CopyTo(other As Job) Implements ICopyable(Of Job).CopyTo
            If other Is Nothing Then
                Throw New ArgumentNullException("other")
            End If
            ' Copying onto itself must stop here: other.Parameters would be this same collection,
            ' and clearing it would empty the list that the loop below reads from.
            If other Is Me Then
                Return
            End If
            other.CountNok = CountNok
            other.LockOnDone = LockOnDone
            other.Name = Name
            other.Repeat = Repeat
            other.TComplete = TComplete
            other.TFirst = TFirst
            other.UseLineControl = UseLineControl
            other.ToolLoosening = ToolLoosening
            other.Parameters.Clear()
            ' Each clone shares the same Indexed(Of Parameter) object with its source entry but
            ' has its own batch, socket and auto-sequence, so editing those on one job leaves the
            ' other alone.
            For Each parameter In Parameters
                other.Parameters.Add(parameter.Clone())
            Next
        End Sub

    End Class

End Namespace

' Links one indexed Parameter into a job with a per-job batch count, socket number and
' auto-sequence flag, raising PropertyChanged on each real change. The constructor seeds the batch
' from the parameter's own data. Clone copies the per-job values onto a new instance around the
' same indexed parameter. ToJobParameterInfo packs the entry into the byte-sized form used by
' JobInfo.
Imports System.ComponentModel

Namespace Model

    Public NotInheritable Class JobParameter
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Read-only after construction, so the link to the indexed parameter never changes; clones
        ''' point at this same object.
        ''' </summary>
        Private ReadOnly _parameter As Indexed(Of Parameter)
        Private _batch As Integer = 1
        Private _socket As Integer
        ''' <summary>
        ''' A new entry has socket 0 and auto-sequence on until the setters change them.
        ''' </summary>
        Private _autoSequence As Boolean = True

        Public Sub New(parameter As Indexed(Of Parameter))
            If parameter Is Nothing Then
                Throw New ArgumentNullException("parameter")
            End If
            _parameter = parameter
            ' Match takes the Batch from whichever case the parameter's data holds. Assigning the
            ' field directly skips the setter, so no range check runs, no PropertyChanged is
            ' raised, and the initializer's 1 is replaced.
            _batch = parameter.Value.Data.Match(Function(a) a.Batch, Function(c) c.Batch, Function(d) d.Batch)
        End Sub

        Public ReadOnly Property Parameter As Indexed(Of Parameter)
            Get
                Return _parameter
            End Get
        End Property

        Public Property Batch As Integer
            Get
                Return _batch
            End Get
            Set(value As Integer)
                If value <> _batch Then
                    ' Checked only when the value changes, so a value already stored is kept even
                    ' if it is out of range. The range is 1 to 255, one byte in the job frame.
                    If value <= 0 OrElse value > 255 Then
                        Throw New ArgumentException("Batch must be 1 to 255.", "value")
                    End If
                    _batch = value
                    OnPropertyChanged("Batch")
                End If
            End Set
        End Property

        Public Property Socket As Integer
            Get
                Return _socket
            End Get
            Set(value As Integer)
                If value <> _socket Then
                    ' The cap at 99 also keeps Socket within a byte for ToJobParameterInfo; like
                    ' Batch, the check runs only on a change.
                    If value < 0 OrElse value > 99 Then
                        Throw New ArgumentOutOfRangeException("value", "Socket number must be 0 to 99.")
                    End If
                    _socket = value
                    OnPropertyChanged("Socket")
                End If
            End Set
        End Property

        Public Property AutoSequence As Boolean
            Get
                Return _autoSequence
            End Get
            Set(value As Boolean)
                If value <> _autoSequence Then
                    _autoSequence = value
                    OnPropertyChanged("AutoSequence")
                End If
            End Set
        End Property

        Public Function Clone() As JobParameter
            ' The object initializer runs the setters after the constructor has seeded Batch. A
            ' Batch that differs from the data's default is range-checked again, while an equal
            ' value is kept without a check.
            Return New JobParameter(Parameter) With {.Batch = Batch, .Socket = Socket, .AutoSequence = AutoSequence}
        End Function

        Public Function ToJobParameterInfo() As JobParameterInfo
            ' Index, batch and socket are narrowed to Byte, so each must be 0 to 255. Socket is
            ' already capped at 99 and batch at 255. ChannelId is always 0.
            Return New JobParameterInfo With {
                .Parameter = CType(Parameter.Index, Byte),
                .ChannelId = 0,
                .Batch = CType(Batch, Byte),
                .Socket = CType(Socket, Byte),
                .AutoSequence = AutoSequence
            }
        End Function

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    End Class

End Namespace

Namespace ViewModel
    ''' <summary>
    ''' Direction and device are fixed at construction, so this class raises no change
    ''' notifications.
    ''' </summary>
    Friend NotInheritable Class DeviceSyncViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Only device is checked for null; direction is stored as given, without any check of its
        ''' value.
        ''' </summary>
        Public Sub New(direction As SyncDirection, device As Model.Device)
            If device Is Nothing Then Throw New ArgumentNullException("device")
            _direction = direction
            _device = device
        End Sub

        ''' <summary>
        ''' Both fields are read-only, so showing another device or direction takes a new view
        ''' model.
        ''' </summary>
        Private ReadOnly _direction As SyncDirection
        Private ReadOnly _device As Model.Device

        Public ReadOnly Property Direction As SyncDirection
            Get
                Return _direction
            End Get
        End Property

        ''' <summary>
        ''' Returns the same device reference passed to the constructor, so callers share that
        ''' object rather than a copy.
        ''' </summary>
        Public ReadOnly Property Device As Model.Device
            Get
                Return _device
            End Get
        End Property

    End Class
End Namespace

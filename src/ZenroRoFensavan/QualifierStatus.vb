' Holds settings and identity values as bindable properties, each backed by a private field. Every
' setter compares the incoming value with its field and only when they differ stores it and raises
' PropertyChanged through OnPropertyChanged with the property's name. Handlers therefore see the
' new value already in place, and assigning the same value again raises nothing. No setter
' validates or clamps its input.
Imports System.ComponentModel

Public NotInheritable Class QualifierStatus
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Starts at 0, which is RelayType.Momentary, until a different value is assigned.
    ''' </summary>
    Private _relays As RelayType
    Private _beep As BeepSetting
    ''' <summary>
    ''' The three relay times accept any byte from 0 to 255, since the class applies no range.
    ''' </summary>
    Private _cycleRelayTime As Byte
    Private _batchRelayTime As Byte
    Private _rejectRelayTime As Byte
    ''' <summary>
    ''' Both Version fields start as Nothing, and assigning Nothing to them again raises no event.
    ''' </summary>
    Private _fensavanVersion As Version
    Private _t2Version As Version
    Private _timeOffset As TimeSpan
    Private _cellId As Int32
    Private _channelId As Byte
    ''' <summary>
    ''' The name and serial number start empty, but their setters accept and store Nothing, and the
    ''' change from empty to Nothing counts as a difference.
    ''' </summary>
    Private _controllerName As String = String.Empty
    Private _controllerSerialNumber As String = String.Empty

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Relays As RelayType
        Get
            Return _relays
        End Get

        Set(ByVal value As RelayType)
            If value <> _relays Then
                _relays = value
                OnPropertyChanged("Relays")
            End If
        End Set
    End Property

    Public Property Beep As BeepSetting
        Get
            Return _beep
        End Get

        Set(ByVal value As BeepSetting)
            If value <> _beep Then
                _beep = value
                OnPropertyChanged("Beep")
            End If
        End Set
    End Property

    Public Property CycleRelayTime As Byte
        Get
            Return _cycleRelayTime
        End Get

        Set(ByVal value As Byte)
            If value <> _cycleRelayTime Then
                _cycleRelayTime = value
                OnPropertyChanged("CycleRelayTime")
            End If
        End Set
    End Property

    Public Property BatchRelayTime As Byte
        Get
            Return _batchRelayTime
        End Get

        Set(ByVal value As Byte)
            If value <> _batchRelayTime Then
                _batchRelayTime = value
                OnPropertyChanged("BatchRelayTime")
            End If
        End Set
    End Property

    Public Property RejectRelayTime As Byte
        Get
            Return _rejectRelayTime
        End Get

        Set(ByVal value As Byte)
            If value <> _rejectRelayTime Then
                _rejectRelayTime = value
                OnPropertyChanged("RejectRelayTime")
            End If
        End Set
    End Property

    Public Property FensavanVersion As Version
        Get
            Return _fensavanVersion
        End Get

        Set(ByVal value As Version)
            ' Version's = operator compares component values and treats two Nothing references as
            ' equal, so a new but equal instance, such as 1.2 assigned over 1.2, leaves the field
            ' as it is and raises nothing.
            If Not value = _fensavanVersion Then
                _fensavanVersion = value
                OnPropertyChanged("FensavanVersion")
            End If
        End Set
    End Property

    Public Property T2Version As Version
        Get
            Return _t2Version
        End Get

        Set(ByVal value As Version)
            If Not value = _t2Version Then
                _t2Version = value
                OnPropertyChanged("T2Version")
            End If
        End Set
    End Property

    Public Property TimeOffset As TimeSpan
        Get
            Return _timeOffset
        End Get

        Set(ByVal value As TimeSpan)
            ' TimeSpan equality compares ticks, so 60 seconds assigned over one minute raises no
            ' event.
            If Not value = _timeOffset Then
                _timeOffset = value
                OnPropertyChanged("TimeOffset")
            End If
        End Set
    End Property

    Public Property CellId As Int32
        Get
            Return _cellId
        End Get

        Set(ByVal value As Int32)
            If value <> _cellId Then
                _cellId = value
                OnPropertyChanged("CellId")
            End If
        End Set
    End Property

    Public Property ChannelId As Byte
        Get
            Return _channelId
        End Get

        Set(ByVal value As Byte)
            If value <> _channelId Then
                _channelId = value
                OnPropertyChanged("ChannelId")
            End If
        End Set
    End Property

    Public Property ControllerName As String
        Get
            Return _controllerName
        End Get

        Set(ByVal value As String)
            ' Ordinal comparison makes a case-only change, such as abc to ABC, count as a new
            ' value and raise the event.
            If Not String.Equals(value, _controllerName, StringComparison.Ordinal) Then
                _controllerName = value
                OnPropertyChanged("ControllerName")
            End If
        End Set
    End Property

    Public Property ControllerSerialNumber As String
        Get
            Return _controllerSerialNumber
        End Get

        Set(ByVal value As String)
            If Not String.Equals(value, _controllerSerialNumber, StringComparison.Ordinal) Then
                _controllerSerialNumber = value
                OnPropertyChanged("ControllerSerialNumber")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raised synchronously on the setter's calling thread; RaiseEvent does nothing when no handler
    ''' is attached.
    ''' </summary>
    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me,
                                   New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

' Keeps one tool's radio address, channel, name and serial number as bindable, self-checking
' properties. Each setter normalises Nothing, returns early on an unchanged value, checks the
' value, and records or clears a message through UpdateValidation before storing it and raising
' PropertyChanged. A rejected value is recorded and then thrown as ArgumentException, so the field
' keeps its old value while Item reports the message.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class ToolInfo
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo

    ''' <summary>
    ''' The defaults pass the setters' checks, and assigning Nothing to XbeeAddress restores 0000.
    ''' </summary>
    Private _xbeeAddress As String = "0000"
    Private _xbeeChannel As Byte = 1
    Private _name As String = String.Empty
    Private _serialNumber As String = String.Empty

    ''' <summary>
    ''' Maps a property name to its error text; an entry exists only from a rejected assignment
    ''' until that property's next successful one.
    ''' </summary>
    Private ReadOnly _validationErrors As Dictionary(Of String,
                                                       String) = New Dictionary(Of String,
                                                                                   String)(StringComparer.Ordinal)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Requires exactly four uppercase hex digits: 1A2B passes, while 1a2b and 12345 fail.
    ''' </summary>
    Private Shared Function ValidateAddress(address As String) As Boolean
        Return Regex.IsMatch(address,
                             "^[0-9A-F]{4}$")
    End Function

    ''' <summary>
    ''' Allows zero to fourteen digits or spaces, so an empty string and 12 34 pass, while 12-34
    ''' fails.
    ''' </summary>
    Private Shared Function ValidateSerialNumber(serialNumber As String) _
        As Boolean
        Return Regex.IsMatch(serialNumber,
                             "^[0-9 ]{0,14}$")
    End Function

    Public Property XbeeAddress As String
        Get
            Return _xbeeAddress
        End Get
        Set(value As String)
            If (value Is Nothing) Then
                value = "0000"
            End If

            ' An unchanged value returns before validation, so it neither raises an event nor
            ' touches the recorded errors.
            If value = _xbeeAddress Then Return

            If Not ValidateAddress(value) Then
                ' The message is stored before throwing, with notification off, so a binding can
                ' read it through Item while the old address stays in place.
                UpdateValidation("XbeeAddress",
                                 "Invalid XBEE address.",
                                 False)
                Throw New ArgumentException("Invalid XBEE address.",
                                            "value")
            End If

            _xbeeAddress = value
            UpdateValidation("XbeeAddress",
                             String.Empty,
                             False)
            OnPropertyChanged("XbeeAddress")
        End Set
    End Property

    Public Property XbeeChannel As Byte
        Get
            Return _xbeeChannel
        End Get
        Set(value As Byte)
            If value = _xbeeChannel Then Return

            ' Accepts 1 to 12 only, so 0 and 13 are both rejected.
            If value = 0 OrElse value > 12 Then
                UpdateValidation("XbeeChannel",
                                 "XBEE channel must be 1 to 12.",
                                 False)
                Throw New ArgumentException("XBEE channel must be 1 to 12.",
                                            "value")
            End If

            _xbeeChannel = value
            UpdateValidation("XbeeChannel",
                             String.Empty,
                             False)
            OnPropertyChanged("XbeeChannel")
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If (value Is Nothing) Then
                value = String.Empty
            End If

            If value = _name Then Return

            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Public Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
        Set(value As String)
            ' Nothing becomes empty, which the pattern accepts, so clearing the serial number does
            ' not throw.
            If (value Is Nothing) Then
                value = String.Empty
            End If

            If String.Equals(value,
                             _serialNumber,
                             StringComparison.Ordinal) Then Return

            If Not ValidateSerialNumber(value) Then
                UpdateValidation("SerialNumber",
                                 "Invalid serial number.",
                                 False)
                Throw New ArgumentException("Invalid serial number.",
                                            "value")
            End If

            _serialNumber = value
            UpdateValidation("SerialNumber",
                             String.Empty,
                             False)
            OnPropertyChanged("SerialNumber")
        End Set
    End Property

    ''' <summary>
    ''' Copies through the target's setters; these fields only ever hold values that passed the same
    ''' checks, so the copy does not throw, and unchanged target properties raise no event.
    ''' </summary>
    Public Sub CopyTo(other As ToolInfo)
        If (other Is Nothing) Then
            Throw New ArgumentNullException("other")
        End If

        other.XbeeAddress = _xbeeAddress
        other.XbeeChannel = _xbeeChannel
        other.Name = _name
        other.SerialNumber = _serialNumber
    End Sub

    ''' <summary>
    ''' For example, name Left with address 1A2B on channel 3 gives Left (1A2B:3).
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0} ({1}:{2})",
                             _name,
                             _xbeeAddress,
                             _xbeeChannel)
    End Function

#Region "Property Change Notifications"
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me,
                                   New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Validation"
    Public ReadOnly Property [Error] As String _
        Implements IDataErrorInfo.Error
        Get
            ' Reports one generic message whenever any property has an entry, without naming
            ' which.
            If _validationErrors.Count > 0 Then
                Return "One or more values for this parameter are invalid."
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Item(columnName As String) As String _
        Implements IDataErrorInfo.Item
        Get
            Dim message As String = Nothing
            ' TryGetValue leaves message as Nothing for a property without an error, so Item
            ' returns Nothing rather than empty; a Nothing columnName makes the dictionary throw
            ' ArgumentNullException.
            _validationErrors.TryGetValue(columnName,
                                          message)
            Return message
        End Get
    End Property

    ''' <summary>
    ''' An empty or Nothing message removes the entry; any other message is stored only when it
    ''' differs ordinally from the existing one. PropertyChanged fires only if the entry changed and
    ''' raiseNotification is True, and every setter here passes False.
    ''' </summary>
    Protected Sub UpdateValidation(propertyName As String,
                                   message As String,
                                   raiseNotification As Boolean)
        Dim wasChanged = False

        If String.IsNullOrEmpty(message) Then
            wasChanged = _validationErrors.Remove(propertyName)
        Else
            Dim existingMessage As String = Nothing
            If Not _validationErrors.TryGetValue(propertyName,
                                                 existingMessage) _
                    OrElse Not String.Equals(existingMessage,
                                             message,
                                             StringComparison.Ordinal) Then
                _validationErrors(propertyName) = message
                wasChanged = True
            End If
        End If

        If wasChanged AndAlso raiseNotification Then _
            OnPropertyChanged(propertyName)
    End Sub
#End Region

End Class

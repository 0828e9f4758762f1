' Holds one tightening result read from a controller and turns it into a CSV row. Each of the four
' shared Parse functions hands one fixed field list to a FensavanCommandOverlay. Each list lines
' up in order and type with one of the four constructors, so a list and its constructor must be
' changed together. The constructors copy what their layout carries into ReadOnly fields and turn
' the torque unit into text; whatever a layout lacks keeps its default. ToString, paired with
' CsvHeader, is the export path, and TighteningResultSubscriptionOperation reads its results
' through ParseFensavanRev3.
Imports System.Collections.ObjectModel
Imports ZenroRo.Fensavan.Communication

Namespace Communication

  Public NotInheritable Class TighteningResult

    ''' <summary>
    ''' Names the 30 columns written by ToString, in the same order as placeholders {0} to {29} of
    ''' _format. Adding a column means changing this header, _format and the ToString arguments
    ''' together. The Tool Name column is filled from the parameter set name, not from the tool
    ''' serial number.
    ''' </summary>
    Public Const CsvHeader As String = "Cell ID,Channel ID,Controller Name,VIN,Job ID, Parameter ID,Batch Status,Batch,Count,OK,Torque Status,Angle Status,Rundown Angle Status,Min Torque,Max Torque,Target Torque,Torque,Min Angle,Max Angle,Target Angle,Angle,Min Rundown Angle,Max Rundown Angle,Rundown Angle,Tightening ID,Job Sequence Number,Timestamp,Last Parameter Write Time,Tool Name,Torque Unit"

    ''' <summary>
    ''' Parameters line up one-to-one, in order and type, with the 23 entries of _fensavanFields.
    ''' Rundown angles, sequence number, parameter name, tool serial and torque unit stay unset.
    ''' </summary>
    Public Sub New(cellId As Integer, channelId As Integer, controllerName As String, vin As String, jobId As Integer, parameterId As Integer, batchSize As Integer, batchCount As Integer, ok As Boolean, torqueStatus As TorqueStatus, angleStatus As TorqueStatus, minTorque As Decimal, maxTorque As Decimal, targetTorque As Decimal, torque As Decimal, minAngle As Integer, maxAngle As Integer, targetAngle As Integer, angle As Integer, timestamp As Date, lastParameterWrite As Date, batchCompleted? As Boolean, tighteningId As UInteger)

      ' This constructor never sets the rundown angle status, so ToString writes its default 0 in
      ' that column. The parameter name and torque unit stay Nothing, so Tool Name comes out as 25
      ' spaces from the padding and Torque Unit as empty text.
      Me._cellId = cellId
      Me._channelId = channelId
      Me._controllerName = controllerName
      Me._vin = vin
      Me._jobId = jobId
      Me._parameterId = parameterId
      Me._batchSize = batchSize
      Me._batchCount = batchCount
      Me._ok = ok
      Me._torqueStatus = torqueStatus
      Me._angleStatus = angleStatus
      Me._minTorque = minTorque
      Me._maxTorque = maxTorque
      Me._targetTorque = targetTorque
      Me._torque = torque
      Me._minAngle = minAngle
      Me._maxAngle = maxAngle
      Me._targetAngle = targetAngle
      Me._angle = angle
      Me._timestamp = timestamp
      Me._lastParameterWrite = lastParameterWrite
      ' In this layout the three-state batch status is read after both dates, whereas the two
      ' revision 3 layouts read it right after the ok flag.
      Me._batchCompleted = batchCompleted
      Me._tighteningId = tighteningId
    End Sub

    ''' <summary>
    ''' Parameters line up with the 49 entries of _fensavanRev3Fields. Only the parameters assigned
    ''' below are kept; the others are read from the wire and dropped.
    ''' </summary>
    Public Sub New(cellId As Integer, channelId As Integer, controllerName As String, vin As String, jobId As Integer, parameterId As Integer, strategy As Integer, strategyOptions As Integer, batchSize As Integer, batchCount As Integer, ok As Boolean, batchCompleted As Boolean?, torqueStatus As TorqueStatus, angleStatus As TorqueStatus, rundownAngleStatus As TorqueStatus, currentMonitoringStatus As TorqueStatus, selftapStatus As TorqueStatus, prevailTorqueMonitorStatus As TorqueStatus, prevailTorqueCompensateStatus As TorqueStatus, tighteningErrorStatus As UInteger, minTorque As Decimal, maxTorque As Decimal, targetTorque As Decimal, torque As Decimal, minAngle As Integer, maxAngle As Integer, targetAngle As Integer, angle As Integer, minRundownAngle As Integer, maxRundownAngle As Integer, rundownAngle As Integer, minCurrentMonitoring As Integer, maxCurrentMonitoring As Integer, currentMonitoring As Integer, minSelftap As Decimal, maxSelftap As Decimal, selftap As Decimal, minPrevailTorque As Decimal, maxPrevailTorque As Decimal, prevailTorque As Decimal, tighteningId As UInteger, jobSequenceNumber As Integer, syncTighteningId As Integer, toolSerialNumber As String, timestamp As Date, lastParameterWrite As Date, parameterSetName As String, torqueUnits As Integer, resultType As Integer)

      Me._cellId = cellId
      Me._channelId = channelId
      Me._controllerName = controllerName
      Me._vin = vin
      Me._jobId = jobId
      Me._parameterId = parameterId
      Me._batchSize = batchSize
      Me._batchCount = batchCount
      Me._ok = ok
      Me._batchCompleted = batchCompleted
      Me._torqueStatus = torqueStatus
      Me._angleStatus = angleStatus
      Me._rundownAngleStatus = rundownAngleStatus
      Me._minTorque = minTorque
      Me._maxTorque = maxTorque
      Me._targetTorque = targetTorque
      Me._torque = torque
      Me._minAngle = minAngle
      Me._maxAngle = maxAngle
      Me._targetAngle = targetAngle
      Me._angle = angle
      Me._minRundownAngle = minRundownAngle
      Me._maxRundownAngle = maxRundownAngle
      Me._rundownAngle = rundownAngle
      Me._tighteningId = tighteningId
      Me._jobSequenceNumber = jobSequenceNumber
      ' The tool serial number is kept for the ToolSerialNumber property only; ToString never
      ' writes it, so it is absent from the CSV row.
      Me._toolSerialNumber = toolSerialNumber
      Me._timestamp = timestamp
      Me._lastParameterWrite = lastParameterWrite
      ' The parameter set name feeds both the ToolName property and the Tool Name CSV column.
      Me._paramName = parameterSetName
      ' Maps the numeric unit code to text, for example 2 gives "ft.lb" and 6 gives "in.oz". Any
      ' code outside 1 to 6, including 0, yields "???".
      Select Case torqueUnits
        Case 1
          Me._torqueUnit = "N.m"
        Case 2
          Me._torqueUnit = "ft.lb"
        Case 3
          Me._torqueUnit = "in.lb"
        Case 4
          Me._torqueUnit = "Kpm"
        Case 5
          Me._torqueUnit = "Kg.cm"
        Case 6
          Me._torqueUnit = "in.oz"
        Case Else
          Me._torqueUnit = "???"
      End Select
    End Sub

    ''' <summary>
    ''' Parameters line up with the 30 entries of _fensavanOldResultRev3Fields. This layout has no cell,
    ''' channel, controller name, limits, last parameter write or parameter name, so those columns
    ''' export as zero, blank or the default Date.
    ''' </summary>
    Public Sub New(tighteningId As UInteger, vin As String, jobId As Integer, parameterId As Integer, strategy As Integer, strategyOptions As Integer, batchSize As Integer, batchCount As Integer, ok As Boolean, batchCompleted As Boolean?, torqueStatus As TorqueStatus, angleStatus As TorqueStatus, rundownAngleStatus As TorqueStatus, currentMonitoringStatus As TorqueStatus, selftapStatus As TorqueStatus, prevailTorqueMonitorStatus As TorqueStatus, prevailTorqueCompensateStatus As TorqueStatus, tighteningErrorStatus As UInteger, torque As Decimal, angle As Integer, rundownAngle As Integer, currentMonitoring As Integer, selftap As Decimal, prevailTorque As Decimal, jobSequenceNumber As Integer, syncTighteningId As Integer, toolSerialNumber As String, timestamp As Date, torqueUnits As Integer, resultType As Integer)

      Me._tighteningId = tighteningId
      Me._vin = vin
      Me._jobId = jobId
      Me._parameterId = parameterId
      Me._batchSize = batchSize
      Me._batchCount = batchCount
      Me._ok = ok
      Me._batchCompleted = batchCompleted
      Me._torqueStatus = torqueStatus
      Me._angleStatus = angleStatus
      Me._rundownAngleStatus = rundownAngleStatus
      ' Of the measured values only torque and angle are stored here; rundownAngle is received but
      ' not kept, so RundownAngle and its CSV column stay 0.
      Me._torque = torque
      Me._angle = angle
      Me._jobSequenceNumber = jobSequenceNumber
      Me._toolSerialNumber = toolSerialNumber
      Me._timestamp = timestamp
      ' This is the same code table as the revision 3 constructor and the numeric branch of the
      ' text-unit constructor; all three must be edited together to give matching unit text.
      Select Case torqueUnits
        Case 1
          Me._torqueUnit = "N.m"
        Case 2
          Me._torqueUnit = "ft.lb"
        Case 3
          Me._torqueUnit = "in.lb"
        Case 4
          Me._torqueUnit = "Kpm"
        Case 5
          Me._torqueUnit = "Kg.cm"
        Case 6
          Me._torqueUnit = "in.oz"
        Case Else
          Me._torqueUnit = "???"
      End Select
    End Sub

    ''' <summary>
    ''' Unlike the other constructors, this one stores every value it receives. It takes the torque
    ''' unit as text that may hold either a numeric code or a unit letter.
    ''' </summary>
    Public Sub New(cellId As Integer, channelId As Integer, controllerName As String, vin As String, jobId As Integer, parameterId As Integer, batchCompleted? As Boolean, batchSize As Integer, batchCount As Integer, ok As Boolean, torqueStatus As TorqueStatus, angleStatus As TorqueStatus, rundownAngleStatus As TorqueStatus, minTorque As Decimal, maxTorque As Decimal, targetTorque As Decimal, torque As Decimal, minAngle As Integer, maxAngle As Integer, targetAngle As Integer, angle As Integer, minRundownAngle As Integer, maxRundownAngle As Integer, rundownAngle As Integer, tighteningId As UInteger, jobSequenceNumber As Integer, timestamp As Date, lastParameterWrite As Date, parameterName As String, torqueUnit As String, toolSerialNumber As String)

      Me._cellId = cellId
      Me._channelId = channelId
      Me._controllerName = controllerName
      Me._vin = vin
      Me._jobId = jobId
      Me._parameterId = parameterId
      Me._batchCompleted = batchCompleted
      Me._batchSize = batchSize
      Me._batchCount = batchCount
      Me._ok = ok
      Me._torqueStatus = torqueStatus
      Me._angleStatus = angleStatus
      Me._rundownAngleStatus = rundownAngleStatus
      Me._minTorque = minTorque
      Me._maxTorque = maxTorque
      Me._targetTorque = targetTorque
      Me._torque = torque
      Me._minAngle = minAngle
      Me._maxAngle = maxAngle
      Me._targetAngle = targetAngle
      Me._angle = angle
      Me._minRundownAngle = minRundownAngle
      Me._maxRundownAngle = maxRundownAngle
      Me._rundownAngle = rundownAngle
      Me._timestamp = timestamp
      Me._tighteningId = tighteningId
      Me._jobSequenceNumber = jobSequenceNumber
      Me._lastParameterWrite = lastParameterWrite
      Me._paramName = parameterName

      Dim code As Integer
      ' A numeric text such as "3" goes through the shared code table and gives "in.lb".
      ' Integer.TryParse returns False for Nothing or an empty string, which then reach the letter
      ' branch.
      If Integer.TryParse(torqueUnit, code) Then
        Select Case code
          Case 1
            Me._torqueUnit = "N.m"
          Case 2
            Me._torqueUnit = "ft.lb"
          Case 3
            Me._torqueUnit = "in.lb"
          Case 4
            Me._torqueUnit = "Kpm"
          Case 5
            Me._torqueUnit = "Kg.cm"
          Case 6
            Me._torqueUnit = "in.oz"
          Case Else
            Me._torqueUnit = "???"
        End Select
      Else
        ' Only the first character is tested, and case matters: "N" gives "N.m", but "n" falls to
        ' Case Else and is kept as received. The text needs at least one character here, because
        ' indexing an empty string or Nothing throws. "m" gives "m.kg", a unit no numeric code
        ' produces.
        Select Case torqueUnit(0)
          Case "I"c
            Me._torqueUnit = "in.lb"
          Case "F"c
            Me._torqueUnit = "ft.lb"
          Case "N"c
            Me._torqueUnit = "N.m"
          Case "c"c
            Me._torqueUnit = "Kg.cm"
          Case "m"c
            Me._torqueUnit = "m.kg"
          Case "O"c
            Me._torqueUnit = "in.oz"
          Case Else
            Me._torqueUnit = torqueUnit
        End Select
      End If
      Me._toolSerialNumber = toolSerialNumber
    End Sub

    Public ReadOnly Property CellId As Integer
      Get
        Return _cellId
      End Get
    End Property

    Public ReadOnly Property ChannelId As Integer
      Get
        Return _channelId
      End Get
    End Property

    Public ReadOnly Property ControllerName As String
      Get
        Return Me._controllerName
      End Get
    End Property

    Public ReadOnly Property VIN As String
      Get
        Return Me._vin
      End Get
    End Property

    Public ReadOnly Property JobId As Integer
      Get
        Return Me._jobId
      End Get
    End Property

    Public ReadOnly Property ParameterId As Integer
      Get
        Return Me._parameterId
      End Get
    End Property

    Public ReadOnly Property BatchSize As Integer
      Get
        Return Me._batchSize
      End Get
    End Property

    Public ReadOnly Property BatchCount As Integer
      Get
        Return Me._batchCount
      End Get
    End Property

    ''' <summary>
    ''' ToString ignores this attribute and formats Ok itself.
    ''' </summary>
    <ResultViewConverterAttribute(GetType(OkNokBooleanConverter))>
    Public ReadOnly Property Ok As Boolean
      Get
        Return Me._ok
      End Get
    End Property

    Public ReadOnly Property TorqueStatus As TorqueStatus
      Get
        Return Me._torqueStatus
      End Get
    End Property

    Public ReadOnly Property AngleStatus As TorqueStatus
      Get
        Return Me._angleStatus
      End Get
    End Property

    Public ReadOnly Property MinTorque As Decimal
      Get
        Return Me._minTorque
      End Get
    End Property

    Public ReadOnly Property MaxTorque As Decimal
      Get
        Return Me._maxTorque
      End Get
    End Property

    Public ReadOnly Property TargetTorque As Decimal
      Get
        Return Me._targetTorque
      End Get
    End Property

    Public ReadOnly Property Torque As Decimal
      Get
        Return Me._torque
      End Get
    End Property

    Public ReadOnly Property MinAngle As Integer
      Get
        Return Me._minAngle
      End Get
    End Property

    Public ReadOnly Property MaxAngle As Integer
      Get
        Return Me._maxAngle
      End Get
    End Property

    Public ReadOnly Property TargetAngle As Integer
      Get
        Return Me._targetAngle
      End Get
    End Property

    Public ReadOnly Property Angle As Integer
      Get
        Return Me._angle
      End Get
    End Property

    Public ReadOnly Property Timestamp As Date
      Get
        Return Me._timestamp
      End Get
    End Property

    ''' <summary>
    ''' The old revision 3 constructor leaves this at the default Date, which exports as
    ''' 0001-01-01:00:00:00.
    ''' </summary>
    Public ReadOnly Property LastParameterWrite As Date
      Get
        Return Me._lastParameterWrite
      End Get
    End Property

    ''' <summary>
    ''' This is nullable so that a third state is kept apart from True and False; every constructor
    ''' sets it.
    ''' </summary>
    Public ReadOnly Property BatchCompleted As Boolean?
      Get
        Return Me._batchCompleted
      End Get
    End Property

    Public ReadOnly Property TighteningId As UInteger
      Get
        Return Me._tighteningId
      End Get
    End Property

    ''' <summary>
    ''' The rundown members are Friend, so they are visible only inside this assembly. They stay 0
    ''' when the result comes from the first constructor.
    ''' </summary>
    Friend ReadOnly Property RundownAngleStatus As TorqueStatus
      Get
        Return Me._rundownAngleStatus
      End Get
    End Property

    Friend ReadOnly Property MinRundownAngle As Integer
      Get
        Return Me._minRundownAngle
      End Get
    End Property

    Friend ReadOnly Property MaxRundownAngle As Integer
      Get
        Return Me._maxRundownAngle
      End Get
    End Property

    Friend ReadOnly Property RundownAngle As Integer
      Get
        Return Me._rundownAngle
      End Get
    End Property

    Public ReadOnly Property JobSequenceNumber As Integer
      Get
        Return Me._jobSequenceNumber
      End Get
    End Property

    ''' <summary>
    ''' Returns the parameter set name, which only the revision 3 and text-unit constructors set; it
    ''' is Nothing otherwise.
    ''' </summary>
    Public ReadOnly Property ToolName As String
      Get
        Return Me._paramName
      End Get
    End Property

    ''' <summary>
    ''' Holds one of the fixed unit texts, "???" for an unknown numeric code, the received text for
    ''' an unknown letter, or Nothing after the first constructor.
    ''' </summary>
    Public ReadOnly Property TorqueUnit As String
      Get
        Return Me._torqueUnit
      End Get
    End Property

    ''' <summary>
    ''' Set by every constructor except the first, which leaves it Nothing.
    ''' </summary>
    Public ReadOnly Property ToolSerialNumber As String
      Get
        Return Me._toolSerialNumber
      End Get
    End Property

    ''' <summary>
    ''' Builds one CSV row in CsvHeader order. The invariant culture gives the torque columns a
    ''' period as decimal separator and each ":" in the date pattern, so the row has the same
    ''' columns in every locale. Ok is written as 1 or 0, and statuses as their integer values.
    ''' </summary>
    Public Overrides Function ToString() As String
      ' The batch status uses a nested If: when a value is present, True gives 1 and False gives
      ' 0; Nothing gives 2. The date pattern yyyy-MM-dd:HH:mm:ss uses a colon, not a space,
      ' between the date and the time.
      Return String.Format(System.Globalization.CultureInfo.InvariantCulture, _format, Me._cellId, Me._channelId, Me._controllerName, Me._vin, Me._jobId, Me._parameterId, If(Me._batchCompleted.HasValue, If(Me._batchCompleted.Value, 1, 0), 2), Me._batchSize, Me._batchCount, If(Me._ok, 1, 0), CInt(Me._torqueStatus), CInt(Me._angleStatus), CInt(Me._rundownAngleStatus), Me._minTorque, Me._maxTorque, Me._targetTorque, Me._torque, Me._minAngle, Me._maxAngle, Me._targetAngle, Me._angle, Me._minRundownAngle, Me._maxRundownAngle, Me._rundownAngle, Me._tighteningId, Me._jobSequenceNumber, Me._timestamp, Me._lastParameterWrite, Me._paramName, Me._torqueUnit)
    End Function

    ''' <summary>
    ''' Decodes the 23-entry layout through the first constructor. The subscription operation uses
    ''' ParseFensavanRev3, not this function.
    ''' </summary>
    Public Shared Function ParseFensavan(command As FensavanCommandOverlay) As TighteningResult

      Return command.Parse(Of TighteningResult)(_fensavanFields)
    End Function

    ''' <summary>
    ''' Decodes the 49-entry revision 3 layout through the second constructor.
    ''' </summary>
    Public Shared Function ParseFensavanRev3(command As FensavanCommandOverlay) As TighteningResult

      Return command.Parse(Of TighteningResult)(_fensavanRev3Fields)
    End Function

    ''' <summary>
    ''' Decodes the 30-entry layout, whose first value is the tightening ID, through the third
    ''' constructor.
    ''' </summary>
    Public Shared Function ParseFensavanOldResultRev3(command As FensavanCommandOverlay) As TighteningResult

      Return command.Parse(Of TighteningResult)(_fensavanOldResultRev3Fields)
    End Function

    ''' <summary>
    ''' This is the only one of the four parsers that calls ParseWithoutIndex instead of Parse; its
    ''' result comes from the text-unit constructor.
    ''' </summary>
    Public Shared Function ParseAq(command As FensavanCommandOverlay) As TighteningResult

      Return command.ParseWithoutIndex(Of TighteningResult)(_aqFields)
    End Function

    ''' <summary>
    ''' Examples: cell ID 7 becomes "0007", torque 12.5 becomes "12.50", and tightening ID 42
    ''' becomes "0000000042". {2,-25} pads on the right to 25 characters but never cuts longer
    ''' text, so such rows are wider.
    ''' </summary>
    Private Const _format As String = "{0:0000},{1:00},{2,-25},{3,-25},{4:0000},{5:000},{6},{7:0000},{8:0000},{9},{10},{11},{12},{13:0.00},{14:0.00},{15:0.00},{16:0.00},{17:00000},{18:00000},{19:00000},{20:00000},{21:00000},{22:00000},{23:00000},{24:0000000000},{25:00000},{26:yyyy-MM-dd:HH:mm:ss},{27:yyyy-MM-dd:HH:mm:ss},{28,-25},{29}"

    ''' <summary>
    ''' The list is shared and wrapped in a ReadOnlyCollection, so one instance serves every parse
    ''' and callers cannot replace its entries through the collection. The ninth entry is the ok
    ''' flag, and the last two are the three-state batch status and the tightening ID, matching the
    ''' first constructor's final parameters.
    ''' </summary>
    Private Shared ReadOnly _fensavanFields As New ReadOnlyCollection(Of FensavanField)(New FensavanField() {New FensavanField.Int32(4), New FensavanField.Int32(2), New FensavanField.String(25), New FensavanField.String(25), New FensavanField.Int32(2), New FensavanField.Int32(3), New FensavanField.Int32(4), New FensavanField.Int32(4), FensavanField.Boolean.Instance, New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), FensavanField.DateTime.Instance, FensavanField.DateTime.Instance, New FensavanField.Boolean3State(1, 0, 2), New FensavanField.UInt32(10)})

    ''' <summary>
    ''' Entries 13 to 19 are the seven statuses. Entries 21 to 40 are the torque, angle, rundown,
    ''' current, selftap and prevail readings. The final two are the numeric unit code and the
    ''' result type, in the second constructor's order.
    ''' </summary>
    Private Shared ReadOnly _fensavanRev3Fields As New ReadOnlyCollection(Of FensavanField)(New FensavanField() {New FensavanField.Int32(4), New FensavanField.Int32(2), New FensavanField.String(25), New FensavanField.String(25), New FensavanField.Int32(4), New FensavanField.Int32(3), New FensavanField.Int32(2), New FensavanField.Int32(5), New FensavanField.Int32(4), New FensavanField.Int32(4), FensavanField.Boolean.Instance, New FensavanField.Boolean3State(1, 0, 2), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.UInt32(10), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(3), New FensavanField.Int32(3), New FensavanField.Int32(3), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.UInt32(10), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.String(14), FensavanField.DateTime.Instance, FensavanField.DateTime.Instance, New FensavanField.String(25), New FensavanField.Int32(1), New FensavanField.Int32(2)})

    ''' <summary>
    ''' Each reading appears once, with no min, max or target entries: torque is entry 19, angle 20
    ''' and rundown angle 21, and the unit code is second to last.
    ''' </summary>
    Private Shared ReadOnly _fensavanOldResultRev3Fields As New ReadOnlyCollection(Of FensavanField)(New FensavanField() {New FensavanField.UInt32(10), New FensavanField.String(25), New FensavanField.Int32(4), New FensavanField.Int32(3), New FensavanField.Int32(2), New FensavanField.Int32(5), New FensavanField.Int32(4), New FensavanField.Int32(4), FensavanField.Boolean.Instance, New FensavanField.Boolean3State(1, 0, 2), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.UInt32(10), New FensavanField.Decimal(6, 0.01D), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(3), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.String(14), FensavanField.DateTime.Instance, New FensavanField.Int32(1), New FensavanField.Int32(2)})

    ''' <summary>
    ''' These 31 entries match the constructor with a text torque unit. Batch status comes before
    ''' batch size here, unlike _fensavanFields.
    ''' </summary>
    Private Shared ReadOnly _aqFields As New ReadOnlyCollection(Of FensavanField)(New FensavanField() {New FensavanField.Int32(4), New FensavanField.Int32(2), New FensavanField.String(25), New FensavanField.String(25), New FensavanField.Int32(4), New FensavanField.Int32(3), New FensavanField.Boolean3State(1, 0, 2), New FensavanField.Int32(4), New FensavanField.Int32(4), FensavanField.Boolean.Instance, New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Enum(1, GetType(TorqueStatus)), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Decimal(6, 0.01D), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.Int32(5), New FensavanField.UInt32(10), New FensavanField.Int32(5), FensavanField.DateTime.Instance, FensavanField.DateTime.Instance, New FensavanField.String(25), New FensavanField.String(1), New FensavanField.String(6)})

    ''' <summary>
    ''' Every field is ReadOnly and assigned only in a constructor, so a result never changes once
    ''' built. Fields a constructor skips keep 0, Nothing or the default Date.
    ''' </summary>
    Private ReadOnly _cellId As Integer
    Private ReadOnly _channelId As Integer
    Private ReadOnly _controllerName As String
    Private ReadOnly _vin As String
    Private ReadOnly _jobId As Integer
    Private ReadOnly _parameterId As Integer
    Private ReadOnly _batchSize As Integer
    Private ReadOnly _batchCount As Integer
    Private ReadOnly _ok As Boolean
    Private ReadOnly _torqueStatus As TorqueStatus
    Private ReadOnly _angleStatus As TorqueStatus
    Private ReadOnly _minTorque As Decimal
    Private ReadOnly _maxTorque As Decimal
    Private ReadOnly _targetTorque As Decimal
    Private ReadOnly _torque As Decimal
    Private ReadOnly _minAngle As Integer
    Private ReadOnly _maxAngle As Integer
    Private ReadOnly _targetAngle As Integer
    Private ReadOnly _angle As Integer
    Private ReadOnly _timestamp As Date
    Private ReadOnly _lastParameterWrite As Date
    Private ReadOnly _batchCompleted As Boolean?
    Private ReadOnly _tighteningId As UInteger
    Private ReadOnly _rundownAngleStatus As TorqueStatus
    Private ReadOnly _minRundownAngle As Integer
    Private ReadOnly _maxRundownAngle As Integer
    Private ReadOnly _rundownAngle As Integer
    Private ReadOnly _jobSequenceNumber As Integer
    Private ReadOnly _paramName As String
    ''' <summary>
    ''' Holds derived text rather than the raw code, except when the text-unit constructor keeps an
    ''' unrecognised letter as received.
    ''' </summary>
    Private ReadOnly _torqueUnit As String
    Private ReadOnly _toolSerialNumber As String

  End Class

End Namespace

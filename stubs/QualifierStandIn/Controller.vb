' Stand-in for the controller hardware (the qualifier), not the real device: the state it keeps in
' memory (tasks, jobs, status, tools, results), the answers to the AQ frames and the tightenings.
Imports System.Text
Imports ZenroRo.Fensavan
Imports ZenroRo.Fensavan.Communication

''' <summary>One task slot: its name, tool kind and the payloads of ClickDigitalMapper and AirMapper.</summary>
Public Class ControllerTask
    Public Property Name As String
    Public Property Kind As ToolKind
    Public Property ClickDigitalData As Byte()
    Public Property AirData As Byte()
    Public Property BatchCount As Integer
    Public Property LastWrite As Date
End Class

''' <summary>One job slot: the JobMapper payload and its name.</summary>
Public Class ControllerJob
    Public Property Name As String
    Public Property Data As Byte()
End Class

Public Class Controller

    Private ReadOnly _tasks As New Dictionary(Of Integer, ControllerTask)
    Private ReadOnly _jobs As New Dictionary(Of Integer, ControllerJob)
    Private ReadOnly _tools As Byte()() = New Byte(15)() {}
    Private ReadOnly _results As New List(Of TighteningRecord)
    Private ReadOnly _started As Date = Date.Now

    Public ReadOnly Property Status As New QualifierStatus With {.CellId = 1, .ChannelId = 1, .ControllerName = "STAND-IN", .ControllerSerialNumber = "12345678", .FensavanVersion = New Version(2, 1), .T2Version = New Version(1, 4)}

    ''' <summary>Raised (outside the lock) for each tightening made by Tighten.</summary>
    Public Event Tightened(result As TighteningRecord)

    Public Sub New()
        For i As Integer = 0 To 15
            _tools(i) = ToolBytes(ToolKind.None, "0000", 1, "")
        Next
        _tools(0) = ToolBytes(ToolKind.Digital, "1A2B", 1, "DIGITAL")
        _tools(1) = ToolBytes(ToolKind.Click, "1A2C", 2, "CLICK")
        For i As Integer = 1 To 63
            Task(i)
        Next
        For i As Integer = 1 To 99
            Job(i)
        Next
    End Sub

    ''' <summary>The task stored under the number the program sends; a number not seen yet gets a default digital task.</summary>
    Public Function Task(number As Integer) As ControllerTask
        SyncLock Me
            Dim t As ControllerTask = Nothing
            If Not _tasks.TryGetValue(number, t) Then
                Dim tool As New ToolInfo With {.XbeeAddress = "1A2B", .XbeeChannel = 1, .Name = "DIGITAL"}
                Dim digital As New ParameterInfo.Digital With {.Batch = 5, .Units = ExactaUnit.Nm, .MinTorque = 10, .MaxTorque = 20, .MinAngle = 0, .MaxAngle = 360}
                Dim air(17) As Byte
                air(14) = 5
                t = New ControllerTask With {.Name = "Task " & number, .Kind = ToolKind.Digital, .AirData = air, .LastWrite = _started,
                                             .ClickDigitalData = New ClickDigitalMapper().Write(Tuple.Create(Of ToolInfo, ParameterInfo)(tool, digital))}
                _tasks(number) = t
            End If
            Return t
        End SyncLock
    End Function

    Public Function Job(number As Integer) As ControllerJob
        SyncLock Me
            Dim j As ControllerJob = Nothing
            If Not _jobs.TryGetValue(number, j) Then
                j = New ControllerJob With {.Name = "Job " & number, .Data = New JobMapper().Write(New JobInfo)}
                _jobs(number) = j
            End If
            Return j
        End SyncLock
    End Function

    Private Shared Function ToolBytes(kind As ToolKind, address As String, channel As Byte, name As String) As Byte()
        Dim data(13) As Byte
        data(0) = kind
        Encoding.ASCII.GetBytes(address, 0, 4, data, 1)
        data(5) = channel
        Encoding.ASCII.GetBytes(name, 0, Math.Min(name.Length, 8), data, 6)
        Return data
    End Function

    ''' <summary>Answers one AQ frame (checksum already checked); Nothing for an unknown command.</summary>
    Public Function Answer(frame As Byte()) As Byte()
        Dim cmd As Byte = frame(4)
        Dim param As Byte = If(frame.Length > 6, frame(5), CByte(0))
        SyncLock Me
            Select Case cmd
                Case &H88
                    Return Reply(New Byte() {&H89, &HB}, Encoding.ASCII.GetBytes(Status.ControllerName))
                Case &H8E
                    Return Reply(New Byte() {&H8F, CByte(Status.FensavanVersion.Major), CByte(Status.FensavanVersion.Minor), CByte(Status.T2Version.Major), CByte(Status.T2Version.Minor)})
                Case &H58
                    Return Reply(New Byte() {&H59, frame(5), frame(6)}, Encoding.ASCII.GetBytes(ReadField(frame(5), frame(6))))
                Case &H5A
                    WriteField(frame(5), frame(6), Encoding.ASCII.GetString(frame, 7, frame.Length - 8))
                    Return Reply(New Byte() {&H5B, frame(5), frame(6)})
                Case &H6
                    Return Reply(New Byte() {&H7, param}, Task(param).ClickDigitalData)
                Case &H8
                    Dim t As ControllerTask = Task(param)
                    t.ClickDigitalData = Payload(frame)
                    t.Kind = CType(t.ClickDigitalData(0), ToolKind)
                    t.LastWrite = Date.Now
                    t.BatchCount = 0
                    Return Reply(New Byte() {&H9, param})
                Case &H10
                    Return Reply(New Byte() {&H11, param}, Task(param).AirData)
                Case &H12
                    Dim t As ControllerTask = Task(param)
                    t.AirData = Payload(frame)
                    t.Kind = ToolKind.Air
                    t.LastWrite = Date.Now
                    t.BatchCount = 0
                    Return Reply(New Byte() {&H13, param})
                Case &H5C
                    Return Reply(New Byte() {&H5D, param}, Job(param).Data)
                Case &H5E
                    Job(param).Data = Payload(frame)
                    Return Reply(New Byte() {&H5F, param})
                Case &H68
                    Return Reply(New Byte() {&H69, param}, _tools(param))
                Case &H6A
                    _tools(param) = Payload(frame)
                    Return Reply(New Byte() {&H6B, param})
            End Select
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>The bytes after command and parameter, without the checksum.</summary>
    Private Shared Function Payload(frame As Byte()) As Byte()
        Dim data(frame.Length - 8) As Byte
        Array.Copy(frame, 6, data, 0, data.Length)
        Return data
    End Function

    Private Shared Function Reply(head As Byte(), Optional body As Byte() = Nothing) As Byte()
        Return AqCommand.FromData(head.Concat(If(body, New Byte() {})).ToArray())
    End Function

    Private Function ReadField(field As Byte, param As Byte) As String
        Select Case field
            Case 0 : Return Task(param).Name
            Case 1 : Return Job(param).Name
            Case 2 : Return Status.CellId.ToString("0000")
            Case 3 : Return Status.ChannelId.ToString("00")
            Case 4 : Return Status.ControllerName
            Case 5 : Return Status.ControllerSerialNumber
        End Select
        Throw New ArgumentException("Unknown field " & field)
    End Function

    Private Sub WriteField(field As Byte, param As Byte, text As String)
        Select Case field
            Case 0 : Task(param).Name = text
            Case 1 : Job(param).Name = text
            Case 2 : Status.CellId = Integer.Parse(text)
            Case 3 : Status.ChannelId = Byte.Parse(text)
            Case 4 : Status.ControllerName = text
            Case 5 : Status.ControllerSerialNumber = text
            Case Else : Throw New ArgumentException("Unknown field " & field)
        End Select
    End Sub

    ''' <summary>Makes, stores and announces one tightening on the task, judged by the task's stored data.</summary>
    Public Function Tighten(task As Integer, torque As Decimal, angle As Integer) As TighteningRecord
        Dim r As New TighteningRecord
        SyncLock Me
            Dim t As ControllerTask = Me.Task(task)
            r.TighteningId = CUInt(_results.Count + 1)
            r.ParameterId = task
            r.ParameterName = t.Name
            r.Torque = torque
            r.Angle = angle
            r.CellId = Status.CellId
            r.ChannelId = Status.ChannelId
            r.ControllerName = Status.ControllerName
            r.Timestamp = Date.Now
            r.LastParameterWrite = t.LastWrite
            r.TorqueStatus = 1
            r.AngleStatus = 1
            r.TorqueUnits = 1
            r.BatchSize = If(t.Kind = ToolKind.Air, t.AirData(14), t.ClickDigitalData(&HB))
            If t.Kind = ToolKind.Digital Then
                Dim d As ParameterInfo.Digital = CType(New ClickDigitalMapper().Read(t.ClickDigitalData).Item2, ParameterInfo.Digital)
                r.MinTorque = CDec(d.MinTorque)
                r.MaxTorque = CDec(d.MaxTorque)
                r.TargetTorque = (r.MinTorque + r.MaxTorque) / 2
                r.MinAngle = CInt(d.MinAngle)
                r.MaxAngle = CInt(d.MaxAngle)
                r.TargetAngle = (r.MinAngle + r.MaxAngle) \ 2
                r.TorqueStatus = If(torque < r.MinTorque, 0, If(torque > r.MaxTorque, 2, 1))
                r.AngleStatus = If(angle < r.MinAngle, 0, If(angle > r.MaxAngle, 2, 1))
                ' ExactaUnit InLb, FtLb, Nm, cmKg, mKg as result unit codes.
                r.TorqueUnits = New Integer() {3, 2, 1, 5, 4}(CInt(d.Units))
            End If
            r.Ok = r.TorqueStatus = 1 AndAlso r.AngleStatus = 1
            t.BatchCount += 1
            r.BatchCount = t.BatchCount
            r.BatchCompleted = r.BatchSize > 0 AndAlso t.BatchCount >= r.BatchSize
            If r.BatchCompleted Then t.BatchCount = 0
            _results.Add(r)
        End SyncLock
        RaiseEvent Tightened(r)
        Return r
    End Function

    ''' <summary>The stored result with that id, the latest for 0, else Nothing.</summary>
    Public Function FindResult(id As UInteger) As TighteningRecord
        SyncLock Me
            If id = 0 Then Return _results.LastOrDefault()
            Return _results.FirstOrDefault(Function(r) r.TighteningId = id)
        End SyncLock
    End Function

    ''' <summary>A Fensavan text frame: 20-char header, data, NUL.</summary>
    Public Shared Function FensavanFrame(mid As Integer, revision As Integer, data As String, Optional noAck As Boolean = False) As Byte()
        Dim frame As Byte() = FensavanCommand.FromCommand(mid, revision, data)
        If noAck Then frame(11) = AscW("1"c)
        Return frame
    End Function

End Class

''' <summary>One tightening the stand-in made, with the wire layouts of MID 61 rev 3 and MID 65 rev 3.</summary>
Public Class TighteningRecord
    Public Property TighteningId As UInteger
    Public Property CellId As Integer
    Public Property ChannelId As Integer
    Public Property ControllerName As String
    Public Property ParameterId As Integer
    Public Property ParameterName As String
    Public Property BatchSize As Integer
    Public Property BatchCount As Integer
    Public Property BatchCompleted As Boolean
    Public Property Ok As Boolean
    Public Property TorqueStatus As Integer
    Public Property AngleStatus As Integer
    Public Property MinTorque As Decimal
    Public Property MaxTorque As Decimal
    Public Property TargetTorque As Decimal
    Public Property Torque As Decimal
    Public Property MinAngle As Integer
    Public Property MaxAngle As Integer
    Public Property TargetAngle As Integer
    Public Property Angle As Integer
    Public Property Timestamp As Date
    Public Property LastParameterWrite As Date
    Public Property TorqueUnits As Integer

    ' Same order and widths as TighteningResult._fensavanRev3Fields and _fensavanOldResultRev3Fields
    ' (a one-digit Int32 stands for each Enum(1, TorqueStatus) field: same text).
    Private Shared ReadOnly I1 As FensavanField = New FensavanField.Int32(1)
    Private Shared ReadOnly I2 As FensavanField = New FensavanField.Int32(2)
    Private Shared ReadOnly I3 As FensavanField = New FensavanField.Int32(3)
    Private Shared ReadOnly I4 As FensavanField = New FensavanField.Int32(4)
    Private Shared ReadOnly I5 As FensavanField = New FensavanField.Int32(5)
    Private Shared ReadOnly U10 As FensavanField = New FensavanField.UInt32(10)
    Private Shared ReadOnly D6 As FensavanField = New FensavanField.Decimal(6, 0.01D)
    Private Shared ReadOnly S14 As FensavanField = New FensavanField.String(14)
    Private Shared ReadOnly S25 As FensavanField = New FensavanField.String(25)
    Private Shared ReadOnly B As FensavanField = FensavanField.Boolean.Instance
    Private Shared ReadOnly B3 As FensavanField = New FensavanField.Boolean3State(1, 0, 2)
    Private Shared ReadOnly DT As FensavanField = FensavanField.DateTime.Instance

    Private Shared ReadOnly Rev3Fields As FensavanField() = {I4, I2, S25, S25, I4, I3, I2, I5, I4, I4, B, B3, I1, I1, I1, I1, I1, I1, I1, U10, D6, D6, D6, D6, I5, I5, I5, I5, I5, I5, I5, I3, I3, I3, D6, D6, D6, D6, D6, D6, U10, I5, I5, S14, DT, DT, S25, I1, I2}
    Private Shared ReadOnly OldRev3Fields As FensavanField() = {U10, S25, I4, I3, I2, I5, I4, I4, B, B3, I1, I1, I1, I1, I1, I1, I1, U10, D6, I5, I5, I3, D6, D6, I5, I5, S14, DT, I1, I2}

    ''' <summary>Whether torque and angle fit their result fields (6 and 5 digits, not negative).</summary>
    Public Shared Function Fits(torque As Decimal, angle As Integer) As Boolean
        Return D6.Format(torque).Length = 6 AndAlso I5.Format(angle).Length = 5
    End Function

    ''' <summary>Data of MID 61 revision 3 (49 indexed fields).</summary>
    Public Function Rev3Data() As String
        Return Encode(Rev3Fields, New Object() {CellId, ChannelId, ControllerName, "", 0, ParameterId, 1, 0, BatchSize, BatchCount, Ok, BatchCompleted,
            TorqueStatus, AngleStatus, 1, 1, 1, 1, 1, 0UI, MinTorque, MaxTorque, TargetTorque, Torque, MinAngle, MaxAngle, TargetAngle, Angle, 0, 0, 0, 0, 0, 0,
            0D, 0D, 0D, 0D, 0D, 0D, TighteningId, 0, 0, "", Timestamp, LastParameterWrite, ParameterName, TorqueUnits, 1})
    End Function

    ''' <summary>Data of MID 65 revision 3 (30 indexed fields).</summary>
    Public Function OldRev3Data() As String
        Return Encode(OldRev3Fields, New Object() {TighteningId, "", 0, ParameterId, 1, 0, BatchSize, BatchCount, Ok, BatchCompleted,
            TorqueStatus, AngleStatus, 1, 1, 1, 1, 1, 0UI, Torque, Angle, 0, 0, 0D, 0D, 0, 0, "", Timestamp, TorqueUnits, 1})
    End Function

    Private Shared Function Encode(fields As FensavanField(), values As Object()) As String
        Dim text As New StringBuilder
        For i As Integer = 0 To fields.Length - 1
            text.Append((i + 1).ToString("00")).Append(fields(i).Format(values(i)))
        Next
        Return text.ToString()
    End Function

End Class

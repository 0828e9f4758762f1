Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Manager
Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.Fensavan.Manager.Serialization

''' <summary>The program's own jobs below its windows: setups, connecting, names, air data, stored results.</summary>
Public Class ProgramTests

    ''' <summary>
    ''' A device with air, battery and digital tasks, job 4 and a changed status is written to XML
    ''' text and parsed back, and each part must come through.
    ''' </summary>
    <Fact>
    Public Sub DeviceSetupSavedAndOpenedKeepsTasksToolsJobsAndStatus()
        Dim device As New Device(New DeviceAddress(IPAddress.Parse("127.0.0.1"), 4600))
        Dim air As New ToolInfo With {.Name = "AIR", .XbeeAddress = "00A1", .XbeeChannel = 2}
        Dim battery As New ToolInfo With {.Name = "BATT", .XbeeAddress = "00B2", .XbeeChannel = 3, .SerialNumber = "123"}
        Dim digital As New ToolInfo With {.Name = "DIGI", .XbeeAddress = "00D3", .XbeeChannel = 4}
        ' The tool and data assignments are made inside the Using block of the disposable that
        ' UnlockTools returns, which is disposed before the job and status are set.
        Using device.UnlockTools(ToolListOptions.Normalize)
            device.Parameters(0).Name = "AIR TASK"
            device.Parameters(0).Tool = air
            device.Parameters(0).Data = New ParameterInfo.Air With {.TimerMin = 5, .TimerMax = 900, .Threshold3 = 33, .Batch = 4, .Total = 1000}
            device.Parameters(1).Tool = battery
            device.Parameters(1).Data = New ParameterInfo.Click With {.Kind = ToolKind.Battery, .TimerMin = 2, .TBC = 300, .Batch = 8}
            device.Parameters(2).Tool = digital
            device.Parameters(2).Data = New ParameterInfo.Digital With {.Range = ExactaRange.FtLb150, .Units = ExactaUnit.FtLb, .MinTorque = 1.5F, .MaxTorque = 9.5F, .MaxAngle = 720}
        End Using
        device.Jobs(4).Name = "DOOR"
        device.Jobs(4).TFirst = 12
        device.Jobs(4).LockOnDone = True
        device.Jobs(4).ToolLoosening = ToolLoosening.Disabled
        ' The step refers to task 2 through Indexed, which carries both the index and the
        ' Parameter object.
        device.Jobs(4).Parameters.Add(New JobParameter(New Indexed(Of Parameter)(2, device.Parameters(2))) With {.Batch = 3, .Socket = 2, .AutoSequence = True})
        device.Status.CellId = 17
        device.Status.Beep = BeepSetting.BatchAndReject
        device.Status.ControllerName = "CELL"
        device.Status.TimeOffset = TimeSpan.FromMinutes(90)

        ' The XML is turned into a string and parsed again, so the text form is tested and not
        ' just the in-memory XElement.
        Dim opened = DeviceSerializer.Deserialize(XElement.Parse(DeviceSerializer.Serialize(device).ToString()))

        Assert.Equal(device.Address, opened.Address)
        Assert.Equal("AIR TASK", opened.Parameters(0).Name)
        Dim a = Assert.IsType(Of ParameterInfo.Air)(opened.Parameters(0).Data)
        Assert.Equal({5, 900, 33, 4, 1000}, {CInt(a.TimerMin), CInt(a.TimerMax), CInt(a.Threshold3), CInt(a.Batch), CInt(a.Total)})
        Dim c = Assert.IsType(Of ParameterInfo.Click)(opened.Parameters(1).Data)
        Assert.Equal(ToolKind.Battery, c.Kind)
        Assert.Equal({2, 300, 8}, {CInt(c.TimerMin), CInt(c.TBC), CInt(c.Batch)})
        Dim d = Assert.IsType(Of ParameterInfo.Digital)(opened.Parameters(2).Data)
        Assert.Equal(ExactaUnit.FtLb, d.Units)
        Assert.Equal({1.5F, 9.5F}, {d.MinTorque, d.MaxTorque})
        Assert.Equal(720UI, d.MaxAngle)
        Assert.Equal("BATT", opened.Parameters(1).Tool.Name)
        Assert.Equal("123", opened.Parameters(1).Tool.SerialNumber)
        ' GetToolKind builds a label from the tool's data: a digital task with range FtLb150 is
        ' shown as "Digital 150 FtLb".
        Assert.Equal({"Air", "Battery", "Digital 150 FtLb"}, {0, 1, 2}.Select(Function(i) opened.GetToolKind(opened.Parameters(i).Tool)))
        Assert.Equal("DOOR", opened.Jobs(4).Name)
        Assert.Equal(12, opened.Jobs(4).TFirst)
        Assert.True(opened.Jobs(4).LockOnDone)
        Assert.Equal(ToolLoosening.Disabled, opened.Jobs(4).ToolLoosening)
        Dim jobStep = opened.Jobs(4).Parameters.Single()
        ' Assert.Same shows that the step points to the opened device's own task 2 object and not
        ' to a separate copy.
        Assert.Same(opened.Parameters(2), jobStep.Parameter.Value)
        Assert.Equal({3, 2}, {jobStep.Batch, jobStep.Socket})
        Assert.True(jobStep.AutoSequence)
        ' A step's batch is one byte of the job frame.
        Assert.Throws(Of ArgumentException)(Sub() jobStep.Batch = 256)
        Assert.Equal(17, opened.Status.CellId)
        Assert.Equal(BeepSetting.BatchAndReject, opened.Status.Beep)
        Assert.Equal("CELL", opened.Status.ControllerName)
        Assert.Equal(TimeSpan.FromMinutes(90), opened.Status.TimeOffset)
    End Sub

    ''' <summary>
    ''' Giving a task a registered tool replaces the task's data with the kind that the tool was
    ''' added with.
    ''' </summary>
    <Fact>
    Public Sub ChangingATasksToolSwitchesItsDataToTheToolsKind()
        Dim device As New Device(DeviceAddress.None)
        Dim click As New ToolInfo With {.Name = "CLICK", .XbeeAddress = "0C01"}
        Dim digital As New ToolInfo With {.Name = "DIGI", .XbeeAddress = "0D01"}
        device.AddTools({New ToolSelectionInfo(click, ToolKind.Click), New ToolSelectionInfo(digital, ToolKind.Digital, ExactaRange.FtLb75)})
        Dim task = device.Parameters(0)
        ' The data starts as Battery, so the change to Click below can only come from the tool
        ' assignment.
        task.Data = New ParameterInfo.Click With {.Kind = ToolKind.Battery}

        task.Tool = click
        Assert.Equal(ToolKind.Click, Assert.IsType(Of ParameterInfo.Click)(task.Data).Kind)
        task.Tool = digital
        ' The digital tool was added with FtLb75, and that range moves into the new Digital data.
        Assert.Equal(ExactaRange.FtLb75, Assert.IsType(Of ParameterInfo.Digital)(task.Data).Range)
        ' A tool that AddTools never registered is refused with InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() task.Tool = New ToolInfo With {.XbeeAddress = "FFFF"})
    End Sub

    ''' <summary>
    ''' "A.ADX" matches "a.adx" without regard to case, so that entry moves to the front and takes
    ''' the new spelling and port 4600, and the list holds two entries.
    ''' </summary>
    <Fact>
    Public Sub RecentDevicesPutTheLatestFirstWithItsAddressForTheFindPage()
        Dim settings As New Settings()
        settings.AddRecentDevice("a.adx", New DeviceAddress(IPAddress.Loopback, 4545))
        settings.AddRecentDevice("b.adx", DeviceAddress.None)
        settings.AddRecentDevice("A.ADX", New DeviceAddress(IPAddress.Loopback, 4600))
        Assert.Equal({"A.ADX", "b.adx"}, settings.RecentDevices.Select(Function(r) r.FileName))

        Dim address As DeviceAddress = Nothing
        Assert.True(DeviceAddress.TryParse(settings.RecentDevices(0).Address, address))
        Assert.Equal(4600, address.Port)
        ' The entry saved with DeviceAddress.None does not parse back into an address.
        Assert.False(DeviceAddress.TryParse(settings.RecentDevices(1).Address, address))
        ' 70000 is above the largest port, 65535, so parsing fails.
        Assert.False(DeviceAddress.TryParse("127.0.0.1:70000", address))
    End Sub

    <Fact>
    Public Sub ConnectReportsTheAddressAndARefusedConnectionErrors()
        Using standIn As New StandIn()
            ' A successful connect yields exactly one value, the address it connected to.
            Assert.Equal({standIn.Address}, standIn.Run(New AqConnectOperation(standIn.Address)))
        End Using

        ' Port 0 picks a free port; stopping the listener leaves that port with nothing listening,
        ' so the connection is refused.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim closed As New DeviceAddress(IPAddress.Loopback, CUShort(CType(listener.LocalEndpoint, IPEndPoint).Port))
        listener.Stop()
        Using session As New ProtocolTransceiver(closed.Io)
            ' ThrowsAny accepts SocketException or any subclass, and Timeout keeps a hang from
            ' being mistaken for a pass.
            Assert.ThrowsAny(Of SocketException)(Sub() session.PerformOperationAsync(New AqConnectOperation(closed)).Timeout(TimeSpan.FromSeconds(10)).Wait())
        End Using
    End Sub

    <Fact>
    Public Sub TaskAndJobNamesWrittenAndReadBack()
        Using standIn As New StandIn()
            standIn.Run(New NameWriteOperation(NameField.Parameter, 5, "BOLT A"))
            ' An empty name written to job 99 must read back as an empty string and not be
            ' dropped.
            standIn.Run(New NameWriteOperation(NameField.Job, 99, ""))
            Assert.Equal({"BOLT A"}, standIn.Run(New NameReadOperation(NameField.Parameter, 5)))
            Assert.Equal({""}, standIn.Run(New NameReadOperation(NameField.Job, 99)))
        End Using
    End Sub

    <Fact>
    Public Sub AirTaskDataWrittenAndReadBack()
        Using standIn As New StandIn()
            ' Each field gets its own value, so a swapped or truncated field shows in the
            ' comparison; the extremes 1, 60000 and 65535 check the ends of the range.
            Dim air As New ParameterInfo.Air With {.TimerMin = 1, .TimerMax = 60000, .TimerPulse = 3, .TimerBump = 4, .TimerClutch = 5,
                .Threshold1 = 11, .Threshold2 = 22, .Threshold3 = 33, .Threshold4 = 44, .Batch = 9, .CountDirection = 1, .Total = 65535}
            standIn.Run(New AirMapper().CreateWriteOperation(air, 7))
            Dim read = standIn.Run(New AirMapper().CreateReadOperation(7)).Single()
            Assert.Equal({1, 60000, 3, 4, 5, 11, 22, 33, 44, 9, 1, 65535},
                         {CInt(read.TimerMin), CInt(read.TimerMax), CInt(read.TimerPulse), CInt(read.TimerBump), CInt(read.TimerClutch), CInt(read.Threshold1),
                          CInt(read.Threshold2), CInt(read.Threshold3), CInt(read.Threshold4), CInt(read.Batch), CInt(read.CountDirection), CInt(read.Total)})
        End Using
    End Sub

    <Fact>
    Public Sub StoredResultsAreReadBackNewestFirst()
        Using standIn As New StandIn()
            ' Left values are filtered out, so before any tightening there are no stored results
            ' at all.
            Assert.Empty(standIn.Run(New OldResultsOperation()).Where(Function(v) Not v.IsLeft))
            standIn.Controller.Tighten(1, 15D, 100)
            standIn.Controller.Tighten(2, 5D, 400)
            Dim results = standIn.Run(New OldResultsOperation()).Where(Function(v) Not v.IsLeft).Select(Function(v) v.Right).ToList()
            ' Reading newest first puts tightening 2 before tightening 1.
            Assert.Equal({2UI, 1UI}, results.Select(Function(r) r.TighteningId))
            Assert.Equal({5D, 15D}, results.Select(Function(r) r.Torque))
            ' 15 lies inside task 1's limits of 10 to 20, so it is Ok; task 2's 5 comes back Low
            ' and so is not Ok.
            Assert.Equal({TorqueStatus.Low, TorqueStatus.Ok}, results.Select(Function(r) r.TorqueStatus))
            Assert.Equal({False, True}, results.Select(Function(r) r.Ok))
        End Using
    End Sub

    <Fact>
    Public Sub OutOfRangeNumbersAreRejected()
        Dim file = DeviceSerializer.Serialize(New Device(DeviceAddress.None))
        ' The first task's index in the XML is changed to 63 before the file is read back.
        file.Element("Parameters").Elements("Parameter").First().@index = "63"
        Assert.Equal("Invalid parameter number.", Assert.ThrowsAny(Of Exception)(Function() DeviceSerializer.Deserialize(file)).Message)
        ' The name operations check their numbers in the constructor: parameter 64 and job 100
        ' throw before anything is sent.
        Assert.Throws(Of ArgumentException)(Function() New NameReadOperation(NameField.Parameter, 64))
        Assert.Throws(Of ArgumentException)(Function() New NameWriteOperation(NameField.Job, 100, "X"))
    End Sub
End Class

Imports System.Reactive.Linq
Imports System.Reactive.Threading.Tasks
Imports ZenroRo.Fensavan.Manager.Communication

''' <summary>The protocol library's jobs, run against the controller stand-in.</summary>
Public Class LibraryTests

    ''' <summary>
    ''' The write and the read each run on a new session from StandIn.Run, so the read can only
    ''' return what the server's controller kept from the write.
    ''' </summary>
    <Fact>
    Public Sub StatusWrittenThenReadReturnsWhatWasWritten()
        Using standIn As New StandIn()
            Dim written As New QualifierStatus With {.CellId = 42, .ChannelId = 7, .ControllerName = "LINE 3", .ControllerSerialNumber = "998877"}
            Dim progress = standIn.Run(New QualifierStatusWriteOperation(written))
            ' The write yields progress reports and nothing else; ToList keeps emission order, so
            ' exactly four reports at 0, 20, 40 and 60 percent are expected in that order.
            Assert.Equal({0, 20, 40, 60}, progress.Select(Function(p) p.ProgressPercentage))

            ' The read yields an Either stream: five Left values come before a last Right that
            ' carries the status, which Last().Right takes out.
            Dim values = standIn.Run(New QualifierStatusReadOperation())
            Dim read = values.Last().Right
            Assert.Equal(5, values.Where(Function(v) v.IsLeft).Count())
            Assert.Equal(42, read.CellId)
            Assert.Equal(7, read.ChannelId)
            Assert.Equal("LINE 3", read.ControllerName)
            Assert.Equal("998877", read.ControllerSerialNumber)
            ' The versions were never set in the written status, so they must come from the
            ' controller's own status; this shows the read fills fields that the write left alone.
            Assert.Equal(standIn.Controller.Status.FensavanVersion, read.FensavanVersion)
            Assert.Equal(standIn.Controller.Status.T2Version, read.T2Version)
        End Using
    End Sub

    ''' <summary>
    ''' The job goes to slot 12 with two steps and is read back from the same slot; LockOnDone and
    ''' UseLineControl are left unset, so they must read back False.
    ''' </summary>
    <Fact>
    Public Sub JobWrittenWithJobMapperReadsBackEqual()
        Using standIn As New StandIn()
            Dim job As New JobInfo With {.TFirst = 300, .TComplete = 70000, .CountNok = True, .Repeat = True, .ToolLoosening = ToolLoosening.OnlyOnNok}
            job.Parameters.Add(New JobParameterInfo With {.Parameter = 3, .ChannelId = 2, .AutoSequence = True, .Batch = 4, .Socket = 1})
            job.Parameters.Add(New JobParameterInfo With {.Parameter = 9, .ChannelId = 1, .Batch = 2, .Socket = 0})
            Dim mapper As New JobMapper()
            standIn.Run(mapper.CreateWriteOperation(job, 12))

            Dim read = standIn.Run(mapper.CreateReadOperation(12)).Single()
            Assert.Equal(300, read.TFirst)
            ' The literal is 70000UI to match the property's unsigned type; 70000 is above 65535,
            ' so this value would not survive a 16-bit field.
            Assert.Equal(70000UI, read.TComplete)
            Assert.True(read.CountNok)
            Assert.False(read.LockOnDone)
            Assert.False(read.UseLineControl)
            Assert.True(read.Repeat)
            Assert.Equal(ToolLoosening.OnlyOnNok, read.ToolLoosening)
            ' CInt brings the step fields to one type for comparison; {3, 9} also shows the steps
            ' come back in the order they were added.
            Assert.Equal({3, 9}, read.Parameters.Select(Function(p) CInt(p.Parameter)))
            Assert.Equal({True, False}, read.Parameters.Select(Function(p) p.AutoSequence))
            Assert.Equal({4, 2}, read.Parameters.Select(Function(p) CInt(p.Batch)))
            ' Socket 0 on the second step must read back as 0 and not be dropped.
            Assert.Equal({1, 0}, read.Parameters.Select(Function(p) CInt(p.Socket)))
        End Using
    End Sub

    ''' <summary>
    ''' Click data goes to task slot 1 and digital data to slot 2, both written and read through the
    ''' same ClickDigitalMapper.
    ''' </summary>
    <Fact>
    Public Sub ClickAndDigitalTaskDataWrittenAndReadBack()
        Using standIn As New StandIn()
            Dim mapper As New ClickDigitalMapper()
            Dim tool As New ToolInfo With {.Name = "WRENCH", .XbeeAddress = "1F2E", .XbeeChannel = 5}
            Dim click As New ParameterInfo.Click With {.Kind = ToolKind.Battery, .TimerMin = 3, .TimerMax = 200, .TBC = 1200, .TBB = 65000, .Batch = 6}
            Dim digital As New ParameterInfo.Digital With {.TBC = 10, .TBB = 20, .Batch = 2, .Range = ExactaRange.FtLb400, .Units = ExactaUnit.Nm, .Mode = ExactaMode.Residual,
                .TorqueDirection = TorqueDirection.Both, .MinTorque = 12.5F, .MaxTorque = 99.9F, .MinAngle = 10, .MaxAngle = 99999, .AutoClearTime = 9, .HeadLength = 1.5F}
            ' The CType upcast is needed because Tuple.Create infers its type from the argument;
            ' without it the tuple would be Tuple(Of ToolInfo, ParameterInfo.Click), which is a
            ' different type from Tuple(Of ToolInfo, ParameterInfo).
            standIn.Run(mapper.CreateWriteOperation(Tuple.Create(tool, CType(click, ParameterInfo)), 1))
            standIn.Run(mapper.CreateWriteOperation(Tuple.Create(tool, CType(digital, ParameterInfo)), 2))

            Dim first = standIn.Run(mapper.CreateReadOperation(1)).Single()
            Assert.Equal("WRENCH", first.Item1.Name)
            Assert.Equal("1F2E", first.Item1.XbeeAddress)
            Assert.Equal(5, first.Item1.XbeeChannel)
            ' Assert.IsType both checks the subclass and returns the cast value, so the read must
            ' choose Click from the stored data.
            Dim c = Assert.IsType(Of ParameterInfo.Click)(first.Item2)
            Assert.Equal(ToolKind.Battery, c.Kind)
            Assert.Equal({3, 200, 1200, 65000, 6}, {CInt(c.TimerMin), CInt(c.TimerMax), CInt(c.TBC), CInt(c.TBB), CInt(c.Batch)})

            ' Only Item2 of slot 2 is checked; it must come back as the Digital subclass.
            Dim d = Assert.IsType(Of ParameterInfo.Digital)(standIn.Run(mapper.CreateReadOperation(2)).Single().Item2)
            Assert.Equal({10, 20, 2}, {CInt(d.TBC), CInt(d.TBB), CInt(d.Batch)})
            Assert.Equal(ExactaRange.FtLb400, d.Range)
            Assert.Equal(ExactaUnit.Nm, d.Units)
            Assert.Equal(ExactaMode.Residual, d.Mode)
            Assert.Equal(TorqueDirection.Both, d.TorqueDirection)
            ' These are exact Single comparisons: 12.5 and 1.5 are exact in binary, and 99.9F must
            ' come back bit for bit the same.
            Assert.Equal({12.5F, 99.9F, 1.5F}, {d.MinTorque, d.MaxTorque, d.HeadLength})
            ' MaxAngle 99999 is above 65535, so the angle must round-trip through a field wider
            ' than 16 bits.
            Assert.Equal({10UI, 99999UI}, {d.MinAngle, d.MaxAngle})
            Assert.Equal(9, d.AutoClearTime)
        End Using
    End Sub

    ''' <summary>
    ''' The job names are set directly on the server's controller, so only the read path is under
    ''' test here.
    ''' </summary>
    <Fact>
    Public Sub ComposedOperationsDeliverValuesInOrder()
        Using standIn As New StandIn()
            standIn.Controller.Job(1).Name = "FIRST"
            standIn.Controller.Job(2).Name = "SECOND"
            ' Concat runs the two reads one after the other on one session and yields their values
            ' in that order.
            Dim names = ProtocolOperation.Concat(New NameReadOperation(NameField.Job, 1), New NameReadOperation(NameField.Job, 2))
            Assert.Equal({"FIRST", "SECOND"}, standIn.Run(names))

            ' Select maps each value of an operation and is itself an operation: "FIRST" has 5
            ' letters and "SECOND" has 6.
            Dim lengths = names.Select(Function(n) n.Length)
            Assert.Equal({5, 6}, standIn.Run(lengths))

            ' ConcatEither joins operations of different value types: the first one's value comes
            ' as Left and the second one's as Right.
            Dim either = New NameReadOperation(NameField.Job, 2).ConcatEither(New JobMapper().CreateReadOperation(1))
            Dim values = standIn.Run(either)
            Assert.Equal({True, False}, values.Select(Function(v) v.IsLeft))
            Assert.Equal("SECOND", values(0).Left)
            ' Job 1 had only its name set and no steps, so its parameter list comes back empty.
            Assert.Empty(values(1).Right.Parameters)

            ' Each tuple pairs a percentage with an operation; the percentage is yielded as Left
            ' before that operation's value comes as Right, and Switch turns both into strings to
            ' give 10, FIRST, 50, SECOND.
            Dim steps = ProtocolOperation.Concat({Tuple.Create(10, CType(New NameReadOperation(NameField.Job, 1), IProtocolOperation(Of String))),
                                                  Tuple.Create(50, CType(New NameReadOperation(NameField.Job, 2), IProtocolOperation(Of String)))})
            Assert.Equal({"10", "FIRST", "50", "SECOND"}, standIn.Run(steps).Select(Function(v) v.Switch(Function(p) p.ToString(), Function(n) n)))
        End Using
    End Sub

    <Fact>
    Public Sub ResultSubscriptionDeliversTheStandInsResultAndUnsubscribesOnDispose()
        Using standIn As New StandIn(), session = standIn.Connect()
            Dim results As New System.Collections.Concurrent.BlockingCollection(Of TighteningResult)
            ' Subscribe starts the subscription; the BlockingCollection hands values pushed on
            ' another thread to the test thread.
            Dim subscription = session.PerformOperationAsync(New TighteningResultSubscriptionOperation()).Subscribe(Sub(r) results.Add(r))
            ' The tightening must wait until the server has registered the subscriber, or the
            ' result could be sent with nobody subscribed.
            WaitUntil(Function() standIn.Server.SubscriberCount = 1)

            ' The default task 1 holds digital data with limits 10 to 20 N.m and 0 to 360 degrees.
            standIn.Controller.Tighten(1, 25.5D, 90)
            Dim result As TighteningResult = Nothing
            Assert.True(results.TryTake(result, TimeSpan.FromSeconds(10)))
            Assert.Equal(1, result.ParameterId)
            Assert.Equal(25.5D, result.Torque)
            Assert.Equal(90, result.Angle)
            ' 25.5 is above the upper torque limit of 20, so the torque status is High; 90 is
            ' inside 0 to 360, so the angle is Ok; one failed status makes the whole result not
            ' Ok.
            Assert.Equal(TorqueStatus.High, result.TorqueStatus)
            Assert.Equal(TorqueStatus.Ok, result.AngleStatus)
            Assert.False(result.Ok)
            Assert.Equal("STAND-IN", result.ControllerName)

            ' Disposing the subscription must bring the server's count back to 0, which shows the
            ' unsubscribe reaches the controller.
            subscription.Dispose()
            WaitUntil(Function() standIn.Server.SubscriberCount = 0)
        End Using
    End Sub

    <Fact>
    Public Sub ResultCsvRowKeepsItsColumnsAndRundownAnglesInACommaCulture()
        Dim record As New QualifierStandIn.TighteningRecord With {.ControllerName = "CELL", .ParameterName = "TASK", .Torque = 12.5D, .Timestamp = Date.Now, .LastParameterWrite = Date.Now}
        ' Fields 29 to 31 of MID 61 revision 3 are the minimum, maximum and actual rundown angle.
        Dim data = record.Rev3Data().Replace("290000030000003100000", "290001030000903100045")
        Dim result = TighteningResult.ParseFensavanRev3(New FensavanCommandOverlay(QualifierStandIn.Controller.FensavanFrame(61, 3, data)))
        Dim culture = Globalization.CultureInfo.CurrentCulture
        Try
            ' de-DE writes decimals with a comma, so any number formatted by culture would add
            ' commas and break the column count.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Dim row = result.ToString().Split(","c)
            ' The row must have exactly as many comma-separated columns as the header.
            Assert.Equal(TighteningResult.CsvHeader.Split(","c).Length, row.Length)
            ' Column 16 holds the torque, written as 12.50 with a point and two decimals whatever
            ' the culture.
            Assert.Equal("12.50", row(16))
            ' Columns 21 to 23 hold the minimum, maximum and actual rundown angles, zero-padded to
            ' five digits as they were parsed.
            Assert.Equal({"00010", "00090", "00045"}, row.Skip(21).Take(3))
        Finally
            ' The culture is put back in Finally so that other tests on this thread are not run
            ' under de-DE.
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ResultSubscriptionEndsWithAnErrorWhenTheControllerClosesTheConnection()
        Using standIn As New StandIn(), session = standIn.Connect()
            ' LastOrDefaultAsync().ToTask gives a task that finishes when the subscription ends,
            ' either normally or with an error.
            Dim ending = session.PerformOperationAsync(New TighteningResultSubscriptionOperation()).LastOrDefaultAsync().ToTask()
            WaitUntil(Function() standIn.Server.SubscriberCount = 1)
            standIn.Server.Stop()
            ' Task.Wait wraps a fault in an AggregateException, hence ThrowsAny; if the wait just
            ' times out it returns False without throwing, and the assertion fails.
            Assert.ThrowsAny(Of Exception)(Function() ending.Wait(TimeSpan.FromSeconds(10)))
        End Using
    End Sub

    ''' <summary>
    ''' PacketState classifies a growing byte window: Valid means it can still become a packet,
    ''' Complete means it is a whole packet, and Invalid means it is neither.
    ''' </summary>
    <Fact>
    Public Sub PacketizerRejectsABadChecksum()
        Dim packetizer As New AqPacketizer()
        Dim frame = AqCommand.FromCommandAndParameter(&H5C, 3)
        ' A two-byte prefix of a good frame is still Valid.
        Assert.Equal(ZenroRo.Reactive.WindowState.Valid, packetizer.PacketState(frame.Take(2).ToList()))
        Assert.Equal(ZenroRo.Reactive.WindowState.Complete, packetizer.PacketState(frame))
        ' Flipping the lowest bit of the last byte leaves the length unchanged but makes the frame
        ' Invalid.
        frame(frame.Length - 1) = CByte(frame(frame.Length - 1) Xor 1)
        Assert.Equal(ZenroRo.Reactive.WindowState.Invalid, packetizer.PacketState(frame))
        Assert.Equal(ZenroRo.Reactive.WindowState.Invalid, packetizer.PacketState(New Byte() {&HA0, 5}))
    End Sub

    ''' <summary>
    ''' Recorder answers every command at once, so the test sees the exact bytes the write sends
    ''' without any controller.
    ''' </summary>
    <Fact>
    Public Sub WriteWithoutAParameterSendsTheRequestThenTheValue()
        Dim mapper As New JobMapper()
        Dim job As New JobInfo With {.TFirst = 300}
        Dim recorder As New Recorder()
        mapper.CreateWriteOperation(job).Execute(recorder).Wait()
        ' With no slot argument the write sends exactly one command, WriteRequest followed by
        ' mapper.Write(job), framed by AqCommand.FromData; Single() fails if anything else was
        ' sent.
        Assert.Equal(AqCommand.FromData(New Byte() {mapper.WriteRequest}.Concat(mapper.Write(job)).ToArray()), recorder.Sent.Single())
    End Sub

    <Fact>
    Public Sub ReplyForAnotherCommandIsNotTakenAsTheAnswer()
        Dim operation = New JobMapper().CreateReadOperation(1)
        Dim command = AqCommand.FromCommandAndParameter(&H5C, 1)
        ' For request &H5C with parameter 1, a reply with &H5D is accepted and a reply with &H8F
        ' is refused.
        Assert.True(operation.CheckResponse(command, AqCommand.FromCommandAndParameter(&H5D, 1)))
        Assert.False(operation.CheckResponse(command, AqCommand.FromCommandAndParameter(&H8F, 1)))

        ' A Fensavan field with the wrong index is refused rather than read into the wrong value.
        Dim frame = QualifierStandIn.Controller.FensavanFrame(61, 3, "020001")
        ' The field list expects an Int32 at index 4, but the frame's first field has index 02, so
        ' Parse throws instead of reading it.
        Assert.Throws(Of FormatException)(Function() New FensavanCommandOverlay(frame).Parse(Of TighteningResult)({New FensavanField.Int32(4)}))
    End Sub

    ''' <summary>Takes the commands an operation sends and answers each with itself.</summary>
    Private NotInheritable Class Recorder
        Implements IProtocolOperationMethods

        ''' <summary>
        ''' Every command is recorded here in the order it is sent.
        ''' </summary>
        Public ReadOnly Sent As New List(Of Byte())

        Public Function SendCommand(command() As Byte, cancellationToken As Threading.CancellationToken) As Task(Of Byte()) Implements IProtocolOperationMethods.SendCommand
            Sent.Add(command)
            ' The command itself is returned as an already finished reply, so the operation goes
            ' on straight away.
            Return Task.FromResult(command)
        End Function

        ''' <summary>
        ''' Raw writes are ignored; only SendCommand is recorded.
        ''' </summary>
        Public Sub WriteData(data() As Byte) Implements IProtocolOperationMethods.WriteData
        End Sub

        Public ReadOnly Property UnsolicitedPackets As IObservable(Of Byte()) Implements IProtocolOperationMethods.UnsolicitedPackets
            Get
                ' Never emits and never completes, so the operation sees no unsolicited packets.
                Return Observable.Never(Of Byte())()
            End Get
        End Property

        ''' <summary>
        ''' Nested operations run against this same Recorder, so their commands also end up in Sent.
        ''' </summary>
        Public Function ExecuteNestedOperation(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T) Implements IProtocolOperationMethods.ExecuteNestedOperation
            Return operation.Execute(Me)
        End Function
    End Class

    ''' <summary>
    ''' WaitUntil checks the condition every 20 ms and throws TimeoutException after 10 seconds; if
    ''' the condition is already true it returns at once.
    ''' </summary>
    Friend Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim limit = DateTime.UtcNow.AddSeconds(10)
        Do Until condition()
            If DateTime.UtcNow > limit Then Throw New TimeoutException("Condition not met in time.")
            Threading.Thread.Sleep(20)
        Loop
    End Sub
End Class

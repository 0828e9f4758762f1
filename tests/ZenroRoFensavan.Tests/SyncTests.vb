Imports ZenroRo.Fensavan.Manager.Communication
Imports ZenroRo.UI

''' <summary>The controller's tool list, renaming a tool, and the "Some:" lists of Read all / Write all.</summary>
Public Class SyncTests

    ''' <summary>
    ''' The 16 slots 0 to 15 are read in one concatenated operation; the controller holds exactly
    ''' one Click tool, and 14 slots are empty.
    ''' </summary>
    <Fact>
    Public Sub ToolListIsReadAndARenamedToolReadsBack()
        Using standIn As New StandIn()
            Dim mapper As New ToolInfoMapper()
            Dim slots = standIn.Run(ProtocolOperation.Concat(Enumerable.Range(0, 16).Select(Function(i) CType(mapper.CreateReadOperation(CByte(i)), IProtocolOperation(Of Tuple(Of ToolKind, ToolInfo))))))
            Assert.Equal(16, slots.Count)
            Dim clickTool = slots.Single(Function(s) s.Item1 = ToolKind.Click).Item2
            Assert.Equal(14, slots.Where(Function(s) s.Item1 = ToolKind.None).Count())

            ' The slot number is the list position, which holds because Concat keeps slot order
            ' from 0 to 15.
            Dim slot = CByte(slots.IndexOf(slots.Single(Function(s) s.Item1 = ToolKind.Click)))
            clickTool.Name = "NEWNAME"
            standIn.Run(mapper.CreateWriteOperation(Tuple.Create(ToolKind.Click, clickTool), slot))
            Dim renamed = standIn.Run(mapper.CreateReadOperation(slot)).Single()
            Assert.Equal(ToolKind.Click, renamed.Item1)
            Assert.Equal("NEWNAME", renamed.Item2.Name)
            ' After a rename written back to the same slot, the tool's address and channel must
            ' stay the same.
            Assert.Equal(clickTool.XbeeAddress, renamed.Item2.XbeeAddress)
            Assert.Equal(clickTool.XbeeChannel, renamed.Item2.XbeeChannel)
        End Using
    End Sub

    <Fact>
    Public Sub SomeListsExpandRangesAndRejectOtherText()
        ' "1-3,7" expands to 1, 2, 3 and 7.
        Assert.Equal({"1", "2", "3", "7"}, FloorRangeParser.Parse("1-3,7", FloorRangeOptions.None))
        ' ToList forces the whole sequence, so the FormatException is caught whether Parse fails
        ' at once or during enumeration.
        Assert.ThrowsAny(Of FormatException)(Function() FloorRangeParser.Parse("x", FloorRangeOptions.None).ToList())
    End Sub
End Class

' Converts a device model to and from an XML tree. Serialize builds a Device element with Address,
' Parameters, Jobs and Status sections, and hands the address and each parameter's data to
' DeviceAddressSerializer and ParameterInfoSerializer. Deserialize reads the same layout back. It
' creates a device from the address alone and then fills that device's existing Parameters and
' Jobs by the index attributes that Serialize writes, so the element names and index numbering
' must stay in step between the two functions. Numbers go through the invariant culture on both
' sides, so output written under one locale parses under another.
Imports ZenroRo.Fensavan.Manager.Extensions

Namespace Serialization

    Friend Module DeviceSerializer

#Region "Serialization"

        ''' <summary>
        ''' Each Parameter and Job gets an index attribute from its position in the enumeration, and
        ''' Deserialize uses that number to find the matching slot. Job parameters store only
        ''' p.Parameter.Index, so a job refers to a device parameter by number and does not copy its
        ''' data.
        ''' </summary>
        Public Function Serialize(device As Model.Device) As XElement
            If device Is Nothing Then
                Throw New ArgumentNullException("device")
            End If

            ' Address and Data wrap a single child produced by the helper serializers, and the
            ' reading side takes the first child of each. Booleans and the TimeSpan are added as
            ' raw values, so LINQ to XML formats them, for example "true" and an ISO duration such
            ' as "PT1H30M". Boolean.Parse and the TimeSpan cast read those forms back.
            Return New XElement("Device",
                                New XElement("Address", DeviceAddressSerializer.Serialize(device.Address)), _
                                New XElement("Parameters", _
                                    device.Parameters.Select(Function(p As Model.Parameter, i As Integer) _
                                        <Parameter index=<%= i.ToString(Globalization.CultureInfo.InvariantCulture) %>>
                                            <Name><%= p.Name %></Name>
                                            <ToolInfo name=<%= p.Tool.Name %> address=<%= p.Tool.XbeeAddress %> channel=<%= p.Tool.XbeeChannel.ToString(Globalization.CultureInfo.InvariantCulture) %> serial=<%= p.Tool.SerialNumber %>/>
                                            <Data><%= ParameterInfoSerializer.Serialize(p.Data) %></Data>
                                        </Parameter>) _
                                ), _
                                New XElement("Jobs", _
                                    device.Jobs.Select(Function(j As Model.Job, i As Integer) _
                                        <Job index=<%= i.ToString(Globalization.CultureInfo.InvariantCulture) %>>
                                            <Name><%= j.Name %></Name>
                                            <CountNok><%= j.CountNok %></CountNok>
                                            <LockOnDone><%= j.LockOnDone %></LockOnDone>
                                            <Repeat><%= j.Repeat %></Repeat>
                                            <TComplete><%= j.TComplete.ToString(Globalization.CultureInfo.InvariantCulture) %></TComplete>
                                            <TFirst><%= j.TFirst.ToString(Globalization.CultureInfo.InvariantCulture) %></TFirst>
                                            <UseLineControl><%= j.UseLineControl %></UseLineControl>
                                            <Loosening><%= j.ToolLoosening %></Loosening>
                                            <Parameters>
                                                <%= From p As Model.JobParameter In j.Parameters
                                                    Select <Parameter index=<%= p.Parameter.Index %> autoSequence=<%= p.AutoSequence %> batch=<%= p.Batch.ToString(Globalization.CultureInfo.InvariantCulture) %> socket=<%= p.Socket.ToString(Globalization.CultureInfo.InvariantCulture) %>/> %>
                                            </Parameters>
                                        </Job>) _
                                ), _
                                New XElement("Status", _
                                    New XElement("Relays", device.Status.Relays), _
                                    New XElement("Beep", device.Status.Beep), _
                                    New XElement("Cycle", device.Status.CycleRelayTime.ToString(Globalization.CultureInfo.InvariantCulture)), _
                                    New XElement("Batch", device.Status.BatchRelayTime.ToString(Globalization.CultureInfo.InvariantCulture)), _
                                    New XElement("Reject", device.Status.RejectRelayTime.ToString(Globalization.CultureInfo.InvariantCulture)), _
                                    New XElement("CellId", device.Status.CellId.ToString(Globalization.CultureInfo.InvariantCulture)), _
                                    New XElement("ChannelId", device.Status.ChannelId.ToString(Globalization.CultureInfo.InvariantCulture)), _
                                    New XElement("Name", device.Status.ControllerName), _
                                    New XElement("SerialNumber", device.Status.ControllerSerialNumber), _
                                    New XElement("Time", device.Status.TimeOffset) _
                                ) _
                            )
        End Function

#End Region

#Region "Deserialization"

        ''' <summary>
        ''' Throws on the first missing element or attribute, on a malformed number or on a bad
        ''' index, leaving the partly filled device unreturned.
        ''' </summary>
        Public Function Deserialize(element As XElement) As Model.Device
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            ' The device is built from the address only, so its Parameters and Jobs collections
            ' already exist before any XML content is applied, and their Count limits which
            ' indexes are accepted.
            Dim constructed As New Model.Device(GetAddress(element))
            ' Parameter and tool edits happen inside this disposable scope, and it is disposed
            ' before the jobs, which refer to parameters, are read.
            Using constructed.UnlockTools(ToolListOptions.Normalize)
                For Each xParameter As XElement In element.Elements("Parameters").Elements("Parameter")
                    Dim index As Int32 = Int32.Parse(xParameter.@index, Globalization.CultureInfo.InvariantCulture)
                    ' With three parameters, valid indexes are 0 to 2, and an index of 3 or -1 is
                    ' rejected here rather than at the collection indexer.
                    If (index < 0 OrElse index >= constructed.Parameters.Count) Then
                        Throw New Exception("Invalid parameter number.")
                    End If

                    Dim p As Model.Parameter = constructed.Parameters(index)
                    p.Name = xParameter.Element("Name").Value

                    Dim xTool As XElement = xParameter.Element("ToolInfo")
                    With p.Tool
                        .Name = xTool.@name
                        .XbeeAddress = xTool.@address
                        .XbeeChannel = Byte.Parse(xTool.@channel, Globalization.CultureInfo.InvariantCulture)
                        .SerialNumber = xTool.@serial
                    End With

                    ' Data must hold at least one child element, or First throws an
                    ' InvalidOperationException.
                    p.Data = ParameterInfoSerializer.Deserialize(xParameter.Element("Data").Elements().First())
                Next
            End Using

            'Jobs
            For Each xJob As XElement In element.Elements("Jobs").Elements("Job")
                ' A job with no matching slot stops the whole load. Jobs left out of the XML keep
                ' whatever the new device gave them.
                Dim index As Int32 = Int32.Parse(xJob.@index, Globalization.CultureInfo.InvariantCulture)
                If (index < 0 OrElse index >= constructed.Jobs.Count) Then
                    Throw New Exception("Invalid job number.")
                End If

                Dim j As Model.Job = constructed.Jobs(index)
                j.Name = xJob.Element("Name").Value
                j.CountNok = Boolean.Parse(xJob.Element("CountNok").Value)
                j.LockOnDone = Boolean.Parse(xJob.Element("LockOnDone").Value)
                j.Repeat = Boolean.Parse(xJob.Element("Repeat").Value)
                j.TComplete = Int32.Parse(xJob.Element("TComplete").Value, Globalization.CultureInfo.InvariantCulture)
                j.TFirst = Int32.Parse(xJob.Element("TFirst").Value, Globalization.CultureInfo.InvariantCulture)
                j.UseLineControl = Boolean.Parse(xJob.Element("UseLineControl").Value)
                j.ToolLoosening = xJob.ParseEnum(Of ToolLoosening)("Loosening")
                ' Clearing first stops loaded parameters from being appended to any defaults the
                ' job already had, so the job ends with exactly the listed entries in document
                ' order.
                j.Parameters.Clear()
                For Each xJobParameter As XElement In xJob.Elements("Parameters").Elements("Parameter")
                    index = Int32.Parse(xJobParameter.@index, Globalization.CultureInfo.InvariantCulture)
                    ' The index names a device parameter filled above, and it is not checked
                    ' against a range here, so an out-of-range value fails at the Parameters
                    ' indexer instead of with the messages used above.
                    Dim p As New Model.JobParameter(New Indexed(Of Model.Parameter)(index, constructed.Parameters(index)))
                    p.AutoSequence = Boolean.Parse(xJobParameter.@autoSequence)
                    p.Batch = Int32.Parse(xJobParameter.@batch, Globalization.CultureInfo.InvariantCulture)
                    p.Socket = Int32.Parse(xJobParameter.@socket, Globalization.CultureInfo.InvariantCulture)
                    j.Parameters.Add(p)
                Next
            Next

            'Status
            Dim xStatus As XElement = element.Element("Status")
            ' Relays and Beep were written with the enum's default text, and ParseEnum reads them
            ' back by element name. The relay times and ChannelId must fit in a Byte, while CellId
            ' is read as Int32.
            With constructed.Status
                .Relays = xStatus.ParseEnum(Of RelayType)("Relays")
                .Beep = xStatus.ParseEnum(Of BeepSetting)("Beep")
                .CycleRelayTime = xStatus.ParseByteInvariant("Cycle")
                .BatchRelayTime = xStatus.ParseByteInvariant("Batch")
                .RejectRelayTime = xStatus.ParseByteInvariant("Reject")
                .CellId = xStatus.ParseInt32Invariant("CellId")
                .ChannelId = xStatus.ParseByteInvariant("ChannelId")
                .ControllerName = xStatus.Element("Name").Value
                .ControllerSerialNumber = xStatus.Element("SerialNumber").Value
                ' The explicit XElement-to-TimeSpan conversion parses the duration text that
                ' XElement produced in Serialize, so "PT5M" becomes five minutes.
                .TimeOffset = CType(xStatus.Element("Time"), TimeSpan)
            End With

            Return constructed
        End Function

#End Region

        ''' <summary>
        ''' Public so that a caller can learn a device's address without reading the whole element.
        ''' It expects an Address element with at least one child, otherwise Element returns Nothing
        ''' or First throws.
        ''' </summary>
        Public Function GetAddress(element As XElement) As Model.DeviceAddress
            Return DeviceAddressSerializer.Deserialize(element.Element("Address").Elements().First())
        End Function

    End Module

End Namespace

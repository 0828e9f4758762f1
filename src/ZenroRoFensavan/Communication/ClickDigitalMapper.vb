' Maps the tool configuration record, a tool header plus Click or Digital parameters, to and from
' its payload, with read request 6 and write request 8. On read, the kind byte at offset 0 chooses
' the parameter layout; on write, the parameter subtype chooses it, and Air parameters are
' rejected.
Namespace Communication
Public Class ClickDigitalMapper
    Inherits AqCommandMapper(Of Tuple(Of ToolInfo, ParameterInfo), ClickDigitalMapper)

    Public Sub New()
        MyBase.New(&H6)
    End Sub

    ''' <summary>
    ''' Offsets: the address is 4 characters at 1, the name 8 characters at 12 and the channel at
    ''' 20. Numeric Digital fields are 5-character ASCII texts.
    ''' </summary>
    Public Overrides Function Read(ByVal data() As Byte) As Tuple(Of ToolInfo, ParameterInfo)
        Dim tool As New ToolInfo
        tool.XbeeAddress = ReadString(data, 1, 4)
        tool.Name = ReadString(data, 12, 8)
        tool.XbeeChannel = data(20)

        Dim parameters As ParameterInfo

        ' Battery and Click share one layout and keep their kind; any kind other than Digital
        ' throws.
        Select Case CType(data(0), ToolKind)

            Case ToolKind.Battery, ToolKind.Click
                ' The timers are single bytes at 5 and 6; TBC and TBB are big-endian 16-bit values
                ' at 7 and 9.
                parameters = New ParameterInfo.Click With {.Kind = CType(data(0), ToolKind), .TimerMin = data(&H5), .TimerMax = data(&H6), .TBC = ToUInt16BE(data, &H7), .TBB = ToUInt16BE(data, &H9), .Batch = data(&HB)}

            Case ToolKind.Digital
                ' Digital skips the timers, reads enum bytes at 24 to 27 and reads text numbers
                ' from 28, for example MinTorque from bytes 28 to 32.
                parameters = New ParameterInfo.Digital _
                    With {.TBC = ToUInt16BE(data, &H7), .TBB = ToUInt16BE(data, &H9), .Batch = data(&HB), .Range = CType(data(&H18), ExactaRange), .Units = CType(data(&H19), ExactaUnit),
                           .Mode = CType(data(&H1A), ExactaMode), .TorqueDirection = CType(data(&H1B), TorqueDirection), .MinTorque = ParseSingle(data, &H1C, 5), .MaxTorque = ParseSingle(data, &H21, 5),
                           .MinAngle = ParseUInt32(data, &H26, 5), .MaxAngle = ParseUInt32(data, &H2B, 5), .AutoClearTime = data(&H30), .HeadLength = ParseSingle(data, &H31, 5)}

            Case Else
                Throw New Exception("Invalid tool type")

        End Select

        Return Tuple.Create(tool, parameters)
    End Function

    Public Overrides Function Write(ByVal value As Tuple(Of ToolInfo, ParameterInfo)) As Byte()
        ' The upper bound is 54, so the array has 55 bytes; any byte not written stays zero.
        Dim data(&H36) As Byte
        Dim tool As ToolInfo = value.Item1
        Dim parameters As ParameterInfo = value.Item2
        WriteString(data, 1, tool.XbeeAddress)
        WriteString(data, &HC, tool.Name)
        data(&H14) = tool.XbeeChannel

        ' The Air handler throws ArgumentException.
        parameters.Match(Sub(a As ParameterInfo.Air) Throw New ArgumentException("Invalid parameter type."),
                          Sub(c As ParameterInfo.Click)
                              data(0) = CByte(c.Kind)
                              data(5) = c.TimerMin
                              data(6) = c.TimerMax
                              FromUInt16BE(data, 7, c.TBC)
                              FromUInt16BE(data, 9, c.TBB)
                              data(&HB) = c.Batch
                              ' Click fills the Digital text fields with fixed texts, each a valid
                              ' number for the Digital read.
                              WriteString(data, &H1C, "00.00")
                              WriteString(data, &H21, "99.99")
                              WriteString(data, &H26, "00000")
                              WriteString(data, &H2B, "99999")
                              WriteString(data, &H31, "00000")
                          End Sub,
                          Sub(d As ParameterInfo.Digital)
                              ' Digital always writes its own kind and the fixed timers 0 and 255,
                              ' whatever was read.
                              data(0) = CByte(ToolKind.Digital)
                              data(&H5) = 0
                              data(&H6) = 255
                              FromUInt16BE(data, &H7, d.TBC)
                              FromUInt16BE(data, &H9, d.TBB)
                              data(&HB) = d.Batch
                              data(&H18) = CByte(d.Range)
                              data(&H19) = CByte(d.Units)
                              data(&H1A) = CByte(d.Mode)
                              data(&H1B) = CByte(d.TorqueDirection)
                              ' Each torque and head length must fit 5 characters, so 12.5 becomes
                              ' "012.5"; values still wider after the fraction is dropped throw.
                              WriteSingle(data, &H1C, &H5, d.MinTorque)
                              WriteSingle(data, &H21, &H5, d.MaxTorque)
                              ' Angles are zero-padded to 5 digits, so 360 becomes "00360".
                              WriteUInt32(data, &H26, &H5, d.MinAngle)
                              WriteUInt32(data, &H2B, &H5, d.MaxAngle)
                              data(&H30) = d.AutoClearTime
                              WriteSingle(data, &H31, &H5, d.HeadLength)
                          End Sub)

        Return data
    End Function

End Class
End Namespace

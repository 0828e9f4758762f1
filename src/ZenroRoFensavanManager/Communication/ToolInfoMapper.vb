' Converts between a 14-byte payload and a pair of tool kind and ToolInfo: byte 0 is the kind,
' bytes 1 to 4 the address text, byte 5 the channel, and bytes 6 to 13 the name.
Imports ZenroRo.Fensavan.Communication

Namespace Communication

  Public NotInheritable Class ToolInfoMapper
    Inherits AqCommandMapper(Of Tuple(Of ToolKind, ToolInfo), ToolInfoMapper)

    Public Sub New()
      MyBase.New(&H68)
    End Sub

    Public Overrides Function Read(data As Byte()) As Tuple(Of ToolKind, ToolInfo)

      Dim toolInfo = New ToolInfo()
      toolInfo.XbeeAddress = ReadString(data, 1, 4)
      toolInfo.XbeeChannel = data(5)
      toolInfo.Name = ReadString(data, 6, 8)

      Return Tuple.Create(CType(data(0), ToolKind), toolInfo)
    End Function

    Public Overrides Function Write(value As Tuple(Of ToolKind, ToolInfo)) As Byte()

      ' The bound 13 gives indexes 0 to 13; bytes that the writes below leave untouched stay zero.
      Dim data(13) As Byte
      data(0) = CByte(value.Item1)
      WriteString(data, 1, value.Item2.XbeeAddress)
      data(5) = value.Item2.XbeeChannel
      WriteString(data, 6, value.Item2.Name)

      Return data
    End Function


  End Class

End Namespace

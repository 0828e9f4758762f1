' Converts an air parameter set to and from the 18-byte block handled by the command mapper base,
' which is built with code &H10. Read and Write use the same layout: five 16-bit timers at offsets
' 0, 2, 4, 6 and 8, six single bytes at 10 to 15, and a 16-bit total at 16.
Imports ZenroRo.Fensavan.Communication

Namespace Communication
  Public NotInheritable Class AirMapper
    Inherits AqCommandMapper(Of ParameterInfo.Air, AirMapper)

    Public Sub New()
      MyBase.New(&H10)
    End Sub

    ''' <summary>
    ''' The data must hold at least 18 bytes, because Total is taken from offsets 16 and 17.
    ''' </summary>
    Public Overrides Function Read(data() As Byte) As ParameterInfo.Air
      Return New ParameterInfo.Air With {
        .TimerMin = ToUInt16BE(data, 0),
        .TimerMax = ToUInt16BE(data, 2),
        .TimerPulse = ToUInt16BE(data, 4),
        .TimerBump = ToUInt16BE(data, 6),
        .TimerClutch = ToUInt16BE(data, 8),
        .Threshold1 = data(10),
        .Threshold2 = data(11),
        .Threshold3 = data(12),
        .Threshold4 = data(13),
        .Batch = data(14),
        .CountDirection = data(15),
        .Total = ToUInt16BE(data, 16)
      }
    End Function

    Public Overrides Function Write(value As ParameterInfo.Air) As Byte()
      ' A VB upper bound of 17 gives 18 bytes, indices 0 to 17, matching the layout Read expects.
      Dim res(17) As Byte
      FromUInt16BE(res, 0, value.TimerMin)
      FromUInt16BE(res, 2, value.TimerMax)
      FromUInt16BE(res, 4, value.TimerPulse)
      FromUInt16BE(res, 6, value.TimerBump)
      FromUInt16BE(res, 8, value.TimerClutch)
      res(10) = value.Threshold1
      res(11) = value.Threshold2
      res(12) = value.Threshold3
      res(13) = value.Threshold4
      res(14) = value.Batch
      res(15) = value.CountDirection
      FromUInt16BE(res, 16, value.Total)

      Return res
    End Function
  End Class
End Namespace

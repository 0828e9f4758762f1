''' <summary>
''' One step of a job as the controller stores it: five bytes on the wire.
''' </summary>
Public Class JobParameterInfo

    ''' <summary>
    ''' The 1-based task number.
    ''' </summary>
    Public Property Parameter As Byte
    Public Property ChannelId As Byte
    Public Property AutoSequence As Boolean
    Public Property Batch As Byte
    Public Property Socket As Byte

End Class

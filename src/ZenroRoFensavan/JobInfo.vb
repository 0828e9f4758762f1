''' <summary>
''' Job settings as the controller stores them. JobMapper reads and writes the wire layout.
''' </summary>
Public Class JobInfo

    Private ReadOnly _parameters As New List(Of JobParameterInfo)

    Public Property TFirst As UInt16
    Public Property TComplete As UInt32
    Public Property CountNok As Boolean
    Public Property LockOnDone As Boolean
    Public Property UseLineControl As Boolean
    Public Property Repeat As Boolean
    Public Property ToolLoosening As ToolLoosening

    ''' <summary>
    ''' The steps in order. The list is created with the job and starts empty.
    ''' </summary>
    Public ReadOnly Property Parameters As List(Of JobParameterInfo)
        Get
            Return _parameters
        End Get
    End Property

End Class

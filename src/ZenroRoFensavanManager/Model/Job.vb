' A named job with a fixed array of 63 tasks. The second constructor wraps each task of an
' incoming JobInfo, and Save packs the name and tasks back into a JobInfo.
Namespace Model
Partial Public NotInheritable Class Job
    Inherits ObservableObject

    Public Sub New()
    End Sub

    Public Sub New(info As XpaqFensavan.JobInfo)
      Name = info.Name
      For i = 0 To Device.NumberOfTasks - 1
        _tasks(i) = New Task(info.Tasks(i))
      Next
    End Sub

    Public ReadOnly Property Tasks() As IList(Of Task)
      Get
        Return _tasks
      End Get
    End Property

    Public Function Save() As XpaqFensavan.JobInfo
      Return New XpaqFensavan.JobInfo(Name, _tasks)
    End Function

    ''' <summary>
    ''' Bound 62 gives 63 slots. The parameterless constructor leaves every slot Nothing, and the
    ''' array cannot grow.
    ''' </summary>
    Private ReadOnly _tasks As IList(Of Task) = New Task(Device.NumberOfTasks - 1) {}
  End Class
End Namespace

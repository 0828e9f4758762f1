Namespace Model
Partial Public NotInheritable Class Job
    ''' <summary>
    ''' One task slot of a job as Job.vb keeps it; New copies the slot from a JobInfo's task.
    ''' </summary>
    Public NotInheritable Class Task
      Public Sub New(task As Task)
      End Sub
    End Class
  End Class
End Namespace

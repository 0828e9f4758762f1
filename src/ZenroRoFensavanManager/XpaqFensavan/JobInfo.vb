Namespace XpaqFensavan
''' <summary>
''' A job's name and task slots, as Job.New reads them and Job.Save returns them.
''' </summary>
Public NotInheritable Class JobInfo
    Public Sub New(name As String, tasks As IList(Of Model.Job.Task))
      _name = name
      _tasks = tasks
    End Sub

    Public ReadOnly Property Name() As String
      Get
        Return _name
      End Get
    End Property

    Public ReadOnly Property Tasks() As IList(Of Model.Job.Task)
      Get
        Return _tasks
      End Get
    End Property

    Private ReadOnly _name As String
    Private ReadOnly _tasks As IList(Of Model.Job.Task)
  End Class
End Namespace

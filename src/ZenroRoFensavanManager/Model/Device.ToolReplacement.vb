Namespace Model
Partial Public NotInheritable Class Device
    ''' <summary>
    ''' Gives the parameter new data of type T unless its data already is a T, so kept data keeps
    ''' its settings.
    ''' </summary>
    Private Shared Sub ReplaceToolIfDifferent(Of T As {ParameterInfo, New})(parameter As Parameter)
      If Not TypeOf parameter.Data Is T Then parameter.Data = New T()
    End Sub
  End Class
End Namespace

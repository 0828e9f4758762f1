' Reads the name stored for a field and index by sending &H58, the field and the index, then
' reports the reply text as progress.
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions
Imports System.Threading
Imports System.Threading.Tasks

Namespace Communication
  Public NotInheritable Class NameReadOperation
    Inherits AqTaskOperation(Of String)

    Private ReadOnly _field As NameField
    Private ReadOnly _parameter As Byte

    Public Sub New([field] As NameField, parameter As Byte)
      ' Parameter indexes are checked against NumberOfTasks and Job indexes against NumberOfJobs,
      ' and an index equal to the limit passes; other fields accept any byte.
      If [field] = NameField.Parameter AndAlso parameter > Device.NumberOfTasks Then
        Throw New ArgumentException("Invalid parameter", "parameter")
      ElseIf [field] = NameField.Job AndAlso parameter > Device.NumberOfJobs Then
        Throw New ArgumentException("Invalid parameter", "parameter")
      End If

      _field = [field]
      _parameter = parameter
    End Sub

    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of String)) As Task
      Return methods _
        .SendCommand(AqCommand.FromData(New Byte() {&H58, CByte(_field), _parameter}), cancellationToken) _
        .Do(Sub(response As Byte())
              ' The text starts at byte 7 and excludes the last byte, so a 20-byte reply gives 12
              ' characters before trailing spaces are trimmed.
              progress(response.GetString(7, response.Length - 8).TrimEnd())
            End Sub)
    End Function
  End Class
End Namespace

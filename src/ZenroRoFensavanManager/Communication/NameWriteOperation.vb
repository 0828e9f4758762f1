' Writes the name for a field and index by sending &H5A, the field and the index followed by the
' name, and reports Unit once the reply arrives.
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions
Imports System.Threading
Imports System.Threading.Tasks

Namespace Communication
  Public NotInheritable Class NameWriteOperation
    Inherits AqTaskOperation(Of System.Reactive.Unit)

    Private ReadOnly _field As NameField
    Private ReadOnly _parameter As Byte
    Private ReadOnly _name As String


    Public Sub New([field] As NameField, parameter As Byte, name As String)
      ' Same index limits as NameReadOperation.
      If [field] = NameField.Parameter AndAlso parameter > Device.NumberOfTasks Then
        Throw New ArgumentException("Invalid parameter", "parameter")
      ElseIf [field] = NameField.Job AndAlso parameter > Device.NumberOfJobs Then
        Throw New ArgumentException("Invalid parameter", "parameter")
      End If

      If name Is Nothing Then
        Throw New ArgumentNullException("name")
      End If

      _field = [field]
      _parameter = parameter
      ' An empty name becomes a single space, so the command always carries at least one name
      ' byte.
      _name = If(String.IsNullOrEmpty(name), " ", name)
    End Sub

    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of System.Reactive.Unit)) As Task
      ' Upper bound Length + 2 gives Length + 3 bytes: three header bytes and one per character,
      ' so "Pump" makes 7 bytes.
      Dim data(_name.Length + 2) As Byte
      data(0) = &H5A
      data(1) = CByte(_field)
      data(2) = _parameter
      ' Exactly one byte per character is reserved after the header at offset 3.
      data.SetString(3, _name.Length, _name)

      Return methods.SendCommand(AqCommand.FromData(data), cancellationToken) _
          .Do(Sub(response As Byte())
                progress(System.Reactive.Unit.Default)
              End Sub)
    End Function
  End Class
End Namespace

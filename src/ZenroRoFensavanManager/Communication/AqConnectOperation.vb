' Sends command &H88 through the protocol methods and reports the stored address as progress only
' when the reply confirms it.
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Fensavan.Manager.Model
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions
Imports System.Threading
Imports System.Threading.Tasks

Namespace Communication
  Public NotInheritable Class AqConnectOperation
    Inherits AqTaskOperation(Of DeviceAddress)

    Private ReadOnly _address As DeviceAddress

    Public Sub New([address] As DeviceAddress)
      ' The address is what gets reported on success, so a null address is refused here.
      If [address] Is Nothing Then
        Throw New ArgumentNullException("address")
      End If

      _address = [address]
    End Sub

    Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of DeviceAddress)) As Task
      Return methods _
          .SendCommand(AqCommand.FromCommand(&H88), cancellationToken) _
          .Do(Sub(response As Byte())
                ' Byte 5 must equal 11 (&HB), the same check AqFindOperation applies to discovery
                ' replies; any other value reports no progress.
                If response(5) = 11 Then
                  progress.Invoke(_address)
                End If
              End Sub)
    End Function
  End Class
End Namespace

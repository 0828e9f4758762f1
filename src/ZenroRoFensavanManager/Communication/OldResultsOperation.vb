Imports System.Globalization
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Fensavan.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions

Namespace Communication
  ''' <summary>
  ''' Reads the results stored in the controller, newest first: MID 1 starts, MID 64 revision 3 asks
  ''' for tightening ID 0 (the latest), then for each older ID down to 1, and MID 3 stops. A MID 4
  ''' reply (no such result) ends the reading. Progress comes as Left before each request, each
  ''' result as Right.
  ''' </summary>
  Public NotInheritable Class OldResultsOperation
    Inherits FensavanOperation(Of Either(Of FensavanOperationStatus, TighteningResult))

    Public Overrides Function Execute(methods As IProtocolOperationMethods) As IObservable(Of Either(Of FensavanOperationStatus, TighteningResult))
      Return Observable.Create(Of Either(Of FensavanOperationStatus, TighteningResult))(Function(o, token) ReadResults(methods, o, token))
    End Function

    ''' <summary>
    ''' MID 64 is also answered by MID 65, the result itself.
    ''' </summary>
    Public Overrides Function CheckResponse(command() As Byte, response() As Byte) As Boolean
      Return MyBase.CheckResponse(command, response) OrElse (command.GetString(4, 4) = "0064" AndAlso New FensavanCommandOverlay(response).Mid = 65)
    End Function

    Private Shared Async Function ReadResults(methods As IProtocolOperationMethods, o As IObserver(Of Either(Of FensavanOperationStatus, TighteningResult)), token As CancellationToken) As Task
      Await methods.SendCommand(FensavanCommand.FromCommand(1, 1), token)
      Dim latest As UInteger = 0
      Dim id As UInteger = 0
      Do
        Dim percent = If(latest = 0, 0, CInt(100L * (latest - id) \ latest))
        o.OnNext(Either(Of FensavanOperationStatus, TighteningResult).Left(New FensavanOperationStatus(percent, If(id = 0, "Reading the latest result.", String.Format(CultureInfo.CurrentCulture, "Reading result {0}.", id)))))
        Dim request = FensavanCommand.FromCommand(64, 3, id.ToString("0000000000", CultureInfo.InvariantCulture))
        Dim reply = New FensavanCommandOverlay(Await methods.SendCommand(request, token))
        If reply.Mid <> 65 Then Exit Do
        Dim result = TighteningResult.ParseFensavanOldResultRev3(reply)
        o.OnNext(Either(Of FensavanOperationStatus, TighteningResult).Right(result))
        If latest = 0 Then
          latest = result.TighteningId
          id = latest
        End If
        If id <= 1 Then Exit Do
        id -= 1UI
      Loop
      Await methods.SendCommand(FensavanCommand.FromCommand(3, 1), token)
    End Function
  End Class
End Namespace

' Reads five identification values from the controller by chaining five request/response
' exchanges: one firmware version request, then four &H58 requests for fields 2 to 5. Each step
' parses its response into one shared QualifierStatus and reports a Left progress value before
' sending the next request. After the last response, the filled status is pushed as a single Right
' value. The steps must keep this order, because every continuation captures and changes the same
' progress counter and status object.
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks

Public NotInheritable Class QualifierStatusReadOperation
    Inherits AqTaskOperation(Of Either(Of FensavanOperationStatus, QualifierStatus))

    Protected Overrides Function Execute(methods As Reactive.Communication.IProtocolOperationMethods, cancellationToken As Threading.CancellationToken, progress As Action(Of Either(Of FensavanOperationStatus, QualifierStatus))) As Task
        Dim index As Integer = 0
        Dim status As New QualifierStatus
        ' Each call reports the current step as a share of five and then advances the counter, so
        ' the five messages show 0, 20, 40, 60 and 80 percent.
        Dim reportProgress As Action(Of String) = Sub(msg)
                                                  progress(Either(Of FensavanOperationStatus, QualifierStatus).Left(New FensavanOperationStatus(100 * index \ 5, msg)))
                                                  index = index + 1
                                              End Sub

        reportProgress("Reading firmware version")
        ' Read the FensaVan and T2 version
        Return methods.SendCommand(AqCommand.FromCommand(&H8E), cancellationToken).Then(Function(response)
                                                                                             ' Bytes 5 and 6 give the two version parts. The
                                                                                             ' second version is read only when the response is
                                                                                             ' at least ten bytes long, and otherwise it keeps
                                                                                             ' its initial value.
                                                                                             status.FensavanVersion = New Version(response(5), response(6))
                                                                                             If response.Length >= 10 Then
                                                                                                 status.T2Version = New Version(response(7), response(8))
                                                                                             End If
                                                                                             reportProgress("Reading Cell ID")
                                                                                             Return methods.SendCommand(AqCommand.FromData(&H58, &H2, &H0), cancellationToken)
                                                                                         End Function).Then(Function(response)
                                                                                                                ' The cell ID is four characters from offset 7,
                                                                                                                ' parsed with the invariant culture, and text that
                                                                                                                ' is not a number makes Integer.Parse throw.
                                                                                                                status.CellId = Integer.Parse(response.GetString(7, 4), CultureInfo.InvariantCulture)
                                                                                                                reportProgress("Reading Channel ID")
                                                                                                                Return methods.SendCommand(AqCommand.FromData(&H58, &H3, 0), cancellationToken)
                                                                                                            End Function).Then(Function(response)
                                                                                                                                   ' Two characters are parsed as a Byte, so non-digit
                                                                                                                                   ' text throws.
                                                                                                                                   status.ChannelId = Byte.Parse(response.GetString(7, 2), CultureInfo.InvariantCulture)
                                                                                                                                   reportProgress("Reading controller name")
                                                                                                                                   Return methods.SendCommand(AqCommand.FromData(&H58, &H4, 0), cancellationToken)
                                                                                                                               End Function).Then(Function(response)
                                                                                                                                                      ' The text is read from offset 7 for Length - 8
                                                                                                                                                      ' characters, which leaves off the final byte, and
                                                                                                                                                      ' surrounding spaces are trimmed.
                                                                                                                                                      status.ControllerName = response.GetString(7, response.Length - 8).Trim
                                                                                                                                                      reportProgress("Reading controller serial number")
                                                                                                                                                      Return methods.SendCommand(AqCommand.FromData(&H58, &H5, 0), cancellationToken)
                                                                                                                                                  End Function).Do(
            Sub(response)
                status.ControllerSerialNumber = response.GetString(7, response.Length - 8).Trim
                ' The status is complete only at this point, so it is reported once as the Right
                ' result.
                progress(Either(Of FensavanOperationStatus, QualifierStatus).Right(status))
            End Sub)

    End Function

End Class

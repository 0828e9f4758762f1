Imports System.Net
Imports System.Net.Sockets
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Manager.Communication

''' <summary>Finding controllers over UDP, against the stand-in in its own network namespace.</summary>
Public Class FindTests

    <Fact>
    Public Sub FindListsTheStandInAndNotAReplyWithAnotherStatus()
        ' build-and-test.sh starts the stand-in in a namespace of its own and names its address.
        Dim standInAddress = Environment.GetEnvironmentVariable("FENSAVAN_FIND_ADDRESS")
        If standInAddress Is Nothing Then Return

        Dim find = New AqFindOperation(TimeSpan.FromSeconds(2)) With {.Target = IPAddress.Parse(standInAddress)}
        Dim found = find.Execute().Do(
            Sub(d)
                ' A reply whose status byte is not &H0B, sent to the find's own port.
                Dim other = AqCommand.FromData(&H89, &HC, CByte(AscW("X"c)))
                Using udp As New UdpClient()
                    udp.Send(other, other.Length, New IPEndPoint(IPAddress.Loopback, 4545))
                End Using
            End Sub).ToList().Timeout(TimeSpan.FromSeconds(10)).Wait()

        ' The request goes out twice, so the stand-in answers twice; the search page drops repeats.
        Assert.NotEmpty(found)
        Assert.All(found, Sub(d) Assert.Equal({standInAddress, "STAND-IN"}, {d.Address.Address.ToString(), d.Name}))
    End Sub
End Class

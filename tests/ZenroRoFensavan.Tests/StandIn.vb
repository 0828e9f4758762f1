Imports System.Net
Imports System.Reactive.Linq
Imports ZenroRo.Fensavan.Manager.Model
Imports QualifierStandIn

''' <summary>
''' Hosts the controller stand-in on an ephemeral loopback port and runs operations against it the
''' way the program does: a ProtocolTransceiver over the device address's SocketIO.
''' </summary>
Public NotInheritable Class StandIn
    Implements IDisposable

    Public ReadOnly Controller As New Controller()
    Public ReadOnly Server As ControllerServer
    Public ReadOnly Address As DeviceAddress

    Public Sub New()
        Server = New ControllerServer(Controller)
        Address = New DeviceAddress(IPAddress.Loopback, CUShort(Server.Start(0)))
    End Sub

    Public Function Connect() As ProtocolTransceiver
        Return New ProtocolTransceiver(Address.Io)
    End Function

    ''' <summary>Runs one operation on a new session and returns all its values.</summary>
    Public Function Run(Of T)(operation As IProtocolOperation(Of T)) As IList(Of T)
        Using session = Connect()
            Return session.PerformOperationAsync(operation).ToList().Timeout(TimeSpan.FromSeconds(15)).Wait()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

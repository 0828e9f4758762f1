' Stand-in for the maker's ZenroRo.Reactive.Communication library: the operation contracts a ProtocolTransceiver runs.
Imports System.Threading
Imports System.Threading.Tasks

Namespace ZenroRo.Reactive.Communication
    ''' <summary>How the transceiver frames, matches and retries the commands of an operation.</summary>
    Public Interface IProtocolOperation
        ReadOnly Property MaxTries As Integer
        ReadOnly Property Timeout As TimeSpan
        ReadOnly Property Packetizer As Packetizer
        Function CheckResponse(command() As Byte, response() As Byte) As Boolean
    End Interface

    Public Interface IProtocolOperation(Of T)
        Inherits IProtocolOperation
        Function Execute(methods As IProtocolOperationMethods) As IObservable(Of T)
        ''' <summary>Run by the transceiver when a subscription ends; send is that operation's SendCommand.</summary>
        Function Shutdown(send As Func(Of Byte(), CancellationToken, Task(Of Byte()))) As IObservable(Of T)
    End Interface

    ''' <summary>What the transceiver hands to a running operation.</summary>
    Public Interface IProtocolOperationMethods
        Function SendCommand(command() As Byte, cancellationToken As CancellationToken) As Task(Of Byte())
        Sub WriteData(data() As Byte)
        ReadOnly Property UnsolicitedPackets As IObservable(Of Byte())
        Function ExecuteNestedOperation(Of T)(operation As IProtocolOperation(Of T)) As IObservable(Of T)
    End Interface

    Public Interface IPacketizer
        Function IsPacketStart(value As Byte) As Boolean
        Function PacketState(buffer As IList(Of Byte)) As WindowState
    End Interface

    ''' <summary>The byte channel under a transceiver.</summary>
    Public Interface IProtocolIO
        Inherits IDisposable
        Function ConnectAsync() As Task
        Sub Write(data() As Byte)
        ''' <summary>Reads into buffer; 0 means the connection closed.</summary>
        Function ReadAsync(buffer() As Byte) As Task(Of Integer)
    End Interface
End Namespace

Imports ZenroRo.Reactive.Communication
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Reactive.Linq
Imports System.Reactive.Disposables

''' <summary>
''' Base class for AQ operations that provides an abstraction layer over the underlying AQ packet structure.
''' </summary>
''' <typeparam name="T">The generic output type of the operation.</typeparam>
Public MustInherit Class AqOperation(Of T)
    Implements IProtocolOperation(Of T)

    ' The packetizer to split windows of bytes from the data stream
    Private Shared ReadOnly _packetizer As Packetizer = Reactive.Communication.Packetizer.FromList(New AqPacketizer())

    ''' <summary>
    ''' Execute the operation with the given methods instances as provided by the <see cref="IProtocolSession"/>.
    ''' </summary>
    ''' <param name="methods">The methods to operate on the set.</param>
    ''' <returns>The observable sequence with the operation's outputs.</returns>
    Public MustOverride Function Execute(methods As IProtocolOperationMethods) As System.IObservable(Of T) Implements IProtocolOperation(Of T).Execute

    Public ReadOnly Property Packetizer As Packetizer Implements IProtocolOperation(Of T).Packetizer
        Get
            Return AqOperation(Of T)._packetizer
        End Get
    End Property

    ''' <summary>
    ''' The validation function to check command and response. Returns <see cref="True"/> if command and response
    ''' messages match, <see cref="False"/> otherwise.
    ''' </summary>
    ''' <param name="command">The command to check against.</param>
    ''' <param name="response">The response to check against the command.</param>
    ''' <returns>Whether the packets match.</returns>
    Public Overridable Function CheckResponse(command() As Byte, response() As Byte) As Boolean Implements IProtocolOperation(Of T).CheckResponse
        ' A response matches when its bytes 2 and 3 are zero and its byte 4 is the command's
        ' byte 4 plus one. The sum is computed as Integer, so a command byte of &HFF never
        ' matches instead of wrapping to zero. Both arrays need at least five bytes, or
        ' indexing throws IndexOutOfRangeException.
        Return response(2) = &H0 AndAlso response(3) = &H0 AndAlso command(4) + 1 = response(4) AndAlso (Not ShouldCheckParameter(command(4)) OrElse command(5) = response(5))
    End Function

    Private Shared Function ShouldCheckParameter(command As Byte) As Boolean
        Select Case command
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Defaults to a single attempt with no retry.
    ''' </summary>
    Private _maxTries As Integer = 1

    ''' <summary>
    ''' Get or set the maximum number of retries for the command send process.
    ''' </summary>
    Public Property MaxTries As Integer
        Get
            Return _maxTries
        End Get
        Set(value As Integer)
            If value <= 0 Then
                Throw New ArgumentException("Max tries must be positive.", "value")
            Else
                Me._maxTries = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Explicit interface members forward to the public properties, so any value assigned there
    ''' is what the session reads.
    ''' </summary>
    Private ReadOnly Property IProtocolOperation_MaxTries As Integer Implements IProtocolOperation.MaxTries
        Get
            Return MaxTries
        End Get
    End Property

    ''' <summary>
    ''' Defaults to five seconds. The setter rejects zero and negative spans.
    ''' </summary>
    Private _timeout As TimeSpan = TimeSpan.FromSeconds(5)

    ''' <summary>
    ''' Get or set the timeout waiting for the command response to arrive.
    ''' </summary>
    Public Property Timeout As TimeSpan
        Get
            Return _timeout
        End Get
        Set(value As TimeSpan)
            If value <= TimeSpan.Zero Then
                Throw New ArgumentException("Timeout must be positive.", "value")
            Else
                Me._timeout = value
            End If
        End Set
    End Property

    Private ReadOnly Property IProtocolOperation_Timeout As TimeSpan Implements IProtocolOperation.Timeout
        Get
            Return Timeout
        End Get
    End Property

    ''' <summary>
    ''' The default shutdown sends nothing and completes at once with no values.
    ''' </summary>
    Public Overridable Function Shutdown(send As Func(Of Byte(), CancellationToken, Task(Of Byte()))) As System.IObservable(Of T) Implements IProtocolOperation(Of T).Shutdown
        Return Observable.Empty(Of T)()
    End Function
End Class

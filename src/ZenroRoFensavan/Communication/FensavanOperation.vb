Imports System.Globalization
Imports System.Reactive.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Reactive.Communication

Namespace Communication
''' <summary>
''' Base class for operations that speak the Fensavan text protocol: frames of a 20-character
''' ASCII header (length, MID, revision, ...), the data and a NUL terminator.
''' </summary>
''' <typeparam name="T">The generic output type of the operation.</typeparam>
Public MustInherit Class FensavanOperation(Of T)
    Implements IProtocolOperation(Of T)

    ' The packetizer to split text frames from the data stream
    Private Shared ReadOnly _packetizer As Packetizer = Reactive.Communication.Packetizer.FromList(New FensavanPacketizer())

    Public MustOverride Function Execute(ByVal methods As IProtocolOperationMethods) As IObservable(Of T) Implements IProtocolOperation(Of T).Execute

    Public ReadOnly Property Packetizer As Packetizer Implements IProtocolOperation.Packetizer
        Get
            Return FensavanOperation(Of T)._packetizer
        End Get
    End Property

    ''' <summary>
    ''' MID 2 answers the start command, MID 1. Any other command is answered by MID 5 (accepted)
    ''' or MID 4 (error) whose data starts with the command's MID in 4 digits.
    ''' </summary>
    Public Overridable Function CheckResponse(ByVal command() As Byte, ByVal response() As Byte) As Boolean Implements IProtocolOperation.CheckResponse
        If response.Length < 20 Then Return False
        Dim commandMid As String = System.Text.Encoding.ASCII.GetString(command, 4, 4)
        ' The MIDs are compared as their 4-digit text.
        Dim responseMid As String = System.Text.Encoding.ASCII.GetString(response, 4, 4)
        If commandMid = "0001" Then Return responseMid = "0002"
        Return (responseMid = "0005" OrElse responseMid = "0004") AndAlso response.Length >= 24 AndAlso System.Text.Encoding.ASCII.GetString(response, 20, 4) = commandMid
    End Function

    ''' <summary>
    ''' A single attempt.
    ''' </summary>
    Public ReadOnly Property MaxTries As Integer Implements IProtocolOperation.MaxTries
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Timeout As TimeSpan Implements IProtocolOperation.Timeout
        Get
            Return TimeSpan.FromSeconds(5)
        End Get
    End Property

    ''' <summary>
    ''' The default shutdown sends nothing and completes at once with no values.
    ''' </summary>
    Public Overridable Function Shutdown(ByVal send As Func(Of Byte(), CancellationToken, Task(Of Byte()))) As IObservable(Of T) Implements IProtocolOperation(Of T).Shutdown
        Return Observable.Empty(Of T)()
    End Function

    ''' <summary>
    ''' A frame starts with the first of its four length digits. It is complete when the buffer
    ''' holds length + 1 bytes and the last is the NUL terminator.
    ''' </summary>
    Private NotInheritable Class FensavanPacketizer
        Implements IPacketizer

        Public Function IsPacketStart(ByVal value As Byte) As Boolean Implements IPacketizer.IsPacketStart
            Return value >= AscW("0"c) AndAlso value <= AscW("9"c)
        End Function

        Public Function PacketState(ByVal buffer As IList(Of Byte)) As WindowState Implements IPacketizer.PacketState
            ' The four length characters must all be digits.
            For i As Integer = 0 To Math.Min(buffer.Count, 4) - 1
                If Not IsPacketStart(buffer(i)) Then Return WindowState.Invalid
            Next
            If buffer.Count < 4 Then Return WindowState.Valid
            Dim length As Integer = Integer.Parse(New String(Enumerable.Select(Enumerable.Take(buffer, 4), Function(b) ChrW(b)).ToArray()), CultureInfo.InvariantCulture)
            ' Shorter than a header cannot be a frame.
            If length < 20 Then Return WindowState.Invalid
            If buffer.Count <= length Then Return WindowState.Valid
            If buffer.Count = length + 1 AndAlso buffer(length) = 0 Then Return WindowState.Complete
            Return WindowState.Invalid
        End Function
    End Class

End Class
End Namespace

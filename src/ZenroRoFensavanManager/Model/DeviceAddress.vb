Imports ZenroRo.Reactive.Communication
Imports System.Net.Sockets
Imports System.Net
Imports System.Text.RegularExpressions

Namespace Model
''' <summary>
''' Identifies a device by an IPv4 TCP end point and gives addresses value equality based on that
''' end point. TryParse builds one from "a.b.c.d:port" text. The shared None instance is a subclass
''' with no end point. It shows as "Offline", hashes to 0 and cannot produce an Io. Io hands a
''' socket factory and the end point to SocketIO.
''' </summary>
Public Class DeviceAddress
    Implements IEquatable(Of DeviceAddress)

    ''' <summary>
    ''' Used only by NoneDeviceAddress, which leaves the end point Nothing.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Sub New(address As IPAddress, port As UInt16)
      If address Is Nothing Then Throw New ArgumentNullException("address")
      _endPoint = New IPEndPoint(address, port)
    End Sub

    Public Sub New(endPoint As IPEndPoint)
      If endPoint Is Nothing Then Throw New ArgumentNullException("endPoint")
      _endPoint = endPoint
    End Sub

    Friend ReadOnly Property Address() As IPAddress
      Get
        Return _endPoint.Address
      End Get
    End Property

    Friend ReadOnly Property Port() As Integer
      Get
        Return _endPoint.Port
      End Get
    End Property

    ''' <summary>
    ''' Builds a new SocketIO on each read, over IPv4 TCP to the stored end point.
    ''' </summary>
    Public Overridable ReadOnly Property Io() As IProtocolIO
      Get
        ' The factory makes IPv4 stream sockets only, so an IPv6 end point from the IPEndPoint
        ' constructor would not match this address family.
        Return New SocketIO(Function() New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp), _endPoint)
      End Get
    End Property

    Public Shared ReadOnly Property None() As DeviceAddress
      Get
        Return _none
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return _endPoint.ToString()
    End Function

    Public Shared Function TryParse(value As String, ByRef address As DeviceAddress) As Boolean
      Dim match = Regex.Match(value, "^(\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}):(\d{1,5})$")
      If Not match.Success Then Return False
      Dim addr As IPAddress = Nothing
      If Not IPAddress.TryParse(match.Groups(1).Value, addr) Then Return False
      Dim port As Integer
      If Not Integer.TryParse(match.Groups(2).Value, port) Then Return False
      If (port > UInt16.MaxValue) OrElse (port < UInt16.MinValue) Then Return False
      address = New DeviceAddress(addr, CType(port, UInt16))
      Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' This stays consistent with Equals, which also compares end points. None overrides it
      ' because its end point is Nothing.
      Return _endPoint.GetHashCode()
    End Function

    Public Overloads Function Equals(other As DeviceAddress) As Boolean Implements System.IEquatable(Of DeviceAddress).Equals
      If other Is Nothing Then
        Return False
      ElseIf _endPoint Is Nothing Then
        Return other._endPoint Is Nothing
      ElseIf other._endPoint Is Nothing Then
        Return False
      Else
        Return _endPoint.Equals(other._endPoint)
      End If
    End Function

    Public Overrides Function Equals(obj As [Object]) As Boolean
      ' Non-DeviceAddress objects cast to Nothing and so compare unequal.
      Return Equals(TryCast(obj, DeviceAddress))
    End Function

    Public Shared Operator =(left As DeviceAddress, right As DeviceAddress) As Boolean
      ' The default comparer treats two Nothing operands as equal and exactly one as unequal
      ' before calling Equals.
      Return EqualityComparer(Of DeviceAddress).Default.Equals(left, right)
    End Operator

    Public Shared Operator <>(left As DeviceAddress, right As DeviceAddress) As Boolean
      Return Not EqualityComparer(Of DeviceAddress).[Default].Equals(left, right)
    End Operator

    Private NotInheritable Class NoneDeviceAddress
      Inherits DeviceAddress
      Public Sub New()
      End Sub

      Public Overrides ReadOnly Property Io() As IProtocolIO
        Get
          ' None stands for an offline device and cannot open a connection.
          Throw New NotSupportedException("No address specified for the device.")
        End Get
      End Property

      Public Overrides Function ToString() As String
        Return "Offline"
      End Function

      ''' <summary>
      ''' A constant hash keeps None usable as a dictionary key without touching its missing end
      ''' point.
      ''' </summary>
      Public Overrides Function GetHashCode() As Integer
        Return 0
      End Function
    End Class

    Private ReadOnly _endPoint As IPEndPoint
    Private Shared ReadOnly _none As NoneDeviceAddress = New NoneDeviceAddress()
  End Class
End Namespace

' Stand-in for the controller hardware (the qualifier), not the real device: the console entry.
' Usage: QualifierStandIn [--port N] [--find <ip>]   then lines "tighten <task> <torque> <angle>" or "quit".
Imports System.Globalization
Imports System.Net
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim port As Integer = 4545
        Dim findIp As String = Nothing
        For i As Integer = 0 To args.Length - 2
            If args(i) = "--port" Then port = Integer.Parse(args(i + 1), CultureInfo.InvariantCulture)
            If args(i) = "--find" Then findIp = args(i + 1)
        Next

        Dim controller As New Controller
        Using server As New ControllerServer(controller)
            server.Start(port)
            If findIp IsNot Nothing Then server.StartFind(IPAddress.Parse(findIp))
            Do
                Dim line As String = Console.ReadLine()
                ' Closed or empty stdin: keep serving until killed.
                If line Is Nothing Then Thread.Sleep(Timeout.Infinite)
                Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then Continue Do
                If words(0) = "quit" Then Exit Do
                Try
                    If words(0) <> "tighten" OrElse words.Length <> 4 Then Throw New FormatException()
                    Dim task As Integer = Integer.Parse(words(1), CultureInfo.InvariantCulture)
                    Dim torque As Decimal = Decimal.Parse(words(2), CultureInfo.InvariantCulture)
                    Dim angle As Integer = Integer.Parse(words(3), CultureInfo.InvariantCulture)
                    ' A value too wide for its result field would break the frame.
                    If Not TighteningRecord.Fits(torque, angle) Then Throw New FormatException()
                    Dim r As TighteningRecord = controller.Tighten(task, torque, angle)
                    Console.WriteLine("result {0}: task {1} torque {2} angle {3} {4}", r.TighteningId, r.ParameterId, r.Torque, r.Angle, If(r.Ok, "OK", "NOK"))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    Console.WriteLine("usage: tighten <task> <torque> <angle> | quit")
                End Try
            Loop
        End Using
    End Sub

End Module

' Writes four identification fields to the controller in a fixed order: cell ID, channel ID,
' controller name and serial number. Each step reports progress and then sends one &H5A payload
' built by GetNameData, and the steps are chained with Then.
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks

Public NotInheritable Class QualifierStatusWriteOperation
    Inherits AqTaskOperation(Of FensavanOperationStatus)

    Private ReadOnly _status As QualifierStatus

    Public Sub New(status As QualifierStatus)
        If status Is Nothing Then
            Throw New ArgumentNullException("status")
        Else
            Me._status = status
        End If
    End Sub

    Protected Overrides Function Execute(methods As Reactive.Communication.IProtocolOperationMethods, cancellationToken As Threading.CancellationToken, progress As Action(Of FensavanOperationStatus)) As Task
        Dim index As Integer = 0
        ' Create action for consecutive setting of the controller status
        Dim createStep As Func(Of String, Byte(), Func(Of Task)) = Function(msg, data)
                                                                       Return Function()
                                                                                  progress(New FensavanOperationStatus(100 * index \ 5, msg))
                                                                                  index = index + 1
                                                                                  Return methods.SendCommand(AqCommand.FromData(data), cancellationToken)
                                                                              End Function
                                                                   End Function

        ' The cell ID is zero-padded to four digits, so 42 becomes "0042". Only the first step is
        ' invoked here, and the others are handed to Then.
        Return createStep("Writing Cell ID", GetNameData(&H2, Me._status.CellId.ToString("0000", CultureInfo.InvariantCulture))).Invoke().
        Then(createStep("Writing Channel ID", GetNameData(&H3, Me._status.ChannelId.ToString("00", CultureInfo.InvariantCulture)))).
        Then(createStep("Writing controller name", GetNameData(&H4, Me._status.ControllerName))).
        Then(createStep("Writing controller serial number", GetNameData(&H5, Me._status.ControllerSerialNumber)))
    End Function

    Private Shared Function GetNameData([field] As Byte, name As String) As Byte()
        ' Empty or missing text becomes one space. For example, "AB" with field 4 gives five
        ' bytes: &H5A, 4, 0 and then the two characters.
        If String.IsNullOrEmpty(name) Then name = " "
        Dim values(name.Length + 2) As Byte
        values(0) = &H5A
        values(1) = [field]
        values(2) = &H0
        values.SetString(3, name.Length, name)
        Return values
    End Function
End Class

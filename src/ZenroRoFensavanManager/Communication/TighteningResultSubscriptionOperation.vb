Imports System.Windows
Imports ZenroRo.Fensavan.Communication

Namespace Communication

  Public NotInheritable Class TighteningResultSubscriptionOperation
    Inherits FensavanSubscriptionOperation(Of TighteningResult)

    Protected Overrides ReadOnly Property Revision As Integer
      Get
        Return 3
      End Get
    End Property

    Protected Overrides ReadOnly Property SubscribeMid As Integer
      Get
        Return 60
      End Get
    End Property

    ''' <summary>
    ''' Revision 3 must stay paired with ParseFensavanRev3. Changing one without the other makes the
    ''' subscription read results with the wrong field layout.
    ''' </summary>
    Protected Overrides Function ParseCommand(command As FensavanCommandOverlay) As TighteningResult
      Return TighteningResult.ParseFensavanRev3(command)
    End Function

  End Class

End Namespace

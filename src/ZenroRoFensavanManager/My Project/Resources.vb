Namespace My.Resources
    ''' <summary>
    ''' The program's user-visible texts.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Each of these properties returns a fixed English string, so the texts stay the same
        ''' under every UI culture.
        ''' </summary>
        Public ReadOnly Property AboutDescription As String
            Get
                Return "Fensavan Manager configures the tasks, jobs and status of an XPAQ/FENSAVAN qualifier over Ethernet and logs its tightening results."
            End Get
        End Property

        Public ReadOnly Property RecentFileNotFound As String
            Get
                ' Phrased as a yes or no question, so it fits a prompt offering those two answers.
                Return "The recent file could not be found. Remove it from the list?"
            End Get
        End Property

        Public ReadOnly Property ConnectFailureMessage As String
            Get
                ' Also phrased as a yes or no question.
                Return "Could not connect to the controller. Work offline?"
            End Get
        End Property
    End Module
End Namespace

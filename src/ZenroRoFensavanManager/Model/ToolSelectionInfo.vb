' An immutable value that pairs a ToolInfo with its ToolKind and an ExactaRange. Its ToString
' gives display text that names the range only for Digital tools.
Namespace Model

    Friend Structure ToolSelectionInfo

        Private _tool As ToolInfo
        Private _kind As ToolKind
        Private _range As ExactaRange

        Public Sub New(tool As ToolInfo, kind As ToolKind)
            ' The two-argument form stores 0 as the range.
            Me.New(tool, kind, 0)
        End Sub

        Public Sub New(tool As ToolInfo, kind As ToolKind, range As ExactaRange)
            _tool = tool
            _kind = kind
            _range = range
        End Sub

        Public ReadOnly Property Tool As ToolInfo
            Get
                Return _tool
            End Get
        End Property

        Public ReadOnly Property Kind As ToolKind
            Get
                Return _kind
            End Get
        End Property

        Public ReadOnly Property Range As ExactaRange
            Get
                Return _range
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' A Digital kind gives the kind name, a space and the range's ToString text; any other
            ' kind gives only the kind name, and the stored range is ignored.
            Return If(_kind = ToolKind.Digital, String.Concat(_kind.ToString(), " ", _range.ToString()), _kind.ToString())
        End Function

    End Structure

End Namespace

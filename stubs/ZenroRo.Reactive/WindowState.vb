' Stand-in for the maker's ZenroRo.Reactive library: the state a packetizer reports for a window of bytes.
Namespace ZenroRo.Reactive
    Public Enum WindowState
        ''' <summary>Not a whole packet yet, but plausible so far: keep reading.</summary>
        Valid
        ''' <summary>Not a packet: the first byte is dropped and the rest scanned again.</summary>
        Invalid
        ''' <summary>A whole packet.</summary>
        Complete
    End Enum
End Namespace

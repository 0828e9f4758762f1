''' <summary>
''' An item whose settings can be copied onto another item of the same type.
''' </summary>
Public Interface ICopyable(Of T)
    Sub CopyTo(ByVal other As T)
End Interface

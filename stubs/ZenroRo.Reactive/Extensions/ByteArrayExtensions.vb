' Stand-in for the maker's ZenroRo.Extensions library: ASCII text in byte arrays.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace ZenroRo.Extensions
    Public Module ByteArrayExtensions
        <Extension()>
        Public Function GetString(bytes As Byte(), index As Integer, count As Integer) As String
            Return Encoding.ASCII.GetString(bytes, index, count)
        End Function

        <Extension()>
        Public Sub SetString(bytes As Byte(), index As Integer, count As Integer, text As String)
            Encoding.ASCII.GetBytes(text, 0, count, bytes, index)
        End Sub
    End Module
End Namespace

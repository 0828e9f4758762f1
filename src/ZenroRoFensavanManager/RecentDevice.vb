''' <summary>
''' Pairs a file name with a device address string as an immutable record. The constructor requires
''' a non-blank file name, while the address is stored unchecked and may be Nothing or empty.
''' </summary>
Friend NotInheritable Class RecentDevice

    Private ReadOnly _fileName As String
    Private ReadOnly _address As String

    Public Sub New(fileName As String, address As String)
        If fileName Is Nothing Then Throw New ArgumentNullException("fileName")
        If String.IsNullOrWhiteSpace(fileName) Then
            Throw New ArgumentException("File name cannot be blank.", "fileName")
        End If
        _fileName = fileName
        _address = address
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property

    Public ReadOnly Property Address As String
        Get
            Return _address
        End Get
    End Property

End Class

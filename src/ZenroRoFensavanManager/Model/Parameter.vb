' Describes a tool parameter by a short name, the tool it applies to and its settings data,
' raising PropertyChanged whenever one of them is replaced. Data starts as a Click settings object
' and Tool as a fresh ToolInfo, and the setters reject Nothing, so neither is ever Nothing. CopyTo
' shares the tool object with the target but gives it a Clone of the data.
Imports System.ComponentModel

Namespace Model

    Public NotInheritable Class Parameter
        Implements INotifyPropertyChanged
        Implements ICopyable(Of Parameter)

        Private _name As String
        Private _tool As New ToolInfo()
        Private _data As ParameterInfo = New ParameterInfo.Click

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                If value Is Nothing Then
                    Throw New ArgumentNullException("value")
                End If
                ' The 25-character limit is checked only when the new name differs from the stored
                ' one.
                If value <> _name Then
                    If value.Length > 25 Then
                        Throw New ArgumentException("Parameter name cannot be more than 25 characters.", "value")
                    End If
                    _name = value
                    OnPropertyChanged("Name")
                End If
            End Set
        End Property

        Public Property Tool As ToolInfo
            Get
                Return _tool
            End Get
            Set(value As ToolInfo)
                If value Is Nothing Then
                    Throw New ArgumentNullException("value")
                End If
                ' Reference comparison: assigning a different ToolInfo object raises the event
                ' even if its contents are equal, while assigning the same object raises nothing.
                If value IsNot _tool Then
                    _tool = value
                    OnPropertyChanged("Tool")
                End If
            End Set
        End Property

        Public Property Data As ParameterInfo
            Get
                Return _data
            End Get
            Set(value As ParameterInfo)
                If value Is Nothing Then
                    Throw New ArgumentNullException("value")
                End If
                If value IsNot _data Then
                    _data = value
                    OnPropertyChanged("Data")
                End If
            End Set
        End Property

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Public Sub CopyTo(other As Parameter) Implements ICopyable(Of Parameter).CopyTo
            If other Is Nothing Then Throw New ArgumentNullException("other")
            If other Is Me Then Return
            ' This reads the field directly. If Name has never been set, the target's setter
            ' throws ArgumentNullException before anything else is copied.
            other.Name = _name
            other.Tool = Tool
            ' Tool is handed over as the same object, while Data goes through its own Clone.
            other.Data = Data.Clone()
        End Sub

    End Class

End Namespace

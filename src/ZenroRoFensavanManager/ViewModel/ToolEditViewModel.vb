' Edits a tool's name, keeping the original in OldName and the edited text in NewName, and
' provides Close and Cancel routed commands for the dialog. Closings turns those commands on a
' given element into a single Boolean: True for Close or False for Cancel, whichever comes first.
' The sequence then completes.
Imports System.Reactive.Linq
Imports System.Windows
Imports System.Windows.Input
Imports Rxx

Namespace ViewModel
    Friend NotInheritable Class ToolEditViewModel
        Inherits ViewModelBase

        Public Sub New(name As String)
            ' Both names start equal, so a dialog closed without edits reports NewName equal to
            ' OldName.
            _oldName = name
            _newName = name
        End Sub

        Private ReadOnly _oldName As String
        Private _newName As String
        Private ReadOnly _close As New RoutedUICommand("Close", "Close", GetType(ToolEditViewModel))
        Private ReadOnly _cancel As New RoutedUICommand("Cancel", "Cancel", GetType(ToolEditViewModel))

        Public ReadOnly Property OldName As String
            Get
                Return _oldName
            End Get
        End Property

        Public Property NewName As String
            Get
                Return _newName
            End Get
            Set(value As String)
                If Not String.Equals(value, _newName, StringComparison.Ordinal) Then
                    _newName = value
                    OnPropertyChanged("NewName")
                End If
            End Set
        End Property

        Public ReadOnly Property CloseCommand As ICommand
            Get
                Return _close
            End Get
        End Property

        Public ReadOnly Property CancelCommand As ICommand
            Get
                Return _cancel
            End Get
        End Property

        Public Function Closings(element As UIElement) As IObservable(Of Boolean)
            ' Take(1) ends the sequence at the first command, so later executions produce nothing.
            Return CommandToObservable(_close, element, True).Merge(CommandToObservable(_cancel, element, False)).Take(1)
        End Function

        Private Function CommandToObservable(command As RoutedUICommand, element As UIElement, result As Boolean) As IObservable(Of Boolean)
            ' Left notifications are the can-execute queries, and answering True keeps both
            ' commands enabled. Right notifications are executions, and each one is mapped to the
            ' fixed result.
            Return command.AsObservable(element).Do(Sub(eArgs)
                                                        If eArgs.IsLeft Then
                                                            eArgs.Left.EventArgs.CanExecute = True
                                                        End If
                                                    End Sub).SelectRight(Function(ep)
                                                                             Return result
                                                                         End Function)
        End Function

    End Class
End Namespace

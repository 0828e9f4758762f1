Imports System.Windows.Input

''' <summary>
''' Routed commands for editing a job's parameter list. The handlers come from whichever element
''' binds them, found by routing through the element tree.
''' </summary>
Public Module JobCommands
  Private ReadOnly _addParameter As RoutedUICommand
  Private ReadOnly _removeParameter As RoutedUICommand
  Private ReadOnly _moveParameterUp As RoutedUICommand
  Private ReadOnly _moveParameterDown As RoutedUICommand

  Public ReadOnly Property AddParameter() As RoutedUICommand
    Get
      Return _addParameter
    End Get
  End Property

  Public ReadOnly Property RemoveParameter() As RoutedUICommand
    Get
      Return _removeParameter
    End Get
  End Property

  Public ReadOnly Property MoveParameterUp() As RoutedUICommand
    Get
      Return _moveParameterUp
    End Get
  End Property

  Public ReadOnly Property MoveParameterDown() As RoutedUICommand
    Get
      Return _moveParameterDown
    End Get
  End Property
End Module

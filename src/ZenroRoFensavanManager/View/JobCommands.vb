' Exposes the routed commands a job view binds to. The step commands (add, remove, move up, move
' down) and CopyJob are created once in this module. Each has display text and a name, and this
' module is its owner type. ReadJob and WriteJob return the device module's command instances
' instead of new ones.
Imports System.Windows.Input

Namespace View
Public Module JobCommands
  ''' <summary>
  ''' The first argument is the text shown on menus and buttons. The second is the command's name.
  ''' </summary>
  Private ReadOnly _addParameter As New RoutedUICommand("Add step", "AddParameter", GetType(JobCommands))
  Private ReadOnly _removeParameter As New RoutedUICommand("Remove step", "RemoveParameter", GetType(JobCommands))
  Private ReadOnly _moveParameterUp As New RoutedUICommand("Move up", "MoveParameterUp", GetType(JobCommands))
  Private ReadOnly _moveParameterDown As New RoutedUICommand("Move down", "MoveParameterDown", GetType(JobCommands))
  Private ReadOnly _copyJob As New RoutedUICommand("Copy job", "CopyJob", GetType(JobCommands))

  Public ReadOnly Property CopyJob() As RoutedUICommand
    Get
      Return _copyJob
    End Get
  End Property

  ''' <summary>
  ''' The same instance as DeviceCommands.ReadJob, so the view's one binding serves both.
  ''' </summary>
  Public ReadOnly Property ReadJob() As RoutedUICommand
    Get
      Return DeviceCommands.ReadJob
    End Get
  End Property

  Public ReadOnly Property WriteJob() As RoutedUICommand
    Get
      ' Returns the device command instance, not a new command, in the same way as ReadJob.
      Return DeviceCommands.WriteJob
    End Get
  End Property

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
End Namespace

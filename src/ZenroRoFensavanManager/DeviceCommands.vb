' Declares nine routed UI commands for reading and writing a device's parameters, jobs and status,
' reading or writing all of them at once, and renaming a tool. Views and handlers can then attach
' to the same shared instances.
Imports System.Windows
Imports System.Windows.Input

Public Module DeviceCommands

#Region " Commands "

  ''' <summary>
  ''' Each property returns a single shared instance, so every command binding and every source that
  ''' raises the command refer to the same object, which command routing matches on.
  ''' </summary>
  Public ReadOnly Property ReadAll As RoutedUICommand
    Get
      Return _readAll
    End Get
  End Property
  ''' <summary>
  ''' Each command is created once when the module initialises. The first argument is its display
  ''' text, and the name string together with the owner type DeviceCommands identifies it.
  ''' </summary>
  Private ReadOnly _readAll As New RoutedUICommand("Read all", "ReadAll", GetType(DeviceCommands))

  Public ReadOnly Property WriteAll As RoutedUICommand
    Get
      Return _writeAll
    End Get
  End Property
  Private ReadOnly _writeAll As New RoutedUICommand("Write all", "WriteAll", GetType(DeviceCommands))

  Public ReadOnly Property ReadParameter As RoutedUICommand
    Get
      Return _readParameter
    End Get
  End Property
  Private ReadOnly _readParameter As New RoutedUICommand("Read parameter", "ReadParameter", GetType(DeviceCommands))

  Public ReadOnly Property WriteParameter As RoutedUICommand
    Get
      Return _writeParameter
    End Get
  End Property
  Private ReadOnly _writeParameter As New RoutedUICommand("Write parameter", "WriteParameter", GetType(DeviceCommands))

  Public ReadOnly Property ReadJob As RoutedUICommand
    Get
      Return _readJob
    End Get
  End Property
  Private ReadOnly _readJob As New RoutedUICommand("Read job", "ReadJob", GetType(DeviceCommands))

  Public ReadOnly Property WriteJob As RoutedUICommand
    Get
      Return _writeJob
    End Get
  End Property
  Private ReadOnly _writeJob As New RoutedUICommand("Write job", "WriteJob", GetType(DeviceCommands))

  Public ReadOnly Property ReadStatus As RoutedUICommand
    Get
      Return _readStatus
    End Get
  End Property
  Private ReadOnly _readStatus As New RoutedUICommand("Read status", "ReadStatus", GetType(DeviceCommands))

  Public ReadOnly Property WriteStatus As RoutedUICommand
    Get
      Return _writeStatus
    End Get
  End Property
  Private ReadOnly _writeStatus As New RoutedUICommand("Write status", "WriteStatus", GetType(DeviceCommands))

  Public ReadOnly Property RenameTool As RoutedUICommand
    Get
      Return _renameTool
    End Get
  End Property
  ''' <summary>
  ''' A new command follows the same pattern: a private ReadOnly instance with this module as owner,
  ''' plus a public property returning it.
  ''' </summary>
  Private ReadOnly _renameTool As New RoutedUICommand("Rename tool", "RenameTool", GetType(DeviceCommands))

#End Region

End Module

' Stand-in for the maker's ZenroRo.Collections library: a fixed-size read-only list that reports
' PropertyChanged of its items as ItemPropertyChanged with the item's index. Touches no WPF type.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace ZenroRo.Collections
  Public NotInheritable Class FixedNotifyReadOnlyCollection
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a list of count items; factory receives the index (0-based) of each item.
    ''' </summary>
    Public Shared Function Create(Of T)(count As Integer, factory As Func(Of Integer, T)) As FixedNotifyReadOnlyCollection(Of T)
      If factory Is Nothing Then Throw New ArgumentNullException("factory")
      Dim items = New List(Of T)(count)
      For i = 0 To count - 1
        items.Add(factory(i))
      Next
      Return New FixedNotifyReadOnlyCollection(Of T)(items)
    End Function
  End Class

  Public Class FixedNotifyReadOnlyCollection(Of T)
    Inherits ReadOnlyCollection(Of T)
    Implements INotifyCollectionChanged

    Public Sub New(items As IList(Of T))
      MyBase.New(items)
      For i = 0 To items.Count - 1
        Dim index = i
        Dim notify = TryCast(items(i), INotifyPropertyChanged)
        If notify IsNot Nothing Then
          AddHandler notify.PropertyChanged, Sub(sender, e) RaiseEvent ItemPropertyChanged(Me, New ItemPropertyChangedEventArgs(index, e.PropertyName))
        End If
      Next
    End Sub

    ''' <summary>
    ''' Raised when the item at Index raises PropertyChanged.
    ''' </summary>
    Public Event ItemPropertyChanged As EventHandler(Of ItemPropertyChangedEventArgs)

    ''' <summary>
    ''' The list never changes size or content, so this is never raised.
    ''' </summary>
    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
  End Class

  Public Class ItemPropertyChangedEventArgs
    Inherits PropertyChangedEventArgs

    Public Sub New(index As Integer, propertyName As String)
      MyBase.New(propertyName)
      _index = index
    End Sub

    Public ReadOnly Property Index As Integer
      Get
        Return _index
      End Get
    End Property

    Private ReadOnly _index As Integer
  End Class
End Namespace

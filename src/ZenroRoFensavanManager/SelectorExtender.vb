' Adds an attached IsAutoScroll flag for WPF items controls. When the flag is on, each collection
' change that leaves a target item makes the control's ScrollViewer jump to the end.
' OnIsAutoScrollChanged finds or creates the control's AutoScroller in a shared weak table, then
' adds or removes that scroller's handler on the collection, and AutoScroller does the scrolling.
' The collection is chosen at the moment the flag changes, so the control should already have its
' items source when the flag is set.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public NotInheritable Class SelectorExtender
    Inherits DependencyObject

    ''' <summary>
    ''' Defaults to False. WPF calls OnIsAutoScrollChanged only when the effective value changes, so
    ''' setting True twice adds the handler only once.
    ''' </summary>
    Public Shared ReadOnly IsAutoScrollProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsAutoScroll", GetType(Boolean), GetType(SelectorExtender), New UIPropertyMetadata(False, AddressOf OnIsAutoScrollChanged))

    Public Shared Function GetIsAutoScroll(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsAutoScrollProperty))
    End Function

    Public Shared Sub SetIsAutoScroll(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsAutoScrollProperty, value)
    End Sub

    ''' <summary>
    ''' One scroller per control, reused on every change. The RemoveHandler below can only
    ''' detach the handler added earlier because the delegate targets the same scroller
    ''' instance. The table holds its controls weakly, so a closed window's list is not kept alive.
    ''' </summary>
    Private Shared scrollers As New Runtime.CompilerServices.ConditionalWeakTable(Of Controls.ItemsControl, AutoScroller)

    Private Shared Sub OnIsAutoScrollChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim autoScroll = CBool(e.NewValue)

        Dim items = TryCast(d, Controls.ItemsControl)
        If items IsNot Nothing Then
            Dim scroller As AutoScroller = Nothing
            If Not scrollers.TryGetValue(items, scroller) Then
                scroller = New AutoScroller(items)
                scrollers.Add(items, scroller)
            End If

            ' ItemsSource is used when it is set, otherwise the control's own Items collection. If
            ' the chosen collection does not implement INotifyCollectionChanged, the flag has no
            ' effect.
            Dim source As Specialized.INotifyCollectionChanged
            If items.ItemsSource IsNot Nothing Then
                source = TryCast(items.ItemsSource, Specialized.INotifyCollectionChanged)
            Else
                source = TryCast(items.Items.SourceCollection, Specialized.INotifyCollectionChanged)
            End If

            If source IsNot Nothing Then
                If autoScroll Then
                    AddHandler source.CollectionChanged, AddressOf scroller.CollectionChangedHandler
                Else
                    RemoveHandler source.CollectionChanged, AddressOf scroller.CollectionChangedHandler
                End If
            End If
        End If
    End Sub

    Private NotInheritable Class AutoScroller
        Public Sub New(control As Controls.ItemsControl)
            _control = control
        End Sub

        Private _control As Controls.ItemsControl

        Public Sub CollectionChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If _control IsNot Nothing Then
                ' With no visual children the template has not been applied yet, so there is no
                ' ScrollViewer to move and the change is ignored.
                If VisualTreeHelper.GetChildrenCount(_control) > 0 Then
                    Dim target As Object = Nothing
                    ' The chosen item only decides whether to scroll at all, and the scroll below
                    ' always goes to the end. A Replace action leaves target as Nothing and never
                    ' scrolls.
                    Select Case e.Action
                        Case Specialized.NotifyCollectionChangedAction.Add, Specialized.NotifyCollectionChangedAction.Move
                            target = e.NewItems(e.NewItems.Count - 1)
                        Case Specialized.NotifyCollectionChangedAction.Remove
                            ' Example: removing the last of three items gives OldStartingIndex 2
                            ' and a count of 2, so the first branch is skipped and item 0 is
                            ' picked. When the list becomes empty, target stays Nothing and
                            ' nothing scrolls.
                            If _control.Items.Count < e.OldStartingIndex Then
                                target = _control.Items(e.OldStartingIndex - 1)
                            ElseIf _control.Items.Count > 0 Then
                                target = _control.Items(0)
                            End If
                        Case Specialized.NotifyCollectionChangedAction.Reset
                            If _control.Items.Count > 0 Then
                                target = _control.Items(0)
                            End If
                    End Select

                    'Scroll to the end of the list.
                    If target IsNot Nothing Then
                        ' Expects the template's first child to have a ScrollViewer as its own
                        ' first child. Any other layout makes the cast yield Nothing, and the
                        ' change is ignored.
                        Dim sv As ScrollViewer = TryCast(VisualTreeHelper.GetChild(VisualTreeHelper.GetChild(_control, 0), 0), ScrollViewer)
                        If sv IsNot Nothing Then
                            sv.ScrollToEnd()
                        End If
                    End If
                End If
            End If
        End Sub
    End Class
End Class

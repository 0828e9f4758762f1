' Runs a WPF dialog that copies the contents of one indexed element onto another element picked
' from a list. The abstract base holds the Source, Target, TargetName, Items and ItemTemplate
' dependency properties and handles the OK and Cancel buttons. The generic subclass fills in Copy
' and GetName for Indexed(Of T) items. When Target changes, TargetName follows the new target's
' name unless it has been edited. Confirming calls Copy with the current Source, Target and
' TargetName, then closes the dialog with a True result.
Imports System.Windows
Imports System.Windows.Controls
Imports ZenroRo

Namespace View
''' <summary>
''' Interaction logic for CopyWindow.xaml
''' </summary>
Partial Friend MustInherit Class CopyWindow

    Public Shared ReadOnly SourceProperty As DependencyProperty = DependencyProperty.Register("Source", GetType(Object), GetType(CopyWindow), New FrameworkPropertyMetadata(Nothing))
    Public Property Source() As Object
        Get
            Return Me.GetValue(SourceProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(SourceProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' The change callback keeps TargetName in step with the chosen target.
    ''' </summary>
    Public Shared ReadOnly TargetProperty As DependencyProperty = DependencyProperty.Register("Target", GetType(Object), GetType(CopyWindow), New FrameworkPropertyMetadata(Nothing, AddressOf OnTargetChanged))

    Public Shared ReadOnly TargetNameProperty As DependencyProperty = DependencyProperty.Register("TargetName", GetType(Object), GetType(CopyWindow), New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly ItemsProperty As DependencyProperty = DependencyProperty.Register("Items", GetType(IEnumerable), GetType(CopyWindow), New FrameworkPropertyMetadata(Nothing))

    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty = DependencyProperty.Register("ItemTemplate", GetType(DataTemplate), GetType(CopyWindow), New FrameworkPropertyMetadata(Nothing))

    ''' <summary>
    ''' The constructor is protected, so only subclasses that supply Copy and GetName can be
    ''' created.
    ''' </summary>
    Protected Sub New()
        Me.InitializeComponent()
    End Sub

    Public Property Target() As Object
        Get
            Return Me.GetValue(TargetProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(TargetProperty, value)
        End Set
    End Property

    Public Property TargetName() As String
        Get
            Return CStr(Me.GetValue(TargetNameProperty))
        End Get
        Set(ByVal value As String)
            Me.SetValue(TargetNameProperty, value)
        End Set
    End Property

    Public Property Items() As IEnumerable
        Get
            Return DirectCast(Me.GetValue(ItemsProperty), IEnumerable)
        End Get
        Set(ByVal value As IEnumerable)
            Me.SetValue(ItemsProperty, value)
        End Set
    End Property

    Public Property ItemTemplate() As DataTemplate
        Get
            Return DirectCast(Me.GetValue(ItemTemplateProperty), DataTemplate)
        End Get
        Set(ByVal value As DataTemplate)
            Me.SetValue(ItemTemplateProperty, value)
        End Set
    End Property

    Private Shared Sub OnTargetChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If e.NewValue IsNot Nothing Then
            Dim window As CopyWindow = DirectCast(d, CopyWindow)
            ' TargetName takes the new target's name only when there was no earlier target or
            ' TargetName still equals the old target's name under ordinal comparison. For example,
            ' moving from "A" to "B" with TargetName "A" gives "B", but a typed "A2" is kept.
            ' Setting Target to Nothing leaves TargetName unchanged.
            If e.OldValue Is Nothing OrElse String.Equals(window.TargetName, window.GetName(e.OldValue), StringComparison.Ordinal) Then
                window.TargetName = window.GetName(e.NewValue)
            End If
        End If
    End Sub

    Private Sub CloseDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Without a destination selection the dialog shows a warning and stays open.
        If Me.cmbDestPart.SelectedItem Is Nothing Then
            MessageBox.Show("No copy target was specified.", PathHelper.MessageBoxTitle, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
        Else
            ' Copy runs before DialogResult is set, so an exception from Copy leaves the dialog
            ' open without a result.
            Me.Copy(Me.Source, Me.Target, Me.TargetName)
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub CancelDialog(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Protected MustOverride Sub Copy(ByVal source As Object, ByVal target As Object, ByVal targetName As String)

    Protected MustOverride Function GetName(ByVal target As Object) As String

End Class

''' <summary>
''' T must be a reference type that can copy itself and carries a writable name.
''' </summary>
Friend Class CopyWindow(Of T As {Class, ICopyable(Of T), INamed})
    Inherits CopyWindow

    Public Sub New(ByVal current As Indexed(Of T), ByVal items As IList(Of Indexed(Of T)), ByVal indexOffset As Integer)
        ' Both arguments are checked before any state is set. Items fills the destination list,
        ' and Source is the element being copied from.
        If current Is Nothing Then
            Throw New ArgumentNullException("current")
        ElseIf items Is Nothing Then
            Throw New ArgumentNullException("items")
        Else
            Me._items = items
            Me._indexOffset = indexOffset
            Me.Items = items
            Me.Source = current
        End If
    End Sub

    Private ReadOnly _items As IList(Of Indexed(Of T))
    Private ReadOnly _indexOffset As Integer

    Protected Overrides Sub Copy(ByVal source As Object, ByVal target As Object, ByVal targetName As String)
        ' Source and target must both be Indexed(Of T); any other type raises ArgumentException
        ' before any data changes.
        Dim sourceElement As Indexed(Of T) = TryCast(source, Indexed(Of T))
        If sourceElement Is Nothing Then
            Throw New ArgumentException("Incorrect source object type.", "source")
        End If
        Dim targetElement As Indexed(Of T) = TryCast(target, Indexed(Of T))
        If targetElement Is Nothing Then
            Throw New ArgumentException("Incorrect target object type.", "target")
        End If

        sourceElement.Value.CopyTo(targetElement.Value)
        ' The name is set after CopyTo, so the target gets the name from the dialog rather than
        ' the source's copied name.
        targetElement.Value.Name = targetName
    End Sub

    Protected Overrides Function GetName(ByVal target As Object) As String
        Dim targetElement As Indexed(Of T) = TryCast(target, Indexed(Of T))
        ' Any non-Indexed value gives Nothing, which never equals a non-null TargetName in the
        ' change callback.
        Return If(targetElement Is Nothing, Nothing, targetElement.Value.Name)
    End Function

End Class
End Namespace

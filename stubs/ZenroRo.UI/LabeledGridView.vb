' Stand-in for the maker's ZenroRo.UI LabeledGridView: a GridView that, once LabelGenerator is
' set, shows a first column with a label per row made from the row's item and index.
Imports System.Globalization

Namespace ZenroRo.UI
  Public Class LabeledGridView
    Inherits GridView

    ''' <summary>
    ''' Receives the row's item and its 0-based index and returns the row's label.
    ''' </summary>
    Public Property LabelGenerator As Func(Of Object, Integer, String)
      Get
        Return _labelGenerator
      End Get
      Set(value As Func(Of Object, Integer, String))
        _labelGenerator = value
        If _labelColumn Is Nothing Then
          _labelColumn = New GridViewColumn()
          Columns.Insert(0, _labelColumn)
        End If
        ' The cell binds to its row container so the converter can find the row index.
        _labelColumn.DisplayMemberBinding = New Binding() With {
          .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(ListViewItem), 1),
          .Converter = New RowLabelConverter(value)}
      End Set
    End Property

    Private _labelGenerator As Func(Of Object, Integer, String)
    Private _labelColumn As GridViewColumn

    Private NotInheritable Class RowLabelConverter
      Implements IValueConverter

      Public Sub New(generator As Func(Of Object, Integer, String))
        _generator = generator
      End Sub

      Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim container = TryCast(value, ListViewItem)
        If container Is Nothing OrElse _generator Is Nothing Then Return Nothing
        Dim owner = ItemsControl.ItemsControlFromItemContainer(container)
        If owner Is Nothing Then Return Nothing
        Dim index = owner.ItemContainerGenerator.IndexFromContainer(container)
        If index < 0 Then Return Nothing
        Return _generator(owner.ItemContainerGenerator.ItemFromContainer(container), index)
      End Function

      Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
      End Function

      Private ReadOnly _generator As Func(Of Object, Integer, String)
    End Class
  End Class
End Namespace

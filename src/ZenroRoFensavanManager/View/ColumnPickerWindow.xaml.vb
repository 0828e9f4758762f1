' A dialog that lets the user tick which of the available columns to show, starting from the
' current selection, and refuses to close with OK unless at least one column is ticked.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Rxx

Namespace View
    Partial Friend NotInheritable Class ColumnPickerWindow
        Inherits Window

        Private ReadOnly _columns As ReadOnlyCollection(Of Selected(Of String))

        Public Sub New(selectedColumns As IEnumerable(Of String), availableColumns As IEnumerable(Of String))
            If selectedColumns Is Nothing Then Throw New ArgumentNullException("selectedColumns")
            If availableColumns Is Nothing Then Throw New ArgumentNullException("availableColumns")

            InitializeComponent()

            ' Matching is ordinal and case-sensitive. Names in selectedColumns that are not among
            ' availableColumns are dropped, and a name repeated in availableColumns appears twice.
            Dim selected = New HashSet(Of String)(selectedColumns, StringComparer.Ordinal)
            _columns = availableColumns.OrderBy(Function(a) a).Select(Function(a) New Selected(Of String)(a, selected.Contains(a))).ToList.AsReadOnly()
        End Sub

        Public ReadOnly Property Columns As ReadOnlyCollection(Of Selected(Of String))
            Get
                Return _columns
            End Get
        End Property

        ''' <summary>
        ''' Evaluated lazily on each enumeration, so it reflects the ticks at the moment it is read,
        ''' including after the dialog has closed.
        ''' </summary>
        Public ReadOnly Property SelectedColumns As IEnumerable(Of String)
            Get
                Return _columns.Where(Function(sc) sc.Selected).Select(Function(sc) sc.Value)
            End Get
        End Property

        Private Sub CloseDialog(sender As Object, e As RoutedEventArgs)
            If Not Me.SelectedColumns.Any() Then
                MessageBox.Show("You must select at least one column.", PathHelper.MessageBoxTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                ' DialogResult is what ShowDialog returns to the caller. Cancel sets False so the
                ' caller can tell the edits were abandoned.
                Me.DialogResult = True
                Me.Close()
            End If
        End Sub

        Private Sub CancelDialog(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = False
            Me.Close()
        End Sub

    End Class
End Namespace

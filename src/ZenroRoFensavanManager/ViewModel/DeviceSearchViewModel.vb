' Runs a device search toward one IP address and exposes its progress to WPF bindings. The
' constructor starts the search at once and subscribes to its results, marshalling them onto the
' dispatcher so that DevicesFound and the two status properties change on the UI thread.
' IsSearching is cleared when the search ends, fails or is disposed, and a failure's message lands
' in SearchError. Disposing the view model ends the subscription and so stops the results.
Imports System.Collections.ObjectModel
Imports System.Reactive.Linq

Namespace ViewModel
Friend NotInheritable Class DeviceSearchViewModel
    Inherits ViewModelBase
    Implements IDisposable

    Private disposedValue As Boolean
    Private ReadOnly _searchOperation As IDisposable
    ''' <summary>
    ''' Starts as True because the constructor launches the search immediately.
    ''' </summary>
    Private _isSearching As Boolean = True
    Private _searchError As String
    Private _devicesFound As New ObservableCollection(Of FoundDevice)

    Public Sub New(findAddress As Net.IPAddress)
        ' ObserveOnDispatcher binds to the dispatcher of the thread running this constructor, so
        ' the view model must be created on the UI thread for its updates to reach the bindings
        ' safely.
        _searchOperation = New Communication.AqFindOperation() With {.Target = findAddress}.Execute().
            ObserveOnDispatcher().
            Finally(Sub() Me.IsSearching = False).
            Subscribe(AddressOf Me.OnDeviceFound,
                      Sub(ex) Me.SearchError = ex.Message)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _searchOperation IsNot Nothing Then
                _searchOperation.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Property IsSearching As Boolean
        Get
            Return _isSearching
        End Get
        Set(ByVal value As Boolean)
            ' PropertyChanged is raised only when the value actually changes.
            If value <> _isSearching Then
                _isSearching = value
                OnPropertyChanged("IsSearching")
            End If
        End Set
    End Property

    Public Property SearchError As String
        Get
            Return _searchError
        End Get
        Set(ByVal value As String)
            If Not String.Equals(value, _searchError, StringComparison.Ordinal) Then
                _searchError = value
                OnPropertyChanged("SearchError")
            End If
        End Set
    End Property

    Public ReadOnly Property DevicesFound As ObservableCollection(Of FoundDevice)
        Get
            Return _devicesFound
        End Get
    End Property

    Private Sub OnDeviceFound(device As FoundDevice)
        ' Repeated replies from the same address are ignored, so each address appears once in the
        ' list.
        If Not _devicesFound.Any(Function(d) d.Address = device.Address) Then
            _devicesFound.Add(device)
        End If
    End Sub

End Class
End Namespace

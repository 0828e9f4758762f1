' Exposes the list of recently used devices for binding. The collection passed in is shared, not
' copied, so changes made elsewhere show up here.
Imports System.Collections.ObjectModel

Namespace ViewModel
Friend NotInheritable Class FindDeviceViewModel
    Inherits ViewModelBase

    Private ReadOnly _recentDevices As ObservableCollection(Of RecentDevice)

    Public Sub New(recentDevices As ObservableCollection(Of RecentDevice))
        ' A Nothing collection is rejected, so RecentDevices never returns Nothing.
        If recentDevices Is Nothing Then
            Throw New ArgumentNullException("recentDevices")
        End If

        _recentDevices = recentDevices
    End Sub

    Public ReadOnly Property RecentDevices As ObservableCollection(Of RecentDevice)
        Get
            Return _recentDevices
        End Get
    End Property
End Class
End Namespace

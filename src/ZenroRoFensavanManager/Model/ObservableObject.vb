Namespace Model
''' <summary>
''' Base of the model classes that report their changes. Each derived class implements
''' INotifyPropertyChanged itself (see Job.Settings.vb), so the base adds no members.
''' </summary>
Public MustInherit Class ObservableObject
End Class
End Namespace

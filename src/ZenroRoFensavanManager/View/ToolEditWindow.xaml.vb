Imports ZenroRo.Fensavan.Manager.ViewModel

Namespace View

    ''' <summary>
    ''' Interaction logic for ToolEditWindow.xaml
    ''' </summary>
    Partial Class ToolEditWindow

        ''' <summary>
        ''' Close returns True from ShowDialog and Cancel returns False.
        ''' </summary>
        Public Sub New(vm As ToolEditViewModel)
            InitializeComponent()
            DataContext = vm
            vm.Closings(Me).Subscribe(Sub(result) DialogResult = result)
        End Sub
    End Class

End Namespace

' Stand-in for the maker's ZenroRo.UI AboutWindow: a small dialog showing an image, a description
' and an OK button.
Namespace ZenroRo.UI
  Public Class AboutWindow
    Inherits Window

    Public Sub New()
      Title = "About"
      SizeToContent = SizeToContent.WidthAndHeight
      ResizeMode = ResizeMode.NoResize
      ShowInTaskbar = False
      WindowStartupLocation = WindowStartupLocation.CenterOwner

      _image.Width = 48
      _image.Height = 48
      _image.Margin = New Thickness(0, 0, 12, 0)
      _image.VerticalAlignment = VerticalAlignment.Top
      _description.MaxWidth = 400
      _description.TextWrapping = TextWrapping.Wrap

      Dim ok = New Button() With {.Content = "OK", .Width = 75, .IsDefault = True, .IsCancel = True,
                                  .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
      AddHandler ok.Click, Sub(sender, e) Close()

      Dim top = New StackPanel() With {.Orientation = Orientation.Horizontal}
      top.Children.Add(_image)
      top.Children.Add(_description)
      Dim root = New StackPanel() With {.Margin = New Thickness(12)}
      root.Children.Add(top)
      root.Children.Add(ok)
      Content = root
    End Sub

    Public Property Description As String
      Get
        Return _description.Text
      End Get
      Set(value As String)
        _description.Text = value
      End Set
    End Property

    Public Property Image As ImageSource
      Get
        Return _image.Source
      End Get
      Set(value As ImageSource)
        _image.Source = value
      End Set
    End Property

    Private ReadOnly _image As New Controls.Image()
    Private ReadOnly _description As New TextBlock()
  End Class
End Namespace

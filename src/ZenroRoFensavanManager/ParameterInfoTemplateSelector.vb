' Chooses the data template for a ParameterInfo from its concrete type, and splits the Click type
' further by its Kind.
Imports System.Windows
Imports System.Windows.Controls
Imports ZenroRo.Fensavan.Manager.Model

Public NotInheritable Class ParameterInfoTemplateSelector
    Inherits DataTemplateSelector

    Public Property ClickTemplate As DataTemplate

    Public Property DigitalTemplate As DataTemplate

    Public Property AirTemplate As DataTemplate

    Public Property BatteryTemplate As DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim click As ParameterInfo.Click = TryCast(item, ParameterInfo.Click)
        If click IsNot Nothing Then
            ' A Click object whose Kind is anything other than Click, such as Battery, gets the
            ' battery template.
            Return If(click.Kind = ToolKind.Click, ClickTemplate, BatteryTemplate)
        ElseIf TypeOf item Is ParameterInfo.Digital Then
            Return DigitalTemplate
        ElseIf TypeOf item Is ParameterInfo.Air Then
            Return AirTemplate
        Else
            ' Other items, including Nothing, go to the base selector. A template property left
            ' unset makes this method return Nothing.
            Return MyBase.SelectTemplate(item, container)
        End If
    End Function

End Class

' Stand-in for the maker's ZenroRo.Reactive library: a value that is either a Left or a Right.
Namespace ZenroRo.Reactive
    Public NotInheritable Class Either(Of TLeft, TRight)
        Private ReadOnly _isLeft As Boolean
        Private ReadOnly _left As TLeft
        Private ReadOnly _right As TRight

        Private Sub New(isLeft As Boolean, left As TLeft, right As TRight)
            _isLeft = isLeft
            _left = left
            _right = right
        End Sub

        Public Shared Function Left(value As TLeft) As Either(Of TLeft, TRight)
            Return New Either(Of TLeft, TRight)(True, value, Nothing)
        End Function

        Public Shared Function Right(value As TRight) As Either(Of TLeft, TRight)
            Return New Either(Of TLeft, TRight)(False, Nothing, value)
        End Function

        Public ReadOnly Property IsLeft As Boolean
            Get
                Return _isLeft
            End Get
        End Property

        ''' <summary>
        ''' The Left value. A parameterless function rather than a property, since VB cannot give a
        ''' property the name of the Shared factory; callers still write e.Left.
        ''' </summary>
        Public Function Left() As TLeft
            Return _left
        End Function

        Public Function Right() As TRight
            Return _right
        End Function

        Public Sub Switch(onLeft As Action(Of TLeft), onRight As Action(Of TRight))
            If _isLeft Then onLeft(_left) Else onRight(_right)
        End Sub

        Public Function Switch(Of TResult)(onLeft As Func(Of TLeft, TResult), onRight As Func(Of TRight, TResult)) As TResult
            Return If(_isLeft, onLeft(_left), onRight(_right))
        End Function
    End Class

    Public NotInheritable Class Either
        Private Sub New()
        End Sub

        Public Shared Function Left(Of TLeft, TRight)(value As TLeft) As Either(Of TLeft, TRight)
            Return Either(Of TLeft, TRight).Left(value)
        End Function

        Public Shared Function Right(Of TLeft, TRight)(value As TRight) As Either(Of TLeft, TRight)
            Return Either(Of TLeft, TRight).Right(value)
        End Function
    End Class
End Namespace

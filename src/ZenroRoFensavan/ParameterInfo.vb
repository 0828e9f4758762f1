''' <summary>
''' The data of one task. It is one of three kinds, matching the tool: Air, Click (also used for
''' battery tools) or Digital. Match runs the function or action for the kind held.
''' </summary>
Public MustInherit Class ParameterInfo

    ' Only the nested kinds derive from this class.
    Private Sub New()
    End Sub

    Public MustOverride Function Match(Of TResult)(ByVal air As Func(Of Air, TResult), ByVal click As Func(Of Click, TResult), ByVal digital As Func(Of Digital, TResult)) As TResult

    Public MustOverride Sub Match(ByVal air As Action(Of Air), ByVal click As Action(Of Click), ByVal digital As Action(Of Digital))

    ''' <summary>
    ''' Every property is a value, so a member-wise copy is independent of the original.
    ''' </summary>
    Public Function Clone() As ParameterInfo
        Return DirectCast(MemberwiseClone(), ParameterInfo)
    End Function

    ''' <summary>
    ''' A validation message, empty when the data is valid.
    ''' </summary>
    Public Overridable ReadOnly Property [Error] As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Pneumatic tool: five timers, four thresholds and the counting settings (18 bytes on the
    ''' wire, see AirMapper).
    ''' </summary>
    Public NotInheritable Class Air
        Inherits ParameterInfo

        Public Property TimerMin As UInt16
        Public Property TimerMax As UInt16
        Public Property TimerPulse As UInt16
        Public Property TimerBump As UInt16
        Public Property TimerClutch As UInt16
        Public Property Threshold1 As Byte
        Public Property Threshold2 As Byte
        Public Property Threshold3 As Byte
        Public Property Threshold4 As Byte
        Public Property Batch As Byte
        Public Property CountDirection As Byte
        Public Property Total As UInt16

        Public Overrides Function Match(Of TResult)(ByVal air As Func(Of Air, TResult), ByVal click As Func(Of Click, TResult), ByVal digital As Func(Of Digital, TResult)) As TResult
            Return air(Me)
        End Function

        Public Overrides Sub Match(ByVal air As Action(Of Air), ByVal click As Action(Of Click), ByVal digital As Action(Of Digital))
            air(Me)
        End Sub

        Public Overrides ReadOnly Property [Error] As String
            Get
                If TimerMin > TimerMax Then Return "Minimum timer cannot be greater than maximum timer."
                Return String.Empty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Click or battery tool; Kind tells which. A new instance is a click tool.
    ''' </summary>
    Public NotInheritable Class Click
        Inherits ParameterInfo

        Public Property Kind As ToolKind = ToolKind.Click
        Public Property TimerMin As Byte
        Public Property TimerMax As Byte
        Public Property TBC As UInt16
        Public Property TBB As UInt16
        Public Property Batch As Byte

        Public Overrides Function Match(Of TResult)(ByVal air As Func(Of Air, TResult), ByVal click As Func(Of Click, TResult), ByVal digital As Func(Of Digital, TResult)) As TResult
            Return click(Me)
        End Function

        Public Overrides Sub Match(ByVal air As Action(Of Air), ByVal click As Action(Of Click), ByVal digital As Action(Of Digital))
            click(Me)
        End Sub

        Public Overrides ReadOnly Property [Error] As String
            Get
                If TimerMin > TimerMax Then Return "Minimum timer cannot be greater than maximum timer."
                Return String.Empty
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Digital (Exacta) tool with torque and angle limits.
    ''' </summary>
    Public NotInheritable Class Digital
        Inherits ParameterInfo

        Public Property TBC As UInt16
        Public Property TBB As UInt16
        Public Property Batch As Byte
        Public Property Range As ExactaRange
        Public Property Units As ExactaUnit
        Public Property Mode As ExactaMode
        Public Property TorqueDirection As TorqueDirection
        Public Property MinTorque As Single
        Public Property MaxTorque As Single
        Public Property MinAngle As UInt32
        Public Property MaxAngle As UInt32
        Public Property AutoClearTime As Byte
        Public Property HeadLength As Single

        Public Overrides Function Match(Of TResult)(ByVal air As Func(Of Air, TResult), ByVal click As Func(Of Click, TResult), ByVal digital As Func(Of Digital, TResult)) As TResult
            Return digital(Me)
        End Function

        Public Overrides Sub Match(ByVal air As Action(Of Air), ByVal click As Action(Of Click), ByVal digital As Action(Of Digital))
            digital(Me)
        End Sub

        Public Overrides ReadOnly Property [Error] As String
            Get
                If MinTorque > MaxTorque Then Return "Minimum torque cannot be greater than maximum torque."
                If MinAngle > MaxAngle Then Return "Minimum angle cannot be greater than maximum angle."
                Return String.Empty
            End Get
        End Property
    End Class

End Class

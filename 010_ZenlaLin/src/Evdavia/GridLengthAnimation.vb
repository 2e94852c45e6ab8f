' Animates a GridLength, such as a grid row or column size, by moving linearly from the FromValue
' dependency property to the ToValue one as the animation clock advances. The WPF animation system
' calls GetCurrentValue on each tick. That method reads both stored sizes and returns a star-sized
' GridLength, whatever unit the stored values had.
Imports System.Windows
Imports System.Windows.Media.Animation

Namespace Evdavia
    Public Class GridLengthAnimation
        Inherits AnimationTimeline

        ''' <summary>
        ''' Registered under the same names as the CLR wrappers below, which read and write through
        ''' these fields.
        ''' </summary>
        Public Shared ReadOnly FromProperty As DependencyProperty = DependencyProperty.Register("FromValue", GetType(GridLength), GetType(GridLengthAnimation))
        Public Shared ReadOnly ToProperty As DependencyProperty = DependencyProperty.Register("ToValue", GetType(GridLength), GetType(GridLengthAnimation))

        Public Overrides ReadOnly Property TargetPropertyType() As Type
            Get
                Return GetType(GridLength)
            End Get
        End Property

        ''' <summary>
        ''' Freezable cloning needs a fresh instance of this exact type to fill.
        ''' </summary>
        Protected Overrides Function CreateInstanceCore() As System.Windows.Freezable
            Dim result As New GridLengthAnimation()
            Return result
        End Function

        Public Property FromValue() As GridLength
            Get
                Dim retVal = GetValue(FromProperty)
                Return If(retVal Is Nothing, New GridLength(), DirectCast(retVal, GridLength))
            End Get
            Set(ByVal value As GridLength)
                SetValue(FromProperty, value)
            End Set
        End Property

        Public Property ToValue() As GridLength
            Get
                Dim retVal = GetValue(ToProperty)
                Return If(retVal Is Nothing, New GridLength(), DirectCast(retVal, GridLength))
            End Get
            Set(ByVal value As GridLength)
                SetValue(ToProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The default origin and destination arguments are ignored, so only FromValue and ToValue
        ''' set the range.
        ''' </summary>
        Public Overrides Function GetCurrentValue(ByVal defaultOriginValue As Object, ByVal defaultDestinationValue As Object, ByVal animationClock As System.Windows.Media.Animation.AnimationClock) As Object

            ' Only the numeric part of each size is used. With From 3 and To 1 at progress 0.25,
            ' the first branch gives 0.75 × 2 + 1 = 2.5, which is the same as a plain linear step
            ' from 3 toward 1, so both branches move evenly from From to To.
            Dim fromVal As Double = GetValue(FromProperty).Value
            Dim toVal As Double = GetValue(ToProperty).Value

            If fromVal > toVal Then
                Return New GridLength((1 - animationClock.CurrentProgress) * (fromVal - toVal) + toVal, GridUnitType.Star)

            Else
                Return New GridLength(animationClock.CurrentProgress * (toVal - fromVal) + fromVal, GridUnitType.Star)

            End If

        End Function
    End Class

End Namespace

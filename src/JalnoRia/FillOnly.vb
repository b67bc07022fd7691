' Decorator that stretches its child over whatever space it is arranged in while reporting a
' desired size of zero, so the child's content can never make the parent grow. Measuring under an
' infinite constraint skips the child entirely. Arrange measures the child again whenever the
' final size differs from the last constraint used.
Imports System.Windows

Public NotInheritable Class FillOnly
    Inherits Controls.Decorator

    Private measuredFor As Size = Size.Empty

    ''' <summary>
    ''' Left empty so that changes in the child's desired size do not invalidate this decorator's
    ''' measure.
    ''' </summary>
    Protected Overrides Sub OnChildDesiredSizeChanged(child As UIElement)
    End Sub
    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        If Child Is Nothing OrElse Double.IsInfinity(constraint.Height) OrElse Double.IsInfinity(constraint.Width) Then Return New Size()
        Child.Measure(constraint)
        measuredFor = constraint
        Return New Size()
    End Function
    Protected Overrides Function ArrangeOverride(arrangeSize As Size) As Size
        If Child Is Nothing Then Return arrangeSize
        If measuredFor <> arrangeSize Then
            Child.Measure(arrangeSize)
            measuredFor = arrangeSize
        End If
        Child.Arrange(New Rect(arrangeSize))
        Return arrangeSize
    End Function
End Class

Namespace TORTERIO2DEngine.Math
''' <summary>
''' Angle helpers of the 2D engine. Inside TORTERIO2DEngine the name Math means this namespace, so
''' code there writes System.Math for the framework class.
''' </summary>
Public Class Math

    ''' <summary>
    ''' Radians to degrees. Example: PI / 2 gives 90. The value is not reduced to one turn.
    ''' </summary>
    Public Shared Function RadToDegree(ByVal rad As Double) As Double
        Dim ReturnValue As Double = rad * 180.0 / System.Math.PI
        Return ReturnValue
    End Function

End Class
End Namespace

Imports Teigha.Geometry

Namespace TORTERIOTools

''' <summary>
''' Plane vector math on CAD points.
''' </summary>
Public Class mmath

    ''' <summary>
    ''' Rotates pt about center in the XY plane by AngleRad (radians, counter-clockwise). Z is kept.
    ''' Example: center (0,0,0), pt (1,0,0), angle PI/2 gives (0,1,0).
    ''' </summary>
    Public Shared Function RotateVector(ByVal center As Point3d, ByVal pt As Point3d, ByVal AngleRad As Double) As Point3d
        Dim dx As Double = pt.X - center.X
        Dim dy As Double = pt.Y - center.Y
        Dim cosA As Double = System.Math.Cos(AngleRad)
        Dim sinA As Double = System.Math.Sin(AngleRad)
        Dim ReturnValue As New Point3d(center.X + dx * cosA - dy * sinA, center.Y + dx * sinA + dy * cosA, pt.Z)
        Return ReturnValue
    End Function

End Class
End Namespace

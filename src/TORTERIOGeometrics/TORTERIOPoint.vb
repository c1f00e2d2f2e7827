Namespace TORTERIOGeometrics
''' <summary>
''' A point of the graph model. Z holds a height or elevation, Rotation an angle in radians (used for
''' symbol positions). Both stay 0 when not given.
''' </summary>
Public Class TORTERIOPoint

    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property Rotation As Double

    Public Sub New(ByVal tX As Double, ByVal tY As Double)
        Me.New(tX, tY, 0.0, 0.0)
    End Sub

    Public Sub New(ByVal tX As Double, ByVal tY As Double, ByVal tZ As Double)
        Me.New(tX, tY, tZ, 0.0)
    End Sub

    Public Sub New(ByVal tX As Double, ByVal tY As Double, ByVal tZ As Double, ByVal tRotation As Double)
        X = tX
        Y = tY
        Z = tZ
        Rotation = tRotation
    End Sub

    ''' <summary>
    ''' Equal when X, Y and Z match exactly; Rotation is not compared. Two Nothing points are equal,
    ''' Nothing and a point are not.
    ''' </summary>
    Public Shared Operator =(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As Boolean
        If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is p2
        Return p1.X = p2.X AndAlso p1.Y = p2.Y AndAlso p1.Z = p2.Z
    End Operator

    Public Shared Operator <>(ByVal p1 As TORTERIOPoint, ByVal p2 As TORTERIOPoint) As Boolean
        Return Not (p1 = p2)
    End Operator

End Class
End Namespace

Imports Teigha.Geometry

Module TORTERIOMath

    ' Check if the point is in or out of area
    ' 3 - Must be formed by 3d points (Pnt.X ; Pnt.Y)
    Public Function PointInArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean

        Dim dAngles As New Double
        Dim i As Integer
        Dim a(1) As Double

        dAngles = 0.0
        ReDim a(Vertizes.Count - 1)

        ' Get the angle between the tPoint, Current Vertexe and Next Vertexe
        Dim aFirst As Double = TORTERIOMath.AngleFromXAxis(tPoint, Vertizes.Item(0))
        Dim aSum As Double = aFirst
        Dim aSub As Double

        For i = 0 To Vertizes.Count - 1
            ' The last step closes the loop, from the last vertex back to the first.
            If i = Vertizes.Count - 1 Then
                aSub = aFirst - aSum
                a(i) = aSub
            Else
                aSub = aSum
                aSum = AngleFromXAxis(tPoint, Vertizes.Item(i + 1))
                a(i) = aSum - aSub
            End If

            ' normalize -PI -> +PI
            If a(i) <= -Math.PI Then a(i) += (2 * Math.PI)
            If a(i) > Math.PI Then a(i) -= (2 * Math.PI)

            dAngles += a(i)
        Next

        ' Dividing by PI turns one full turn (2*PI) into 2.
        dAngles = dAngles / Math.PI

        ' If I get 2 then the tPoint is inside
        ' If I get 0 then the tPoint is outside
        If Math.Abs(dAngles) < 0.0001 Then Return False
        ' Rounding to 6 places absorbs float drift before the Mod, e.g. 1.9999999 becomes 2.0 and
        ' gives 0. Abs lets clockwise outlines, which sum to -2, count as inside. Odd results,
        ' such as 1, return False.
        If (Math.Abs(Math.Round(dAngles, 6)) Mod 2.0#) < 0.0001 Then Return True
        Return False

    End Function

    ' Check if the point is in or out of area
    ' 3 - Must be formed by 2d points (Pnt.X ; Pnt.Y)
    Public Function PointInArea(ByVal tPoint As Point2d, ByVal Vertizes As List(Of Point2d)) As Boolean

        Dim dAngles As New Double
        Dim i As Integer
        Dim a(1) As Double

        dAngles = 0.0
        ReDim a(Vertizes.Count - 1)

        ' Get the angle between the tPoint, Current Vertexe and Next Vertexe
        Dim aFirst As Double = TORTERIOMath.AngleFromXAxis(tPoint, Vertizes.Item(0))
        Dim aSum As Double = aFirst
        Dim aSub As Double

        For i = 0 To Vertizes.Count - 1
            If i = Vertizes.Count - 1 Then
                aSub = aFirst - aSum
                a(i) = aSub
            Else
                aSub = aSum
                aSum = AngleFromXAxis(tPoint, Vertizes.Item(i + 1))
                a(i) = aSum - aSub
            End If

            ' normalize -PI -> +PI
            If a(i) <= -Math.PI Then a(i) += (2 * Math.PI)
            If a(i) > Math.PI Then a(i) -= (2 * Math.PI)

            dAngles += a(i)
        Next

        dAngles = dAngles / Math.PI

        ' If I get 2 then the tPoint is inside
        ' If I get 0 then the tPoint is outside
        If Math.Abs(dAngles) < 0.0001 Then Return False
        ' Same rounding and Mod rule as the Point3d overload.
        If (Math.Abs(Math.Round(dAngles, 6)) Mod 2.0#) < 0.0001 Then Return True
        Return False

    End Function

    ' Return the Angle between the 2 points using the X axis, in radians.
    Public Function AngleFromXAxis(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double

        ' Coincident points and points straight along +X both return 0.
        Dim dAngle As Double = 0.0
        Dim ang As Double

        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y

        If dx <> 0.0 Then ang = Math.Atan(dy / dx)

        ' The result is always in [0, 2*PI). Example: dx = -1, dy = 1 gives Atan(-1) = -PI/4, plus
        ' PI, so 3*PI/4.
        If dx < 0.0 AndAlso dy > 0.0 Then
            dAngle = ang + Math.PI
        ElseIf dx < 0.0 AndAlso dy < 0.0 Then
            dAngle = ang + Math.PI
        ElseIf dx > 0.0 AndAlso dy < 0.0 Then
            dAngle = ang + 2.0 * Math.PI
        ElseIf dx > 0.0 AndAlso dy > 0.0 Then
            dAngle = ang
        ElseIf dx = 0.0 AndAlso dy > 0.0 Then
            dAngle = 0.5 * Math.PI
        ElseIf dx = 0.0 AndAlso dy < 0.0 Then
            dAngle = 1.5 * Math.PI
        ElseIf dy = 0.0 AndAlso dx < 0.0 Then
            dAngle = Math.PI
        End If

        Return dAngle

    End Function

    ' Return the Angle between the 2 points using the X axis, in radians.
    Public Function AngleFromXAxis(ByVal p1 As Point2d, ByVal p2 As Point2d) As Double

        Dim dAngle As Double = 0.0
        Dim ang As Double

        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y

        If dx <> 0.0 Then ang = Math.Atan(dy / dx)

        If dx < 0.0 AndAlso dy > 0.0 Then
            dAngle = ang + Math.PI
        ElseIf dx < 0.0 AndAlso dy < 0.0 Then
            dAngle = ang + Math.PI
        ElseIf dx > 0.0 AndAlso dy < 0.0 Then
            dAngle = ang + 2.0 * Math.PI
        ElseIf dx > 0.0 AndAlso dy > 0.0 Then
            dAngle = ang
        ElseIf dx = 0.0 AndAlso dy > 0.0 Then
            dAngle = 0.5 * Math.PI
        ElseIf dx = 0.0 AndAlso dy < 0.0 Then
            dAngle = 1.5 * Math.PI
        ElseIf dy = 0.0 AndAlso dx < 0.0 Then
            dAngle = Math.PI
        End If

        Return dAngle

    End Function

    ' Check if the second area is inside the first
    ' 2d - Must be formed by 2d points (Pnt.X ; Pnt.Y)
    Public Function IsCompInArea(ByVal OuterArea As List(Of Point2d), ByVal InnerArea As List(Of Point2d)) As Boolean

        Dim i As Integer
        Dim bRes As Boolean = True

        ' The last inner point is not tested. If an outline repeats its first point at the end,
        ' that point is still tested once.
        For i = 0 To InnerArea.Count - 2
            If Not PointInArea(InnerArea.Item(i), OuterArea) Then
                bRes = False
                Exit For
            End If
        Next

        IsCompInArea = bRes

    End Function

    ' Combines the Inner area into the Outer area
    ' 2d - Must be formed by 2d points (Pnt.X ; Pnt.Y)
    Public Function CombinePolys(ByVal OuterPoly As List(Of Point2d), ByVal InnerPoly As List(Of Point2d)) As List(Of Point2d)

        Dim d As Double = 0
        Dim dMinDist As Double = Double.MaxValue
        Dim io As Integer = -1
        Dim ii As Integer = -1
        Dim i As Integer
        Dim j As Integer
        Dim NPoly As List(Of Point2d)

        ' An empty inner list returns the same OuterPoly list, not a new one.
        If InnerPoly.Count > 0 Then
            For i = 0 To OuterPoly.Count - 1
                For j = 0 To InnerPoly.Count - 1
                    d = TORTERIOMath.GetDist2d(OuterPoly(i), InnerPoly(j))

                    ' Strict < keeps the first closest pair found when distances tie.
                    If d < dMinDist Then
                        dMinDist = d
                        io = i
                        ii = j
                    End If
                Next
            Next

            ' start writting the combined Poly
            ' write the outer poly from outer start to indicated point
            NPoly = New List(Of Point2d)

            ' The vertices at io and ii are each written twice. This forms a zero-width bridge out
            ' to the hole and back. The result has Outer.Count + Inner.Count + 2 points.
            For i = 0 To io
                NPoly.Add(OuterPoly(i))
            Next

            ' write the inner poly from indicated point
            For i = ii To InnerPoly.Count - 1
                NPoly.Add(InnerPoly(i))
            Next

            ' write the inner poly from inner start to indicated point
            For i = 0 To ii
                NPoly.Add(InnerPoly(i))
            Next

            ' write the outer poly from indicated point
            For i = io To OuterPoly.Count - 1
                NPoly.Add(OuterPoly(i))
            Next

            Return NPoly
        Else
            Return OuterPoly
        End If

    End Function

    ' This procedure will find a point according to given data.
    Public Function Polarpoint(ByVal P As Point3d, _
                               ByVal angle As Double, _
                               ByVal distance As Double) As Point3d

        ' Angle is in radians, measured from the X axis. Z is always 0, whatever P.Z is.
        Dim pnt As New Point3d(P.X + (Math.Cos(angle) * distance), _
                                P.Y + (Math.Sin(angle) * distance), _
                                0.0)

        Polarpoint = pnt

    End Function

    ' Get distance between 2 points
    Public Function GetDist2d(ByRef P1 As Point2d, ByRef P2 As Point2d) As Double
        Dim Dist As Double = 0.0
        Dist = Math.Sqrt(Math.Pow(P2.X - P1.X, 2) + Math.Pow(P2.Y - P1.Y, 2))

        Return Dist
    End Function

    ' Get distance between 2 points
    Public Function GetDist2d(ByRef P1 As Point3d, ByRef P2 As Point3d) As Double
        Dim Dist As Double = 0.0
        ' Z is ignored, so this is the distance in plan view.
        Dist = Math.Sqrt(Math.Pow(P2.X - P1.X, 2) + Math.Pow(P2.Y - P1.Y, 2))

        Return Dist
    End Function

    ' Get distance between 2 points
    Public Function GetDist2d(ByRef P1 As System.Drawing.PointF, ByRef P2 As System.Drawing.PointF) As Double
        Dim Dist As Double = 0.0
        Dist = Math.Sqrt(Math.Pow(P2.X - P1.X, 2) + Math.Pow(P2.Y - P1.Y, 2))

        Return Dist
    End Function

    ' Compare the arrays of points
    Public Function CmpArea(ByVal ar1 As List(Of Point2d), ByVal ar2 As List(Of Point2d)) As Boolean

        Dim Res As Boolean = True
        Dim i As Integer = 0
        Dim i2 As Integer = 0
        Dim r As Boolean = False

        ' This only checks that every ar1 point has a match in ar2. Counts and extra ar2 points
        ' are not compared. An empty ar1 gives True.
        For i = 0 To ar1.Count - 1
            r = False
            For i2 = 0 To ar2.Count - 1
                If CmpPoint(ar1(i), ar2(i2)) Then
                    r = True
                End If
            Next
            If Not r Then
                Res = False
                Exit For
            End If
        Next

        Return Res
    End Function

    ' Compare the 2 points
    Public Function CmpPoint(ByRef Pnt1 As Point2d, ByRef Pnt2 As Point2d) As Boolean
        Dim Accur As Double = 0.001

        ' Inclusive box tolerance of 0.001 on each axis, not a radius.
        Return ((Pnt1.X - Accur <= Pnt2.X) AndAlso (Pnt1.X + Accur >= Pnt2.X) AndAlso (Pnt1.Y - Accur <= Pnt2.Y) AndAlso (Pnt1.Y + Accur >= Pnt2.Y))
    End Function
End Module

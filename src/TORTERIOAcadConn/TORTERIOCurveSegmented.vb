Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIOAcadConn

''' <summary>
''' Turns curves into point lists. Straight pieces keep their vertices; arcs (bulged polyline
''' segments, arcs, circles, ellipses) are split into pieces no longer than a segment value.
''' </summary>
Public Class TORTERIOCurveSegmented

    ''' <summary>
    ''' Points along the curve, arcs split into pieces of at most SegValue length. Tol is the
    ''' distance below which two points count as one: a point within Tol of the point before is
    ''' left out, a closed curve does not repeat its start point at the end, and a polyline segment
    ''' whose middle lies within Tol of its chord is straight. Nothing on error.
    ''' Example: a closed polyline (0,0) (10,0) bulge 1 (10,10) (0,10) with SegValue 2 gives the four
    ''' vertices plus 7 points on the half circle between (10,0) and (10,10).
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly(ByVal c As Curve, ByVal SegValue As Double, ByVal Tol As Double) As Point3dCollection
        Return SegmentCurve(c, SegValue, False, True, Tol)
    End Function

    ''' <summary>
    ''' The work of CurveToPoints_SegArcsOnly and TORTERIOAcTools.CurveToPoints. SegStraight also
    ''' splits straight pieces; SkipClosingPoint leaves out the end point of a closed curve when it
    ''' repeats the start point.
    ''' </summary>
    Friend Shared Function SegmentCurve(ByVal c As Curve, ByVal SegValue As Double, ByVal SegStraight As Boolean, ByVal SkipClosingPoint As Boolean, ByVal Tol As Double) As Point3dCollection
        Dim ReturnValue As Point3dCollection = Nothing
        Try
            Dim Pts As New List(Of Point3d)
            Dim IsPoly As Boolean = TypeOf c Is Polyline OrElse TypeOf c Is Polyline2d OrElse TypeOf c Is Polyline3d

            '+++ parameter bounds of the pieces: one piece per polyline segment, else the whole curve
            Dim Pars As New List(Of Double)
            If IsPoly Then
                For i As Integer = 0 To CInt(System.Math.Round(c.EndParam - c.StartParam))
                    Pars.Add(c.StartParam + i)
                Next
            Else
                Pars.Add(c.StartParam)
                Pars.Add(c.EndParam)
            End If

            AddPoint(Pts, c.GetPointAtParameter(Pars(0)), Tol)
            For k As Integer = 0 To Pars.Count - 2
                Dim Par0 As Double = Pars(k)
                Dim Par1 As Double = Pars(k + 1)

                '+++ straight: a line, or a polyline segment whose middle lies on its chord
                Dim Straight As Boolean = TypeOf c Is Line
                If IsPoly Then
                    Straight = DistanceToChord(c.GetPointAtParameter((Par0 + Par1) / 2), c.GetPointAtParameter(Par0), c.GetPointAtParameter(Par1)) <= Tol
                End If

                Dim Count As Integer = 1
                If SegStraight OrElse Not Straight Then Count = PieceCount(c, Par0, Par1, SegValue, Tol)
                ' A whole closed curve (circle, full ellipse) keeps at least 4 pieces, so that a
                ' large segment value still leaves an area and not a line back and forth.
                If Not IsPoly AndAlso IsClosedCurve(c, IsPoly, Tol) Then Count = System.Math.Max(Count, 4)
                For j As Integer = 1 To Count
                    AddPoint(Pts, c.GetPointAtParameter(Par0 + (Par1 - Par0) * j / Count), Tol)
                Next
            Next

            '+++ a closed curve ends at its start point again: leave that copy out
            If SkipClosingPoint AndAlso Pts.Count > 1 AndAlso IsClosedCurve(c, IsPoly, Tol) AndAlso _
               Pts(Pts.Count - 1).DistanceTo(Pts(0)) <= Tol Then
                Pts.RemoveAt(Pts.Count - 1)
            End If

            ReturnValue = New Point3dCollection(Pts.ToArray)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei der Segmentierung einer Kurve", "TORTERIO.TORTERIOAcadConn.TORTERIOCurveSegmented.SegmentCurve", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Number of equal parameter steps from Par0 to Par1 so that no piece is longer than SegValue
    ''' (plus Tol). Equal steps give equal lengths on arcs and circles; on ellipses they do not, so
    ''' the count is raised until the longest piece fits.
    ''' </summary>
    Private Shared Function PieceCount(ByVal c As Curve, ByVal Par0 As Double, ByVal Par1 As Double, ByVal SegValue As Double, ByVal Tol As Double) As Integer
        If SegValue <= 0 Then Throw New ArgumentException("Der Segmentwert muss größer als 0 sein (" & SegValue & ")")
        Dim Dist0 As Double = c.GetDistanceAtParameter(Par0)
        Dim Length As Double = System.Math.Abs(c.GetDistanceAtParameter(Par1) - Dist0)
        Dim ReturnValue As Integer = System.Math.Max(1, CInt(System.Math.Ceiling((Length - Tol) / SegValue)))
        For Tries As Integer = 1 To 10
            Dim Longest As Double = 0
            Dim DistBefore As Double = Dist0
            For j As Integer = 1 To ReturnValue
                Dim Dist As Double = c.GetDistanceAtParameter(Par0 + (Par1 - Par0) * j / ReturnValue)
                Longest = System.Math.Max(Longest, System.Math.Abs(Dist - DistBefore))
                DistBefore = Dist
            Next
            If Longest <= SegValue + Tol Then Exit For
            ReturnValue = System.Math.Max(ReturnValue + 1, CInt(System.Math.Ceiling(ReturnValue * Longest / SegValue)))
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Polylines are closed by their Closed flag only; other curves also when their end point lies
    ''' on their start point (circles, full ellipses).
    ''' </summary>
    Private Shared Function IsClosedCurve(ByVal c As Curve, ByVal IsPoly As Boolean, ByVal Tol As Double) As Boolean
        If c.Closed Then Return True
        If IsPoly Then Return False
        Return c.StartPoint.DistanceTo(c.EndPoint) <= Tol
    End Function

    Private Shared Sub AddPoint(ByVal Pts As List(Of Point3d), ByVal Pt As Point3d, ByVal Tol As Double)
        If Pts.Count = 0 OrElse Pts(Pts.Count - 1).DistanceTo(Pt) > Tol Then Pts.Add(Pt)
    End Sub

    ''' <summary>
    ''' Distance of Pt from the straight piece A-B (from A when A and B coincide).
    ''' </summary>
    Private Shared Function DistanceToChord(ByVal Pt As Point3d, ByVal A As Point3d, ByVal B As Point3d) As Double
        Dim dx As Double = B.X - A.X
        Dim dy As Double = B.Y - A.Y
        Dim dz As Double = B.Z - A.Z
        Dim LenSq As Double = dx * dx + dy * dy + dz * dz
        If LenSq = 0 Then Return Pt.DistanceTo(A)
        Dim t As Double = ((Pt.X - A.X) * dx + (Pt.Y - A.Y) * dy + (Pt.Z - A.Z) * dz) / LenSq
        t = System.Math.Max(0, System.Math.Min(1, t))
        Return Pt.DistanceTo(New Point3d(A.X + t * dx, A.Y + t * dy, A.Z + t * dz))
    End Function

End Class
End Namespace

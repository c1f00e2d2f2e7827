' Stand-in for BricsCAD's .NET API (namespace Teigha.DatabaseServices, part 4): a plain in-memory
' host, not BricsCAD itself. This file: the entities' internal geometry helpers (not API): angles,
' object coordinate systems, arc extents, text boxes and chains of bulged vertices.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Friend NotInheritable Class DbGeom
        Friend Const TwoPi As Double = 2 * System.Math.PI

        ''' <summary>A character's width per text height (times the width factor).</summary>
        Friend Const CharWidth As Double = 0.8

        Friend Shared Function UnitNormal(normal As Vector3d) As Vector3d
            If normal.Length = 0 Then Throw New ArgumentException("eInvalidInput: the normal is a zero vector.", NameOf(normal))
            Return normal.GetNormal()
        End Function

        ''' <summary>Into [0, 2π).</summary>
        Friend Shared Function NormalizeAngle(angle As Double) As Double
            Dim a As Double = angle - TwoPi * System.Math.Floor(angle / TwoPi)
            Return If(a >= TwoPi, 0, a)
        End Function

        ''' <summary>The counter-clockwise sweep, in (0, 2π]; equal angles give 2π.</summary>
        Friend Shared Function Sweep(startAngle As Double, endAngle As Double) As Double
            Dim d As Double = endAngle - startAngle
            If d > 0 AndAlso d <= TwoPi Then Return d
            d = NormalizeAngle(d)
            Return If(d = 0, TwoPi, d)
        End Function

        ''' <summary>The axes of a normal's object coordinate system (arbitrary axis rule: for +Z
        ''' world X and Y, for -Z world -X and Y).</summary>
        Friend Shared Sub OcsAxes(normal As Vector3d, ByRef xAxis As Vector3d, ByRef yAxis As Vector3d)
            Dim nearZ As Boolean = System.Math.Abs(normal.X) < 1.0 / 64 AndAlso System.Math.Abs(normal.Y) < 1.0 / 64
            xAxis = If(nearZ, Vector3d.YAxis, Vector3d.ZAxis).CrossProduct(normal).GetNormal()
            yAxis = normal.CrossProduct(xAxis).GetNormal()
        End Sub

        ''' <summary>The angle of v in the plane of the two axes, in [0, 2π).</summary>
        Friend Shared Function AngleIn(v As Vector3d, xAxis As Vector3d, yAxis As Vector3d) As Double
            Return NormalizeAngle(System.Math.Atan2(v.DotProduct(yAxis), v.DotProduct(xAxis)))
        End Function

        ''' <summary>True when the transform only moves.</summary>
        Friend Shared Function IsDisplacement(transform As Matrix3d) As Boolean
            Return Vector3d.XAxis.TransformBy(transform) = Vector3d.XAxis AndAlso
                   Vector3d.YAxis.TransformBy(transform) = Vector3d.YAxis AndAlso
                   Vector3d.ZAxis.TransformBy(transform) = Vector3d.ZAxis
        End Function

        ''' <summary>True when the transform turns the XY plane over.</summary>
        Friend Shared Function IsMirror(transform As Matrix3d) As Boolean
            Dim x As Vector3d = Vector3d.XAxis.TransformBy(transform)
            Dim y As Vector3d = Vector3d.YAxis.TransformBy(transform)
            Return x.X * y.Y - x.Y * y.X < 0
        End Function

        Friend Shared Function ScaleOf(transform As Matrix3d) As Double
            Return Vector3d.XAxis.TransformBy(transform).Length
        End Function

        ''' <summary>A direction angle (from world X) after the transform, in [0, 2π).</summary>
        Friend Shared Function TransformAngle(angle As Double, transform As Matrix3d) As Double
            Dim v As Vector3d = New Vector3d(System.Math.Cos(angle), System.Math.Sin(angle), 0).TransformBy(transform)
            Return NormalizeAngle(System.Math.Atan2(v.Y, v.X))
        End Function

        Friend Shared Function To2d(point As Point3d) As Point2d
            Return New Point2d(point.X, point.Y)
        End Function

        Friend Shared Function To3d(point As Point2d, z As Double) As Point3d
            Return New Point3d(point.X, point.Y, z)
        End Function

        ''' <summary>Throws when there are no points.</summary>
        Friend Shared Function PointsExtents(points As IEnumerable(Of Point3d)) As Extents3d
            Dim ext As New Extents3d()
            For Each p As Point3d In points
                ext.AddPoint(p)
            Next
            If ext.IsEmpty Then Throw New InvalidOperationException("eInvalidExtents: no points.")
            Return ext
        End Function

        Friend Shared Function Corners(ext As Extents3d) As IEnumerable(Of Point3d)
            Dim a As Point3d = ext.MinPoint
            Dim b As Point3d = ext.MaxPoint
            Return From x In {a.X, b.X} From y In {a.Y, b.Y} From z In {a.Z, b.Z} Select New Point3d(x, y, z)
        End Function

        ''' <summary>The point at angle t on a circle about normal (in its object coordinate system).</summary>
        Friend Shared Function CirclePoint(center As Point3d, normal As Vector3d, radius As Double, t As Double) As Point3d
            Dim xAxis, yAxis As Vector3d
            OcsAxes(normal, xAxis, yAxis)
            Return center + xAxis * (radius * System.Math.Cos(t)) + yAxis * (radius * System.Math.Sin(t))
        End Function

        Friend Shared Function CircleExtents(center As Point3d, normal As Vector3d, radius As Double, t0 As Double, sweep As Double) As Extents3d
            Dim xAxis, yAxis As Vector3d
            OcsAxes(normal, xAxis, yAxis)
            Dim ext As New Extents3d()
            AddArc(ext, center, xAxis * radius, yAxis * radius, t0, sweep)
            Return ext
        End Function

        ''' <summary>Centre, normal and radius of a circle after the transform.</summary>
        Friend Shared Sub TransformCircle(transform As Matrix3d, ByRef center As Point3d, ByRef normal As Vector3d, ByRef radius As Double)
            If Not IsDisplacement(transform) Then
                Dim xAxis, yAxis As Vector3d
                OcsAxes(normal, xAxis, yAxis)
                Dim tx As Vector3d = xAxis.TransformBy(transform)
                normal = UnitNormal(tx.CrossProduct(yAxis.TransformBy(transform)))
                radius *= tx.Length
            End If
            center = center.TransformBy(transform)
        End Sub

        ''' <summary>Grows ext by the arc center + cos t * u + sin t * v, t from t0 over sweep ≥ 0:
        ''' its end points and the points where a coordinate peaks.</summary>
        Friend Shared Sub AddArc(ByRef ext As Extents3d, center As Point3d, u As Vector3d, v As Vector3d, t0 As Double, sweep As Double)
            Dim pointAt As Func(Of Double, Point3d) = Function(t) center + u * System.Math.Cos(t) + v * System.Math.Sin(t)
            ext.AddPoint(pointAt(t0))
            ext.AddPoint(pointAt(t0 + sweep))
            For Each peak As Double In {System.Math.Atan2(v.X, u.X), System.Math.Atan2(v.Y, u.Y), System.Math.Atan2(v.Z, u.Z)}
                For Each candidate As Double In {peak, peak + System.Math.PI}
                    Dim d As Double = NormalizeAngle(candidate - t0)
                    If d <= sweep Then ext.AddPoint(pointAt(t0 + d))
                Next
            Next
        End Sub

        ''' <summary>Where a text sits on its reference point: hx 0 left, 0.5 centre, 1 right of it;
        ''' vy 0 on the baseline, 0.5 middle, 1 top.</summary>
        Friend Shared Sub JustifyFactors(justify As AttachmentPoint, ByRef hx As Double, ByRef vy As Double)
            Select Case justify
                Case AttachmentPoint.TopCenter, AttachmentPoint.MiddleCenter, AttachmentPoint.BottomCenter, AttachmentPoint.BaseCenter, AttachmentPoint.BaseMid
                    hx = 0.5
                Case AttachmentPoint.TopRight, AttachmentPoint.MiddleRight, AttachmentPoint.BottomRight, AttachmentPoint.BaseRight
                    hx = 1
                Case Else
                    hx = 0
            End Select
            Select Case justify
                Case AttachmentPoint.TopLeft, AttachmentPoint.TopCenter, AttachmentPoint.TopRight
                    vy = 1
                Case AttachmentPoint.MiddleLeft, AttachmentPoint.MiddleCenter, AttachmentPoint.MiddleRight, AttachmentPoint.BaseMid
                    vy = 0.5
                Case Else
                    vy = 0
            End Select
        End Sub

        ''' <summary>The box around a width x height rectangle placed on reference by hx / vy and
        ''' turned by rotation about reference.</summary>
        Friend Shared Function TextBox(reference As Point3d, width As Double, height As Double, hx As Double, vy As Double, rotation As Double) As Extents3d
            Dim c As Double = System.Math.Cos(rotation)
            Dim s As Double = System.Math.Sin(rotation)
            Return PointsExtents(From x In {-hx * width, (1 - hx) * width} From y In {-vy * height, (1 - vy) * height}
                                 Select New Point3d(reference.X + x * c - y * s, reference.Y + x * s + y * c, reference.Z))
        End Function

        ''' <summary>The length of a parametric curve from t0 to t1 (chord sums over 128 and 256
        ''' pieces, Richardson extrapolation).</summary>
        Friend Shared Function CurveLength(pointAt As Func(Of Double, Point3d), t0 As Double, t1 As Double) As Double
            Dim chordSum As Func(Of Integer, Double) =
                Function(pieces) Enumerable.Range(1, pieces).Sum(Function(i) pointAt(t0 + (t1 - t0) * (i - 1) / pieces).DistanceTo(pointAt(t0 + (t1 - t0) * i / pieces)))
            Return System.Math.Abs((4 * chordSum(256) - chordSum(128)) / 3)
        End Function

        ''' <summary>Grows ext by a hatch loop curve at the elevation.</summary>
        Friend Shared Sub AddCurve2d(ByRef ext As Extents3d, curve As Curve2d, elevation As Double)
            Dim circular As CircularArc2d = TryCast(curve, CircularArc2d)
            Dim elliptical As EllipticalArc2d = TryCast(curve, EllipticalArc2d)
            If circular IsNot Nothing Then
                Dim r As Vector2d = circular.ReferenceVector * circular.Radius
                Dim perp As Vector2d = If(circular.IsClockWise, New Vector2d(r.Y, -r.X), New Vector2d(-r.Y, r.X))
                AddArc(ext, To3d(circular.Center, elevation), New Vector3d(r.X, r.Y, 0), New Vector3d(perp.X, perp.Y, 0),
                       circular.StartAngle, circular.EndAngle - circular.StartAngle)
            ElseIf elliptical IsNot Nothing Then
                Dim major As Vector2d = elliptical.MajorAxis * elliptical.MajorRadius
                Dim minor As Vector2d = elliptical.MinorAxis * elliptical.MinorRadius
                AddArc(ext, To3d(elliptical.Center, elevation), New Vector3d(major.X, major.Y, 0), New Vector3d(minor.X, minor.Y, 0),
                       elliptical.StartAngle, elliptical.EndAngle - elliptical.StartAngle)
            Else
                ' Lines: their end points; NURBS curves: points sampled densely.
                For Each p As Point2d In curve.GetSamplePoints(If(TypeOf curve Is LineSegment2d, 2, 257))
                    ext.AddPoint(To3d(p, elevation))
                Next
            End If
        End Sub

        ''' <summary>A hatch loop curve copied from a Line, Arc, Circle or Ellipse, running the same way.</summary>
        Friend Shared Function ToCurve2d(boundary As DBObject) As Curve2d
            If TypeOf boundary Is Line Then
                Dim ln As Line = DirectCast(boundary, Line)
                Return New LineSegment2d(To2d(ln.StartPoint), To2d(ln.EndPoint))
            ElseIf TypeOf boundary Is Circle Then
                Dim ci As Circle = DirectCast(boundary, Circle)
                Return New CircularArc2d(To2d(ci.Center), ci.Radius, 0, TwoPi, Vector2d.XAxis, False)
            ElseIf TypeOf boundary Is Arc Then
                Dim ar As Arc = DirectCast(boundary, Arc)
                Dim c As Point2d = To2d(ar.Center)
                Dim startAngle As Double = (To2d(ar.StartPoint) - c).Angle
                Dim endAngle As Double = (To2d(ar.EndPoint) - c).Angle
                If ar.Normal.Z >= 0 Then Return New CircularArc2d(c, ar.Radius, startAngle, endAngle, Vector2d.XAxis, False)
                ' Counter-clockwise about -Z is clockwise seen from above: angles measured clockwise.
                Return New CircularArc2d(c, ar.Radius, -startAngle, -endAngle, Vector2d.XAxis, True)
            ElseIf TypeOf boundary Is Ellipse Then
                Dim el As Ellipse = DirectCast(boundary, Ellipse)
                Return New EllipticalArc2d(To2d(el.Center), New Vector2d(el.MajorAxis.X, el.MajorAxis.Y), New Vector2d(el.MinorAxis.X, el.MinorAxis.Y),
                                           el.MajorAxis.Length, el.MinorAxis.Length, el.StartParam, el.EndParam)
            End If
            Throw New ArgumentException("eInvalidInput: a hatch boundary must be one Polyline, or Lines, Arcs, Circles and Ellipses, not a " & boundary.GetType().Name & ".")
        End Function
    End Class

    ''' <summary>A chain of 2d vertices with bulges (Polyline, Polyline2d, polyline hatch loops):
    ''' segment i runs from vertex i to i + 1 (the last back to 0 when closed); its bulge is the
    ''' tangent of a quarter of its arc angle, positive counter-clockwise.</summary>
    Friend NotInheritable Class BulgeChain
        Friend Shared Function SegmentCount(vertexCount As Integer, closed As Boolean) As Integer
            If vertexCount < 2 Then Return 0
            Return If(closed, vertexCount, vertexCount - 1)
        End Function

        Friend Shared Function PointAt(points As List(Of Point2d), bulges As List(Of Double), closed As Boolean, t As Double) As Point2d
            If points.Count = 0 Then Throw New InvalidOperationException("eDegenerateGeometry: there are no vertices.")
            Dim segments As Integer = SegmentCount(points.Count, closed)
            If segments = 0 Then Return points(0)
            Dim i As Integer = System.Math.Max(0, System.Math.Min(CInt(System.Math.Floor(t)), segments - 1))
            Dim p1 As Point2d = points(i)
            Dim p2 As Point2d = points((i + 1) Mod points.Count)
            Dim f As Double = t - i
            If f <= 0 Then Return p1
            If f >= 1 Then Return p2
            If bulges(i) = 0 OrElse p1 = p2 Then Return p1 + p1.GetVectorTo(p2) * f
            Dim center As Point2d
            Dim radius, startAngle, sweepAngle As Double
            ArcOf(p1, p2, bulges(i), center, radius, startAngle, sweepAngle)
            Dim a As Double = startAngle + f * sweepAngle
            Return New Point2d(center.X + radius * System.Math.Cos(a), center.Y + radius * System.Math.Sin(a))
        End Function

        ''' <summary>The length from the start to parameter t.</summary>
        Friend Shared Function DistanceAt(points As List(Of Point2d), bulges As List(Of Double), closed As Boolean, t As Double) As Double
            Dim sum As Double = 0
            For i As Integer = 0 To SegmentCount(points.Count, closed) - 1
                If t <= i Then Exit For
                Dim p1 As Point2d = points(i)
                Dim p2 As Point2d = points((i + 1) Mod points.Count)
                Dim length As Double = p1.DistanceTo(p2)
                If bulges(i) <> 0 AndAlso length > 0 Then
                    Dim center As Point2d
                    Dim radius, startAngle, sweepAngle As Double
                    ArcOf(p1, p2, bulges(i), center, radius, startAngle, sweepAngle)
                    length = radius * System.Math.Abs(sweepAngle)
                End If
                sum += length * System.Math.Min(1.0, t - i)
            Next
            Return sum
        End Function

        ''' <summary>Never negative; an open chain is closed by a straight segment.</summary>
        Friend Shared Function Area(points As List(Of Point2d), bulges As List(Of Double), closed As Boolean) As Double
            Dim n As Integer = points.Count
            Dim sum As Double = 0
            For i As Integer = 0 To n - 1
                Dim p1 As Point2d = points(i)
                Dim p2 As Point2d = points((i + 1) Mod n)
                sum += (p1.X * p2.Y - p2.X * p1.Y) / 2
                Dim b As Double = If(i = n - 1 AndAlso Not closed, 0.0, bulges(i))
                If b = 0 OrElse p1 = p2 Then Continue For
                Dim center As Point2d
                Dim radius, startAngle, sweepAngle As Double
                ArcOf(p1, p2, b, center, radius, startAngle, sweepAngle)
                Dim theta As Double = System.Math.Abs(sweepAngle)
                sum += System.Math.Sign(b) * radius * radius / 2 * (theta - System.Math.Sin(theta))
            Next
            Return System.Math.Abs(sum)
        End Function

        ''' <summary>Throws when there are no vertices.</summary>
        Friend Shared Function Extents(points As List(Of Point2d), bulges As List(Of Double), closed As Boolean, elevation As Double) As Extents3d
            Dim ext As Extents3d = DbGeom.PointsExtents(points.Select(Function(p) DbGeom.To3d(p, elevation)))
            For i As Integer = 0 To SegmentCount(points.Count, closed) - 1
                Dim p1 As Point2d = points(i)
                Dim p2 As Point2d = points((i + 1) Mod points.Count)
                If bulges(i) = 0 OrElse p1 = p2 Then Continue For
                Dim center As Point2d
                Dim radius, startAngle, sweepAngle As Double
                ArcOf(p1, p2, bulges(i), center, radius, startAngle, sweepAngle)
                If sweepAngle < 0 Then
                    startAngle += sweepAngle
                    sweepAngle = -sweepAngle
                End If
                DbGeom.AddArc(ext, DbGeom.To3d(center, elevation), New Vector3d(radius, 0, 0), New Vector3d(0, radius, 0), startAngle, sweepAngle)
            Next
            Return ext
        End Function

        ''' <summary>Vertices, bulges (turned over by a mirror) and elevation after the transform.</summary>
        Friend Shared Sub Transform(transform As Matrix3d, ByRef points As List(Of Point2d), ByRef bulges As List(Of Double), ByRef elevation As Double)
            Dim z As Double = elevation
            points = points.Select(Function(p) DbGeom.To2d(DbGeom.To3d(p, z).TransformBy(transform))).ToList()
            elevation = New Point3d(0, 0, z).TransformBy(transform).Z
            If DbGeom.IsMirror(transform) Then bulges = bulges.Select(Function(b) -b).ToList()
        End Sub

        ' The arc of a bulged segment (p1 <> p2, bulge <> 0); sweep positive counter-clockwise.
        Private Shared Sub ArcOf(p1 As Point2d, p2 As Point2d, bulge As Double, ByRef center As Point2d, ByRef radius As Double, ByRef startAngle As Double, ByRef sweepAngle As Double)
            Dim chord As Double = p1.DistanceTo(p2)
            Dim dir As Vector2d = p1.GetVectorTo(p2) * (1 / chord)
            Dim mid As New Point2d((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
            center = mid + New Vector2d(-dir.Y, dir.X) * (chord / 2 * (1 - bulge * bulge) / (2 * bulge))
            radius = chord * (1 + bulge * bulge) / (4 * System.Math.Abs(bulge))
            startAngle = System.Math.Atan2(p1.Y - center.Y, p1.X - center.X)
            sweepAngle = 4 * System.Math.Atan(bulge)
        End Sub
    End Class

End Namespace

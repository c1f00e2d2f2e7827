' Stand-in for BricsCAD's .NET API (namespace Teigha.Geometry): a plain in-memory implementation
' of the geometry values and 2d curves that the plug-in uses. It is not BricsCAD's code.
'
' Conventions of this stand-in:
' - Points, vectors, matrices, Scale3d and CoordinateSystem3d are immutable Structures; TransformBy
'   on a point or vector returns the transformed value.
' - `=` and `<>` on points and vectors compare exactly (no tolerance).
' - A default (all-zero) Matrix3d, e.g. `New Matrix3d()`, acts as the identity.
' - Curve2d objects are immutable too; GetTransformedCopy returns a new curve of the same class.
' - Curve2d parameters: LineSegment2d 0..1, CircularArc2d the angle (radians, from the reference
'   vector, in the arc's own turning sense), EllipticalArc2d the parametric angle from the major
'   axis, NurbCurve2d the knot value.
Namespace Teigha.Geometry

    Public Structure Point2d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double

        Public Sub New(x As Double, y As Double)
            mX = x
            mY = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public Function DistanceTo(point As Point2d) As Double
            Return GetVectorTo(point).Length
        End Function

        Public Function GetVectorTo(point As Point2d) As Vector2d
            Return New Vector2d(point.X - mX, point.Y - mY)
        End Function

        Public Function Add(vector As Vector2d) As Point2d
            Return New Point2d(mX + vector.X, mY + vector.Y)
        End Function

        ''' <summary>The point transformed in the XY plane (z = 0, the resulting z is dropped).</summary>
        Public Function TransformBy(transform As Matrix3d) As Point2d
            Dim p As Point3d = New Point3d(mX, mY, 0).TransformBy(transform)
            Return New Point2d(p.X, p.Y)
        End Function

        Public Shared Operator +(point As Point2d, vector As Vector2d) As Point2d
            Return point.Add(vector)
        End Operator

        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator

        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Point3d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double
        Private ReadOnly mZ As Double

        Public Sub New(x As Double, y As Double, z As Double)
            mX = x
            mY = y
            mZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return mZ
            End Get
        End Property

        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function DistanceTo(point As Point3d) As Double
            Return GetVectorTo(point).Length
        End Function

        Public Function GetVectorTo(point As Point3d) As Vector3d
            Return New Vector3d(point.X - mX, point.Y - mY, point.Z - mZ)
        End Function

        Public Function Add(vector As Vector3d) As Point3d
            Return New Point3d(mX + vector.X, mY + vector.Y, mZ + vector.Z)
        End Function

        Public Function TransformBy(transform As Matrix3d) As Point3d
            Return New Point3d(
                transform(0, 0) * mX + transform(0, 1) * mY + transform(0, 2) * mZ + transform(0, 3),
                transform(1, 0) * mX + transform(1, 1) * mY + transform(1, 2) * mZ + transform(1, 3),
                transform(2, 0) * mX + transform(2, 1) * mY + transform(2, 2) * mZ + transform(2, 3))
        End Function

        ''' <summary>The point's coordinates in the plane's own 2d system (origin and axes of the
        ''' plane; for a plane with normal +Z the axes are world X and Y).</summary>
        Public Function Convert2d(plane As Plane) As Point2d
            Dim v As Vector3d = plane.PointOnPlane.GetVectorTo(Me)
            Return New Point2d(v.DotProduct(plane.UAxis), v.DotProduct(plane.VAxis))
        End Function

        Public Shared Operator +(point As Point3d, vector As Vector3d) As Point3d
            Return point.Add(vector)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Vector2d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double

        Public Sub New(x As Double, y As Double)
            mX = x
            mY = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public Shared ReadOnly Property XAxis As Vector2d
            Get
                Return New Vector2d(1, 0)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return System.Math.Sqrt(mX * mX + mY * mY)
            End Get
        End Property

        ''' <summary>Angle from the X axis, counter-clockwise, in [0, 2π).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = System.Math.Atan2(mY, mX)
                If a < 0 Then a += 2 * System.Math.PI
                Return a
            End Get
        End Property

        ''' <summary>The unit vector; a zero vector is returned unchanged.</summary>
        Public Function GetNormal() As Vector2d
            Dim len As Double = Length
            If len = 0 Then Return Me
            Return New Vector2d(mX / len, mY / len)
        End Function

        Public Function DotProduct(vector As Vector2d) As Double
            Return mX * vector.X + mY * vector.Y
        End Function

        ''' <summary>The vector transformed in the XY plane (translation has no effect).</summary>
        Public Function TransformBy(transform As Matrix3d) As Vector2d
            Dim v As Vector3d = New Vector3d(mX, mY, 0).TransformBy(transform)
            Return New Vector2d(v.X, v.Y)
        End Function

        Public Shared Operator *(vector As Vector2d, factor As Double) As Vector2d
            Return New Vector2d(vector.X * factor, vector.Y * factor)
        End Operator
    End Structure

    Public Structure Vector3d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double
        Private ReadOnly mZ As Double

        Public Sub New(x As Double, y As Double, z As Double)
            mX = x
            mY = y
            mZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return mZ
            End Get
        End Property

        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return System.Math.Sqrt(mX * mX + mY * mY + mZ * mZ)
            End Get
        End Property

        ''' <summary>The unit vector; a zero vector is returned unchanged.</summary>
        Public Function GetNormal() As Vector3d
            Dim len As Double = Length
            If len = 0 Then Return Me
            Return New Vector3d(mX / len, mY / len, mZ / len)
        End Function

        Public Function Negate() As Vector3d
            Return New Vector3d(-mX, -mY, -mZ)
        End Function

        Public Function DotProduct(vector As Vector3d) As Double
            Return mX * vector.X + mY * vector.Y + mZ * vector.Z
        End Function

        Public Function CrossProduct(vector As Vector3d) As Vector3d
            Return New Vector3d(mY * vector.Z - mZ * vector.Y,
                                mZ * vector.X - mX * vector.Z,
                                mX * vector.Y - mY * vector.X)
        End Function

        ''' <summary>The vector transformed (only the linear part of the matrix applies).</summary>
        Public Function TransformBy(transform As Matrix3d) As Vector3d
            Return New Vector3d(
                transform(0, 0) * mX + transform(0, 1) * mY + transform(0, 2) * mZ,
                transform(1, 0) * mX + transform(1, 1) * mY + transform(1, 2) * mZ,
                transform(2, 0) * mX + transform(2, 1) * mY + transform(2, 2) * mZ)
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator *(vector As Vector3d, factor As Double) As Vector3d
            Return New Vector3d(vector.X * factor, vector.Y * factor, vector.Z * factor)
        End Operator

        Public Shared Operator =(a As Vector3d, b As Vector3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3d, b As Vector3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>An affine 4x4 transform acting on column vectors: p' = M * (x, y, z, 1).
    ''' The default value (no elements set) is the identity.</summary>
    Public Structure Matrix3d
        ' Row-major, 16 elements; Nothing means identity. Never changed after construction.
        Private ReadOnly mElements As Double()

        Private Sub New(elements As Double())
            mElements = elements
        End Sub

        ''' <summary>The element at (row, column), both 0..3.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Double
            Get
                If row < 0 OrElse row > 3 OrElse column < 0 OrElse column > 3 Then
                    Throw New ArgumentOutOfRangeException(NameOf(row))
                End If
                If mElements Is Nothing Then Return If(row = column, 1.0, 0.0)
                Return mElements(row * 4 + column)
            End Get
        End Property

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(IdentityElements())
            End Get
        End Property

        Private Shared Function IdentityElements() As Double()
            Return New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}
        End Function

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Dim e As Double() = IdentityElements()
            e(3) = vector.X
            e(7) = vector.Y
            e(11) = vector.Z
            Return New Matrix3d(e)
        End Function

        ''' <summary>The inverse transform (Gauss-Jordan elimination with partial pivoting);
        ''' throws for a singular matrix.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    a(r, c) = Me(r, c)
                Next
                a(r, 4 + r) = 1
            Next
            For col As Integer = 0 To 3
                Dim pivot As Integer = col
                For r As Integer = col + 1 To 3
                    If System.Math.Abs(a(r, col)) > System.Math.Abs(a(pivot, col)) Then pivot = r
                Next
                If a(pivot, col) = 0 Then Throw New InvalidOperationException("The matrix is singular and has no inverse.")
                If pivot <> col Then
                    For c As Integer = 0 To 7
                        Dim tmp As Double = a(col, c)
                        a(col, c) = a(pivot, c)
                        a(pivot, c) = tmp
                    Next
                End If
                Dim p As Double = a(col, col)
                If p <> 1 Then
                    For c As Integer = 0 To 7
                        a(col, c) /= p
                    Next
                End If
                For r As Integer = 0 To 3
                    If r <> col AndAlso a(r, col) <> 0 Then
                        Dim f As Double = a(r, col)
                        For c As Integer = 0 To 7
                            a(r, c) -= f * a(col, c)
                        Next
                    End If
                Next
            Next
            Dim e(15) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    e(r * 4 + c) = a(r, 4 + c)
                Next
            Next
            Return New Matrix3d(e)
        End Function
    End Structure

    ''' <summary>A plane through a point with a normal. Its own 2d axes (used by
    ''' Point3d.Convert2d) follow the arbitrary-axis rule, so a +Z normal gives world X and Y.</summary>
    Public Class Plane
        Private ReadOnly mOrigin As Point3d
        Private ReadOnly mNormal As Vector3d
        Private ReadOnly mU As Vector3d
        Private ReadOnly mV As Vector3d

        Public Sub New(origin As Point3d, normal As Vector3d)
            If normal.Length = 0 Then Throw New ArgumentException("The plane normal is a zero vector.", NameOf(normal))
            mOrigin = origin
            mNormal = normal.GetNormal()
            If System.Math.Abs(mNormal.X) < 1.0 / 64 AndAlso System.Math.Abs(mNormal.Y) < 1.0 / 64 Then
                mU = Vector3d.YAxis.CrossProduct(mNormal).GetNormal()
            Else
                mU = Vector3d.ZAxis.CrossProduct(mNormal).GetNormal()
            End If
            mV = mNormal.CrossProduct(mU).GetNormal()
        End Sub

        Public ReadOnly Property PointOnPlane As Point3d
            Get
                Return mOrigin
            End Get
        End Property

        Friend ReadOnly Property UAxis As Vector3d
            Get
                Return mU
            End Get
        End Property

        Friend ReadOnly Property VAxis As Vector3d
            Get
                Return mV
            End Get
        End Property
    End Class

    Public Structure Scale3d
        Private ReadOnly mX As Double
        Private ReadOnly mY As Double
        Private ReadOnly mZ As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            mX = x
            mY = y
            mZ = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return mX
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return mY
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return mZ
            End Get
        End Property
    End Structure

    Public Structure CoordinateSystem3d
        Private ReadOnly mOrigin As Point3d
        Private ReadOnly mXAxis As Vector3d
        Private ReadOnly mYAxis As Vector3d

        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            mOrigin = origin
            mXAxis = xAxis
            mYAxis = yAxis
        End Sub

        Public ReadOnly Property Origin As Point3d
            Get
                Return mOrigin
            End Get
        End Property

        Public ReadOnly Property Xaxis As Vector3d
            Get
                Return mXAxis
            End Get
        End Property

        Public ReadOnly Property Yaxis As Vector3d
            Get
                Return mYAxis
            End Get
        End Property
    End Structure

    ' ---- Collections (ordered lists; New, Add, Count, default Item(index), For Each, Clear ...) ----

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)

        Public Sub New()
        End Sub

        ''' <summary>A new collection holding a copy of the given points.</summary>
        Public Sub New(points As Point3d())
            For Each p As Point3d In points
                Add(p)
            Next
        End Sub
    End Class

    Public Class Point2dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point2d)
    End Class

    Public Class DoubleCollection
        Inherits System.Collections.ObjectModel.Collection(Of Double)
    End Class

    Public Class KnotCollection
        Inherits System.Collections.ObjectModel.Collection(Of Double)
    End Class

    Public Class Curve2dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Curve2d)
    End Class

    ' ---- 2d curves (hatch loop edges) ----

    ''' <summary>A bounded 2d curve over the parameter interval [StartParam, EndParam].</summary>
    Public MustInherit Class Curve2d
        Friend MustOverride ReadOnly Property StartParam As Double
        Friend MustOverride ReadOnly Property EndParam As Double
        Friend MustOverride Function PointAt(param As Double) As Point2d

        ''' <summary>A new curve of the same class, transformed in the XY plane (for
        ''' CircularArc2d and EllipticalArc2d the transform must keep angles, e.g. move, rotate,
        ''' uniform scale, mirror). This curve is left unchanged.</summary>
        Public MustOverride Function GetTransformedCopy(transform As Matrix3d) As Curve2d

        Public ReadOnly Property StartPoint As Point2d
            Get
                Return PointAt(StartParam)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point2d
            Get
                Return PointAt(EndParam)
            End Get
        End Property

        ''' <summary>The parameter of the curve point nearest to point (found numerically: dense
        ''' sampling, then narrowing).</summary>
        Public Overridable Function GetParameterOf(point As Point2d) As Double
            Const samples As Integer = 256
            Dim t0 As Double = StartParam
            Dim t1 As Double = EndParam
            Dim stepSize As Double = (t1 - t0) / samples
            Dim best As Double = t0
            Dim bestDist As Double = Double.MaxValue
            For i As Integer = 0 To samples
                Dim t As Double = If(i = samples, t1, t0 + stepSize * i)
                Dim d As Double = PointAt(t).DistanceTo(point)
                If d < bestDist Then
                    bestDist = d
                    best = t
                End If
            Next
            If bestDist = 0 Then Return best
            Dim lo As Double = System.Math.Max(t0, best - stepSize)
            Dim hi As Double = System.Math.Min(t1, best + stepSize)
            For k As Integer = 1 To 100
                Dim m1 As Double = lo + (hi - lo) / 3
                Dim m2 As Double = hi - (hi - lo) / 3
                If PointAt(m1).DistanceTo(point) <= PointAt(m2).DistanceTo(point) Then
                    hi = m2
                Else
                    lo = m1
                End If
            Next
            Return (lo + hi) / 2
        End Function

        ''' <summary>The arc length between two parameters (always non-negative).</summary>
        Public Overridable Function GetLength(fromParameter As Double, toParameter As Double) As Double
            ' Chord sums over n and 2n pieces, combined by Richardson extrapolation.
            Dim coarse As Double = ChordLength(fromParameter, toParameter, 512)
            Dim fine As Double = ChordLength(fromParameter, toParameter, 1024)
            Return System.Math.Abs((4 * fine - coarse) / 3)
        End Function

        Private Function ChordLength(t0 As Double, t1 As Double, pieces As Integer) As Double
            Dim sum As Double = 0
            Dim prev As Point2d = PointAt(t0)
            For i As Integer = 1 To pieces
                Dim p As Point2d = PointAt(If(i = pieces, t1, t0 + (t1 - t0) * i / pieces))
                sum += prev.DistanceTo(p)
                prev = p
            Next
            Return sum
        End Function

        ''' <summary>numSample points, evenly spaced in parameter from StartPoint to EndPoint (both
        ''' included). One sample gives the start point, zero or fewer an empty array.</summary>
        Public Function GetSamplePoints(numSample As Integer) As Point2d()
            If numSample <= 0 Then Return New Point2d() {}
            If numSample = 1 Then Return New Point2d() {StartPoint}
            Dim t0 As Double = StartParam
            Dim t1 As Double = EndParam
            Dim result(numSample - 1) As Point2d
            For i As Integer = 0 To numSample - 1
                result(i) = PointAt(If(i = numSample - 1, t1, t0 + (t1 - t0) * i / (numSample - 1)))
            Next
            Return result
        End Function

        ''' <summary>True when the curve ends where it starts.</summary>
        Public Overridable Function IsClosed() As Boolean
            Return StartPoint.DistanceTo(EndPoint) <= 0.000000001
        End Function

        ' Shared helper of the two arc classes: brings angle a into [start, start + 2π) and,
        ' for a point beyond the end of an open arc, takes the nearer of start and end.
        Friend Shared Function AngleToParameter(a As Double, startParam As Double, endParam As Double) As Double
            Dim twoPi As Double = 2 * System.Math.PI
            Dim d As Double = a - startParam
            d -= twoPi * System.Math.Floor(d / twoPi)
            If d > twoPi - 0.000000001 Then d = 0
            Dim sweep As Double = endParam - startParam
            If d > sweep + 0.000000001 Then
                If d - sweep <= twoPi - d Then Return endParam Else Return startParam
            End If
            If System.Math.Abs(d - sweep) <= 0.000000001 Then Return endParam
            Return startParam + d
        End Function

        ' Start/end angles of an arc: an end angle not greater than the start is moved up by full
        ' turns (equal angles give a full turn).
        Friend Shared Function NormalizedEndAngle(startAngle As Double, endAngle As Double) As Double
            Dim twoPi As Double = 2 * System.Math.PI
            If endAngle > startAngle Then Return endAngle
            Dim turns As Double = System.Math.Floor((startAngle - endAngle) / twoPi) + 1
            Return endAngle + turns * twoPi
        End Function

        ' Determinant of the XY part of a transform (negative for a mirror).
        Friend Shared Function Determinant2d(transform As Matrix3d) As Double
            Return transform(0, 0) * transform(1, 1) - transform(0, 1) * transform(1, 0)
        End Function
    End Class

    ''' <summary>A straight segment; parameter 0 at the start point, 1 at the end point.</summary>
    Public Class LineSegment2d
        Inherits Curve2d

        Private ReadOnly mStart As Point2d
        Private ReadOnly mEnd As Point2d

        Public Sub New(point1 As Point2d, point2 As Point2d)
            mStart = point1
            mEnd = point2
        End Sub

        Friend Overrides ReadOnly Property StartParam As Double
            Get
                Return 0
            End Get
        End Property

        Friend Overrides ReadOnly Property EndParam As Double
            Get
                Return 1
            End Get
        End Property

        Friend Overrides Function PointAt(param As Double) As Point2d
            If param = 0 Then Return mStart
            If param = 1 Then Return mEnd
            Return mStart + mStart.GetVectorTo(mEnd) * param
        End Function

        Public ReadOnly Property Length As Double
            Get
                Return mStart.DistanceTo(mEnd)
            End Get
        End Property

        Public Overrides Function GetParameterOf(point As Point2d) As Double
            Dim dir As Vector2d = mStart.GetVectorTo(mEnd)
            Dim len2 As Double = dir.DotProduct(dir)
            If len2 = 0 Then Return 0
            Return mStart.GetVectorTo(point).DotProduct(dir) / len2
        End Function

        Public Overrides Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Return System.Math.Abs(toParameter - fromParameter) * Length
        End Function

        Public Overrides Function GetTransformedCopy(transform As Matrix3d) As Curve2d
            Return New LineSegment2d(mStart.TransformBy(transform), mEnd.TransformBy(transform))
        End Function
    End Class

    ''' <summary>A circular arc. Angles (radians) are measured from refVec, counter-clockwise, or
    ''' clockwise when isClockWise is True; the arc runs from StartAngle to EndAngle in that sense.
    ''' An end angle not above the start angle is moved up by full turns.</summary>
    Public Class CircularArc2d
        Inherits Curve2d

        Private ReadOnly mCenter As Point2d
        Private ReadOnly mRadius As Double
        Private ReadOnly mStartAngle As Double
        Private ReadOnly mEndAngle As Double
        Private ReadOnly mRefVec As Vector2d
        Private ReadOnly mClockWise As Boolean

        Public Sub New(center As Point2d, radius As Double, startAngle As Double, endAngle As Double, refVec As Vector2d, isClockWise As Boolean)
            If refVec.Length = 0 Then Throw New ArgumentException("The reference vector is a zero vector.", NameOf(refVec))
            mCenter = center
            mRadius = radius
            mStartAngle = startAngle
            mEndAngle = NormalizedEndAngle(startAngle, endAngle)
            mRefVec = refVec.GetNormal()
            mClockWise = isClockWise
        End Sub

        Public ReadOnly Property Center As Point2d
            Get
                Return mCenter
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return mRadius
            End Get
        End Property

        Public ReadOnly Property StartAngle As Double
            Get
                Return mStartAngle
            End Get
        End Property

        Public ReadOnly Property EndAngle As Double
            Get
                Return mEndAngle
            End Get
        End Property

        Public ReadOnly Property IsClockWise As Boolean
            Get
                Return mClockWise
            End Get
        End Property

        Public ReadOnly Property ReferenceVector As Vector2d
            Get
                Return mRefVec
            End Get
        End Property

        ' The direction of angle π/2: refVec turned by +90° (or -90° when clockwise).
        Private ReadOnly Property PerpVec As Vector2d
            Get
                If mClockWise Then Return New Vector2d(mRefVec.Y, -mRefVec.X)
                Return New Vector2d(-mRefVec.Y, mRefVec.X)
            End Get
        End Property

        Friend Overrides ReadOnly Property StartParam As Double
            Get
                Return mStartAngle
            End Get
        End Property

        Friend Overrides ReadOnly Property EndParam As Double
            Get
                Return mEndAngle
            End Get
        End Property

        Friend Overrides Function PointAt(param As Double) As Point2d
            Return mCenter + mRefVec * (mRadius * System.Math.Cos(param)) + PerpVec * (mRadius * System.Math.Sin(param))
        End Function

        Public Overrides Function GetParameterOf(point As Point2d) As Double
            Dim d As Vector2d = mCenter.GetVectorTo(point)
            Dim a As Double = System.Math.Atan2(d.DotProduct(PerpVec), d.DotProduct(mRefVec))
            Return AngleToParameter(a, mStartAngle, mEndAngle)
        End Function

        Public Overrides Function GetLength(fromParameter As Double, toParameter As Double) As Double
            Return System.Math.Abs(toParameter - fromParameter) * mRadius
        End Function

        Public Overrides Function IsClosed() As Boolean
            Return mEndAngle - mStartAngle >= 2 * System.Math.PI - 0.000000001
        End Function

        Public Overrides Function GetTransformedCopy(transform As Matrix3d) As Curve2d
            Dim refT As Vector2d = mRefVec.TransformBy(transform)
            Dim mirrored As Boolean = Determinant2d(transform) < 0
            Return New CircularArc2d(mCenter.TransformBy(transform), mRadius * refT.Length, mStartAngle, mEndAngle, refT, mClockWise Xor mirrored)
        End Function
    End Class

    ''' <summary>An elliptical arc: point(t) = Center + MajorRadius·cos t·MajorAxis +
    ''' MinorRadius·sin t·MinorAxis, t from StartAngle to EndAngle (radians). An end angle not above
    ''' the start angle is moved up by full turns.</summary>
    Public Class EllipticalArc2d
        Inherits Curve2d

        Private ReadOnly mCenter As Point2d
        Private ReadOnly mMajorAxis As Vector2d
        Private ReadOnly mMinorAxis As Vector2d
        Private ReadOnly mMajorRadius As Double
        Private ReadOnly mMinorRadius As Double
        Private ReadOnly mStartAngle As Double
        Private ReadOnly mEndAngle As Double

        Public Sub New(center As Point2d, majorAxis As Vector2d, minorAxis As Vector2d, majorRadius As Double, minorRadius As Double, startAngle As Double, endAngle As Double)
            If majorAxis.Length = 0 OrElse minorAxis.Length = 0 Then Throw New ArgumentException("An ellipse axis is a zero vector.")
            mCenter = center
            mMajorAxis = majorAxis.GetNormal()
            mMinorAxis = minorAxis.GetNormal()
            mMajorRadius = majorRadius
            mMinorRadius = minorRadius
            mStartAngle = startAngle
            mEndAngle = NormalizedEndAngle(startAngle, endAngle)
        End Sub

        Public ReadOnly Property Center As Point2d
            Get
                Return mCenter
            End Get
        End Property

        ''' <summary>Unit vector along the major axis.</summary>
        Public ReadOnly Property MajorAxis As Vector2d
            Get
                Return mMajorAxis
            End Get
        End Property

        ''' <summary>Unit vector along the minor axis.</summary>
        Public ReadOnly Property MinorAxis As Vector2d
            Get
                Return mMinorAxis
            End Get
        End Property

        Public ReadOnly Property MajorRadius As Double
            Get
                Return mMajorRadius
            End Get
        End Property

        Public ReadOnly Property MinorRadius As Double
            Get
                Return mMinorRadius
            End Get
        End Property

        Public ReadOnly Property StartAngle As Double
            Get
                Return mStartAngle
            End Get
        End Property

        Public ReadOnly Property EndAngle As Double
            Get
                Return mEndAngle
            End Get
        End Property

        Friend Overrides ReadOnly Property StartParam As Double
            Get
                Return mStartAngle
            End Get
        End Property

        Friend Overrides ReadOnly Property EndParam As Double
            Get
                Return mEndAngle
            End Get
        End Property

        Friend Overrides Function PointAt(param As Double) As Point2d
            Return mCenter + mMajorAxis * (mMajorRadius * System.Math.Cos(param)) + mMinorAxis * (mMinorRadius * System.Math.Sin(param))
        End Function

        Public Overrides Function GetParameterOf(point As Point2d) As Double
            If mMajorRadius = 0 OrElse mMinorRadius = 0 Then Return MyBase.GetParameterOf(point)
            Dim d As Vector2d = mCenter.GetVectorTo(point)
            Dim a As Double = System.Math.Atan2(d.DotProduct(mMinorAxis) / mMinorRadius, d.DotProduct(mMajorAxis) / mMajorRadius)
            Return AngleToParameter(a, mStartAngle, mEndAngle)
        End Function

        Public Overrides Function IsClosed() As Boolean
            Return mEndAngle - mStartAngle >= 2 * System.Math.PI - 0.000000001
        End Function

        Public Overrides Function GetTransformedCopy(transform As Matrix3d) As Curve2d
            Dim majT As Vector2d = (mMajorAxis * mMajorRadius).TransformBy(transform)
            Dim minT As Vector2d = (mMinorAxis * mMinorRadius).TransformBy(transform)
            Return New EllipticalArc2d(mCenter.TransformBy(transform), majT, minT, majT.Length, minT.Length, mStartAngle, mEndAngle)
        End Function
    End Class

    ''' <summary>A NURBS curve of the given degree: Knots.Count = NumControlPoints + Degree + 1;
    ''' weights empty (non-rational) or one per control point. The parameter runs from
    ''' knot(Degree) to knot(NumControlPoints). The periodic flag is accepted and not used (the
    ''' knots given are evaluated as they are).</summary>
    Public Class NurbCurve2d
        Inherits Curve2d

        Private ReadOnly mDegree As Integer
        Private ReadOnly mKnots As Double()
        Private ReadOnly mPoints As Point2d()
        Private ReadOnly mWeights As Double()

        Public Sub New(degree As Integer, knots As KnotCollection, controlPoints As Point2dCollection, weights As DoubleCollection, periodic As Boolean)
            ' The periodic argument is ignored here, so the given knots are always evaluated as a
            ' non-periodic curve, unlike the library's NurbCurve2d, which takes the flag into
            ' account.
            Me.New(degree, knots.ToArray(), controlPoints.ToArray(), If(weights Is Nothing, New Double() {}, weights.ToArray()))
        End Sub

        Private Sub New(degree As Integer, knots As Double(), points As Point2d(), weights As Double())
            If degree < 1 Then Throw New ArgumentException("The degree must be at least 1.", NameOf(degree))
            If points.Length < degree + 1 Then Throw New ArgumentException("Too few control points for the degree.", NameOf(points))
            If knots.Length <> points.Length + degree + 1 Then Throw New ArgumentException("The knot count must be the number of control points plus degree plus 1.", NameOf(knots))
            If weights.Length <> 0 AndAlso weights.Length <> points.Length Then Throw New ArgumentException("Give no weights or one weight per control point.", NameOf(weights))
            For i As Integer = 1 To knots.Length - 1
                If knots(i) < knots(i - 1) Then Throw New ArgumentException("The knots must not decrease.", NameOf(knots))
            Next
            If knots(points.Length) <= knots(degree) Then Throw New ArgumentException("The knots give an empty parameter range.", NameOf(knots))
            mDegree = degree
            mKnots = knots
            mPoints = points
            mWeights = weights
        End Sub

        Public ReadOnly Property Degree As Integer
            Get
                Return mDegree
            End Get
        End Property

        Public ReadOnly Property NumControlPoints As Integer
            Get
                Return mPoints.Length
            End Get
        End Property

        Public Function GetControlPointAt(index As Integer) As Point2d
            Return mPoints(index)
        End Function

        ''' <summary>A copy of the knot vector.</summary>
        Public ReadOnly Property Knots As KnotCollection
            Get
                Dim k As New KnotCollection
                For Each v As Double In mKnots
                    k.Add(v)
                Next
                Return k
            End Get
        End Property

        Public ReadOnly Property NumWeights As Integer
            Get
                Return mWeights.Length
            End Get
        End Property

        Public Function GetWeightAt(index As Integer) As Double
            Return mWeights(index)
        End Function

        ''' <summary>True when weights were given.</summary>
        Public ReadOnly Property IsRational As Boolean
            Get
                Return mWeights.Length > 0
            End Get
        End Property

        Friend Overrides ReadOnly Property StartParam As Double
            Get
                Return mKnots(mDegree)
            End Get
        End Property

        Friend Overrides ReadOnly Property EndParam As Double
            Get
                Return mKnots(mPoints.Length)
            End Get
        End Property

        ' De Boor's algorithm in homogeneous coordinates (x·w, y·w, w).
        Friend Overrides Function PointAt(param As Double) As Point2d
            Dim n As Integer = mPoints.Length
            Dim p As Integer = mDegree
            Dim t As Double = System.Math.Min(System.Math.Max(param, StartParam), EndParam)
            ' Knot span k with knot(k) <= t < knot(k+1), p <= k <= n-1; at the end the last
            ' non-empty span.
            Dim k As Integer = n - 1
            If t < EndParam Then
                k = p
                Do While k < n - 1 AndAlso mKnots(k + 1) <= t
                    k += 1
                Loop
            Else
                Do While k > p AndAlso mKnots(k) >= mKnots(k + 1)
                    k -= 1
                Loop
            End If
            Dim hx(p) As Double, hy(p) As Double, hw(p) As Double
            For j As Integer = 0 To p
                Dim idx As Integer = j + k - p
                Dim w As Double = If(mWeights.Length > 0, mWeights(idx), 1.0)
                hx(j) = mPoints(idx).X * w
                hy(j) = mPoints(idx).Y * w
                hw(j) = w
            Next
            For r As Integer = 1 To p
                For j As Integer = p To r Step -1
                    Dim i As Integer = j + k - p
                    Dim denom As Double = mKnots(i + p - r + 1) - mKnots(i)
                    Dim alpha As Double = If(denom = 0, 0.0, (t - mKnots(i)) / denom)
                    hx(j) = (1 - alpha) * hx(j - 1) + alpha * hx(j)
                    hy(j) = (1 - alpha) * hy(j - 1) + alpha * hy(j)
                    hw(j) = (1 - alpha) * hw(j - 1) + alpha * hw(j)
                Next
            Next
            If mWeights.Length = 0 Then Return New Point2d(hx(p), hy(p))
            Return New Point2d(hx(p) / hw(p), hy(p) / hw(p))
        End Function

        Public Overrides Function GetTransformedCopy(transform As Matrix3d) As Curve2d
            Dim pts As Point2d() = mPoints.Select(Function(pt) pt.TransformBy(transform)).ToArray()
            Return New NurbCurve2d(mDegree, CType(mKnots.Clone(), Double()), pts, CType(mWeights.Clone(), Double()))
        End Function
    End Class

End Namespace

' Stand-in for BricsCAD's .NET API (namespace Teigha.DatabaseServices, part 2): a plain in-memory
' host, not BricsCAD itself. This file: the entities with their geometry (extents, TransformBy,
' curve parameters), hatch loops, block references and their attributes.
'
' Choices of this stand-in:
' - Geometry lies in planes parallel to XY; Arc, Circle and Ellipse also take other normals.
'   Transforms should keep shapes (move, rotate, uniform scale, mirror). A pure move changes
'   positions only, so moving and moving back restores every other value exactly.
' - Curve parameters: Line 0..length; Circle, Arc and Ellipse the angle in radians (Ellipse: the
'   parametric angle, point = Center + cos t * MajorAxis + sin t * MinorAxis); Polyline,
'   Polyline2d and Polyline3d the vertex index (segment i from i to i + 1); Spline the knot value.
' - Texts have no glyphs: a text's box is (characters x 0.8 x Height x WidthFactor) wide and Height
'   high, placed by its justification and turned by Rotation. MText lines are 5/3 x TextHeight
'   apart. New texts are 2.5 high.
' - A new entity is on layer "0", colour and line weight ByLayer, visible. An entity joining a
'   drawing that lacks its layer goes to layer "0"; a text without a style gets "Standard".
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public MustInherit Class Entity
        Inherits DBObject

        Private mLayer As String = "0"
        ' Whose layers and styles the entity refers to: its drawing, or for a clone or exploded piece
        ' (in no drawing) that of its source.
        Friend mHomeDb As Database
        Private mColor As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)

        ''' <summary>In a drawing only an existing layer can be set.</summary>
        Public Property Layer As String
            Get
                Return mLayer
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then Throw New ArgumentException("eInvalidInput: no layer name.", NameOf(value))
                If Database IsNot Nothing Then
                    Dim record As SymbolTableRecord = Database.Layers.Find(value)
                    If record Is Nothing Then Throw New ArgumentException("eKeyNotFound: no layer '" & value & "'.", NameOf(value))
                    value = record.Name
                End If
                mLayer = value
            End Set
        End Property

        ''' <summary>The null id when there is no drawing to look the layer up in.</summary>
        Public ReadOnly Property LayerId As ObjectId
            Get
                Dim db As Database = If(Database, mHomeDb)
                Return If(db Is Nothing, New ObjectId(), Database.RecordId(db.Layers, mLayer))
            End Get
        End Property

        Public Property Color As Teigha.Colors.Color
            Get
                Return mColor
            End Get
            Set(value As Teigha.Colors.Color)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                mColor = value
            End Set
        End Property

        ''' <summary>256 ByLayer, 0 ByBlock, 1..255 a colour.</summary>
        Public Property ColorIndex As Integer
            Get
                Return mColor.ColorIndex
            End Get
            Set(value As Integer)
                mColor = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        Public Property LineWeight As LineWeight = Teigha.DatabaseServices.LineWeight.ByLayer
        Public Property Visible As Boolean = True

        ''' <summary>The block holding the entity.</summary>
        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property

        ''' <summary>Throws when the entity has nothing to draw.</summary>
        Public MustOverride ReadOnly Property GeometricExtents As Extents3d

        Public MustOverride Sub TransformBy(transform As Matrix3d)

        ''' <summary>The geometric extents, or Nothing.</summary>
        Public Overrides ReadOnly Property Bounds As Nullable(Of Extents3d)
            Get
                Try
                    Return GeometricExtents
                Catch ex As System.Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Friend Overrides Sub OnAddedToDatabase()
            mHomeDb = Database
            Dim record As SymbolTableRecord = Database.Layers.Find(mLayer)
            mLayer = If(record Is Nothing, "0", record.Name)
        End Sub

        Friend Sub CopyPropertiesFrom(source As Entity)
            mLayer = source.mLayer
            mHomeDb = If(source.Database, source.mHomeDb)
            mColor = source.mColor
            LineWeight = source.LineWeight
            Visible = source.Visible
        End Sub
    End Class

    Public MustInherit Class Curve
        Inherits Entity

        Public MustOverride ReadOnly Property StartParam As Double
        Public MustOverride ReadOnly Property EndParam As Double

        ''' <summary>Throws for a parameter outside StartParam..EndParam.</summary>
        Public MustOverride Function GetPointAtParameter(value As Double) As Point3d

        ''' <summary>The length along the curve from StartParam.</summary>
        Public MustOverride Function GetDistanceAtParameter(value As Double) As Double

        Public Overridable ReadOnly Property StartPoint As Point3d
            Get
                Return GetPointAtParameter(StartParam)
            End Get
        End Property

        Public Overridable ReadOnly Property EndPoint As Point3d
            Get
                Return GetPointAtParameter(EndParam)
            End Get
        End Property

        ''' <summary>Each kind answers it (Polyline also lets it be set).</summary>
        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCurve()
            End Get
        End Property

        Friend MustOverride Function IsClosedCurve() As Boolean

        Protected Sub CheckParameter(value As Double)
            If value < StartParam - 0.000000001 OrElse value > EndParam + 0.000000001 Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "eInvalidInput: parameter outside " & StartParam & ".." & EndParam)
            End If
        End Sub
    End Class

    Public Class Line
        Inherits Curve

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _StartPoint = pointer1
            _EndPoint = pointer2
        End Sub

        ''' <summary>
        ''' Both points are read-only in this stub, unlike BricsCAD's Line, where StartPoint and
        ''' EndPoint can also be set. Only the constructor and TransformBy change them here.
        ''' </summary>
        Public Overrides ReadOnly Property StartPoint As Point3d
        Public Overrides ReadOnly Property EndPoint As Point3d

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return StartPoint.DistanceTo(EndPoint)
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            If value = 0 OrElse EndParam = 0 Then Return StartPoint
            If value = EndParam Then Return EndPoint
            Return StartPoint + StartPoint.GetVectorTo(EndPoint) * (value / EndParam)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return value
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return False
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(StartPoint, EndPoint)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _StartPoint = StartPoint.TransformBy(transform)
            _EndPoint = EndPoint.TransformBy(transform)
        End Sub
    End Class

    Public Class Circle
        Inherits Curve

        Private mNormal As Vector3d

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            _Center = center
            mNormal = DbGeom.UnitNormal(normal)
            _Radius = radius
        End Sub

        ''' <summary>
        ''' Center and Radius are read-only in this stub. In BricsCAD's Circle both can be set, so
        ''' here the only way to change them is TransformBy.
        ''' </summary>
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double
        Public Overrides ReadOnly Property StartParam As Double = 0
        Public Overrides ReadOnly Property EndParam As Double = DbGeom.TwoPi

        ''' <summary>The same point as StartPoint.</summary>
        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return StartPoint
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            Return DbGeom.CirclePoint(Center, mNormal, Radius, value)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return value * Radius
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return True
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return DbGeom.CircleExtents(Center, mNormal, Radius, 0, DbGeom.TwoPi)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            DbGeom.TransformCircle(transform, _Center, mNormal, _Radius)
        End Sub
    End Class

    ''' <summary>Counter-clockwise about Normal from StartAngle to EndAngle (radians in [0, 2π), in the
    ''' arc's own coordinate system: for Normal -Z its X axis is world -X).</summary>
    Public Class Arc
        Inherits Curve

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            _Center = center
            _Normal = DbGeom.UnitNormal(normal)
            _Radius = radius
            _StartAngle = DbGeom.NormalizeAngle(startAngle)
            _EndAngle = DbGeom.NormalizeAngle(endAngle)
        End Sub

        ''' <summary>
        ''' In this stub the centre, radius and angles are fixed once constructed, except through
        ''' TransformBy. BricsCAD's Arc lets Center, Radius, StartAngle and EndAngle be set
        ''' directly.
        ''' </summary>
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Normal As Vector3d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double

        ''' <summary>The sweep, in (0, 2π].</summary>
        Public ReadOnly Property TotalAngle As Double
            Get
                Return DbGeom.Sweep(StartAngle, EndAngle)
            End Get
        End Property

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return StartAngle
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return StartAngle + TotalAngle
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            Return DbGeom.CirclePoint(Center, Normal, Radius, value)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return (value - StartAngle) * Radius
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return False
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return DbGeom.CircleExtents(Center, Normal, Radius, StartAngle, TotalAngle)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim startPt As Point3d = StartPoint.TransformBy(transform)
            Dim endPt As Point3d = EndPoint.TransformBy(transform)
            DbGeom.TransformCircle(transform, _Center, _Normal, _Radius)
            If DbGeom.IsDisplacement(transform) Then Return
            Dim xAxis, yAxis As Vector3d
            DbGeom.OcsAxes(Normal, xAxis, yAxis)
            _StartAngle = DbGeom.AngleIn(Center.GetVectorTo(startPt), xAxis, yAxis)
            _EndAngle = DbGeom.AngleIn(Center.GetVectorTo(endPt), xAxis, yAxis)
        End Sub
    End Class

    ''' <summary>From StartAngle to EndAngle (parametric, radians; a sweep of 0 or 2π is the full
    ''' ellipse).</summary>
    Public Class Ellipse
        Inherits Curve

        Private mNormal As Vector3d
        Private mRadiusRatio As Double

        ''' <summary>
        ''' This stub stores radiusRatio and majorAxis unchecked. BricsCAD's Ellipse rejects a
        ''' radius ratio outside (0, 1] with eInvalidInput.
        ''' </summary>
        Public Sub New(center As Point3d, unitNormal As Vector3d, majorAxis As Vector3d, radiusRatio As Double, startAngle As Double, endAngle As Double)
            _Center = center
            mNormal = DbGeom.UnitNormal(unitNormal)
            _MajorAxis = majorAxis
            mRadiusRatio = radiusRatio
            Me.StartAngle = startAngle
            Me.EndAngle = endAngle
        End Sub

        Public ReadOnly Property Center As Point3d

        ''' <summary>Its length is the major radius.</summary>
        Public ReadOnly Property MajorAxis As Vector3d

        ''' <summary>Normal x MajorAxis, as long as the minor radius.</summary>
        Public ReadOnly Property MinorAxis As Vector3d
            Get
                Return mNormal.CrossProduct(MajorAxis) * mRadiusRatio
            End Get
        End Property

        ''' <summary>
        ''' Here StartAngle and EndAngle are taken as the parametric angles themselves. In
        ''' BricsCAD's Ellipse they are angles measured from the major axis, and StartParam and
        ''' EndParam differ from them unless the radius ratio is 1.
        ''' </summary>
        Public Property StartAngle As Double
        Public Property EndAngle As Double

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return StartAngle
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return StartAngle + DbGeom.Sweep(StartAngle, EndAngle)
            End Get
        End Property

        ''' <summary>For the full ellipse the same point as StartPoint.</summary>
        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return If(IsClosedCurve(), StartPoint, GetPointAtParameter(EndParam))
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            Return PointAt(value)
        End Function

        Private Function PointAt(t As Double) As Point3d
            Return Center + MajorAxis * System.Math.Cos(t) + MinorAxis * System.Math.Sin(t)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return DbGeom.CurveLength(AddressOf PointAt, StartParam, value)
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return System.Math.Abs(DbGeom.Sweep(StartAngle, EndAngle) - DbGeom.TwoPi) < 0.000000001
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As New Extents3d()
                DbGeom.AddArc(ext, Center, MajorAxis, MinorAxis, StartParam, EndParam - StartParam)
                Return ext
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            If Not DbGeom.IsDisplacement(transform) Then
                Dim major As Vector3d = MajorAxis.TransformBy(transform)
                Dim minor As Vector3d = MinorAxis.TransformBy(transform)
                mNormal = DbGeom.UnitNormal(major.CrossProduct(minor))
                mRadiusRatio = If(major.Length = 0, 1, minor.Length / major.Length)
                _MajorAxis = major
            End If
            _Center = Center.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>A NURBS curve; parameters run from knot(degree) to knot(control points).</summary>
    Public Class Spline
        Inherits Curve

        Private ReadOnly mDegree As Integer
        Private ReadOnly mClosed As Boolean
        Private mControlPoints As List(Of Point3d)
        Private ReadOnly mKnots As List(Of Double)
        Private ReadOnly mWeights As List(Of Double)

        ''' <summary>knots: control points + degree + 1 values; weights are used when rational and
        ''' one per control point is given (else all 1). Periodic and tolerances are not used.</summary>
        Public Sub New(degree As Integer, rational As Boolean, closed As Boolean, periodic As Boolean, controlPoints As Point3dCollection, knots As DoubleCollection, weights As DoubleCollection, controlPointTolerance As Double, knotTolerance As Double)
            If controlPoints Is Nothing OrElse knots Is Nothing Then Throw New ArgumentNullException(NameOf(controlPoints))
            If degree < 1 OrElse controlPoints.Count < degree + 1 OrElse knots.Count <> controlPoints.Count + degree + 1 Then
                Throw New ArgumentException("eInvalidInput: a spline needs degree + 1 control points or more and control points + degree + 1 knots.")
            End If
            mDegree = degree
            mClosed = closed
            mControlPoints = controlPoints.ToList()
            mKnots = knots.ToList()
            Dim useWeights As Boolean = rational AndAlso weights IsNot Nothing AndAlso weights.Count = controlPoints.Count
            mWeights = If(useWeights, weights.ToList(), Enumerable.Repeat(1.0, controlPoints.Count).ToList())
        End Sub

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return mKnots(mDegree)
            End Get
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return mKnots(mControlPoints.Count)
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            Return PointAt(value)
        End Function

        ' de Boor's algorithm in homogeneous coordinates.
        Private Function PointAt(t As Double) As Point3d
            Dim p As Integer = mDegree
            t = System.Math.Max(StartParam, System.Math.Min(EndParam, t))
            Dim k As Integer = p
            While k < mControlPoints.Count - 1 AndAlso t >= mKnots(k + 1)
                k += 1
            End While
            Dim d(p) As Vector3d
            Dim w(p) As Double
            For j As Integer = 0 To p
                w(j) = mWeights(j + k - p)
                d(j) = Point3d.Origin.GetVectorTo(mControlPoints(j + k - p)) * w(j)
            Next
            For r As Integer = 1 To p
                For j As Integer = p To r Step -1
                    Dim i As Integer = j + k - p
                    Dim span As Double = mKnots(i + p + 1 - r) - mKnots(i)
                    Dim a As Double = If(span = 0, 0, (t - mKnots(i)) / span)
                    d(j) = d(j - 1) * (1 - a) + d(j) * a
                    w(j) = (1 - a) * w(j - 1) + a * w(j)
                Next
            Next
            Return Point3d.Origin + d(p) * (1 / w(p))
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return DbGeom.CurveLength(AddressOf PointAt, StartParam, value)
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return mClosed
        End Function

        ''' <summary>The box of points sampled densely along the curve.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim samples As Integer = 32 * mControlPoints.Count
                Return DbGeom.PointsExtents(Enumerable.Range(0, samples + 1).Select(Function(i) PointAt(StartParam + (EndParam - StartParam) * i / samples)))
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            mControlPoints = mControlPoints.Select(Function(c) c.TransformBy(transform)).ToList()
        End Sub
    End Class

    ''' <summary>A lightweight polyline: 2d vertices with bulges and widths at one Elevation.</summary>
    Public Class Polyline
        Inherits Curve

        Private mPoints As New List(Of Point2d)
        Private mBulges As New List(Of Double)
        Private mStartWidths As New List(Of Double)
        Private mEndWidths As New List(Of Double)
        Private mElevation As Double

        Public Sub New()
        End Sub

        ''' <summary>Inserts before index (NumberOfVertices appends). bulge: tangent of a quarter of
        ''' the segment's arc angle, positive counter-clockwise.</summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            If index < 0 OrElse index > mPoints.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            mPoints.Insert(index, pt)
            mBulges.Insert(index, bulge)
            mStartWidths.Insert(index, startWidth)
            mEndWidths.Insert(index, endWidth)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return mPoints.Count
            End Get
        End Property

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return mPoints(index)
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return mBulges(index)
        End Function

        Public Function GetStartWidthAt(index As Integer) As Double
            Return mStartWidths(index)
        End Function

        ''' <summary>Throws when the widths vary.</summary>
        Public ReadOnly Property ConstantWidth As Double
            Get
                Dim width As Double = If(mPoints.Count = 0, 0, mStartWidths(0))
                If mStartWidths.Concat(mEndWidths).Any(Function(w) w <> width) Then
                    Throw New InvalidOperationException("eNotApplicable: the polyline has varying widths.")
                End If
                Return width
            End Get
        End Property

        Public Shadows Property Closed As Boolean

        Friend Overrides Function IsClosedCurve() As Boolean
            Return Closed
        End Function

        Public Property Elevation As Double
            Get
                Return mElevation
            End Get
            Set(value As Double)
                mElevation = value
            End Set
        End Property

        ''' <summary>The enclosed area (as if closed), never negative.</summary>
        Public ReadOnly Property Area As Double
            Get
                Return BulgeChain.Area(mPoints, mBulges, Closed)
            End Get
        End Property

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return BulgeChain.SegmentCount(mPoints.Count, IsClosedCurve())
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            Return DbGeom.To3d(BulgeChain.PointAt(mPoints, mBulges, IsClosedCurve(), value), mElevation)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return BulgeChain.DistanceAt(mPoints, mBulges, IsClosedCurve(), value)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return BulgeChain.Extents(mPoints, mBulges, IsClosedCurve(), mElevation)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            BulgeChain.Transform(transform, mPoints, mBulges, mElevation)
            If DbGeom.IsDisplacement(transform) Then Return
            Dim scale As Double = DbGeom.ScaleOf(transform)
            mStartWidths = mStartWidths.Select(Function(w) w * scale).ToList()
            mEndWidths = mEndWidths.Select(Function(w) w * scale).ToList()
        End Sub

        Friend Overrides Sub AfterClone()
            mPoints = New List(Of Point2d)(mPoints)
            mBulges = New List(Of Double)(mBulges)
            mStartWidths = New List(Of Double)(mStartWidths)
            mEndWidths = New List(Of Double)(mEndWidths)
        End Sub
    End Class

    ''' <summary>A 2d polyline: vertices with bulges at one elevation.</summary>
    Public Class Polyline2d
        Inherits Curve

        Private mPoints As List(Of Point2d)
        Private mBulges As List(Of Double)
        Private mElevation As Double
        Private ReadOnly mClosed As Boolean

        ''' <summary>The vertices' Z is not used (elevation is); missing bulges are 0; widths are
        ''' not kept.</summary>
        Public Sub New(type As Poly2dType, vertices As Point3dCollection, elevation As Double, closed As Boolean, startWidth As Double, endWidth As Double, bulges As DoubleCollection)
            mPoints = vertices.Select(Function(v) DbGeom.To2d(v)).ToList()
            mBulges = Enumerable.Range(0, mPoints.Count).Select(Function(i) If(bulges IsNot Nothing AndAlso i < bulges.Count, bulges(i), 0.0)).ToList()
            mElevation = elevation
            mClosed = closed
        End Sub

        Friend Overrides Function IsClosedCurve() As Boolean
            Return mClosed
        End Function

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return BulgeChain.SegmentCount(mPoints.Count, IsClosedCurve())
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            Return DbGeom.To3d(BulgeChain.PointAt(mPoints, mBulges, IsClosedCurve(), value), mElevation)
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Return BulgeChain.DistanceAt(mPoints, mBulges, IsClosedCurve(), value)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return BulgeChain.Extents(mPoints, mBulges, IsClosedCurve(), mElevation)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            BulgeChain.Transform(transform, mPoints, mBulges, mElevation)
        End Sub

        Friend Overrides Sub AfterClone()
            mPoints = New List(Of Point2d)(mPoints)
            mBulges = New List(Of Double)(mBulges)
        End Sub
    End Class

    ''' <summary>Straight segments through 3d vertices.</summary>
    Public Class Polyline3d
        Inherits Curve

        Private mPoints As List(Of Point3d)
        Private ReadOnly mClosed As Boolean

        Public Sub New(type As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            mPoints = vertices.ToList()
            mClosed = closed
        End Sub

        Public Overrides ReadOnly Property StartParam As Double = 0

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return BulgeChain.SegmentCount(mPoints.Count, mClosed)
            End Get
        End Property

        Public Overrides Function GetPointAtParameter(value As Double) As Point3d
            CheckParameter(value)
            If EndParam = 0 Then Return mPoints(0)
            Dim i As Integer = System.Math.Min(CInt(System.Math.Floor(value)), CInt(EndParam) - 1)
            Dim a As Point3d = mPoints(i)
            Dim b As Point3d = mPoints((i + 1) Mod mPoints.Count)
            Return If(value - i = 1, b, a + a.GetVectorTo(b) * (value - i))
        End Function

        Public Overrides Function GetDistanceAtParameter(value As Double) As Double
            CheckParameter(value)
            Dim sum As Double = 0
            For i As Integer = 0 To CInt(EndParam) - 1
                If value <= i Then Exit For
                sum += mPoints(i).DistanceTo(mPoints((i + 1) Mod mPoints.Count)) * System.Math.Min(1.0, value - i)
            Next
            Return sum
        End Function

        Friend Overrides Function IsClosedCurve() As Boolean
            Return mClosed
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return DbGeom.PointsExtents(mPoints)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            mPoints = mPoints.Select(Function(p) p.TransformBy(transform)).ToList()
        End Sub
    End Class

    Public Class DBText
        Inherits Entity

        Private mTextString As String = ""
        Private mAlignmentPoint As Point3d

        Public Sub New()
        End Sub

        Public Property TextString As String
            Get
                Return mTextString
            End Get
            Set(value As String)
                mTextString = If(value, "")
            End Set
        End Property

        ''' <summary>The start of the baseline.</summary>
        Public Property Position As Point3d

        ''' <summary>The point the justification refers to; Position for BaseLeft text.</summary>
        Public Property AlignmentPoint As Point3d
            Get
                Return If(Justify = AttachmentPoint.BaseLeft, Position, mAlignmentPoint)
            End Get
            Set(value As Point3d)
                mAlignmentPoint = value
            End Set
        End Property

        Public Property Height As Double = 2.5
        Public Property WidthFactor As Double = 1

        ''' <summary>Radians, counter-clockwise from world X.</summary>
        Public Property Rotation As Double
        Public Property Justify As AttachmentPoint = AttachmentPoint.BaseLeft
        Public Property IsMirroredInX As Boolean
        Public Property IsMirroredInY As Boolean
        Public Property TextStyleId As ObjectId

        ''' <summary>The text's box (see the file head); throws for an empty text.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If mTextString.Length = 0 Then Throw New InvalidOperationException("eInvalidExtents: the text is empty.")
                Dim hx, vy As Double
                DbGeom.JustifyFactors(Justify, hx, vy)
                Dim onPosition As Boolean = Justify = AttachmentPoint.BaseLeft OrElse Justify = AttachmentPoint.BaseAlign OrElse Justify = AttachmentPoint.BaseFit
                Dim width As Double = mTextString.Length * DbGeom.CharWidth * Height * WidthFactor
                Return DbGeom.TextBox(If(onPosition, Position, mAlignmentPoint), width, Height, hx, vy, Rotation)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            mAlignmentPoint = mAlignmentPoint.TransformBy(transform)
            If DbGeom.IsDisplacement(transform) Then Return
            Height *= New Vector3d(-System.Math.Sin(Rotation), System.Math.Cos(Rotation), 0).TransformBy(transform).Length
            Rotation = DbGeom.TransformAngle(Rotation, transform)
            If DbGeom.IsMirror(transform) Then IsMirroredInX = Not IsMirroredInX
        End Sub

        Friend Overrides Sub OnAddedToDatabase()
            MyBase.OnAddedToDatabase()
            If TextStyleId.IsNull Then TextStyleId = Database.RecordId(Database.TextStyles, "Standard")
        End Sub
    End Class

    ''' <summary>TextString is the default value.</summary>
    Public Class AttributeDefinition
        Inherits DBText

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
            Me.Position = position
            TextString = text
            Me.Tag = tag
            Me.Prompt = prompt
            TextStyleId = style
        End Sub

        Public Property Tag As String = ""
        Public Property Prompt As String = ""
        Public Property Invisible As Boolean
    End Class

    Public Class AttributeReference
        Inherits DBText

        Public Sub New()
        End Sub

        Public Property Tag As String = ""
        Public Property Invisible As Boolean
    End Class

    ''' <summary>Lines of Contents split at "\P" and line breaks; Location is the top left corner.</summary>
    Public Class MText
        Inherits Entity

        Private mContents As String = ""
        ''' <summary>
        ''' The rotation stays private in this stub and changes only through TransformBy. BricsCAD's
        ''' MText exposes it as a settable Rotation property.
        ''' </summary>
        Private mRotation As Double

        Public Sub New()
        End Sub

        Public Property Contents As String
            Get
                Return mContents
            End Get
            Set(value As String)
                mContents = If(value, "")
            End Set
        End Property

        Public Property Location As Point3d
        Public Property TextHeight As Double = 2.5
        Public Property TextStyleId As ObjectId

        Private Function Lines() As String()
            Return mContents.Replace("\P", vbLf).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
        End Function

        ''' <summary>Adds one DBText (in no drawing) per non-empty line, on the line's baseline, with
        ''' this text's height, rotation, style, layer, colour and line weight.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            Dim textLines As String() = Lines()
            For i As Integer = 0 To textLines.Length - 1
                If textLines(i).Length = 0 Then Continue For
                Dim piece As New DBText() With {.TextString = textLines(i), .Height = TextHeight, .Rotation = mRotation, .TextStyleId = TextStyleId}
                piece.CopyPropertiesFrom(Me)
                Dim down As Double = TextHeight * (1 + i * 5 / 3)
                piece.Position = Location + New Vector3d(down * System.Math.Sin(mRotation), -down * System.Math.Cos(mRotation), 0)
                entitySet.Add(piece)
            Next
        End Sub

        ''' <summary>The box of all lines; throws when there is no text.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim textLines As String() = Lines()
                Dim longest As Integer = textLines.Max(Function(l) l.Length)
                If longest = 0 Then Throw New InvalidOperationException("eInvalidExtents: the text is empty.")
                Dim height As Double = TextHeight * (1 + (textLines.Length - 1) * 5 / 3)
                Return DbGeom.TextBox(Location, longest * DbGeom.CharWidth * TextHeight, height, 0, 1, mRotation)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Location = Location.TransformBy(transform)
            If DbGeom.IsDisplacement(transform) Then Return
            mRotation = DbGeom.TransformAngle(mRotation, transform)
            TextHeight *= DbGeom.ScaleOf(transform)
        End Sub

        Friend Overrides Sub OnAddedToDatabase()
            MyBase.OnAddedToDatabase()
            If TextStyleId.IsNull Then TextStyleId = Database.RecordId(Database.TextStyles, "Standard")
        End Sub
    End Class

    ''' <summary>A vertex of a polyline hatch loop with the bulge of the segment after it.</summary>
    Public Class BulgeVertex
        Public Sub New(vertex As Point2d, bulge As Double)
            Me.Vertex = vertex
            Me.Bulge = bulge
        End Sub

        Public Property Vertex As Point2d
        Public Property Bulge As Double
    End Class

    Public Class BulgeVertexCollection
        Inherits System.Collections.ObjectModel.Collection(Of BulgeVertex)
    End Class

    ''' <summary>A closed hatch boundary: a polyline loop (LoopType has the Polyline flag; vertices
    ''' in Polyline) or a loop of 2d curves (Curves).</summary>
    Public Class HatchLoop
        Public Sub New(loopType As HatchLoopTypes)
            Me.LoopType = loopType
        End Sub

        Public Property LoopType As HatchLoopTypes
        Public ReadOnly Property Polyline As New BulgeVertexCollection()
        Public ReadOnly Property Curves As New Curve2dCollection()

        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return (LoopType And HatchLoopTypes.Polyline) = HatchLoopTypes.Polyline
            End Get
        End Property

        ''' <summary>A copy, transformed unless identity is True (curves are immutable and shared then).</summary>
        Friend Function TransformedCopy(transform As Matrix3d, identity As Boolean) As HatchLoop
            Dim copy As New HatchLoop(LoopType)
            Dim flip As Boolean = Not identity AndAlso DbGeom.IsMirror(transform)
            For Each v As BulgeVertex In Polyline
                copy.Polyline.Add(New BulgeVertex(If(identity, v.Vertex, v.Vertex.TransformBy(transform)), If(flip, -v.Bulge, v.Bulge)))
            Next
            For Each c As Curve2d In Curves
                copy.Curves.Add(If(identity, c, c.GetTransformedCopy(transform)))
            Next
            Return copy
        End Function

        Friend Sub AddToExtents(ByRef ext As Extents3d, elevation As Double)
            If IsPolyline AndAlso Polyline.Count > 0 Then
                ext.AddExtents(BulgeChain.Extents(Polyline.Select(Function(v) v.Vertex).ToList(), Polyline.Select(Function(v) v.Bulge).ToList(), True, elevation))
            ElseIf Not IsPolyline Then
                For Each c As Curve2d In Curves
                    DbGeom.AddCurve2d(ext, c, elevation)
                Next
            End If
        End Sub
    End Class

    ''' <summary>A filled area bounded by its loops (no pattern is kept).</summary>
    Public Class Hatch
        Inherits Entity

        Private mLoops As New List(Of HatchLoop)
        Private mElevation As Double

        Public Sub New()
        End Sub

        Public Property HatchStyle As HatchStyle = Teigha.DatabaseServices.HatchStyle.Normal

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return mLoops.Count
            End Get
        End Property

        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Return mLoops(loopIndex)
        End Function

        Public Sub AppendLoop(hatchLoop As HatchLoop)
            If hatchLoop Is Nothing Then Throw New ArgumentNullException(NameOf(hatchLoop))
            mLoops.Add(hatchLoop)
        End Sub

        ''' <summary>A loop copied from boundary entities (not associated): one Polyline gives a
        ''' polyline loop (loopType plus the Polyline flag) of its vertices and bulges; else each id
        ''' must be a Line, Arc, Circle or Ellipse, giving LineSegment2d, CircularArc2d (a circle is a
        ''' full counter-clockwise arc) and EllipticalArc2d curves.</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, dbObjIds As ObjectIdCollection)
            If dbObjIds Is Nothing OrElse dbObjIds.Count = 0 Then Throw New ArgumentException("eInvalidInput: no boundary objects.", NameOf(dbObjIds))
            Dim pline As Polyline = TryCast(Transaction.Open(dbObjIds(0), False), Polyline)
            If dbObjIds.Count = 1 AndAlso pline IsNot Nothing Then
                Dim polyLoop As New HatchLoop(loopType Or HatchLoopTypes.Polyline)
                For i As Integer = 0 To pline.NumberOfVertices - 1
                    polyLoop.Polyline.Add(New BulgeVertex(pline.GetPoint2dAt(i), pline.GetBulgeAt(i)))
                Next
                mElevation = pline.Elevation
                mLoops.Add(polyLoop)
                Return
            End If
            Dim curveLoop As New HatchLoop(loopType And Not HatchLoopTypes.Polyline)
            For Each boundaryId As ObjectId In dbObjIds
                curveLoop.Curves.Add(DbGeom.ToCurve2d(Transaction.Open(boundaryId, False)))
            Next
            mLoops.Add(curveLoop)
        End Sub

        ''' <summary>The box of all loops; throws for a hatch without loops.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As New Extents3d()
                For Each hatchLoop As HatchLoop In mLoops
                    hatchLoop.AddToExtents(ext, mElevation)
                Next
                If ext.IsEmpty Then Throw New InvalidOperationException("eInvalidExtents: the hatch has no boundary.")
                Return ext
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            mLoops = mLoops.Select(Function(l) l.TransformedCopy(transform, False)).ToList()
            mElevation = New Point3d(0, 0, mElevation).TransformBy(transform).Z
        End Sub

        Friend Overrides Sub AfterClone()
            mLoops = mLoops.Select(Function(l) l.TransformedCopy(Matrix3d.Identity, True)).ToList()
        End Sub
    End Class

    ''' <summary>A filled quadrilateral; corners in DXF order (the outline runs 0, 1, 3, 2).</summary>
    Public Class Solid
        Inherits Entity

        Private mPoints As Point3d()

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d)
            mPoints = {pointer1, pointer2, pointer3, pointer4}
        End Sub

        Public Function GetPointAt(index As Short) As Point3d
            Return mPoints(index)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return DbGeom.PointsExtents(mPoints)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            mPoints = mPoints.Select(Function(p) p.TransformBy(transform)).ToArray()
        End Sub
    End Class

    ''' <summary>A placed image: lower left corner Orientation.Origin, Width and Height in drawing
    ''' units, turned by Rotation (radians) about that corner.</summary>
    Public Class RasterImage
        Inherits Entity

        Public Sub New()
        End Sub

        Public Property Orientation As New CoordinateSystem3d(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis)
        Public Property Width As Double
        Public Property Height As Double
        Public Property Rotation As Double

        ''' <summary>The image file (it need not exist).</summary>
        Public Property Path As String = ""

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return DbGeom.TextBox(Orientation.Origin, Width, Height, 0, 0, Rotation)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim o As CoordinateSystem3d = Orientation
            Orientation = New CoordinateSystem3d(o.Origin.TransformBy(transform), o.Xaxis.TransformBy(transform), o.Yaxis.TransformBy(transform))
            If DbGeom.IsDisplacement(transform) Then Return
            Rotation = DbGeom.TransformAngle(Rotation, transform)
            Width *= DbGeom.ScaleOf(transform)
            Height *= DbGeom.ScaleOf(transform)
        End Sub
    End Class

    ''' <summary>An insert of a block definition at Position, scaled by ScaleFactors about the
    ''' definition's Origin and turned by Rotation (radians) about Z. TransformBy moves its
    ''' attribute references too.</summary>
    Public Class BlockReference
        Inherits Entity

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            _BlockTableRecord = blockTableRecord
            _AttributeCollection = New AttributeCollection(Me)
        End Sub

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1.0)
        Public ReadOnly Property Normal As Vector3d = Vector3d.ZAxis

        ''' <summary>The block definition.</summary>
        Public ReadOnly Property BlockTableRecord As ObjectId
        Public ReadOnly Property AttributeCollection As AttributeCollection

        ''' <summary>The block definition's name.</summary>
        Public ReadOnly Property Name As String
            Get
                Return Definition().Name
            End Get
        End Property

        Private Function Definition() As BlockTableRecord
            Return DirectCast(Transaction.Open(BlockTableRecord, False), BlockTableRecord)
        End Function

        Private Function ToWorld(point As Point3d, origin As Point3d) As Point3d
            Dim x As Double = (point.X - origin.X) * ScaleFactors.X
            Dim y As Double = (point.Y - origin.Y) * ScaleFactors.Y
            Dim c As Double = System.Math.Cos(Rotation)
            Dim s As Double = System.Math.Sin(Rotation)
            Return New Point3d(Position.X + x * c - y * s, Position.Y + x * s + y * c, Position.Z + (point.Z - origin.Z) * ScaleFactors.Z)
        End Function

        ''' <summary>The definition's entities as placed, and the attributes; throws when there is
        ''' nothing to draw.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim btr As BlockTableRecord = Definition()
                ' The definition's boxes are placed corner by corner; attributes are placed already.
                Dim placed As New Extents3d()
                For Each ent As Entity In btr.Entities()
                    Dim part As Extents3d? = ent.Bounds
                    If Not part.HasValue Then Continue For
                    For Each corner As Point3d In DbGeom.Corners(part.Value)
                        placed.AddPoint(ToWorld(corner, btr.Origin))
                    Next
                Next
                For Each att As AttributeReference In AttributeCollection.Items()
                    Dim part As Extents3d? = att.Bounds
                    If part.HasValue Then placed.AddExtents(part.Value)
                Next
                If placed.IsEmpty Then Throw New InvalidOperationException("eInvalidExtents: the block reference draws nothing.")
                Return placed
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            If Not DbGeom.IsDisplacement(transform) Then
                Dim c As Double = System.Math.Cos(Rotation)
                Dim s As Double = System.Math.Sin(Rotation)
                Dim colX As Vector3d = New Vector3d(c * ScaleFactors.X, s * ScaleFactors.X, 0).TransformBy(transform)
                Dim colY As Vector3d = New Vector3d(-s * ScaleFactors.Y, c * ScaleFactors.Y, 0).TransformBy(transform)
                Dim colZ As Vector3d = New Vector3d(0, 0, ScaleFactors.Z).TransformBy(transform)
                ' X stays positive unless the transform turns the block over.
                Dim turnedOver As Boolean = colX.X * colY.Y - colX.Y * colY.X < 0
                Dim xDir As Vector3d = If(turnedOver, colX.Negate(), colX)
                Rotation = DbGeom.NormalizeAngle(System.Math.Atan2(xDir.Y, xDir.X))
                Dim sy As Double = colY.DotProduct(New Vector3d(-System.Math.Sin(Rotation), System.Math.Cos(Rotation), 0))
                ScaleFactors = New Scale3d(If(turnedOver, -colX.Length, colX.Length), sy, If(ScaleFactors.Z < 0, -colZ.Length, colZ.Length))
                _Normal = DbGeom.UnitNormal(Normal.TransformBy(transform))
            End If
            Position = Position.TransformBy(transform)
            For Each att As AttributeReference In AttributeCollection.Items()
                att.TransformBy(transform)
            Next
        End Sub

        Friend Overrides Sub OnErased()
            For Each att As AttributeReference In AttributeCollection.Items()
                att.Erase()
            Next
        End Sub

        ''' <summary>A clone has no attribute references.</summary>
        Friend Overrides Sub AfterClone()
            _AttributeCollection = New AttributeCollection(Me)
        End Sub
    End Class

    ''' <summary>A block reference's attribute references; enumerates their ids (not erased).</summary>
    Public Class AttributeCollection
        Implements IEnumerable

        Private ReadOnly mOwner As BlockReference
        Private ReadOnly mIds As New List(Of ObjectId)

        Friend Sub New(owner As BlockReference)
            mOwner = owner
        End Sub

        ''' <summary>The block reference must be in a drawing; the attribute joins it, owned by the
        ''' reference.</summary>
        Public Function AppendAttribute(attributeReference As AttributeReference) As ObjectId
            If mOwner.Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase: append the block reference to a block first.")
            Dim newId As ObjectId = mOwner.Database.AddObject(attributeReference, mOwner.ObjectId)
            mIds.Add(newId)
            Return newId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mIds.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function

        Friend Function Items() As List(Of AttributeReference)
            Return mIds.Where(Function(i) Not i.IsErased).Select(Function(i) DirectCast(i.mTarget, AttributeReference)).ToList()
        End Function
    End Class

End Namespace

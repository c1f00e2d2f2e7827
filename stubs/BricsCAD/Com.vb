' Stand-in for BricsCAD's .NET API (the COM interop BricscadApp and BricscadDb): a plain in-memory host,
' not BricsCAD itself. Nothing is displayed, so zooms and regens change nothing.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace BricscadApp

    ''' <summary>The COM view of one document.</summary>
    Public Class AcadDocument
        Private ReadOnly mDocument As Document
        Private ReadOnly mUcss As New AcadUCSs()
        Private mActiveUcs As BricscadDb.AcadUCS

        Friend Sub New(doc As Document)
            mDocument = doc
        End Sub

        Public ReadOnly Property Application As AcadApplication
            Get
                Return AcadApplication.Instance
            End Get
        End Property

        ''' <summary>True: a floating viewport of the active layout is active (shared with the Editor).</summary>
        Public Property MSpace As Boolean
            Get
                Return mDocument.InModelSpace
            End Get
            Set(value As Boolean)
                mDocument.InModelSpace = value
            End Set
        End Property

        Public ReadOnly Property UserCoordinateSystems As AcadUCSs
            Get
                Return mUcss
            End Get
        End Property

        ''' <summary>Nothing until set: the world system is then the active one.</summary>
        Public Property ActiveUCS As BricscadDb.AcadUCS
            Get
                Return mActiveUcs
            End Get
            Set(value As BricscadDb.AcadUCS)
                mActiveUcs = value
            End Set
        End Property

        ''' <summary>The current layout; setting it switches the drawing's current layout.</summary>
        Public Property ActiveLayout As BricscadDb.AcadLayout
            Get
                Dim space As LayoutSpace = HostDrawing.FindLayout(mDocument.Database, mDocument.Database.CurrentLayoutName)
                If space Is Nothing Then Return Nothing
                Return New BricscadDb.AcadLayout(space.Layout)
            End Get
            Set(value As BricscadDb.AcadLayout)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                ' LayoutManager works on the working database: make it this document's for the switch.
                Dim working As Database = HostApplicationServices.WorkingDatabase
                Try
                    HostApplicationServices.WorkingDatabase = mDocument.Database
                    LayoutManager.Current.CurrentLayout = value.Name
                Finally
                    HostApplicationServices.WorkingDatabase = working
                End Try
            End Set
        End Property

        Public Sub Regen(whichViewports As BricscadDb.AcRegenType)
        End Sub

        ''' <summary>
        ''' VIEWCTR: the view centre as Double() {x, y, z}, in the active UCS (world when none is set).
        ''' In a layout with MSpace on it is that of the active floating viewport (the widest one, the first
        ''' of equals), ViewTarget + ViewCenter rotated by -TwistAngle; in paper space that of the layout's
        ''' own viewport. Model has no stored view: the origin. BACKGROUNDPLOT: 0. Others throw.
        ''' </summary>
        Public Function GetVariable(name As String) As Object
            Select Case If(name, "").ToUpperInvariant()
                Case "BACKGROUNDPLOT"
                    Return 0
                Case "VIEWCTR"
                    Return ToUcs(ViewCentre())
                Case Else
                    Throw New ArgumentException("System variable not known to the stand-in: " & name)
            End Select
        End Function

        Private Function ViewCentre() As Point3d
            Dim space As LayoutSpace = HostDrawing.FindLayout(mDocument.Database, mDocument.Database.CurrentLayoutName)
            If space Is Nothing OrElse String.Equals(space.Name, "Model", StringComparison.OrdinalIgnoreCase) Then
                Return Point3d.Origin
            End If
            Dim active As Viewport = Nothing
            Dim paper As Viewport = Nothing
            For Each vp As Viewport In HostDrawing.Viewports(space)
                If vp.Number = 1 Then
                    If paper Is Nothing Then paper = vp
                ElseIf active Is Nothing OrElse vp.Width > active.Width Then
                    active = vp
                End If
            Next
            If MSpace AndAlso active IsNot Nothing Then
                Dim c As Point2d = active.ViewCenter
                Dim a As Double = -active.TwistAngle
                Dim t As Point3d = active.ViewTarget
                Return New Point3d(t.X + c.X * Math.Cos(a) - c.Y * Math.Sin(a),
                                   t.Y + c.X * Math.Sin(a) + c.Y * Math.Cos(a),
                                   t.Z)
            End If
            If paper IsNot Nothing Then Return New Point3d(paper.ViewCenter.X, paper.ViewCenter.Y, 0)
            Return Point3d.Origin
        End Function

        Private Function ToUcs(p As Point3d) As Double()
            Dim ucs As BricscadDb.AcadUCS = mActiveUcs
            If ucs Is Nothing Then Return New Double() {p.X, p.Y, p.Z}
            Dim o As Vector3d = ToVector(ucs.Origin)
            Dim x As Vector3d = ToVector(ucs.XVector).GetNormal()
            Dim y As Vector3d = ToVector(ucs.YVector).GetNormal()
            Dim z As New Vector3d(x.Y * y.Z - x.Z * y.Y, x.Z * y.X - x.X * y.Z, x.X * y.Y - x.Y * y.X)
            Dim d As New Vector3d(p.X - o.X, p.Y - o.Y, p.Z - o.Z)
            Return New Double() {Dot(d, x), Dot(d, y), Dot(d, z)}
        End Function

        Private Shared Function Dot(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Friend Shared Function ToVector(value As Object) As Vector3d
            Dim arr As Double() = CType(value, Double())
            Return New Vector3d(arr(0), arr(1), If(arr.Length > 2, arr(2), 0.0))
        End Function
    End Class

    ''' <summary>The application object: one for all documents.</summary>
    Public Class AcadApplication
        Friend Shared ReadOnly Instance As New AcadApplication()
        Private ReadOnly mPreferences As New AcadPreferences()

        Private Sub New()
        End Sub

        Public ReadOnly Property Preferences As AcadPreferences
            Get
                Return mPreferences
            End Get
        End Property

        ''' <summary>No view is kept, so there is nothing to zoom.</summary>
        Public Sub ZoomExtents()
        End Sub
    End Class

    Public Class AcadPreferences
        Private ReadOnly mDisplay As New AcadPreferencesDisplay()

        Friend Sub New()
        End Sub

        Public ReadOnly Property Display As AcadPreferencesDisplay
            Get
                Return mDisplay
            End Get
        End Property
    End Class

    Public Class AcadPreferencesDisplay
        Friend Sub New()
        End Sub

        ''' <summary>Whether a new layout gets a floating viewport (LayoutManager.CreateLayout).</summary>
        Public Property LayoutCreateViewport As Boolean
            Get
                Return LayoutManager.CreateViewportOnNewLayout
            End Get
            Set(value As Boolean)
                LayoutManager.CreateViewportOnNewLayout = value
            End Set
        End Property
    End Class

    ''' <summary>The named user coordinate systems of a document.</summary>
    Public Class AcadUCSs
        Private ReadOnly mItems As New List(Of BricscadDb.AcadUCS)

        Friend Sub New()
        End Sub

        ''' <summary>By name (case-insensitive) or zero-based index; throws when there is none.</summary>
        Public Function Item(index As Object) As BricscadDb.AcadUCS
            If TypeOf index Is String Then
                For Each ucs As BricscadDb.AcadUCS In mItems
                    If String.Equals(ucs.Name, CStr(index), StringComparison.OrdinalIgnoreCase) Then Return ucs
                Next
                Throw New ArgumentException("No UCS named " & CStr(index))
            End If
            Return mItems(CInt(index))
        End Function

        ''' <summary>origin and the two axis points are Double() {x, y, z}.</summary>
        Public Function Add(origin As Object, xAxisPoint As Object, yAxisPoint As Object, name As String) As BricscadDb.AcadUCS
            Dim o As Vector3d = AcadDocument.ToVector(origin)
            Dim xp As Vector3d = AcadDocument.ToVector(xAxisPoint)
            Dim yp As Vector3d = AcadDocument.ToVector(yAxisPoint)
            Dim ucs As New BricscadDb.AcadUCS(name,
                                              New Double() {o.X, o.Y, o.Z},
                                              New Double() {xp.X - o.X, xp.Y - o.Y, xp.Z - o.Z},
                                              New Double() {yp.X - o.X, yp.Y - o.Y, yp.Z - o.Z})
            mItems.RemoveAll(Function(u) String.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase))
            mItems.Add(ucs)
            Return ucs
        End Function
    End Class

End Namespace

Namespace BricscadDb

    Public Enum AcRegenType
        acAllViewports = 1
    End Enum

    ''' <summary>A named user coordinate system: origin and axis directions as Double() {x, y, z}.</summary>
    Public Class AcadUCS
        Private ReadOnly mName As String
        Private ReadOnly mOrigin As Double()
        Private ReadOnly mXVector As Double()
        Private ReadOnly mYVector As Double()

        Friend Sub New(name As String, origin As Double(), xVector As Double(), yVector As Double())
            mName = name
            mOrigin = origin
            mXVector = xVector
            mYVector = yVector
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Friend ReadOnly Property Origin As Object
            Get
                Return mOrigin.Clone()
            End Get
        End Property

        Friend ReadOnly Property XVector As Object
            Get
                Return mXVector.Clone()
            End Get
        End Property

        Friend ReadOnly Property YVector As Object
            Get
                Return mYVector.Clone()
            End Get
        End Property
    End Class

    ''' <summary>The COM view of a layout (Layout.AcadObject). Its plot style table is kept per layout.</summary>
    Public Class AcadLayout
        Private Shared ReadOnly StyleSheets As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Teigha.DatabaseServices.Layout, String())
        Private ReadOnly mLayout As Teigha.DatabaseServices.Layout

        Public Sub New(layout As Teigha.DatabaseServices.Layout)
            If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
            mLayout = layout
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mLayout.LayoutName
            End Get
        End Property

        ''' <summary>The plot style table (CTB) name; "" until set.</summary>
        Public Property StyleSheet As String
            Get
                Dim held As String() = Nothing
                If StyleSheets.TryGetValue(mLayout, held) Then Return held(0)
                Return ""
            End Get
            Set(value As String)
                StyleSheets.GetValue(mLayout, Function(l) New String() {""})(0) = If(value, "")
            End Set
        End Property
    End Class

End Namespace

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.Tools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' The helpers the jobs rest on: segmenting, selecting, attributes, picking, the settings check,
''' messages, point-in-area and the hatch outlines.
''' </summary>
Public Class AcadConnTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own TestHost, because xUnit makes a new instance of the class for every
    ''' test; Dispose below releases it when the test ends.
    ''' </summary>
    Private ReadOnly Host As New TestHost()

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    ''' <summary>
    ''' Pairs the values into points in order, so Pts(0, 0, 10, 0) gives (0,0) and (10,0). The loop
    ''' stops at Length - 2, so an odd last value is dropped.
    ''' </summary>
    Private Shared Function Pts(ParamArray XY() As Double) As List(Of Point2d)
        Dim ReturnValue As New List(Of Point2d)
        For i As Integer = 0 To XY.Length - 2 Step 2
            ReturnValue.Add(New Point2d(XY(i), XY(i + 1)))
        Next
        Return ReturnValue
    End Function

    <Theory>
    <InlineData(False, 11)>
    <InlineData(True, 23)>
    Public Sub SegmentingKeepsTheVerticesSplitsTheArcAndDoesNotRepeatTheStart(ByVal SegStraight As Boolean, ByVal Expected As Integer)
        Dim Poly As New Polyline()
        For Each P As Point2d In Pts(0, 0, 10, 0, 10, 10, 0, 10)
            ' The bulge of 1 sits only on vertex (10,0), so only the side from (10,0) to (10,10)
            ' is an arc.
            Poly.AddVertexAt(Poly.NumberOfVertices, P, If(P.X = 10 AndAlso P.Y = 0, 1, 0), 0, 0)
        Next
        Poly.Closed = True
        Dim Result As List(Of Point3d) = TORTERIOAcTools.CurveToPoints(Poly, 2, SegStraight, True).ToList()

        Assert.Equal(Expected, Result.Count)
        For Each P As Point2d In Pts(0, 0, 10, 0, 10, 10, 0, 10)
            Assert.Contains(Result, Function(r) r.DistanceTo(New Point3d(P.X, P.Y, 0)) < 0.000001)
        Next
        For i As Integer = 0 To Result.Count - 1
            ' The Mod wraps the last point back to the first, so the closing piece is measured
            ' too.
            Dim Piece As Double = Result(i).DistanceTo(Result((i + 1) Mod Result.Count))
            ' A piece may be at most 2, with a small tolerance. The one exception is a whole
            ' straight side of exactly 10, allowed only when straight sides are not segmented.
            Assert.True(Piece <= 2.001 OrElse (Not SegStraight AndAlso Math.Abs(Piece - 10) < 0.000001), "piece " & i & ": " & Piece)
        Next
    End Sub

    <Theory>
    <InlineData("RKV_RAHMEN", "RAHMEN", False, "", 1)>
    <InlineData("RKV_RAHMEN", "GAS_ARMATUR", False, "", 0)>
    <InlineData("RKV_RAHMEN", "", True, "", 0)>
    <InlineData("GASVENTIL", "", False, "Layout1", 0)>
    <InlineData("GASVENTIL", "", True, "", 3)>
    <InlineData(" ", "", False, "", 0)>
    Public Sub BlocksAreSelectedByNameOnTheLayerAndInTheSpace(ByVal BlockNames As String, ByVal LayerName As String, ByVal ModelSpaceOnly As Boolean, ByVal LayoutName As String, ByVal Expected As Integer)
        ' Expected 0 stands for Nothing: when nothing matches, the selector must return Nothing,
        ' not an empty set. The frame sits in paper space, so the model-space-only row finds
        ' nothing. A blank block name also finds nothing.
        Dim SelSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(Host.Doc.Editor, BlockNames, LayerName, ModelSpaceOnly, False, LayoutName)
        If Expected = 0 Then Assert.Null(SelSet) Else Assert.Equal(Expected, SelSet.Count)
    End Sub

    <Fact>
    Public Sub AttributeValueIsFoundByTagIgnoringCaseAndEmptyForAMissingTag()
        ' Single() also requires exactly one block reference in paper space, namely the frame.
        Dim Frame As BlockReference = Host.Entities(BlockTableRecord.PaperSpace).OfType(Of BlockReference)().Single()
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            ' The tag is passed in lower case, so the match must ignore case.
            Assert.Equal("EG", TORTERIOAcTools.BlockRefGetAttValue(TrAct, Frame.AttributeCollection, "layoutname"))
            Assert.Equal("", TORTERIOAcTools.BlockRefGetAttValue(TrAct, Frame.AttributeCollection, "FEHLT"))
        End Using
    End Sub

    <Theory>
    <InlineData(False, "Teigha.DatabaseServices.Hatch", False)>
    <InlineData(True, "Teigha.DatabaseServices.Hatch", True)>
    <InlineData(True, "Teigha.DatabaseServices.Polyline", False)>
    Public Sub PickGivesTheEntityOnlyWhenItIsOfTheAskedType(ByVal Pick As Boolean, ByVal GeomName As String, ByVal Found As Boolean)
        ' Only when Pick is set is the sample hatch queued as the answer to the pick prompt.
        If Pick Then Host.Doc.Editor.QueuePick(RKVExampleHost.SampleDrawing.HatchId)
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Ent As Entity = TORTERIOAcTools.selectSingle_byGeomName(TrAct, Host.Doc, "", GeomName, OpenMode.ForRead, False)
            ' TypeOf on Nothing is False, so this one check covers both "no pick" and "picked
            ' entity of another type".
            Assert.Equal(Found, TypeOf Ent Is Hatch)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsCheckFailsOnABlankPrinterThroughANewErrorId()
        Assert.True(TORTERIO.RKV.DrareLinSettings.checkSettings())
        ' The last error id is taken before the failing check, so a rise proves a new error
        ' message was added.
        Dim LastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Fehler)
        TORTERIO.My.MySettings.Default.ExportDwf_Printer = "  "
        Assert.False(TORTERIO.RKV.DrareLinSettings.checkSettings())
        Assert.True(TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Fehler) > LastID)
    End Sub

    <Fact>
    Public Sub ErrorIdIgnoresWarningsAndKeepsCountingAfterClear()
        TORTERIOMessaging.MessageAdd("f", "t", Nothing, TORTERIOMessaging.MsgTypes.Fehler)
        Dim LastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Fehler)
        ' A warning must leave the error id unchanged but still raise the id counted over all
        ' types.
        TORTERIOMessaging.MessageAdd("w", "t", Nothing, TORTERIOMessaging.MsgTypes.Warning)
        Assert.Equal(LastID, TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Fehler))
        Assert.True(TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) > LastID)
        ' After Clear, a new error still gets an id above the earlier one, so ids are not
        ' restarted.
        TORTERIOMessaging.Clear()
        TORTERIOMessaging.MessageAdd("f", "t", Nothing, TORTERIOMessaging.MsgTypes.Fehler)
        Assert.True(TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Fehler) > LastID)
    End Sub

    <Fact>
    Public Sub RotationTurnsCounterClockwiseAboutTheCenterAndKeepsZ()
        ' Rotating (12,10,5) by 90 degrees about (10,10) turns the offset (2,0) into (0,2). That
        ' gives (10,12), with Z = 5 from the rotated point kept.
        Dim P As Point3d = mmath.RotateVector(New Point3d(10, 10, 0), New Point3d(12, 10, 5), Math.PI / 2)
        Assert.True(P.DistanceTo(New Point3d(10, 12, 5)) < 0.000001, P.ToString())
    End Sub

    <Theory>
    <InlineData(1, 5, False, True)>
    <InlineData(3, 4, False, False)>
    <InlineData(10, 1, False, False)>
    <InlineData(5, 1, True, True)>
    Public Sub PointInAreaOfAConcaveClosedFrame(ByVal X As Double, ByVal Y As Double, ByVal Clockwise As Boolean, ByVal Inside As Boolean)
        ' A U-shaped frame with a notch from x 2 to 4, open at the top from y 2. The start point
        ' (0,0) is repeated at the end. (1,5) lies in the left arm, (3,4) in the notch, (10,1)
        ' outside, and (5,1) in the bottom bar.
        Dim Frame As List(Of Point2d) = Pts(0, 0, 6, 0, 6, 6, 4, 6, 4, 2, 2, 2, 2, 6, 0, 6, 0, 0)
        If Clockwise Then Frame.Reverse()
        Dim Vertizes As New Point3dCollection(Frame.Select(Function(p) New Point3d(p.X, p.Y, 0)).ToArray())
        Assert.Equal(Inside, TORTERIO.TORTERIOMath.PointInArea(New Point3d(X, Y, 0), Vertizes))
    End Sub

    <Fact>
    Public Sub DoubledOutlineIsDroppedAndTheFirstKept()
        Dim Square As List(Of Point2d) = Pts(0, 0, 10, 0, 10, 10, 0, 10)
        ' The same square, starting at another corner, with one corner 0.0005 off. It must count
        ' as a double.
        Dim Again As List(Of Point2d) = Pts(10, 10.0005, 0, 10, 0, 0, 10, 0)
        Dim Apart As List(Of Point2d) = Pts(20, 0, 30, 0, 30, 10, 20, 10)
        Dim Result = cHatchOutline.CleanPolys(New List(Of List(Of Point2d)) From {Square, Again, Apart})
        Assert.Equal(2, Result.Count)
        ' Assert.Same checks that the first list itself is kept, in its original order, not a
        ' copy.
        Assert.Same(Square, Result(0))
        Assert.Same(Apart, Result(1))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub HatchHoleIsJoinedIntoTheOuterOutline(ByVal HoleIsCircle As Boolean)
        Dim TheHatch As New Hatch()
        ' The round hole is a Default loop built from one full circular arc; the square hole is a
        ' polyline loop.
        Dim Hole As New HatchLoop(If(HoleIsCircle, HatchLoopTypes.Default, HatchLoopTypes.Polyline))
        If HoleIsCircle Then
            Hole.Curves.Add(New CircularArc2d(New Point2d(50, 50), 10, 0, 2 * Math.PI, New Vector2d(1, 0), False))
        Else
            For Each P As Point2d In Pts(40, 40, 60, 40, 60, 60, 40, 60) : Hole.Polyline.Add(New BulgeVertex(P, 0)) : Next
        End If
        TheHatch.AppendLoop(Hole) ' the hole first: the outlines are taken largest first
        Dim Outer As New HatchLoop(HatchLoopTypes.External Or HatchLoopTypes.Polyline)
        For Each P As Point2d In Pts(0, 0, 100, 0, 100, 100, 0, 100) : Outer.Polyline.Add(New BulgeVertex(P, 0)) : Next
        TheHatch.AppendLoop(Outer)

        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            ' Assert.Single requires that the hole comes back joined into one outline, not as an
            ' outline of its own.
            Dim Outline As List(Of Point2d) = Assert.Single(cHatchOutline.GetHatchOutlinesList(TrAct, TheHatch, 40))
            Assert.Equal(10, Outline.Count)
            Assert.Equal(0.0, Outline(0).DistanceTo(New Point2d(0, 0)))
            ' For both hole shapes, 5 of the 10 points must lie within 15 of the hole's centre.
            ' The square hole's corners are about 14.14 from it. The outline must also start at
            ' the outer corner (0,0).
            Assert.Equal(5, Outline.Where(Function(p) p.DistanceTo(New Point2d(50, 50)) < 15).Count())
        End Using
    End Sub

End Class

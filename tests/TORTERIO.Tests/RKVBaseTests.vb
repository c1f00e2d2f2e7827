Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.RKV
Imports TORTERIO.RKVBase

''' <summary>
''' The rules the export rests on: result objects, trades, layouts and their ratings.
''' </summary>
Public Class RKVBaseTests
    Implements IDisposable

    Private ReadOnly Host As New TestHost()
    ''' <summary>
    ''' Gas is trade 1 with a two-level XML layer path and Room is trade 2 with none. Both are
    ''' instance fields, so the theory that rewrites Gas.ExportXmlLayer cannot leak into other
    ''' tests.
    ''' </summary>
    Private ReadOnly Gas As New RKVGewerkItem With {.GewerkID = 1, .ExportXmlLayer = "Versorgung;Gas"}
    Private ReadOnly Room As New RKVGewerkItem With {.GewerkID = 2}

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    ''' <summary>Model space as RKVEXPORT collects it: gas lines and valves, the room hatch.</summary>
    Private Function Collect() As List(Of RKVResultObj)
        ' Objects come in model-space order: block references become points and hatches become
        ' areas, entities on GAS_LEITUNG become Gas lines, and anything else is skipped. Tests
        ' index the result by position, and entities appended during a test come last.
        Dim ReturnValue As New List(Of RKVResultObj)
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            For Each Ent As Entity In Host.Entities(BlockTableRecord.ModelSpace)
                If TypeOf Ent Is BlockReference Then
                    ReturnValue.Add(New RKVResultPoint(TrAct, Ent, Gas))
                ElseIf TypeOf Ent Is Hatch Then
                    ReturnValue.Add(New RKVResultArea(TrAct, Ent, Room))
                ElseIf Ent.Layer = "GAS_LEITUNG" Then
                    ReturnValue.Add(New RKVResultLine(TrAct, Ent, Gas))
                End If
            Next
        End Using
        Return ReturnValue
    End Function

    Private Sub Append(ByVal SpaceName As String, ByVal Ent As Entity, ByVal LayerName As String)
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = TrAct.GetObject(Host.Doc.Database.BlockTableId, OpenMode.ForRead)
            CType(TrAct.GetObject(Blocks(SpaceName), OpenMode.ForWrite), BlockTableRecord).AppendEntity(Ent)
            ' The layer is set after AppendEntity, and the commit makes the entity visible to the
            ' later transactions in Collect.
            Ent.Layer = LayerName
            TrAct.Commit()
        End Using
    End Sub

    Private Shared Function Polyline(ParamArray Pnts() As Double) As Polyline
        Dim ReturnValue As New Polyline()
        ' Arguments are flat x,y pairs, and i \ 2 is the vertex index, so (0,0, 50,0) gives vertex
        ' 0 at (0,0) and vertex 1 at (50,0).
        For i As Integer = 0 To Pnts.Length - 1 Step 2
            ReturnValue.AddVertexAt(i \ 2, New Point2d(Pnts(i), Pnts(i + 1)), 0, 0, 0)
        Next
        Return ReturnValue
    End Function

    Private Shared Function XY(ByVal Pnts As IEnumerable(Of Point3d)) As String()
        ' Invariant culture with up to three decimals, so -88.5 prints as "-88.5" and 60 as "60"
        ' whatever the machine's locale.
        Return Pnts.Select(Function(p) String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.###},{1:0.###}", p.X, p.Y)).ToArray()
    End Function

    <Fact>
    Public Sub FilteredObjsAreTheTradesOwnAndWithOnlyRatedThoseOnALayout()
        Dim Objs As List(Of RKVResultObj) = Collect()
        ' The first valve gets a layout rated 100 and the second an empty list; the rest keep
        ' Nothing.
        Objs(1).Layouts = New SortedList(Of String, TORTERIOLayoutBewert) From {{"Layout1", New TORTERIOLayoutBewert("Layout1", 100, "")}}
        Objs(2).Layouts = New SortedList(Of String, TORTERIOLayoutBewert)

        ' Without the rating filter, Gas owns the line and three valves, which are the first four
        ' objects. With it, only the valve that has a layout remains, so both an empty list and
        ' Nothing exclude an object.
        Assert.Equal(Objs.Take(4), RKVResultObj.getFilteredObjs(Objs, Gas, False))
        Assert.Equal({Objs(1)}, RKVResultObj.getFilteredObjs(Objs, Gas, True))
        Assert.Equal({Objs(4)}, RKVResultObj.getFilteredObjs(Objs, Room, False))
        ' A Nothing input list gives an empty result, not an exception.
        Assert.Empty(RKVResultObj.getFilteredObjs(Nothing, Gas, False))
    End Sub

    <Theory>
    <InlineData("Versorgung;Gas", False, "Gas")>
    <InlineData("Versorgung;Gas", True, "Gas_1")>
    <InlineData(Nothing, True, "_1")>
    Public Sub XmlLayerKeyIsTheLastLevelWithTheIdWhenAsked(ByVal ExportXmlLayer As String, ByVal WithId As Boolean, ByVal Expected As String)
        ' The key is the last ";"-level, "Gas", with "_" and GewerkID appended on request. Nothing
        ' has no level, which leaves just "_1".
        Gas.ExportXmlLayer = ExportXmlLayer
        Assert.Equal(Expected, Gas.getXMLLayerKey(WithId))
    End Sub

    <Theory>
    <InlineData(0.011, True)>
    <InlineData(0.009, False)>
    Public Sub LineIsClosedWhenItsEndsLieWithinTheTolerance(ByVal Tol As Double, ByVal Expected As Boolean)
        ' The polyline ends at (0.01,0), 0.01 from its start, so it counts as closed with
        ' tolerance 0.011 and open with 0.009.
        Append(BlockTableRecord.ModelSpace, Polyline(0, 0, 50, 0, 50, 50, 0.01, 0), "GAS_LEITUNG")
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Assert.Equal(Expected, CType(Collect().Last(), RKVResultLine).isClosed(TrAct, Tol))
        End Using
    End Sub

    <Fact>
    Public Sub AreaPointsAreTheHatchOutline()
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Area As RKVResultObj = Collect().OfType(Of RKVResultArea).Single()
            ' The hatch outline must give its four corners once each, with no repeated closing
            ' point.
            Assert.Equal({"120,60", "160,60", "160,100", "120,100"}, XY(Area.getSegmentedVertizes(TrAct, 5)))
        End Using
    End Sub

    <Fact>
    Public Sub PointAttributesAreNamedByTheirTranslationIgnoringCase()
        Dim Objs As List(Of RKVResultObj) = Collect()
        ' The translation entry "Nummer" is keyed "nr". Tag NR matches it regardless of case,
        ' while TYP has no entry and keeps its own name. Objs(0) is a line, which has no
        ' attributes.
        Dim Trans As New Collection From {{"Nummer", "nr"}}
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Atts As List(Of RKVResultAttItem) = Objs(1).getAttributes(TrAct, Trans)
            Assert.Equal({"NR=Nummer=V1", "TYP=TYP=Kugelhahn"}, Atts.Select(Function(a) a.pNameOrig & "=" & a.pNameTranslated & "=" & a.pValue))
            Assert.Empty(Objs(0).getAttributes(TrAct, Trans))
        End Using
    End Sub

    <Fact>
    Public Sub LayoutRatesTheElementsItsViewportShowsByTheirShare()
        ' This line runs from (0,0) to (400,0) through three vertices. The frame reaches x=300, so
        ' (0,0) and (200,0) lie inside and (400,0) does not: 2 of 3 rounds to 67.
        Append(BlockTableRecord.ModelSpace, Polyline(0, 0, 200, 0, 400, 0), "GAS_LEITUNG")
        Dim Layout As TORTERIOLayout = DrareLin.getDwfLayouts(Host.Doc, "RKV_RAHMEN", "RAHMEN").Single()
        Dim Frame As Point3dCollection = DrareLin.GetViewPEdges(Host.Doc, Layout.objID, True)
        ' The viewport edges form a closed ring of five points, the last repeating the first,
        ' spanning the model window from (-100,-88.5) to (300,188.5).
        Assert.Equal({"-100,-88.5", "300,-88.5", "300,188.5", "-100,188.5", "-100,-88.5"}, XY(Frame))

        Dim Objs As List(Of RKVResultObj) = Collect()
        ' Objects wholly outside the frame, such as the valve at (1000,1000), keep Layouts as
        ' Nothing, which the check below counts as 0.
        MultiLayout.BewerteElemLayout(Host.Doc, Layout, Objs, Frame, New RKVSettings(), "", False)
        '+++ gas line, valves at (20,0), (80,20), (1000,1000), room hatch, the new line with 2 of 3 points inside
        Assert.Equal({100, 100, 100, 0, 100, 67}, Objs.Select(Function(o) If(o.Layouts Is Nothing, 0, o.Layouts("Layout1").Bewertung)))
        ' The DWF name is the drawing name joined with the title block's "EG", placed in the
        ' output folder.
        Assert.Equal(Host.OutputFile("Plan-EG.dwf"), Objs(1).Layouts("Layout1").DWFFullName)
    End Sub

    <Fact>
    Public Sub RatingMirrorsTheDrawingsFolderBelowTheImportPath()
        TORTERIO.My.MySettings.Default.ExportDwfXml_OutputDirectory = Host.OutputFile("Out")
        Dim Layout As TORTERIOLayout = DrareLin.getDwfLayouts(Host.Doc, "RKV_RAHMEN", "RAHMEN").Single()
        Dim Objs As List(Of RKVResultObj) = Collect()
        ' With True and the temp path as import root, the drawing's folder below that root is
        ' mirrored under the output folder. The drawing lies in OutputDir directly below temp, so
        ' only OutputDir's own name is inserted.
        MultiLayout.BewerteElemLayout(Host.Doc, Layout, Objs, DrareLin.GetViewPEdges(Host.Doc, Layout.objID, True), New RKVSettings(), IO.Path.GetTempPath(), True)
        Assert.Equal(IO.Path.Combine(Host.OutputFile("Out") & "\" & IO.Path.GetFileName(Host.OutputDir), "Plan-EG.dwf"), Objs(1).Layouts("Layout1").DWFFullName)
    End Sub

    <Fact>
    Public Sub PlotOfAMissingLayoutFailsAndDropsItsChanges()
        ' Plotting a layout that does not exist returns False, and layer "0" must not be left
        ' switched off afterwards.
        Assert.False(RKVPlot.Plot(Host.Doc, Host.OutputFile("Plan.dwf"), 400, "", "DWF6 ePlot.pc3", "ISO_A3_(420.00_x_297.00_MM)", "NoSuchLayout", False, False))
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Layers As LayerTable = TrAct.GetObject(Host.Doc.Database.LayerTableId, OpenMode.ForRead)
            Assert.False(CType(TrAct.GetObject(Layers("0"), OpenMode.ForRead), LayerTableRecord).IsOff)
        End Using
    End Sub

    Private Function TitleBlock() As BlockReference
        ' Single() requires exactly one block reference in paper space.
        Return Host.Entities(BlockTableRecord.PaperSpace).OfType(Of BlockReference).Single()
    End Function

    Private Sub SetTitleBlock(ByVal LayoutNameAtt As String, ByVal DwfNameAtt As String)
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            For Each AttId As ObjectId In TitleBlock().AttributeCollection
                Dim Att As AttributeReference = TrAct.GetObject(AttId, OpenMode.ForWrite)
                If Att.Tag = "LAYOUTNAME" Then Att.TextString = LayoutNameAtt
                If Att.Tag = "DWFNAME" Then Att.TextString = DwfNameAtt
            Next
            TrAct.Commit()
        End Using
    End Sub

    <Theory>
    <InlineData("----", "", "Plan")>
    <InlineData("~layoutname~", "", "Plan-Layout1")>
    <InlineData("EG", "", "Plan-EG")>
    <InlineData("EG", "Sonder", "Sonder")>
    Public Sub DwfNameFollowsTheTitleBlock(ByVal LayoutNameAtt As String, ByVal DwfNameAtt As String, ByVal Expected As String)
        ' LAYOUTNAME "----" leaves only the drawing name "Plan". "~layoutname~" is replaced by the
        ' layout's name, giving "Plan-Layout1", and any other text is appended after a hyphen. A
        ' non-empty DWFNAME replaces the whole name.
        SetTitleBlock(LayoutNameAtt, DwfNameAtt)
        Dim Layout As TORTERIOLayout = DrareLin.getDwfLayouts(Host.Doc, "RKV_RAHMEN", "RAHMEN").Single()
        Assert.Equal(IO.Path.Combine(Host.OutputDir, Expected & ".dwf"), DrareLin.getDwfFullName(Host.Doc, Layout, Host.OutputDir))
    End Sub

    <Fact>
    Public Sub EveryTitleBlockOnItsLayerMarksItsLayout()
        Dim FrameBlockId As ObjectId = TitleBlock().BlockTableRecord
        LayoutManager.Current.CreateLayout("Layout2")
        ' Layout2's block record "*Paper_Space0" gets a frame on layer RAHMEN, while the second
        ' frame in Layout1 sits on layer "0".
        Append("*Paper_Space0", New BlockReference(Point3d.Origin, FrameBlockId), "RAHMEN")
        Append(BlockTableRecord.PaperSpace, New BlockReference(Point3d.Origin, FrameBlockId), "0")

        ' Filtered by layer RAHMEN, each layout appears once. Without a layer filter all three
        ' title blocks count, so Layout1 appears twice. An empty block name gives Nothing.
        Assert.Equal({"Layout1", "Layout2"}, DrareLin.getDwfLayouts(Host.Doc, "RKV_RAHMEN", "RAHMEN").Select(Function(l) l.Layoutname))
        Assert.Equal(3, DrareLin.getDwfLayouts(Host.Doc, "RKV_RAHMEN", "").Count)
        Assert.Null(DrareLin.getDwfLayouts(Host.Doc, "", "RAHMEN"))
    End Sub

    <Theory>
    <InlineData("NAME==""MN*"" OR COLOR==""1"" OR  NAME==""MP*"" ", "MN*;MP*")>
    <InlineData("COLOR==""1""", Nothing)>
    Public Sub FilterExpressionGivesTheNamePatterns(ByVal Expr As String, ByVal Expected As String)
        ' Only NAME== clauses yield patterns, in order and without quotes, and doubled spaces are
        ' tolerated. With no NAME clause the result is Nothing rather than an empty collection.
        Dim Patterns As Specialized.StringCollection = DrareLin.FilterExpression2strLst(Expr)
        Assert.Equal(Expected, If(Patterns Is Nothing, Nothing, String.Join(";", Patterns.Cast(Of String))))
    End Sub

End Class

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.LayerManager

''' <summary>
''' The user's drawing, built in the host stand-in: a gas line and gas valves (a symbol block with
''' attributes), a room hatch, a line on layer 0, a title block on Layout1 whose viewport shows the
''' model from (-100,-88.5) to (300,188.5), and the thematic view filter RKVView_Gas.
''' </summary>
Public Module SampleDrawing

    ''' <summary>The hatch the host picks for RKVHATCHOUTLINE.</summary>
    Public HatchId As ObjectId

    ''' <summary>
    ''' Builds everything in one transaction that is committed before the layer filter is added,
    ''' then registers the database as a document. As a side effect it sets HatchId, which is only
    ''' valid after Build has run.
    ''' </summary>
    Public Function Build(ByVal FileName As String) As Document
        Dim Db As New Database()
        Using TrAct As Transaction = Db.TransactionManager.StartTransaction()
            Dim Layers As LayerTable = TrAct.GetObject(Db.LayerTableId, OpenMode.ForWrite)
            ' These layers are created first so that the later Append calls can put entities on
            ' them by name.
            For Each LayerName As String In {"GAS_LEITUNG", "GAS_ARMATUR", "FL_RAUM", "RAHMEN"}
                Dim Layer As New LayerTableRecord()
                Layer.Name = LayerName
                Layers.Add(Layer)
            Next
            Dim Blocks As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForWrite)
            ' The valve symbol is a circle of radius 2 with the attribute definitions NR and TYP,
            ' in that order.
            Dim ValveId As ObjectId = AddBlock(Blocks, "GASVENTIL", {"NR", "TYP"}, New Circle(Point3d.Origin, Vector3d.ZAxis, 2))
            Dim FrameId As ObjectId = AddBlock(Blocks, "RKV_RAHMEN", {"LAYOUTNAME", "DWFNAME", "HID"}, New Line(Point3d.Origin, New Point3d(410, 0, 0)))

            '+++ model space: gas line with an arc, valves (one outside the viewport), a room hatch
            Dim Model As BlockTableRecord = TrAct.GetObject(Blocks(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim GasLine As New Polyline()
            GasLine.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
            ' The bulge of 0.5 turns the segment from (50,0) to (100,30) into an arc. The bulge is
            ' tan(angle/4), so the arc spans 4·atan(0.5), about 106.3°.
            GasLine.AddVertexAt(1, New Point2d(50, 0), 0.5, 0, 0)
            GasLine.AddVertexAt(2, New Point2d(100, 30), 0, 0, 0)
            Append(Model, GasLine, "GAS_LEITUNG")
            ' Values are given in tag order, so this valve gets NR = V1 and TYP = Kugelhahn.
            AddBlockRef(Model, ValveId, New Point3d(20, 0, 0), "GAS_ARMATUR", {"V1", "Kugelhahn"})
            AddBlockRef(Model, ValveId, New Point3d(80, 20, 0), "GAS_ARMATUR", {"V2", "Schieber"})
            ' This valve lies outside the viewport's model window, which ends at x 300 and y
            ' 188.5.
            AddBlockRef(Model, ValveId, New Point3d(1000, 1000, 0), "GAS_ARMATUR", {"V3", "Schieber"})
            Dim Room As New Polyline()
            Room.AddVertexAt(0, New Point2d(120, 60), 0, 0, 0)
            Room.AddVertexAt(1, New Point2d(160, 60), 0, 0, 0)
            Room.AddVertexAt(2, New Point2d(160, 100), 0, 0, 0)
            Room.AddVertexAt(3, New Point2d(120, 100), 0, 0, 0)
            ' The room is closed so that it can serve as the hatch's outer boundary loop.
            Room.Closed = True
            Append(Model, Room, "FL_RAUM")
            Dim RoomHatch As New Hatch()
            Append(Model, RoomHatch, "FL_RAUM")
            ' The room was appended above, so Room.ObjectId is already a real id and can be used
            ' as the boundary.
            Dim Boundary As New ObjectIdCollection()
            Boundary.Add(Room.ObjectId)
            RoomHatch.AppendLoop(HatchLoopTypes.Outermost, Boundary)
            HatchId = RoomHatch.ObjectId
            Append(Model, New Line(New Point3d(0, -20, 0), New Point3d(100, -20, 0)), "0")

            '+++ Layout1: a viewport on the model and the title block
            Dim Paper As BlockTableRecord = TrAct.GetObject(Blocks(BlockTableRecord.PaperSpace), OpenMode.ForWrite)
            Dim ViewP As New Viewport()
            ' The viewport's Height equals its ViewHeight (277), so the scale is 1:1. The model
            ' window is then x 100±200 and y 50±138.5, which gives (-100,-88.5) to (300,188.5).
            ViewP.CenterPoint = New Point3d(210, 148.5, 0)
            ViewP.Width = 400
            ViewP.Height = 277
            ViewP.ViewCenter = New Point2d(100, 50)
            ViewP.ViewHeight = 277
            Append(Paper, ViewP, "0")
            ' The title block's values are LAYOUTNAME "EG", an empty DWFNAME and HID "H1".
            AddBlockRef(Paper, FrameId, New Point3d(5, 5, 0), "RAHMEN", {"EG", "", "H1"})
            TrAct.Commit()
        End Using

        '+++ thematic view
        Dim Filters As LayerFilterTree = Db.LayerFilters
        Dim GasView As New LayerFilter()
        GasView.Name = "RKVView_Gas"
        ' The expression matches the layers GAS_LEITUNG and GAS_ARMATUR.
        GasView.FilterExpression = "NAME==""GAS*"""
        Filters.Root.NestedFilters.Add(GasView)
        ' The changed tree is assigned back so that the database keeps the new filter.
        Db.LayerFilters = Filters

        Return Application.DocumentManager.Add(Db, FileName)
    End Function

    Private Function AddBlock(ByVal Blocks As BlockTable, ByVal Name As String, ByVal Tags() As String, ByVal Shape As Entity) As ObjectId
        Dim Block As New BlockTableRecord()
        Block.Name = Name
        Dim BlockId As ObjectId = Blocks.Add(Block)
        Append(Block, Shape, "0")
        For i As Integer = 0 To Tags.Length - 1
            ' Each definition sits 3 units below the one before it: the first at y -3, the second
            ' at y -6, the third at y -9. Each uses its tag as the prompt and has an empty
            ' default.
            Append(Block, New AttributeDefinition(New Point3d(0, -3 * (i + 1), 0), "", Tags(i), Tags(i), ObjectId.Null), "0")
        Next
        Return BlockId
    End Function

    ''' <summary>
    ''' Values are matched to the attribute definitions by their order in the block. Values must
    ''' hold at least as many entries as there are definitions.
    ''' </summary>
    Public Sub AddBlockRef(ByVal Space As BlockTableRecord, ByVal BlockId As ObjectId, ByVal Position As Point3d, ByVal LayerName As String, ByVal Values() As String)
        Dim BlkRef As New BlockReference(Position, BlockId)
        Append(Space, BlkRef, LayerName)
        Dim Block As BlockTableRecord = BlockId.GetObject(OpenMode.ForRead)
        Dim i As Integer = 0
        For Each EntId As ObjectId In Block
            Dim AttDef As AttributeDefinition = TryCast(EntId.GetObject(OpenMode.ForRead), AttributeDefinition)
            If AttDef Is Nothing Then Continue For
            Dim AttRef As New AttributeReference()
            AttRef.Tag = AttDef.Tag
            AttRef.TextString = Values(i)
            ' Negating the vector to the origin gives the definition's own offset. For example,
            ' valve V1 at (20,0,0) puts its TYP attribute at (20,-6,0).
            AttRef.Position = Position + AttDef.Position.GetVectorTo(Point3d.Origin).Negate
            AttRef.Layer = LayerName
            BlkRef.AttributeCollection.AppendAttribute(AttRef)
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' LayerName must name a layer that already exists.
    ''' </summary>
    Private Sub Append(ByVal Space As BlockTableRecord, ByVal Ent As Entity, ByVal LayerName As String)
        Space.AppendEntity(Ent)
        Ent.Layer = LayerName
    End Sub

End Module

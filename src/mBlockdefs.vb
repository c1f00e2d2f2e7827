' Converts the drawable contents of one named block table record into a group definition for the
' 2D engine. GetBlockDefinition walks the block's entities and shifts each one so the block origin
' becomes 0,0. It picks a converter by the entity's exact runtime type, then shifts the entity
' back. Each converter reads geometry from the shifted entity, builds a graph object with a fresh
' GUID as its id, and fills layer, handle, color and, where used, width through the shared helpers
' GetAcadLayer, GetElementColor and GetElementWidth. Every converter catches its own errors, logs
' them and returns Nothing. The bounding boxes of the converted entities are gathered into the
' group's two-point extents.
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOStreams
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIO2DEngine
Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Module mBlockdefs

    ''' <summary>
    ''' Returns Nothing for anonymous, proxy, external, overlay and layout blocks; any other block
    ''' yields a group named after it. The transaction must allow writing, because each entity is
    ''' opened ForWrite and moved temporarily. segsize reaches only hatch and solid conversion;
    ''' polylines derive their own tolerance from their size.
    ''' </summary>
    Public Function GetBlockDefinition(ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal xmlDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, ByVal segsize As Double) As ISHGGroupDefinition
        Dim geoGroup As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupDefinition = Nothing
        Dim GDefName As String = Block.Name
        If (Not Block.IsAnonymous And Not Block.IsAProxy And Not Block.IsFromExternalReference And Not Block.IsFromOverlayReference And Not Block.IsLayout) Then
            'Transformationamatrix
            ' Moves every element so the block origin lands at 0,0. With origin (100, 50, 7), a
            ' point at (110, 60) becomes (10, 10). The origin's Z is not applied, so elevations
            ' stay as drawn.
            Dim ToBlockOriginMatrix As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Displacement(New Teigha.Geometry.Vector3d(-1 * Block.Origin.X, -1 * Block.Origin.Y, 0))

            geoGroup = New TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGGroupDefinition(GDefName)
            ' Stores the name of the units enum value as text, not a number.
            geoGroup.BlockUnit = Block.Units.ToString()
            geoGroup.BlockName = Block.Name
            ' Starts as a default Extents3d and grows through AddExtents below. Entities are still
            ' shifted when they are measured, so the box is in block-origin coordinates.
            Dim blockExtents As New Teigha.DatabaseServices.Extents3d
            For Each TblBlockItemID As Teigha.DatabaseServices.ObjectId In Block
                ' The item is opened for write because it is shifted by the origin offset now and
                ' shifted back by the inverse at the end of this iteration. The shift back runs in
                ' a Finally, so an error in the loop body does not leave the entity displaced.
                Dim TblBlockItem As Teigha.DatabaseServices.DBObject = TrAct.GetObject(TblBlockItemID, Teigha.DatabaseServices.OpenMode.ForWrite)
                ' Objects that are not entities are skipped entirely and are never shifted.
                If TypeOf TblBlockItem Is Teigha.DatabaseServices.Entity Then
                    'Element 0 Verschieben
                    CType(TblBlockItem, Teigha.DatabaseServices.Entity).TransformBy(ToBlockOriginMatrix)
                    Try

                        ' In the test below, an entity is processed when its layer is on, thawed
                        ' and the entity itself is visible. Layer "0" passes regardless, so items
                        ' on layer 0 that are off, frozen or hidden are still converted.
                        Dim layer As Teigha.DatabaseServices.LayerTableRecord = TrAct.GetObject(CType(TblBlockItem, Teigha.DatabaseServices.Entity).LayerId, Teigha.DatabaseServices.OpenMode.ForRead)
                        'Layer ein, nicht gefroren und Element sichtbar oder 0-Ebene: Element verarbeiten
                        If Not (layer.IsOff OrElse layer.IsFrozen OrElse Not CType(TblBlockItem, Teigha.DatabaseServices.Entity).Visible) OrElse layer.Name = "0" Then

                            'Elemente durchgehen und zur annähernden Boundary hinzufügen
                            Dim IsBoundaryRelevantElement As Boolean = True
                            ' Types are matched by full type name, so only the exact runtime type
                            ' hits a case. A subclass of a listed type falls to Case Else: it is
                            ' not converted and does not count toward the extents.
                            Select Case TblBlockItem.GetType.FullName
                                Case GetType(Teigha.DatabaseServices.Polyline).FullName

                                    'Abstandes zwischen Zwei Eckpunkten (minimale Segmentlänge) ermitteln um Kurven zu glätten
                                    Dim PolLine As Teigha.DatabaseServices.Entity = CType(TblBlockItem, Teigha.DatabaseServices.Entity)
                                    ' The tolerance scales with the polyline's size: a tenth of
                                    ' the GetDist2d value between its extents corners.
                                    ' PolylineOptions divides this by 100 again, so a value of 50
                                    ' becomes 5 here and 0.05 when segmenting.
                                    Dim testseg As Double = TORTERIOMath.GetDist2d(PolLine.GeometricExtents.MaxPoint, PolLine.GeometricExtents.MinPoint) / 10
                                    Dim xmlPoly As ISHGPolyLine = PolylineOptions(CType(TblBlockItem, Teigha.DatabaseServices.Curve), Block, TrAct, xmlDoc, testseg)
                                    geoGroup.GraphObjects.Add(xmlPoly, xmlPoly.Name)
                                ' Polyline2d takes the same path as Polyline. PolylineOptions
                                ' handles both, and Polyline3d, through the Curve base type, but
                                ' reads a CAD width only for the lightweight Polyline.
                                Case GetType(Teigha.DatabaseServices.Polyline2d).FullName
                                    'Abstandes zwischen Zwei Eckpunkten (minimale Segmentlänge) ermitteln um Kurven zu glätten
                                    Dim PolLine As Teigha.DatabaseServices.Entity = CType(TblBlockItem, Teigha.DatabaseServices.Entity)
                                    Dim testseg As Double = TORTERIOMath.GetDist2d(PolLine.GeometricExtents.MaxPoint, PolLine.GeometricExtents.MinPoint) / 10
                                    Dim xmlPoly As ISHGPolyLine = PolylineOptions(CType(TblBlockItem, Teigha.DatabaseServices.Curve), Block, TrAct, xmlDoc, testseg)
                                    geoGroup.GraphObjects.Add(xmlPoly, xmlPoly.Name)
                                ' Polyline3d vertices lose their Z when converted, like every
                                ' other point in this module.
                                Case GetType(Teigha.DatabaseServices.Polyline3d).FullName
                                    'Abstandes zwischen Zwei Eckpunkten (minimale Segmentlänge) ermitteln um Kurven zu glätten
                                    Dim PolLine As Teigha.DatabaseServices.Entity = CType(TblBlockItem, Teigha.DatabaseServices.Entity)
                                    Dim testseg As Double = TORTERIOMath.GetDist2d(PolLine.GeometricExtents.MaxPoint, PolLine.GeometricExtents.MinPoint) / 10
                                    Dim xmlPoly As ISHGPolyLine = PolylineOptions(CType(TblBlockItem, Teigha.DatabaseServices.Curve), Block, TrAct, xmlDoc, testseg)
                                    geoGroup.GraphObjects.Add(xmlPoly, xmlPoly.Name)
                                Case GetType(Teigha.DatabaseServices.Line).FullName
                                    ' A Line becomes a two-point engine line; its layer, width and
                                    ' color come from the shared helpers.
                                    Dim xmlLine As ISHGLinie = LineOptions(TblBlockItem, Block, TrAct, xmlDoc)
                                    geoGroup.GraphObjects.Add(xmlLine, xmlLine.Name)

                                Case GetType(Teigha.DatabaseServices.Circle).FullName
                                    Dim xmlCircle As ISHGCircle = CircleOptions(TblBlockItem, Block, TrAct, xmlDoc)
                                    geoGroup.GraphObjects.Add(xmlCircle, xmlCircle.Name)

                                Case GetType(Teigha.DatabaseServices.Arc).FullName
                                    Dim xmlArc As ISHGArc = ArcOptions(TblBlockItem, Block, TrAct, xmlDoc)
                                    geoGroup.GraphObjects.Add(xmlArc, xmlArc.Name)

                                Case GetType(Teigha.DatabaseServices.RasterImage).FullName
                                    Dim xmlIcon As ISHGIcon = ImageOptions(TblBlockItem, Block, TrAct, xmlDoc)
                                    geoGroup.GraphObjects.Add(xmlIcon, xmlIcon.Name)

                                ' Hatches use the caller's segsize rather than a size-derived
                                ' tolerance, and each boundary loop becomes one filled polyline
                                ' inside the hatch object.
                                Case GetType(Teigha.DatabaseServices.Hatch).FullName
                                    Dim xmlHatch As ISHGHatch = HatchOptions(TblBlockItem, Block, TrAct, xmlDoc, segsize)
                                    geoGroup.GraphObjects.Add(xmlHatch, xmlHatch.Name)

                                Case GetType(Teigha.DatabaseServices.Ellipse).FullName
                                    Dim Ellipse As Teigha.DatabaseServices.Ellipse = CType(TblBlockItem, Teigha.DatabaseServices.Ellipse)
                                    ' A full ellipse and an elliptical arc need different engine
                                    ' types, so the start/end point test chooses the converter.
                                    If IsEllipsenBogen(Ellipse) Then
                                        Dim xmlEllipseArc As ISHGEllipticalArc = EllipticalArcOptions(TblBlockItem, Block, TrAct, xmlDoc)
                                        geoGroup.GraphObjects.Add(xmlEllipseArc, xmlEllipseArc.Name)
                                    Else
                                        Dim xmlEllipse As ISHGEllipse = EllipseOptions(TblBlockItem, Block, TrAct, xmlDoc)
                                        geoGroup.GraphObjects.Add(xmlEllipse, xmlEllipse.Name)
                                    End If

                                ' Nothing is converted here, but IsBoundaryRelevantElement stays
                                ' True. A nested reference therefore still widens the block
                                ' extents without adding a graph object.
                                Case GetType(Teigha.DatabaseServices.BlockReference).FullName
                                    'BlockReference nicht verarbeiten , da dieser über Attributreference in einem Block referenziert wird 
                                    'und zu einer Endlosschleifen führt

                                Case GetType(Teigha.DatabaseServices.Solid).FullName
                                    ' A 2D solid goes through HatchOptions and ends as a hatch
                                    ' holding one filled four-corner outline.
                                    Dim xmlHatch As ISHGHatch = HatchOptions(TblBlockItem, Block, TrAct, xmlDoc, segsize)
                                    geoGroup.GraphObjects.Add(xmlHatch, xmlHatch.Name)

                                Case GetType(Teigha.DatabaseServices.MText).FullName
                                    IsBoundaryRelevantElement = True

                                    'MText wird explodiert und dann nur als Text dargestellt 
                                    Dim MText As Teigha.DatabaseServices.MText = TblBlockItem
                                    ' Explode builds new entities from the MText as it is now,
                                    ' already shifted, so the fragments come out in block-origin
                                    ' coordinates. The MText itself is left in the block
                                    ' unchanged.
                                    Dim explodedMText As New Teigha.DatabaseServices.DBObjectCollection
                                    MText.Explode(explodedMText)

                                    'Alle DBText-Objekte aus dem Ergebnis des Explodierens holen.
                                    'Alle anderen Elemente werden hier übergangen. 
                                    For Each DBO As Teigha.DatabaseServices.Entity In explodedMText
                                        If TypeOf DBO Is Teigha.DatabaseServices.DBText Then
                                            ' The fragments do not belong to a database, so the
                                            ' MText's database is passed in for the color and
                                            ' width lookups.
                                            Dim TORTERIOText As ISHGSingleText = DBTextOptions(MText.Database, DBO, Block, TrAct, xmlDoc)
                                            If TORTERIOText IsNot Nothing Then
                                                geoGroup.GraphObjects.Add(TORTERIOText, TORTERIOText.Name)
                                            End If
                                        End If
                                        ' The fragments belong to no drawing, so each is disposed
                                        ' once it is converted.
                                        DBO.Dispose()
                                    Next DBO

                                Case GetType(Teigha.DatabaseServices.DBText).FullName
                                    ' DBTextOptions returns Nothing for an empty string, and the
                                    ' check keeps such texts out of the group.
                                    Dim TORTERIOText As ISHGSingleText = DBTextOptions(TblBlockItem.Database, TblBlockItem, Block, TrAct, xmlDoc)
                                    If TORTERIOText IsNot Nothing Then
                                        geoGroup.GraphObjects.Add(TORTERIOText, TORTERIOText.Name)
                                    End If

                                Case GetType(Teigha.DatabaseServices.AttributeDefinition).FullName
                                    ' Attribute definitions become engine attributes flagged as
                                    ' definitions, carrying tag, prompt and default value.
                                    Dim TORTERIOAttribute As ISHGAttribute = AttributeOptions(TblBlockItem, Block, TrAct, xmlDoc)

                                    If TORTERIOAttribute IsNot Nothing Then
                                        geoGroup.GraphObjects.Add(TORTERIOAttribute, TORTERIOAttribute.Name)
                                    End If

                                ' Attribute references are neither converted nor counted toward
                                ' the extents.
                                Case GetType(Teigha.DatabaseServices.AttributeReference).FullName
                                    IsBoundaryRelevantElement = False

                                Case Else
                                    IsBoundaryRelevantElement = False
                            End Select


                            'Erkannte Elemente am Bbox Boundary
                            If IsBoundaryRelevantElement Then
                                ' If reading GeometricExtents throws, the empty Catch leaves the
                                ' entity out of the extents and the loop continues with the next
                                ' item.
                                Try
                                    'Anhand der Elementgrenzen wird Boundary-Rahmen erzeugt
                                    blockExtents.AddExtents(CType(TblBlockItem, Teigha.DatabaseServices.Entity).GeometricExtents)
                                Catch em As Exception
                                End Try
                            End If
                        End If
                    Finally
                        'Element 0 zurückversetzen
                        CType(TblBlockItem, Teigha.DatabaseServices.Entity).TransformBy(ToBlockOriginMatrix.Inverse)
                    End Try
                End If
            Next

            ' A two-element array (upper bound 1): index 0 holds the min corner and index 1 the
            ' max corner. The third value of each point carries a height, not a Z coordinate.
            geoGroup.Extents = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(1) {}
            ' The comparison is true only while blockExtents still equals a fresh default
            ' Extents3d, meaning nothing was added. That branch writes height 10; any gathered
            ' extents get height 0.
            If blockExtents = New Teigha.DatabaseServices.Extents3d() Then
                'GZN werden auf 10mm gesetzt wenn nicht definiert
                geoGroup.Extents(0) = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(blockExtents.MinPoint.X, blockExtents.MinPoint.Y, 10)  'X,Y,Height
                geoGroup.Extents(1) = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(blockExtents.MaxPoint.X, blockExtents.MaxPoint.Y, 10) 'X,Y,Height
            Else
                geoGroup.Extents(0) = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(blockExtents.MinPoint.X, blockExtents.MinPoint.Y, 0)  'X,Y,Height
                geoGroup.Extents(1) = New TORTERIO.TORTERIOGeometrics.TORTERIOPoint(blockExtents.MaxPoint.X, blockExtents.MaxPoint.Y, 0) 'X,Y,Height
            End If
        End If
        Return geoGroup
    End Function

    ''' <summary>
    ''' On a failed lookup it logs and returns Nothing. The converters read the layer inside their
    ''' own Try, so a missing layer ends as a logged Nothing from that converter.
    ''' </summary>
    Public Function GetAcadLayer(ByVal LayerId As Teigha.DatabaseServices.ObjectId, ByVal TrAct As Teigha.DatabaseServices.Transaction) As Teigha.DatabaseServices.LayerTableRecord
        Dim AcadLayer As Teigha.DatabaseServices.LayerTableRecord = Nothing

        Try
            AcadLayer = TrAct.GetObject(LayerId, Teigha.DatabaseServices.OpenMode.ForRead)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Layer konnte nicht gefunden werden", "mBlockdefs-->GetAcadLayer", ex)
        End Try
        Return AcadLayer
    End Function

    ''' <summary>
    ''' The color is resolved in three steps. First ByLayer is replaced by the color of the layer
    ''' looked up by name, and any other color uses its own value. Second, pure white becomes black.
    ''' Third, the element is flagged to take its color from the instance. Example: a ByLayer line
    ''' on a white layer comes back black.
    ''' </summary>
    Public Function GetElementColor(ByVal AcadElementColor As Teigha.Colors.Color, ByVal Element As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase, ByVal Layername As String, ByVal db As Teigha.DatabaseServices.Database, ta As Teigha.DatabaseServices.Transaction) As Color
        Dim ElementColor As Color
        If AcadElementColor.IsByLayer Then
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getLayerDef(ta, db, Layername, Teigha.DatabaseServices.OpenMode.ForRead)
            ElementColor = layer.Color.ColorValue
        Else
            ElementColor = AcadElementColor.ColorValue
        End If

        ' Only R, G and B are compared; the alpha channel is ignored.
        If ElementColor.R = 255 AndAlso ElementColor.G = 255 AndAlso ElementColor.B = 255 Then
            ElementColor = Color.Black
        End If

        ' The flag is tested on the original color, not the resolved one. It is only ever set
        ' here, never cleared. On layer 0, attributes are kept out of the ByLayer case, so they
        ' keep their layer color unless they are ByBlock.
        If AcadElementColor.IsByBlock OrElse (Layername = "0" AndAlso AcadElementColor.IsByLayer AndAlso Not TypeOf Element Is ISHGAttribute) Then  'Attribut immer von der Layerfarbe nehmen
            ' Element übernimmt Blockfarbe (Mischung der Layerfarben)
            Element.UseAcadInstColor = True
        End If
        Return ElementColor
    End Function

    ''' <summary>
    ''' LineWeight enum values are hundredths of a millimetre, so LineWeight035 (35) returns 0.35.
    ''' ByLayer is resolved through Element.AcadLayer, so callers must set AcadLayer before calling.
    ''' Other special values are divided as they are, for example ByBlock (-2) gives -0.02.
    ''' </summary>
    Public Function GetElementWidth(ByVal AcadElementWidth As Teigha.DatabaseServices.LineWeight, ByVal Element As TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase, ByVal db As Teigha.DatabaseServices.Database, ta As Teigha.DatabaseServices.Transaction) As Single
        Dim ElementWidth As Teigha.DatabaseServices.LineWeight = AcadElementWidth
        Select Case ElementWidth
            Case Teigha.DatabaseServices.LineWeight.ByLayer
                Dim layer As Teigha.DatabaseServices.LayerTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getLayerDef(ta, db, Element.AcadLayer, Teigha.DatabaseServices.OpenMode.ForRead)
                ElementWidth = layer.LineWeight
        End Select
        Return ElementWidth / 100
    End Function

    ''' <summary>
    ''' A full ellipse starts and ends at the same point, so equal points return False and any
    ''' difference returns True.
    ''' </summary>
    Public Function IsEllipsenBogen(ByVal Ellipse As Teigha.DatabaseServices.Ellipse) As Boolean
        Dim startPoint As Teigha.Geometry.Point3d = Ellipse.StartPoint
        Dim endPoint As Teigha.Geometry.Point3d = Ellipse.EndPoint
        If startPoint = endPoint Then
            'Ellipse
            Return False
        Else
            'Ellipsenbogen
            Return True
        End If
    End Function

    ''' <summary>
    ''' Keeps the input order, one converted point per input point; an empty list gives an empty
    ''' list.
    ''' </summary>
    Public Function Point2dListToTORTERIOPointList(ByVal List As List(Of Point2d)) As List(Of TORTERIOPoint)
        Dim ISHGPoints As New List(Of TORTERIOPoint)

        For Each Point2d As Point2d In List
            ISHGPoints.Add(Point2dToTORTERIOPoint(Point2d))
        Next
        Return ISHGPoints
    End Function

    Public Function Point2dToTORTERIOPoint(ByVal Point As Point2d) As TORTERIOGeometrics.TORTERIOPoint
        Return New TORTERIOPoint(Point.X, Point.Y)
    End Function

    ''' <summary>
    ''' Drops Z. Every converter uses this for its points, so elevations inside the block do not
    ''' reach the engine objects.
    ''' </summary>
    Public Function Point3dToTORTERIOPoint(ByVal Point As Point3d) As TORTERIOGeometrics.TORTERIOPoint
        Return New TORTERIOPoint(Point.X, Point.Y)
    End Function

    ''' <summary>
    ''' Converts Polyline, Polyline2d or Polyline3d into an open or closed engine polyline. Curved
    ''' parts are turned into points using SegTol / 100 as the tolerance. Returns Nothing after
    ''' logging if any step throws.
    ''' </summary>
    Public Function PolylineOptions(ByVal Element As Teigha.DatabaseServices.Curve, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, ByVal SegTol As Double) As ISHGPolyLine
        Try
            Dim Poly As Teigha.DatabaseServices.Curve = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Poly.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim PolyGuid As String = Guid.NewGuid.ToString
            Dim PointList As New List(Of TORTERIOGeometrics.TORTERIOPoint)
            ' The tolerance passed on is SegTol / 100, together with the fixed 0.001. The
            ' resulting 3D points are then flattened to X and Y.
            Dim SegArrayCol As Point3dCollection = TORTERIOAcadConn.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Element, SegTol / 100, 0.001)
            For Each Pt As Point3d In SegArrayCol
                Dim Pta As New TORTERIOGeometrics.TORTERIOPoint(Pt.X, Pt.Y)
                PointList.Add(Pta)
            Next
            Dim xmlPolyline As ISHGPolyLine = New ISHGPolyLine(PolyGuid, PointList.ToArray, False)
            xmlPolyline.Document = XMLDoc
            ' The engine layer name combines block and layer: block "B1" with layer "L2" gives
            ' "B1_L2".
            Dim layname As String = Block.Name & "_" & Poly.Layer
            ' The handle is stored as hexadecimal text, so a handle value of 255 becomes "FF".
            xmlPolyline.AcadHandle = Hex(Poly.Handle.Value)
            xmlPolyline.LayerName = layname
            xmlPolyline.AcadLayer = Poly.Layer

            'Breite ISHG für Polylinie immer als Variable (aktueller STift wird durch eine Skalierung der Linienbreite und sklaierung des Stiftes ermittelt)
            'Breite als Polyline nicht ableitbar nur aus der Stradrbreite 
            ' da die Gesamtbreite auch den Anfangs und Endwert berücksichtigt
            Dim LineWidthCad As Double = -1
            If TypeOf Poly Is Polyline Then
                ' If reading ConstantWidth throws, the start width of the first segment is tried
                ' instead. If that also throws, the value stays -1.
                Try
                    LineWidthCad = DirectCast(Poly, Polyline).ConstantWidth
                    'Startpunktbreite aus der Polylinbreite auslesen
                Catch emp_plw As System.Exception
                    Try
                        LineWidthCad = DirectCast(Poly, Polyline).GetStartWidthAt(0)
                    Catch Exkh_plw As Exception
                    End Try
                End Try
                ' A positive CAD width wins. Constant width 2 stores -1 in LineWidth as a marker
                ' and 2 in LineWidthCAD. A width of 0 falls back to the lineweight.
                If LineWidthCad > 0 Then
                    xmlPolyline.LineWidth = -1
                    xmlPolyline.LineWidthCAD = LineWidthCad
                Else
                    xmlPolyline.LineWidth = GetElementWidth(Poly.LineWeight, xmlPolyline, Element.Database, TrAct)
                End If
            End If


            Dim ElementColor As Color = GetElementColor(Poly.Color, xmlPolyline, Poly.Layer, Element.Database, TrAct)
            xmlPolyline.Color = ElementColor
            xmlPolyline.Closed = False
            ' Closed polylines are marked closed but stay unfilled. Only hatch outlines are set to
            ' Filled.
            If Poly.Closed Then
                xmlPolyline.Closed = True
                xmlPolyline.Filled = False
            End If

            xmlPolyline.BlockName = Block.Name
            xmlPolyline.LayerPlotable = layer.IsPlottable
            Return xmlPolyline

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Polyline-Objektes", "mBlockdefs-->PolylineOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a Line into an engine line. The constructor receives the end point before the start
    ''' point, so keep that order when changing this call.
    ''' </summary>
    Public Function LineOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGLinie
        Try
            Dim Line As Teigha.DatabaseServices.Line = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Line.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim EndPoint As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Line.EndPoint)
            Dim StartPoint As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Line.StartPoint)
            Dim GraphObjectId As String = Guid.NewGuid.ToString
            Dim xmlLine As New ISHGLinie(GraphObjectId, EndPoint, StartPoint)
            xmlLine.Document = XMLDoc
            Dim layname As String = Block.Name & "_" & Line.Layer
            xmlLine.AcadHandle = Hex(Line.Handle.Value)
            xmlLine.LayerName = layname
            xmlLine.AcadLayer = Line.Layer
            xmlLine.LineWidth = GetElementWidth(Line.LineWeight, xmlLine, Element.Database, TrAct)
            Dim ElementColor As Color = GetElementColor(Line.Color, xmlLine, Line.Layer, Element.Database, TrAct)
            xmlLine.Color = ElementColor
            xmlLine.BlockName = Block.Name
            xmlLine.LayerPlotable = layer.IsPlottable
            Return xmlLine
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Line-Objektes", "mBlockdefs-->LineOptions", ex)
            Return Nothing
        End Try
    End Function

    Public Function CircleOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGCircle
        Try
            Dim Circle As Teigha.DatabaseServices.Circle = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Circle.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim radius As Double = Circle.Radius
            Dim Center As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Circle.Center)
            Dim GraphObjectId As String = Guid.NewGuid.ToString
            ' Center loses its Z; the radius is passed in drawing units as read.
            Dim xmlCircle As New ISHGCircle(GraphObjectId, Center, radius)
            xmlCircle.Document = XMLDoc
            Dim LayerString As String = Block.Name & "_" & Circle.Layer
            xmlCircle.LayerName = LayerString
            xmlCircle.AcadLayer = Circle.Layer
            xmlCircle.AcadHandle = Hex(Circle.Handle.Value)
            xmlCircle.LineWidth = GetElementWidth(Circle.LineWeight, xmlCircle, Element.Database, TrAct)
            Dim ElementColor As Color = GetElementColor(Circle.Color, xmlCircle, Circle.Layer, Element.Database, TrAct)
            xmlCircle.Color = ElementColor
            xmlCircle.BlockName = Block.Name
            xmlCircle.LayerPlotable = layer.IsPlottable
            Return xmlCircle
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Circleobjektes", "mBlockdefs-->CircleOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts an Arc into an engine arc with its angles in degrees. Start and end points are kept
    ''' alongside the angles.
    ''' </summary>
    Public Function ArcOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGArc

        Try
            Dim Arc As Teigha.DatabaseServices.Arc = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Arc.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim startAngle As Double = TORTERIO2DEngine.Math.Math.RadToDegree(Arc.StartAngle)
            Dim totalAngle As Double = TORTERIO2DEngine.Math.Math.RadToDegree(Arc.TotalAngle)
            Dim SegmentStartPoint As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Arc.StartPoint)
            Dim SegmentEndPoint As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Arc.EndPoint)
            Dim radius As Double = Arc.Radius
            Dim Center As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Arc.Center)
            Dim GraphObjectId As String = Guid.NewGuid.ToString
            ' Only a normal with Z exactly -1.0 counts as mirrored. The start angle becomes
            ' -(start + 180), the sweep is negated and the end points are swapped. Example: start
            ' 30 with sweep 90 becomes start -210 with sweep -90.
            If Arc.Normal.Z = -1.0 Then 'wenn Mirror Oder drehung dann Winkel müssen drehen
                'X-Achse mirror ... neagtive Normale
                startAngle = (startAngle + 180) * -1
                totalAngle *= -1
                Dim switch As TORTERIO.TORTERIOGeometrics.TORTERIOPoint = SegmentEndPoint
                SegmentEndPoint = SegmentStartPoint
                SegmentStartPoint = switch
            End If
            Dim xmlArc As New ISHGArc(GraphObjectId, Center, startAngle, totalAngle, radius)
            xmlArc.Document = XMLDoc
            Dim layname As String = Block.Name & "_" & Arc.Layer
            xmlArc.LayerName = layname
            xmlArc.AcadLayer = Arc.Layer
            xmlArc.AcadHandle = Hex(Arc.Handle.Value)
            xmlArc.LineWidth = GetElementWidth(Arc.LineWeight, xmlArc, Element.Database, TrAct)
            Dim ElementColor As Color = GetElementColor(Arc.Color, xmlArc, Arc.Layer, Element.Database, TrAct)
            xmlArc.Color = ElementColor
            xmlArc.BlockName = Block.Name
            xmlArc.StartPoint = SegmentStartPoint
            xmlArc.EndPoint = SegmentEndPoint
            xmlArc.LayerPlotable = layer.IsPlottable
            Return xmlArc
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Arc-Objektes", "mBlockdefs-->ArcOptions", ex)
            Return Nothing
        End Try
    End Function

    Public Function ImageOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGIcon
        Try
            Dim Image As Teigha.DatabaseServices.RasterImage = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Image.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            ' The anchor is the image origin moved up by Height: origin (5,5) with height 10 gives
            ' (5,15). Rotation is passed separately and is not applied to this point.
            Dim Center As TORTERIOGeometrics.TORTERIOPoint = New TORTERIOGeometrics.TORTERIOPoint(Image.Orientation.Origin.X, Image.Orientation.Origin.Y + Image.Height)
            Dim ImageId As String = Guid.NewGuid.ToString
            Dim Path As String = Image.Path
            Dim ImageIcon As Bitmap = Nothing
            ' The bitmap is loaded only if a file exists at the stored path; otherwise the icon is
            ' built with Nothing as its image.
            If File.Exists(Path) Then
                ImageIcon = New Bitmap(Path)
            End If
            Dim xmlImage As New ISHGIcon(ImageId, Center, ImageIcon)
            xmlImage.Document = XMLDoc
            Dim layname As String = Block.Name & "_" & Image.Layer
            xmlImage.LayerName = layname
            xmlImage.AcadLayer = Image.Layer
            ' The icon is marked as scaled and takes the image's Width and Height as read. Unlike
            ' the other converters, no line width is set for images.
            xmlImage.Scaled = True
            xmlImage.Width = Image.Width
            xmlImage.Height = Image.Height
            xmlImage.Rotation = Image.Rotation
            Dim ElementColor As Color = GetElementColor(Image.Color, xmlImage, Image.Layer, Element.Database, TrAct)
            xmlImage.Color = ElementColor
            xmlImage.BlockName = Block.Name
            xmlImage.LayerPlotable = layer.IsPlottable
            Return xmlImage
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Image-Objektes", "mBlockdefs-->ImageOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a closed Ellipse into an engine ellipse. It is described by its center, an
    ''' axis-aligned corner pair and a separate rotation.
    ''' </summary>
    Public Function EllipseOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGEllipse
        Try
            Dim Ellipse As Teigha.DatabaseServices.Ellipse = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Ellipse.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim Center As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Ellipse.Center)
            Dim MajorAxis As New TORTERIOGeometrics.TORTERIOPoint(Ellipse.MajorAxis.X, Ellipse.MajorAxis.Y)
            ' The rotation is the direction of the major axis vector measured from the X axis,
            ' converted to degrees.
            Dim EllipseRotation As Double = TORTERIO2DEngine.Math.Math.RadToDegree(TORTERIOMath.AngleFromXAxis(New Point2d(0, 0), New Point2d(MajorAxis.X, MajorAxis.Y)))

            Dim MajorAxisLength As Double = Ellipse.MajorAxis.Length
            Dim MinorAxisLength As Double = Ellipse.MinorAxis.Length
            ' The corners ignore rotation, with major length along X and minor along Y. Center
            ' (10,5), major 4 and minor 2 give start (6,7) and end (14,3).
            Dim startPoint As New TORTERIOGeometrics.TORTERIOPoint(Center.X - MajorAxisLength, Center.Y + MinorAxisLength)
            Dim endPoint As New TORTERIOGeometrics.TORTERIOPoint(Center.X + MajorAxisLength, Center.Y - MinorAxisLength)
            Dim GraphObjectId As String = Guid.NewGuid.ToString
            Dim xmlEllipse As New ISHGEllipse(GraphObjectId, Center, startPoint, endPoint)
            xmlEllipse.Document = XMLDoc
            xmlEllipse.AcadHandle = Hex(Ellipse.Handle.Value)
            Dim LayerString As String = Block.Name & "_" & Ellipse.Layer
            xmlEllipse.LayerName = LayerString
            ' AcadLayer is taken from the layer record's name, and GetElementWidth later resolves
            ' ByLayer through it.
            xmlEllipse.AcadLayer = layer.Name
            xmlEllipse.EllipsRotation = EllipseRotation
            xmlEllipse.LineWidth = GetElementWidth(Ellipse.LineWeight, xmlEllipse, Element.Database, TrAct)
            Dim ElementColor As Color = GetElementColor(Ellipse.Color, xmlEllipse, Ellipse.Layer, Element.Database, TrAct)
            xmlEllipse.Color = ElementColor
            xmlEllipse.BlockName = Block.Name
            xmlEllipse.LayerPlotable = layer.IsPlottable
            Return xmlEllipse
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Ellipse-Objektes", "mBlockdefs-->EllipseOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts an open Ellipse into an engine elliptical arc. It uses the same corner pair and
    ''' rotation as EllipseOptions, plus start angle, sweep, end angle and the actual start and end
    ''' points.
    ''' </summary>
    Public Function EllipticalArcOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGEllipticalArc
        Try
            Dim Ellipse As Teigha.DatabaseServices.Ellipse = Element
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(Ellipse.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim Center As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(Ellipse.Center)
            Dim MajorAxis As New TORTERIOPoint(Ellipse.MajorAxis.X, Ellipse.MajorAxis.Y)
            Dim MinorAxis As New TORTERIOPoint(Ellipse.MinorAxis.X, Ellipse.MinorAxis.Y)

            Dim MajorAxisLength As Double = Ellipse.MajorAxis.Length
            Dim MinorAxisLength As Double = Ellipse.MinorAxis.Length
            ' Same axis-aligned corner pair as in EllipseOptions: the major length goes along X
            ' and the minor along Y around the center.
            Dim startPoint As New TORTERIOPoint(Center.X - MajorAxisLength, Center.Y + MinorAxisLength)
            Dim endPoint As New TORTERIOPoint(Center.X + MajorAxisLength, Center.Y - MinorAxisLength)
            Dim EllipseRotation As Double = TORTERIO2DEngine.Math.Math.RadToDegree(TORTERIOMath.AngleFromXAxis(New Point2d(0, 0), New Point2d(MajorAxis.X, MajorAxis.Y)))
            Dim TORTERIOStartAngle As Double = TORTERIO2DEngine.Math.Math.RadToDegree(Ellipse.StartAngle)
            Dim TORTERIOEndAngle As Double = TORTERIO2DEngine.Math.Math.RadToDegree(Ellipse.EndAngle)
            ' The angles are ellipse parameters measured from the major axis, and the arc runs
            ' counter-clockwise from start to end. Start 30 and end 120 give a total of 90; start
            ' 300 and end 60 pass parameter zero and give 120.
            Dim TORTERIOTotalAngle As Double = (TORTERIOEndAngle - TORTERIOStartAngle + 360) Mod 360
            Dim GraphObjectId As String = Guid.NewGuid.ToString

            Dim SegmentStartPoint As TORTERIOPoint = Point3dToTORTERIOPoint(Ellipse.StartPoint)
            Dim SegmentEndPoint As TORTERIOPoint = Point3dToTORTERIOPoint(Ellipse.EndPoint)


            ' MainAngle is computed exactly like EllipseRotation. MinorAngle applies the same
            ' method to the minor axis vector.
            Dim MainAngle As Double = TORTERIO2DEngine.Math.Math.RadToDegree(TORTERIOMath.AngleFromXAxis(New Point2d(0, 0), New Point2d(MajorAxis.X, MajorAxis.Y)))
            Dim MinorAngle As Double = TORTERIO2DEngine.Math.Math.RadToDegree(TORTERIOMath.AngleFromXAxis(New Point2d(0, 0), New Point2d(MinorAxis.X, MinorAxis.Y)))

            Dim xmlEllipseArc As New ISHGEllipticalArc(GraphObjectId, Center, startPoint, endPoint, TORTERIOStartAngle, TORTERIOTotalAngle)
            xmlEllipseArc.Document = XMLDoc
            xmlEllipseArc.AcadHandle = Hex(Ellipse.Handle.Value)
            Dim LayerString As String = Block.Name & "_" & Ellipse.Layer
            xmlEllipseArc.LayerName = LayerString
            xmlEllipseArc.AcadLayer = layer.Name
            xmlEllipseArc.EllipticalArcRotation = EllipseRotation
            xmlEllipseArc.LineWidth = GetElementWidth(Ellipse.LineWeight, xmlEllipseArc, Element.Database, TrAct)
            Dim ElementColor As Color = GetElementColor(Ellipse.Color, xmlEllipseArc, Ellipse.Layer, Element.Database, TrAct)
            xmlEllipseArc.Color = ElementColor
            xmlEllipseArc.BlockName = Block.Name
            xmlEllipseArc.StartPoint = SegmentStartPoint
            xmlEllipseArc.EndPoint = SegmentEndPoint
            xmlEllipseArc.EndAngle = TORTERIOEndAngle
            xmlEllipseArc.LayerPlotable = layer.IsPlottable
            xmlEllipseArc.MainAngle = MainAngle
            xmlEllipseArc.MinorAngle = MinorAngle
            Return xmlEllipseArc
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines EllipticalArc-Objektes", "mBlockdefs-->EllipticalArcOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a Hatch or a Solid into an engine hatch holding one filled polyline per outline.
    ''' Any other element leaves layer as Nothing, so reading layer.Name throws and the method
    ''' returns a logged Nothing.
    ''' </summary>
    Public Function HatchOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument, ByVal segsize As Double) As ISHGHatch
        Try
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = Nothing
            Dim PointsList As List(Of List(Of Point2d)) = New List(Of List(Of Point2d))
            Dim HatchID As String = Guid.NewGuid.ToString
            Dim LayerColor As Teigha.Colors.Color = Nothing
            If TypeOf Element Is Hatch Then
                'Bei Hatch sind mehrere Kreise möglich
                Dim hatch_solid As Hatch = Element
                layer = GetAcadLayer(hatch_solid.LayerId, TrAct)
                ' Produces one point list per boundary loop, with curves segmented at segsize.
                PointsList = Tools.cHatchOutline.GetHatchOutlinesList(TrAct, hatch_solid, segsize)
                LayerColor = hatch_solid.Color
            ElseIf TypeOf Element Is Solid Then
                Dim hatch_solid As Solid = Element
                layer = GetAcadLayer(hatch_solid.LayerId, TrAct)
                LayerColor = hatch_solid.Color
                ' Projecting onto the XY plane at the origin keeps X and Y and drops Z.
                Dim plane As New Plane(Point3d.Origin, Vector3d.ZAxis)
                Dim pts As New List(Of Point2d)
                ' Solid corners are stored crosswise, so the order 0, 1, 3, 2 walks them around
                ' the outline instead of crossing it.
                pts.Add(hatch_solid.GetPointAt(0).Convert2d(plane))
                pts.Add(hatch_solid.GetPointAt(1).Convert2d(plane))
                pts.Add(hatch_solid.GetPointAt(3).Convert2d(plane))
                pts.Add(hatch_solid.GetPointAt(2).Convert2d(plane))
                PointsList.Add(pts)
            End If

            Dim xmlHatch As ISHGHatch = New ISHGHatch(HatchID, Block.Name)
            xmlHatch.Document = XMLDoc
            Dim LayerString As String = Block.Name & "_" & layer.Name
            xmlHatch.LayerName = LayerString
            xmlHatch.AcadLayer = layer.Name
            ' Passes the entity's own color, despite the variable name, so the ByLayer and ByBlock
            ' rules apply as for other entities.
            Dim ElementColor As Color = GetElementColor(LayerColor, xmlHatch, layer.Name, Element.Database, TrAct)
            xmlHatch.Color = ElementColor

            ' Stores the ARGB integer as decimal text, so opaque black becomes "-16777216".
            xmlHatch.AcadElementColorInt = CType(ElementColor.ToArgb, String)
            xmlHatch.AcadHandle = Hex(Element.Handle.Value)
            xmlHatch.BlockName = Block.Name
            xmlHatch.LayerPlotable = layer.IsPlottable
            If PointsList IsNot Nothing Then
                For Each PointList As List(Of Point2d) In PointsList
                    ' Empty loops are skipped, because the closing test below reads the first and
                    ' last points.
                    If PointList.Count = 0 Then
                        Continue For
                    End If
                    Dim GraphObjectID As String = Guid.NewGuid.ToString()
                    Dim PointArray As List(Of TORTERIOGeometrics.TORTERIOPoint) = Point2dListToTORTERIOPointList(PointList)
                    Dim GraphElement = New ISHGPolyLine(GraphObjectID, PointArray.ToArray, False)
                    GraphElement.Document = XMLDoc
                    GraphElement.LayerName = LayerString
                    GraphElement.AcadLayer = layer.Name
                    GraphElement.Color = ElementColor
                    ' GetElementColor has already set the hatch's instance-color flag, so each
                    ' outline inherits it here.
                    GraphElement.UseAcadInstColor = xmlHatch.UseAcadInstColor

                    'Erste und Letzte Koordinate Übereinstimmend -> Element geschlossen
                    If GraphElement.Points(0) = GraphElement.Points(GraphElement.Points.Length - 1) Then
                        GraphElement.Closed = True
                    End If

                    'alle Polyline als geschlossene (gefüllte) Elemente
                    GraphElement.Filled = True
                    GraphElement.Closed = True
                    xmlHatch.GeomHatchDefinitions.Add(GraphElement, GraphElement.Name)
                Next
            End If
            Return xmlHatch
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Hatch-Objektes", "mBlockdefs-->HatchOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts a single-line text. It returns Nothing for an empty string, and also after logging
    ''' if a step throws. The database is passed in separately because exploded MText fragments have
    ''' none of their own.
    ''' </summary>
    Public Function DBTextOptions(ByVal database As Teigha.DatabaseServices.Database, ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGSingleText
        Try
            Dim DBText As Teigha.DatabaseServices.DBText = Element
            Dim Text As String = DBText.TextString
            If Text <> "" Then
                Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(DBText.LayerId, TrAct)
                Dim LayerColor As Color = layer.Color.ColorValue
                Dim AlignmentPoint As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(DBText.AlignmentPoint)
                Dim Position As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(DBText.Position)
                Dim GuiId As String = Guid.NewGuid.ToString
                Dim xmlText As New ISHGSingleText(GuiId, Position, Text)
                Dim ElementColor As Color = GetElementColor(DBText.Color, xmlText, DBText.Layer, database, TrAct)
                Dim LayerString As String = Block.Name & "_" & DBText.Layer
                xmlText.Document = XMLDoc
                xmlText.LayerName = LayerString
                xmlText.AcadLayer = DBText.Layer
                xmlText.AcadHandle = Hex(DBText.Handle.Value)
                xmlText.LineWidth = GetElementWidth(DBText.LineWeight, xmlText, database, TrAct)
                ' The font is built from the text style's descriptor. An empty typeface falls back
                ' to Arial, and PitchAndFamily is used as the point size, with 12 when it is 0.
                Dim Textstyle As Teigha.DatabaseServices.TextStyleTableRecord = TrAct.GetObject(DBText.TextStyleId, Teigha.DatabaseServices.OpenMode.ForRead)
                If Textstyle IsNot Nothing Then
                    Dim desc As Teigha.GraphicsInterface.FontDescriptor = Textstyle.Font
                    Dim currFontSize As Integer = 12
                    Dim currFontStyle As FontStyle = FontStyle.Regular
                    Dim currFontName As String = If(desc.TypeFace = "", "Arial", desc.TypeFace)
                    currFontSize = If(desc.PitchAndFamily = 0, 12, desc.PitchAndFamily)
                    If desc.Bold Then
                        currFontStyle = currFontStyle Or FontStyle.Bold
                    End If
                    If desc.Italic Then
                        currFontStyle = currFontStyle Or FontStyle.Italic
                    End If

                    Dim textFont = New Font(currFontName, currFontSize, currFontStyle)
                    xmlText.Font = textFont
                End If
                xmlText.AlignmentPoint = AlignmentPoint
                xmlText.Alignment = DBText.Justify
                xmlText.TextHeight = DBText.Height
                xmlText.WidthFactor = DBText.WidthFactor
                ' Normal width (factor 1) is stored as 0; any other factor, such as 0.8, is kept.
                If xmlText.WidthFactor = 1 Then
                    xmlText.WidthFactor = 0
                End If
                ' Mirroring in X reads backwards and mirroring in Y upside down.
                xmlText.UpsideDown = DBText.IsMirroredInY
                xmlText.Backwards = DBText.IsMirroredInX
                xmlText.Rotation = TORTERIO2DEngine.Math.Math.RadToDegree(DBText.Rotation)
                xmlText.Color = ElementColor
                xmlText.BlockName = Block.Name
                xmlText.LayerPlotable = layer.IsPlottable

                'Gezeichnete Begrenzung
                Using cpText As Teigha.DatabaseServices.DBText = DBText.Clone

                    'Boundary ohne Drehung ermitteln
                    cpText.Rotation = 0
                    ' Bounds on the unrotated clone gives an axis-aligned box. It is Nothing when
                    ' the text has no extents, and then AcadBound stays unset.
                    Dim bound As Teigha.DatabaseServices.Extents3d? = cpText.Bounds
                    If bound.HasValue Then
                        Dim szWidth As Single = CType(bound.Value.MaxPoint.X - bound.Value.MinPoint.X, Single)
                        Dim szHeight As Single = CType(bound.Value.MaxPoint.Y - bound.Value.MinPoint.Y, Single)

                        ' The box comes from the min corner plus its size. Min (2,3) and max
                        ' (12,5) give a rectangle at (2,3) that is 10 wide and 2 high, in
                        ' block-origin coordinates.
                        xmlText.AcadBound = New System.Drawing.RectangleF(bound.Value.MinPoint.X, bound.Value.MinPoint.Y, szWidth, szHeight)
                    End If
                End Using
                Return xmlText
            Else
                Return Nothing
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Textobjektes", "mBlockdefs-->CircleOptions", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts an attribute definition. Unlike DBTextOptions there is no empty-text check, so an
    ''' attribute with an empty default is still converted.
    ''' </summary>
    Public Function AttributeOptions(ByVal Element As Teigha.DatabaseServices.DBObject, ByVal Block As Teigha.DatabaseServices.BlockTableRecord, ByVal TrAct As Teigha.DatabaseServices.Transaction, ByVal XMLDoc As TORTERIO.TORTERIO2DEngine.TORTERIODocuments.ISHGDocument) As ISHGAttribute
        Try
            Dim attdef As Teigha.DatabaseServices.AttributeDefinition = Element
            Dim AttributText As String = attdef.TextString
            Dim layer As Teigha.DatabaseServices.LayerTableRecord = GetAcadLayer(attdef.LayerId, TrAct)
            Dim LayerColor As Color = layer.Color.ColorValue
            Dim AlignmentPoint As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(attdef.AlignmentPoint)
            Dim Position As TORTERIOGeometrics.TORTERIOPoint = Point3dToTORTERIOPoint(attdef.Position)
            Dim GuiId As String = Guid.NewGuid.ToString
            Dim xmlAttribut As New ISHGAttribute(GuiId, Position, AttributText)
            Dim ElementColor As Color = GetElementColor(attdef.Color, xmlAttribut, attdef.Layer, Element.Database, TrAct)
            Dim layname As String = Block.Name & "_" & attdef.Layer
            ' Marks the result as a definition rather than a filled-in value. TextString serves as
            ' both the displayed text and AcadVorgabe.
            xmlAttribut.IsDefinition = True
            xmlAttribut.Document = XMLDoc
            xmlAttribut.LayerName = layname
            xmlAttribut.AcadLayer = attdef.Layer
            xmlAttribut.AcadHandle = Hex(attdef.Handle.Value)
            xmlAttribut.LineWidth = GetElementWidth(attdef.LineWeight, xmlAttribut, Element.Database, TrAct)
            xmlAttribut.AlignmentPoint = AlignmentPoint
            xmlAttribut.Alignment = attdef.Justify
            xmlAttribut.TextHeight = attdef.Height
            xmlAttribut.WidthFactor = attdef.WidthFactor
            If xmlAttribut.WidthFactor = 1 Then
                xmlAttribut.WidthFactor = 0
            End If
            xmlAttribut.UpsideDown = attdef.IsMirroredInY
            xmlAttribut.Backwards = attdef.IsMirroredInX
            xmlAttribut.Rotation = TORTERIO2DEngine.Math.Math.RadToDegree(attdef.Rotation)
            xmlAttribut.Color = ElementColor
            ' The Invisible flag is copied as it is. The caller's visibility test looks only at
            ' layer state and the entity's Visible property, not at this flag.
            xmlAttribut.Invisible = attdef.Invisible
            xmlAttribut.AcadTag = attdef.Tag
            xmlAttribut.AcadEingAufforderung = attdef.Prompt
            xmlAttribut.AcadVorgabe = attdef.TextString
            xmlAttribut.BlockName = Block.Name
            xmlAttribut.LayerPlotable = layer.IsPlottable
            'Hier werden noch die Attributdefinitonen herausgelesen (nicht übergeben)
            xmlAttribut.AcadBezeichnung = ""
            ' Same font rules as for DBText: empty typeface becomes Arial, and PitchAndFamily is
            ' the size, with 0 meaning 12.
            Dim Textstyle As Teigha.DatabaseServices.TextStyleTableRecord = TrAct.GetObject(attdef.TextStyleId, Teigha.DatabaseServices.OpenMode.ForRead)
            If Textstyle IsNot Nothing Then
                Dim desc As Teigha.GraphicsInterface.FontDescriptor = Textstyle.Font
                Dim currFontSize As Integer = 12
                Dim currFontStyle As FontStyle = FontStyle.Regular
                Dim currFontName As String = If(desc.TypeFace = "", "Arial", desc.TypeFace)
                currFontSize = If(desc.PitchAndFamily = 0, 12, desc.PitchAndFamily)
                If desc.Bold Then
                    currFontStyle = currFontStyle Or FontStyle.Bold
                End If
                If desc.Italic Then
                    currFontStyle = currFontStyle Or FontStyle.Italic
                End If

                Dim textFont = New Font(currFontName, currFontSize, currFontStyle)
                xmlAttribut.Font = textFont
            End If

            'Gezeichnete Begrenzung
            Using cattdef As Teigha.DatabaseServices.AttributeDefinition = attdef.Clone

                'Boundary ohne Drehung ermitteln
                cattdef.Rotation = 0
                ' As with DBText, the bounds are taken from an unrotated clone. The Using block
                ' disposes the clone, which belongs to no database.
                Dim bound As Teigha.DatabaseServices.Extents3d? = cattdef.Bounds
                If bound.HasValue Then
                    Dim szWidth As Single = CType(bound.Value.MaxPoint.X - bound.Value.MinPoint.X, Single)
                    Dim szHeight As Single = CType(bound.Value.MaxPoint.Y - bound.Value.MinPoint.Y, Single)

                    xmlAttribut.AcadBound = New System.Drawing.RectangleF(bound.Value.MinPoint.X, bound.Value.MinPoint.Y, szWidth, szHeight)
                End If
            End Using

            Return xmlAttribut
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim erstellen eines Attributobjektes", "mBlockdefs-->CircleOptions", ex)
            Return Nothing
        End Try
    End Function

End Module

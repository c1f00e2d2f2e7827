' Turns the boundary loops of a BricsCAD hatch into closed polylines made only of straight
' segments, and either adds them to the drawing or returns them as point lists.
' getHatchBordersSegmented does the shared work: it filters loops by hatch style and loop type,
' samples arcs, ellipses and other curves into vertices, and returns the polylines sorted by area,
' largest first. getHatchOutlineHandles runs it on a hatch the user selects, inside a document
' lock and a transaction, and appends the result to the hatch's owner. GetHatchOutlinesList turns
' the same result into point lists and passes them through KillDoubleOutlines and CleanPolys.
' getHatchOutlines builds unsampled arcs, circles, splines and ellipses from the loops instead.
Imports System.Math
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Tools
Public Module cHatchOutline

    ''' <summary>
    ''' Returns one point list per kept hatch loop, after duplicates are removed and pairs are
    ''' combined by CleanPolys. It returns Nothing when getHatchBordersSegmented fails or gets no
    ''' transaction or hatch. tsegmentsize goes straight through as the sampling step.
    ''' </summary>
    Public Function GetHatchOutlinesList(ta As Transaction, tHatch As Hatch, tsegmentsize As Double) As List(Of List(Of Point2d))

        Dim tBorders = getHatchBordersSegmented(ta, tHatch, tsegmentsize)
        If tBorders IsNot Nothing Then
            Dim tlistP As New List(Of List(Of Point2d))
            For Each tBorder As Entity In tBorders
                ' The polylines come from getHatchBordersSegmented with zero bulges, so reading
                ' only their vertices loses no geometry.
                tlistP.Add(Poly2PntList(tBorder))
                ' These polylines were never added to the database, so this method owns them and
                ' must dispose them itself.
                tBorder.Dispose()
            Next

            Return CleanPolys(tlistP)
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' The whole command runs under a document lock and one transaction. A hatch is selected, its
    ''' loops are sampled with a step of 40, and the resulting polylines are added as new entities
    ''' in the same block table record as the hatch.
    ''' </summary>
    Public Sub getHatchOutlineHandles(ByRef AcadDoc As Document)


        Dim acDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try

            acDocLock = AcadDoc.LockDocument

            TrAct = AcadDoc.TransactionManager.StartTransaction

            ' Opens the picked entity for read only. The borders are new objects, so the hatch
            ' itself is never modified.
            Dim tEntity As Entity = TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName(TrAct, AcadDoc, "Select Hatch: ", GetType(Hatch).ToString, OpenMode.ForRead, True)

            If tEntity IsNot Nothing Then

                ' This assignment is an implicit cast. If the selection is not a Hatch, it throws
                ' and the catch below logs the error.
                Dim tHatch As Hatch = tEntity

                Dim tBorders = getHatchBordersSegmented(TrAct, tHatch, 40)

                If tBorders IsNot Nothing AndAlso tBorders.Count > 0 Then

                    Dim BTR As BlockTableRecord
                    ' The owner of the hatch (model space, a layout or a block) is opened for
                    ' write, so the outlines land in the same space as the hatch.
                    BTR = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tEntity.OwnerId, OpenMode.ForWrite)

                    For Each tBorder As Entity In tBorders
                        BTR.AppendEntity(tBorder)
                        ' Registering each new entity with the transaction hands its lifetime to
                        ' the transaction, so these borders are not disposed here.
                        TrAct.AddNewlyCreatedDBObject(tBorder, True)
                    Next

                End If

            End If


            ' Commit runs only when no step above threw. Otherwise the Finally block disposes the
            ' uncommitted transaction, and none of the appended borders are kept. When nothing was
            ' selected, or no borders were made, the commit simply changes nothing.
            TrAct.Commit()

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Erzeugen der Schraffur-Umrandung", "TORTERIO.Tools.cHatchOutline.getHatchOutlineHandles", ex)


        Finally
            ' The transaction is disposed before the lock is released, so it ends while the
            ' document is still locked.
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If

            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Builds one new closed polyline for each accepted loop, using only straight segments, and
    ''' returns them sorted by area, largest first. The returned objects are not database-resident,
    ''' and the caller owns them. If anything outside the per-edge handlers throws, the partial
    ''' result is dropped and Nothing is returned.
    ''' </summary>
    Private Function getHatchBordersSegmented(ByRef TrAct As Transaction, ByRef Hatch As Hatch, SegSize As Double) As DBObjectCollection
        Try
            Dim allLoops As New DBObjectCollection
            If TrAct IsNot Nothing AndAlso Hatch IsNot Nothing AndAlso Hatch.NumberOfLoops > 0 Then

                For n As Integer = 0 To Hatch.NumberOfLoops - 1
                    Dim hatchPoly As New Polyline
                    Dim Loop1 As HatchLoop = Hatch.GetLoopAt(n)

                    ' This is an exact comparison with the combined flags. Only a loop whose type
                    ' is precisely External plus NotClosed is skipped. An External loop that
                    ' carries other flags, or lacks NotClosed, still passes.
                    If (Not Loop1.LoopType = (HatchLoopTypes.External Or HatchLoopTypes.NotClosed)) Then

                        ' Applies the hatch style. Normal keeps every loop, Ignore keeps only
                        ' loops with the External bit, and Outer keeps loops with either the
                        ' External or the Outermost bit. A rejected loop reaches the dispose
                        ' branch below.
                        If (Hatch.HatchStyle = HatchStyle.Normal OrElse (Hatch.HatchStyle = HatchStyle.Ignore AndAlso (Loop1.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External) OrElse (Hatch.HatchStyle = HatchStyle.Outer AndAlso ((Loop1.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External OrElse (Loop1.LoopType And HatchLoopTypes.Outermost) = HatchLoopTypes.Outermost))) Then

                            If Loop1.IsPolyline Then

                                ' Polyline loops are first rebuilt with their bulges, so the
                                ' sampling call can see the arc segments.
                                Dim Poly As New Polyline
                                For Each tSeg As BulgeVertex In Loop1.Polyline
                                    Poly.AddVertexAt(Poly.NumberOfVertices, New Point2d(tSeg.Vertex.X, tSeg.Vertex.Y), tSeg.Bulge, 0, 0)
                                Next
                                Poly.Closed = True

                                ' The polyline loop gets SegSize / 100 as its argument, for
                                ' example 0.4 when SegSize is 40, together with a fixed 0.001. The
                                ' edge-based branch below uses SegSize directly.
                                Dim testP As Point3dCollection = TORTERIOAcadConn.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Poly, SegSize / 100.0, 0.001)

                                For Each tPPP As Point3d In testP
                                    hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(tPPP.X, tPPP.Y), 0, 0, 0)
                                Next
                                hatchPoly.Closed = True
                                allLoops.Add(hatchPoly)
                                ' Only the temporary bulged polyline is disposed. hatchPoly is
                                ' kept in allLoops.
                                Poly.Dispose()

                            Else

                                For Each edge As Curve2d In Loop1.Curves

                                    ' A failing edge is skipped with a message; the loop is still
                                    ' closed from the points of the remaining edges.
                                    Try
                                        Select Case edge.GetType.ToString
                                            Case GetType(Teigha.Geometry.LineSegment2d).ToString
                                                Dim line As Teigha.Geometry.LineSegment2d = edge

                                                ' Each line edge adds both of its end points.
                                                ' Consecutive edges that share an end point
                                                ' therefore leave two identical vertices in the
                                                ' polyline.
                                                hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(line.StartPoint.X, line.StartPoint.Y), 0, 0, 0)
                                                hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(line.EndPoint.X, line.EndPoint.Y), 0, 0, 0)



                                            Case GetType(CircularArc2d).ToString
                                                Dim Arc As CircularArc2d = edge

                                                ' The sweep is only reduced while it is above 2π,
                                                ' and negative values stay as they are. For example,
                                                ' StartAngle 0.2 and EndAngle 7.0 give 6.8, which
                                                ' reduces to about 0.517. A sweep of exactly 2π
                                                ' stays 2π and is treated as a full circle.
                                                Dim delAng As Double = Arc.EndAngle - Arc.StartAngle
                                                Do While delAng > 2 * PI
                                                    delAng -= 2 * PI
                                                Loop

                                                If Math.Abs(delAng) > 0.000001 AndAlso Math.Abs(delAng - 2 * PI) > 0.000001 Then

                                                    Dim tPar As Double = edge.GetParameterOf(edge.StartPoint)
                                                    Dim tEndPar As Double = edge.GetParameterOf(edge.EndPoint)
                                                    Dim ttlength As Double = edge.GetLength(tPar, tEndPar)
                                                    ' The number of samples is the edge length divided
                                                    ' by SegSize plus 3, truncated by Int. For example,
                                                    ' length 100 with SegSize 40 gives Int(5.5) = 5
                                                    ' points, which includes both ends.
                                                    Dim testPntList As Point2d() = edge.GetSamplePoints(Int(ttlength / SegSize + 3))
                                                    For Each tPPP As Point2d In testPntList
                                                        hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(tPPP.X, tPPP.Y), 0, 0, 0)
                                                    Next


                                                Else

                                                    ' A full or zero-sweep circle is rebuilt as a Circle
                                                    ' entity in the XY plane and sampled by
                                                    ' CurveToPoints, then disposed.
                                                    Dim tCircl As New Circle(New Point3d(Arc.Center.X, Arc.Center.Y, 0), Vector3d.ZAxis, Arc.Radius)

                                                    Dim testP As Point3dCollection = TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints(tCircl, SegSize, False, True)

                                                    For Each tPPP As Point3d In testP
                                                        hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(tPPP.X, tPPP.Y), 0, 0, 0)
                                                    Next
                                                    tCircl.Dispose()

                                                End If

                                            Case GetType(EllipticalArc2d).ToString
                                                Dim Arc As EllipticalArc2d = edge

                                                ' A closed elliptical edge is rebuilt as an Ellipse:
                                                ' the major axis vector is scaled by MajorRadius,
                                                ' and the radius ratio is minor over major. That
                                                ' entity is sampled. An open elliptical arc is
                                                ' sampled directly, with the same count rule used
                                                ' for circular arcs.
                                                If edge.IsClosed Then
                                                    Dim tEllip As New Ellipse(New Point3d(Arc.Center.X, Arc.Center.Y, 0), Vector3d.ZAxis, New Vector3d(Arc.MajorAxis.X, Arc.MajorAxis.Y, 0) * Arc.MajorRadius, Arc.MinorRadius / Arc.MajorRadius, Arc.StartAngle, Arc.EndAngle)
                                                    tEllip.StartAngle = Arc.StartAngle
                                                    tEllip.EndAngle = Arc.EndAngle

                                                    Dim testP As Point3dCollection = TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints(tEllip, SegSize, False, True)

                                                    For Each tPPP As Point3d In testP
                                                        hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(tPPP.X, tPPP.Y), 0, 0, 0)
                                                    Next
                                                    tEllip.Dispose()
                                                Else
                                                    Dim tPar As Double = edge.GetParameterOf(edge.StartPoint)
                                                    Dim tEndPar As Double = edge.GetParameterOf(edge.EndPoint)
                                                    Dim ttlength As Double = edge.GetLength(tPar, tEndPar)
                                                    Dim testPntList As Point2d() = edge.GetSamplePoints(Int(ttlength / SegSize + 3))
                                                    For Each tPPP As Point2d In testPntList
                                                        hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(tPPP.X, tPPP.Y), 0, 0, 0)
                                                    Next
                                                End If


                                            ' Every other curve type, such as a NURBS edge, is
                                            ' sampled with the same length-based count.
                                            Case Else
                                                Dim tPar As Double = edge.GetParameterOf(edge.StartPoint)
                                                Dim tEndPar As Double = edge.GetParameterOf(edge.EndPoint)
                                                Dim ttlength As Double = edge.GetLength(tPar, tEndPar)
                                                Dim testPntList As Point2d() = edge.GetSamplePoints(Int(ttlength / SegSize + 3))
                                                For Each tPPP As Point2d In testPntList
                                                    hatchPoly.AddVertexAt(hatchPoly.NumberOfVertices, New Point2d(tPPP.X, tPPP.Y), 0, 0, 0)
                                                Next

                                        End Select
                                    Catch ex As Exception
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Schraffur-Kante konnte nicht segmentiert werden", "TORTERIO.Tools.cHatchOutline.getHatchBordersSegmented", ex)
                                    End Try

                                Next

                                ' Closing the polyline joins the last sampled point back to the
                                ' first. If every edge failed, an empty polyline is still added.
                                hatchPoly.Closed = True
                                allLoops.Add(hatchPoly)
                            End If
                            hatchPoly = Nothing

                        Else

                            ' For a loop rejected by the hatch style, the unused polyline is
                            ' disposed so it does not leak.
                            If hatchPoly IsNot Nothing Then
                                hatchPoly.Dispose()
                                hatchPoly = Nothing
                            End If

                        End If
                    Else
                        ' A loop skipped by its type is disposed the same way.
                        hatchPoly.Dispose()
                    End If
                Next
            End If

            'search outline



            Dim retList As New DBObjectCollection
            ' Repeatedly takes the loop with the largest Area, so retList ends up ordered from
            ' largest to smallest. largestArea starts at -1, so even a zero-area loop gets picked and
            ' each pass removes one loop, which ends the loop. On equal areas the first one met
            ' wins.
            Do While allLoops.Count > 0
                Dim largestArea As Double = -1
                Dim outLine As Polyline = Nothing
                For Each tpoly As Polyline In allLoops
                    If tpoly.Area > largestArea Then
                        largestArea = tpoly.Area
                        outLine = tpoly
                    End If

                Next

                If outLine IsNot Nothing Then
                    retList.Add(outLine)
                    allLoops.Remove(outLine)
                    outLine = Nothing
                Else
                End If
            Loop

            ' Each loop that was kept appears exactly once in retList.
            Return retList
        Catch ex As Exception
            ' Callers treat Nothing as "no outlines" and skip all further work.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns unsampled entities for the loops. A polyline loop becomes one Polyline with its
    ''' bulges kept. Each edge of any other loop becomes its own entity: a two-vertex Polyline, an
    ''' Arc, a Circle, a Spline or an Ellipse. Unlike getHatchBordersSegmented, it applies no filter
    ''' by loop type or hatch style.
    ''' </summary>
    Private Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch) As DBObjectCollection

        Try
            Dim tret As New DBObjectCollection
            If TrAct IsNot Nothing AndAlso Hatch IsNot Nothing AndAlso Hatch.NumberOfLoops > 0 Then

                For n As Integer = 0 To Hatch.NumberOfLoops - 1

                    Dim Loop1 As HatchLoop = Hatch.GetLoopAt(n)
                    If Loop1.IsPolyline Then

                        Dim Poly As New Polyline
                        For Each tSeg As BulgeVertex In Loop1.Polyline
                            Poly.AddVertexAt(Poly.NumberOfVertices, New Point2d(tSeg.Vertex.X, tSeg.Vertex.Y), tSeg.Bulge, 0, 0)
                        Next

                        tret.Add(Poly)

                    Else

                        For Each edge As Curve2d In Loop1.Curves

                            Try
                                Select Case edge.GetType.ToString
                                    Case GetType(Teigha.Geometry.LineSegment2d).ToString
                                        Dim line As Teigha.Geometry.LineSegment2d = edge

                                        Dim TmpPoly As New Polyline

                                        TmpPoly.AddVertexAt(0, New Point2d(line.StartPoint.X, line.StartPoint.Y), 0, 0, 0)
                                        TmpPoly.AddVertexAt(1, New Point2d(line.EndPoint.X, line.EndPoint.Y), 0, 0, 0)
                                        tret.Add(TmpPoly)

                                    Case GetType(CircularArc2d).ToString
                                        Dim Arc As CircularArc2d = edge

                                        Dim delAng As Double = Arc.EndAngle - Arc.StartAngle
                                        Do While delAng > 2 * PI
                                            delAng -= 2 * PI
                                        Loop


                                        If Math.Abs(delAng) > 0.000001 AndAlso Math.Abs(delAng - 2 * PI) > 0.000001 Then

                                            Dim tStartAng As Double = Arc.StartAngle
                                            Dim tendAng As Double = Arc.EndAngle
                                            Dim tAxis As Vector3d = Vector3d.ZAxis

                                            ' For a clockwise arc, the Arc is built around the
                                            ' negative Z normal, and both the start and end angles
                                            ' are reduced by π.
                                            If Arc.IsClockWise Then
                                                tStartAng = Arc.StartAngle - PI
                                                tendAng = Arc.EndAngle - PI
                                                tAxis = New Vector3d(0, 0, -1)
                                            End If

                                            Dim tArc As New Arc(New Point3d(Arc.Center.X, Arc.Center.Y, 0), tAxis, Arc.Radius, tStartAng, tendAng)

                                            tret.Add(tArc)
                                        Else

                                            ' The same tolerances as in the segmented path decide
                                            ' whether an arc is treated as full, so a 2π sweep
                                            ' becomes a Circle here.
                                            Dim tCircl As New Circle(New Point3d(Arc.Center.X, Arc.Center.Y, 0), Vector3d.ZAxis, Arc.Radius)

                                            tret.Add(tCircl)
                                        End If

                                    ' The NURBS edge is copied into a Spline. Its control points
                                    ' are lifted to Z = 0, and its knots and weights are copied in
                                    ' order. The degree, the rational flag and the closed flag are
                                    ' kept, and both tolerances are 1e-6.
                                    Case GetType(NurbCurve2d).ToString
                                        Dim NurbC2d As NurbCurve2d = edge

                                        Dim tcontrol As New Point3dCollection
                                        Dim tweights As DoubleCollection
                                        Dim tknots As DoubleCollection

                                        For i As Integer = 0 To NurbC2d.NumControlPoints - 1
                                            Dim ptin As Point2d = NurbC2d.GetControlPointAt(i)
                                            tcontrol.Add(New Point3d(ptin.X, ptin.Y, 0))
                                        Next

                                        tknots = New DoubleCollection
                                        For i As Integer = 0 To NurbC2d.Knots.Count - 1
                                            tknots.Add(NurbC2d.Knots(i))
                                        Next

                                        tweights = New DoubleCollection
                                        For i As Integer = 0 To NurbC2d.NumWeights - 1
                                            tweights.Add(NurbC2d.GetWeightAt(i))
                                        Next

                                        Dim tSpline As New Spline(NurbC2d.Degree, NurbC2d.IsRational, NurbC2d.IsClosed, False, tcontrol, tknots, tweights, 0.000001, 0.000001)


                                        tret.Add(tSpline)

                                    Case GetType(EllipticalArc2d).ToString
                                        Dim Arc As EllipticalArc2d = edge

                                        Dim tEllip As New Ellipse(New Point3d(Arc.Center.X, Arc.Center.Y, 0), Vector3d.ZAxis, New Vector3d(Arc.MajorAxis.X, Arc.MajorAxis.Y, 0) * Arc.MajorRadius, Arc.MinorRadius / Arc.MajorRadius, Arc.StartAngle, Arc.EndAngle)
                                        tEllip.StartAngle = Arc.StartAngle
                                        tEllip.EndAngle = Arc.EndAngle
                                        tret.Add(tEllip)

                                    ' Edge types not listed above produce no entity. An edge that
                                    ' throws is also dropped silently, so the returned collection
                                    ' can miss pieces of a loop.
                                    Case Else


                                End Select
                            Catch ex As Exception
                            End Try

                        Next

                    End If

                Next

            End If

            Return tret
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Expects a non-Nothing list. Duplicates are removed first. Each pass then takes the head list
    ''' and looks for the first later list for which TORTERIOMath.IsCompInArea(head, other) is true.
    ''' If one is found, that list is replaced by CombinePolys(head, other) and the head is dropped.
    ''' If none is found, the head goes to the result.
    ''' </summary>
    Public Function CleanPolys(tPolys As List(Of List(Of Point2d))) As List(Of List(Of Point2d))

        tPolys = KillDoubleOutlines(tPolys)

        Dim tretPolys As New List(Of List(Of Point2d))
        ' Every pass builds a list without the head, so the list shrinks by one each time and the
        ' loop always ends. For example, with [A, B, C] and a match for A and C, the next pass
        ' sees [B, combine(A, C)], and A is not returned on its own.
        Do While tPolys.Count > 0
            Dim tchanged As Boolean = False
            Dim tcompTrue As Boolean = False
            Dim tNewPolys As New List(Of List(Of Point2d))
            For i As Integer = 1 To tPolys.Count - 1

                ' tchanged limits each pass to a single combination. All later lists are copied
                ' unchanged, even if they would also match the head.
                If tchanged = False AndAlso TORTERIOMath.IsCompInArea(tPolys(0), tPolys(i)) Then
                    tcompTrue = True
                    tNewPolys.Add(TORTERIOMath.CombinePolys(tPolys(0), tPolys(i)))
                    tchanged = True
                ElseIf tchanged = False Then
                    tNewPolys.Add(tPolys(i))
                ElseIf tchanged = True Then
                    tNewPolys.Add(tPolys(i))
                End If

            Next

            ' A head that was combined is dropped here, because its combined form stays in the
            ' working list and is checked again in a later pass.
            If tcompTrue = False Then
                tretPolys.Add(tPolys(0))
            End If
            tPolys = tNewPolys
        Loop

        ' An empty input returns an empty list.
        Return tretPolys
    End Function

    ''' <summary>
    ''' Copies the vertex positions in order. Bulges and the closed flag are not carried over, so
    ''' arcs are only kept if the polyline was already segmented.
    ''' </summary>
    Public Function Poly2PntList(tPoly As Polyline) As List(Of Point2d)
        Dim tret As New List(Of Point2d)
        For i As Integer = 0 To tPoly.NumberOfVertices - 1
            tret.Add(tPoly.GetPoint2dAt(i))
        Next
        Return tret
    End Function

    ''' <summary>
    ''' Keeps the first list of each group that TORTERIOMath.CmpArea judges equal, and the surviving
    ''' lists keep their input order. Each candidate is compared only with lists already kept, so
    ''' the cost grows roughly with the square of the count.
    ''' </summary>
    Public Function KillDoubleOutlines(tPolys As List(Of List(Of Point2d))) As List(Of List(Of Point2d))
        Dim tret As New List(Of List(Of Point2d))

        For Each ttPoly As List(Of Point2d) In tPolys
            Dim isDouble As Boolean = False
            For i As Integer = 0 To tret.Count - 1
                ' There is no early exit after a match, but the result is the same, because a
                ' single match is enough to reject the candidate.
                If TORTERIOMath.CmpArea(ttPoly, tret(i)) Then
                    isDouble = True
                End If
            Next
            If isDouble = False Then
                tret.Add(ttPoly)
            End If

        Next

        Return tret
    End Function

End Module
End Namespace

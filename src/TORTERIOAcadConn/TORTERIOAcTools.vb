Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIOAcadConn

''' <summary>
''' Helpers on the open drawing: opening objects, reading attributes, selecting and segmenting.
''' </summary>
Public Class TORTERIOAcTools

    ''' <summary>
    ''' Opens the object within the transaction. Nothing (and a message) when it cannot be opened.
    ''' </summary>
    Public Shared Function getObjectByObjectID(ByVal ta As Transaction, ByVal id As ObjectId, ByVal Mode As OpenMode) As DBObject
        Dim ReturnValue As DBObject = Nothing
        Try
            ReturnValue = ta.GetObject(id, Mode)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Objekt konnte nicht geöffnet werden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The attribute reference with the tag (case ignored), opened in Mode. Nothing when the block
    ''' reference has no such attribute.
    ''' </summary>
    Public Shared Function BlockRefGetAttRef(ByVal ta As Transaction, ByVal Atts As AttributeCollection, ByVal Tag As String, ByVal Mode As OpenMode) As AttributeReference
        Dim ReturnValue As AttributeReference = Nothing
        Try
            For Each AttId As ObjectId In Atts
                Dim Att As AttributeReference = TryCast(ta.GetObject(AttId, OpenMode.ForRead), AttributeReference)
                If Att IsNot Nothing AndAlso String.Compare(Att.Tag, Tag, True) = 0 Then
                    ReturnValue = ta.GetObject(AttId, Mode)
                    Exit For
                End If
            Next
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Attribut '" & Tag & "' konnte nicht gelesen werden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Text of the attribute with the tag (case ignored); "" when there is no such attribute.
    ''' </summary>
    Public Shared Function BlockRefGetAttValue(ByVal ta As Transaction, ByVal Atts As AttributeCollection, ByVal Tag As String) As String
        Dim ReturnValue As String = ""
        Dim Att As AttributeReference = BlockRefGetAttRef(ta, Atts, Tag, OpenMode.ForRead)
        If Att IsNot Nothing AndAlso Att.TextString IsNot Nothing Then ReturnValue = Att.TextString
        Return ReturnValue
    End Function

    ''' <summary>
    ''' All block references of the named blocks (DXF 2, "*" wildcards) in the drawing, on the layer
    ''' when one is given (DXF 8). ModelSpaceOnly limits them to model space, CurrentLayoutOnly to the
    ''' current layout, and LayoutName (when not empty) to that layout (DXF 410); without these, every
    ''' space is searched. Nothing when none is found.
    ''' </summary>
    Public Shared Function getSelectionSet_ByBlockNames(ByVal ed As Editor, _
                                                        ByVal BlockNames As String, _
                                                        ByVal LayerName As String, _
                                                        ByVal ModelSpaceOnly As Boolean, _
                                                        ByVal CurrentLayoutOnly As Boolean, _
                                                        ByVal LayoutName As String) As SelectionSet
        Dim ReturnValue As SelectionSet = Nothing
        If ed IsNot Nothing AndAlso BlockNames IsNot Nothing AndAlso BlockNames.Trim.Length > 0 Then
            Try
                '+++ space to search
                Dim Space As String = ""
                If ModelSpaceOnly Then
                    Space = "Model"
                ElseIf CurrentLayoutOnly Then
                    Space = LayoutManager.Current.CurrentLayout
                ElseIf LayoutName IsNot Nothing Then
                    Space = LayoutName.Trim
                End If

                '+++ build the filter
                Dim Values As New List(Of TypedValue)
                Values.Add(New TypedValue(0, "INSERT"))
                Values.Add(New TypedValue(2, BlockNames.Trim))
                If LayerName IsNot Nothing AndAlso LayerName.Trim.Length > 0 Then Values.Add(New TypedValue(8, LayerName.Trim))
                If Space.Length > 0 Then Values.Add(New TypedValue(410, Space))

                Dim SelRes As PromptSelectionResult = ed.SelectAll(New SelectionFilter(Values.ToArray))
                If SelRes IsNot Nothing AndAlso SelRes.Status = PromptStatus.OK Then ReturnValue = SelRes.Value
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei der Auswahl der Blöcke '" & BlockNames & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
                ReturnValue = Nothing
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Unzureichende Parameter bei Funktionsaufruf", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Lets the user pick one entity (Editor.GetEntity with the prompt) and opens it in Mode. The
    ''' entity is returned only when its type name (GetType.ToString, e.g.
    ''' "Teigha.DatabaseServices.Hatch") equals GeomName; otherwise, and on cancel, Nothing. With
    ''' ReportMismatch a wrong pick is reported on the command line.
    ''' </summary>
    Public Shared Function selectSingle_byGeomName(ByVal ta As Transaction, _
                                                   ByVal doc As Document, _
                                                   ByVal Prompt As String, _
                                                   ByVal GeomName As String, _
                                                   ByVal Mode As OpenMode, _
                                                   ByVal ReportMismatch As Boolean) As Entity
        Dim ReturnValue As Entity = Nothing
        Try
            Dim Res As PromptEntityResult = doc.Editor.GetEntity(Prompt)
            If Res IsNot Nothing AndAlso Res.Status = PromptStatus.OK Then
                Dim Obj As DBObject = ta.GetObject(Res.ObjectId, Mode)
                If Obj IsNot Nothing AndAlso Obj.GetType.ToString = GeomName Then
                    ReturnValue = TryCast(Obj, Entity)
                ElseIf ReportMismatch Then
                    doc.Editor.WriteMessage(vbLf & "Das gewählte Objekt ist kein " & GeomName & vbLf)
                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei der Objektwahl", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The layer of that name, opened in Mode. Nothing (and a message) when the drawing has none.
    ''' </summary>
    Public Shared Function getLayerDef(ByVal ta As Transaction, ByVal db As Database, ByVal LayerName As String, ByVal Mode As OpenMode) As LayerTableRecord
        Dim ReturnValue As LayerTableRecord = Nothing
        Try
            Dim LayTbl As LayerTable = ta.GetObject(db.LayerTableId, OpenMode.ForRead)
            If LayTbl.Has(LayerName) Then
                ReturnValue = ta.GetObject(LayTbl(LayerName), Mode)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Layer '" & LayerName & "' nicht gefunden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getLayerDef", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Layer '" & LayerName & "' konnte nicht gelesen werden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getLayerDef", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Points along the curve with pieces of at most SegSize length. SegStraight also splits
    ''' straight pieces (otherwise they keep their vertices); SkipClosingPoint leaves out the end
    ''' point of a closed curve, which repeats its start point. Points closer than 0.001 count as
    ''' one. Nothing on error.
    ''' </summary>
    Public Shared Function CurveToPoints(ByVal c As Curve, ByVal SegSize As Double, ByVal SegStraight As Boolean, ByVal SkipClosingPoint As Boolean) As Point3dCollection
        Return TORTERIOCurveSegmented.SegmentCurve(c, SegSize, SegStraight, SkipClosingPoint, 0.001)
    End Function

End Class
End Namespace

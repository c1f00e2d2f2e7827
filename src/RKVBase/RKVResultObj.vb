Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace RKVBase
''' <summary>
''' A drawing element collected for the export, with the trade it belongs to and its ratings on
''' the layouts. The subclasses RKVResultPoint, RKVResultLine and RKVResultArea are told apart by
''' their exact type name, so there must be no further subclasses.
''' </summary>
Public MustInherit Class RKVResultObj

    ''' <summary>
    ''' The element in the drawing, and whether it sits in model space (else in a layout).
    ''' </summary>
    Public pOrigEntID As ObjectId
    Public pOrigEntInModelSpace As Boolean
    ''' <summary>
    ''' The trade the element was collected for.
    ''' </summary>
    Public pGewerk As RKVGewerkItem
    ''' <summary>
    ''' The layouts showing the element, by layout name; filled by MultiLayout.BewerteElemLayout.
    ''' </summary>
    Public Layouts As SortedList(Of String, TORTERIOLayoutBewert) = Nothing
    ''' <summary>
    ''' Ids of the element's record in the facility database and its configuration; empty and 0
    ''' when there is no database.
    ''' </summary>
    Public pIDResultValue As String = ""
    Public pIDResultValue_HID As String = ""
    Public pConfigID As Integer = 0
    ''' <summary>
    ''' The xref the element comes from. Elements of the drawing itself have no xref and the
    ''' identity as XRefMatrix.
    ''' </summary>
    Public pIsFromXRef As Boolean = False
    Public XRefDwgName As String = ""
    Public XRefHandle As String = ""

    Public ReadOnly Property XRefMatrix As Matrix3d
        Get
            Return Matrix3d.Identity
        End Get
    End Property

    Protected Sub New(ByVal ta As Transaction, ByVal ent As Entity, ByVal gewerk As RKVGewerkItem)
        pOrigEntID = ent.ObjectId
        pGewerk = gewerk
        Dim ownerBtr As BlockTableRecord = ta.GetObject(ent.BlockId, OpenMode.ForRead)
        pOrigEntInModelSpace = String.Equals(ownerBtr.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' The objects of one trade, in the given order. With onlyRated only those rated on at least
    ''' one layout. Nothing gives an empty list.
    ''' </summary>
    Public Shared Function getFilteredObjs(ByVal ResObjects As List(Of RKVResultObj), ByVal GewerkItem As RKVGewerkItem, ByVal onlyRated As Boolean) As List(Of RKVResultObj)
        Dim ReturnValue As New List(Of RKVResultObj)
        If ResObjects IsNot Nothing Then
            For Each resobj As RKVResultObj In ResObjects
                If resobj.pGewerk Is GewerkItem Then
                    If Not onlyRated OrElse (resobj.Layouts IsNot Nothing AndAlso resobj.Layouts.Count > 0) Then ReturnValue.Add(resobj)
                End If
            Next
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The element's points, arcs segmented at segDist: a line's vertices, an area's outline.
    ''' Nothing when the element has none (points) or on an error.
    ''' </summary>
    Public Overridable Function getSegmentedVertizes(ByVal ta As Transaction, ByVal segDist As Double) As Point3dCollection
        Return Nothing
    End Function

    ''' <summary>
    ''' The attributes of the element when it is a block reference, else an empty list. The name
    ''' is the tag, or the entry of attTrans under the tag when it holds one (the lookup ignores
    ''' case). Nothing on an error.
    ''' </summary>
    Public Function getAttributes(ByVal ta As Transaction, ByVal attTrans As Microsoft.VisualBasic.Collection) As List(Of RKVResultAttItem)
        Dim ReturnValue As New List(Of RKVResultAttItem)
        Try
            Dim blkRef As BlockReference = TryCast(ta.GetObject(pOrigEntID, OpenMode.ForRead), BlockReference)
            If blkRef IsNot Nothing Then
                For Each attId As ObjectId In blkRef.AttributeCollection
                    Dim attRef As AttributeReference = ta.GetObject(attId, OpenMode.ForRead)
                    Dim attName As String = attRef.Tag
                    '+++ translate the tag
                    If attTrans IsNot Nothing AndAlso attTrans.Contains(attRef.Tag) Then attName = attTrans(attRef.Tag).ToString
                    ReturnValue.Add(New RKVResultAttItem(attRef.Tag, attName, attRef.TextString, attRef.Position.TransformBy(XRefMatrix)))
                Next
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Attribute nicht lesbar", "TORTERIO.RKVBase.RKVResultObj.getAttributes", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The element's colour index (ACI). ByLayer (256) is resolved to the layer's colour; ByBlock
    ''' stays 0.
    ''' </summary>
    Public Function GetColor(ByVal ta As Transaction, ByVal doc As Document) As Integer
        Dim ReturnValue As Integer = 7
        Try
            Dim ent As Entity = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = ent.ColorIndex
            If ReturnValue = 256 Then
                Dim layer As LayerTableRecord = ta.GetObject(ent.LayerId, OpenMode.ForRead)
                ReturnValue = layer.Color.ColorIndex
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Farbe nicht lesbar", "TORTERIO.RKVBase.RKVResultObj.GetColor", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

    Public Function getLayerName(ByVal ta As Transaction) As String
        Dim ReturnValue As String = ""
        Try
            Dim ent As Entity = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = ent.Layer
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Layer nicht lesbar", "TORTERIO.RKVBase.RKVResultObj.getLayerName", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

End Class
End Namespace

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace RKVBase
''' <summary>
''' A curve (line, polyline, arc, ...) collected for the export.
''' </summary>
Public Class RKVResultLine
    Inherits RKVResultObj

    ''' <summary>
    ''' Label blocks that carry the line's attributes; Nothing when none were collected.
    ''' </summary>
    Public pLabelObjs As List(Of RKVResultObj) = Nothing

    Public ReadOnly Property Labels As List(Of RKVResultObj)
        Get
            Return pLabelObjs
        End Get
    End Property

    Public Sub New(ByVal ta As Transaction, ByVal crv As Curve, ByVal gewerk As RKVGewerkItem)
        MyBase.New(ta, crv, gewerk)
    End Sub

    ''' <summary>
    ''' The curve's points, arcs segmented at segDist.
    ''' </summary>
    Public Overrides Function getSegmentedVertizes(ByVal ta As Transaction, ByVal segDist As Double) As Point3dCollection
        Dim ReturnValue As Point3dCollection = Nothing
        Try
            Dim crv As Curve = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = TORTERIO.TORTERIOAcadConn.TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(crv, segDist, 0.001)
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Linienzug nicht segmentierbar", "TORTERIO.RKVBase.RKVResultLine.getSegmentedVertizes", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' True when the curve is closed or its ends lie within tol of each other.
    ''' </summary>
    Public Function isClosed(ByVal ta As Transaction, ByVal tol As Double) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Dim crv As Curve = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = crv.Closed OrElse crv.StartPoint.DistanceTo(crv.EndPoint) <= tol
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Linienzug nicht lesbar", "TORTERIO.RKVBase.RKVResultLine.isClosed", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

End Class
End Namespace

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace RKVBase
''' <summary>
''' A hatch collected for the export.
''' </summary>
Public Class RKVResultArea
    Inherits RKVResultObj

    ''' <summary>
    ''' Label blocks that carry the area's attributes; Nothing when none were collected.
    ''' </summary>
    Public pLabelObjs As List(Of RKVResultObj) = Nothing

    Public Sub New(ByVal ta As Transaction, ByVal tHatch As Hatch, ByVal gewerk As RKVGewerkItem)
        MyBase.New(ta, tHatch, gewerk)
    End Sub

    ''' <summary>
    ''' The points of the hatch's outer outline (the largest one), arcs segmented at segDist, at
    ''' elevation 0. Holes inside it come joined into that outline (cHatchOutline.CleanPolys), not
    ''' left out. Nothing when the hatch gives no outline.
    ''' </summary>
    Public Overrides Function getSegmentedVertizes(ByVal ta As Transaction, ByVal segDist As Double) As Point3dCollection
        Dim ReturnValue As Point3dCollection = Nothing
        Try
            Dim tHatch As Hatch = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            Dim outlines As List(Of List(Of Point2d)) = TORTERIO.Tools.cHatchOutline.GetHatchOutlinesList(ta, tHatch, segDist)
            '+++ outlines come largest first
            If outlines IsNot Nothing AndAlso outlines.Count > 0 Then
                ReturnValue = New Point3dCollection
                For Each pt As Point2d In outlines(0)
                    ReturnValue.Add(New Point3d(pt.X, pt.Y, 0))
                Next
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Schraffur-Umriss nicht lesbar", "TORTERIO.RKVBase.RKVResultArea.getSegmentedVertizes", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

End Class
End Namespace

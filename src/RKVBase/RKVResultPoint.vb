Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace RKVBase
''' <summary>
''' A block reference collected for the export. Its position and attributes are read when it is
''' created.
''' </summary>
Public Class RKVResultPoint
    Inherits RKVResultObj

    ''' <summary>
    ''' The insertion point.
    ''' </summary>
    Public ReadOnly Property Point As Point3d
    ''' <summary>
    ''' The block's attribute references, named by their tags.
    ''' </summary>
    Public ReadOnly Property Attributes As List(Of RKVResultAttItem)

    ''' <summary>
    ''' Runs the base constructor first, then stores a snapshot of the transformed position and of
    ''' the attribute list. getPosition later rereads the block and falls back to this snapshot only
    ''' if that read fails.
    ''' </summary>
    Public Sub New(ByVal ta As Transaction, ByVal blkRef As BlockReference, ByVal gewerk As RKVGewerkItem)
        MyBase.New(ta, blkRef, gewerk)
        ' XRefMatrix is applied here and in getPosition alike, so the snapshot and a fresh read
        ' give points in the same coordinate system.
        Point = blkRef.Position.TransformBy(XRefMatrix)
        Attributes = getAttributes(ta, Nothing)
    End Sub

    ''' <summary>
    ''' Reopens the source entity by pOrigEntID for reading, inside the caller's transaction, which
    ''' must still be open. On any failure it logs an error-type message and returns an empty string
    ''' instead of throwing.
    ''' </summary>
    Public Function getBlockName(ByVal ta As Transaction) As String
        Dim ReturnValue As String = ""
        Try
            ' If the object found is not a BlockReference, the conversion throws and the Catch
            ' below turns that into the logged message.
            Dim blkRef As BlockReference = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = blkRef.Name
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Blockname nicht lesbar", "TORTERIO.RKVBase.RKVResultPoint.getBlockName", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Starting from the stored Point means a failed read returns the value taken at construction
    ''' rather than the origin.
    ''' </summary>
    Public Function getPosition(ByVal ta As Transaction) As Point3d
        Dim ReturnValue As Point3d = Point
        Try
            Dim blkRef As BlockReference = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = blkRef.Position.TransformBy(XRefMatrix)
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Position nicht lesbar", "TORTERIO.RKVBase.RKVResultPoint.getPosition", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The rotation in radians.
    ''' </summary>
    Public Function getRotation(ByVal ta As Transaction) As Double
        ' On failure 0 is returned, the same value an unrotated block gives.
        Dim ReturnValue As Double = 0
        Try
            Dim blkRef As BlockReference = ta.GetObject(pOrigEntID, OpenMode.ForRead)
            ReturnValue = blkRef.Rotation
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Drehung nicht lesbar", "TORTERIO.RKVBase.RKVResultPoint.getRotation", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        Return ReturnValue
    End Function

End Class
End Namespace

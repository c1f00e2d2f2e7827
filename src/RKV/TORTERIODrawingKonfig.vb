Imports Teigha.DatabaseServices

Namespace RKV
''' <summary>
''' The drawing settings of one export layout: the attribute values of its title block, by tag
''' (upper case).
''' </summary>
Public Class TORTERIODrawingKonfig

    Public ReadOnly Property Values As New Dictionary(Of String, String)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds the attribute values of a title block; a later value replaces one with the same tag.
    ''' </summary>
    Public Sub AddBlk(ByVal ta As Transaction, ByVal blkRef As BlockReference)
        Try
            For Each attId As ObjectId In blkRef.AttributeCollection
                Dim attRef As AttributeReference = ta.GetObject(attId, OpenMode.ForRead)
                Values(attRef.Tag.ToUpper) = attRef.TextString
            Next
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Attribute des Zeichnungskopfs nicht lesbar", "TORTERIO.RKV.TORTERIODrawingKonfig.AddBlk", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
    End Sub

End Class
End Namespace

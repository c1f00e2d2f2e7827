Imports Bricscad.ApplicationServices

Namespace TORTERIOAcadConn

''' <summary>
''' Access to the COM side of a drawing.
''' </summary>
Public Class AcadVersionSpecific

    ''' <summary>
    ''' The COM document of the drawing. With ActivateDoc the drawing is first made the active one
    ''' when it is not already. Nothing (and a message) on error.
    ''' </summary>
    Public Shared Function getAcadDocCOM(ByVal doc As Document, ByVal ActivateDoc As Boolean) As BricscadApp.AcadDocument
        Dim ReturnValue As BricscadApp.AcadDocument = Nothing
        Try
            If ActivateDoc AndAlso Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument IsNot doc Then
                Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument = doc
            End If
            ReturnValue = doc.AcadDocument
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("COM-Dokument nicht verfügbar", "TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = Nothing
        End Try
        Return ReturnValue
    End Function

End Class
End Namespace

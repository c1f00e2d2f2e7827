Imports Bricscad.ApplicationServices

Namespace TORTERIOAcadConn

''' <summary>
''' The COM application and document of the active drawing (Nothing when no drawing is active).
''' </summary>
Public Class TORTERIOAcConn

    Public Shared ReadOnly Property AcadDocCOM As BricscadApp.AcadDocument
        Get
            Dim ReturnValue As BricscadApp.AcadDocument = Nothing
            ' The COM document is read from whichever drawing is active at the moment of each
            ' call; it is not cached, so the result follows document switches.
            Dim Doc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If Doc IsNot Nothing Then ReturnValue = Doc.AcadDocument
            Return ReturnValue
        End Get
    End Property

    Public Shared ReadOnly Property AcadAppCOM As BricscadApp.AcadApplication
        Get
            Dim ReturnValue As BricscadApp.AcadApplication = Nothing
            ' The application is reached only through the active document's COM object, so
            ' AcadAppCOM is Nothing whenever AcadDocCOM is Nothing.
            Dim DocCOM As BricscadApp.AcadDocument = AcadDocCOM
            If DocCOM IsNot Nothing Then ReturnValue = DocCOM.Application
            Return ReturnValue
        End Get
    End Property

End Class
End Namespace

Namespace RKVBase
''' <summary>
''' The rating of one result object on one layout: how much of the object (0 to 100 per cent)
''' the layout's viewport shows, and the DWF file the layout is plotted to.
''' </summary>
Public Class TORTERIOLayoutBewert

    Public ReadOnly Property LayoutName As String
    Public ReadOnly Property Bewertung As Integer
    Public ReadOnly Property DWFFullName As String

    Public Sub New(ByVal tLayoutName As String, ByVal tBewertung As Integer, ByVal tDWFFullName As String)
        LayoutName = tLayoutName
        Bewertung = tBewertung
        DWFFullName = tDWFFullName
    End Sub

End Class
End Namespace

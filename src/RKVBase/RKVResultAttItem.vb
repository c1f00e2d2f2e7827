Imports Teigha.Geometry

Namespace RKVBase
''' <summary>
''' One attribute of a result object: the tag, the name it is exported under (the tag, or its
''' translation), the value and the position of the attribute reference.
''' </summary>
Public Class RKVResultAttItem

    Public pNameOrig As String = ""
    Public pNameTranslated As String = ""
    Public pValue As String = ""
    Public pPosition As Point3d

    Public Sub New(ByVal tNameOrig As String, ByVal tNameTranslated As String, ByVal tValue As String, ByVal tPosition As Point3d)
        pNameOrig = tNameOrig
        pNameTranslated = tNameTranslated
        pValue = tValue
        pPosition = tPosition
    End Sub

End Class
End Namespace

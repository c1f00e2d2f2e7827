Namespace XMLStructure
''' <summary>
''' A point of the viewport description. Serialized by SoapFormatter, so the field names x and y
''' are the element names in the file.
''' </summary>
<Serializable>
Public Class TORTERIOAcadVPPoint

    Public x As Double
    Public y As Double

    Public Sub New(ByVal tX As Double, ByVal tY As Double)
        x = tX
        y = tY
    End Sub

End Class

''' <summary>
''' The viewport of a layout as written next to its DWF ("&lt;dwf&gt;_~Viewp~_.xml") by
''' SoapFormatter: the shown model area, the viewport frame on paper, the view twist (radians), the
''' paper size and margins and the inked area of the layout. The field names are the element names
''' in the file; no generic types may be held here.
''' </summary>
<Serializable>
Public Class TORTERIOAcadViewport

    Public ModelLL As TORTERIOAcadVPPoint
    Public ModelUR As TORTERIOAcadVPPoint
    Public PaperLL As TORTERIOAcadVPPoint
    Public PaperUR As TORTERIOAcadVPPoint
    Public TwistAngle As Double
    Public PaperSize As TORTERIOAcadVPPoint
    Public PaperMarginMinPoint As TORTERIOAcadVPPoint
    Public PaperMarginMaxPoint As TORTERIOAcadVPPoint
    Public InkedAreaPaperLL As TORTERIOAcadVPPoint
    Public InkedAreaPaperUR As TORTERIOAcadVPPoint

    Public Sub New(ByVal tModelLL As TORTERIOAcadVPPoint, _
                   ByVal tModelUR As TORTERIOAcadVPPoint, _
                   ByVal tPaperLL As TORTERIOAcadVPPoint, _
                   ByVal tPaperUR As TORTERIOAcadVPPoint, _
                   ByVal tTwistAngle As Double)
        ModelLL = tModelLL
        ModelUR = tModelUR
        PaperLL = tPaperLL
        PaperUR = tPaperUR
        TwistAngle = tTwistAngle
    End Sub

End Class
End Namespace

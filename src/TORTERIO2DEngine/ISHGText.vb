Imports System.Xml
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure

Namespace TORTERIO2DEngine.TORTERIOGraphObjects
''' <summary>
''' A single-line text. Rotation is in degrees; a WidthFactor of 0 stands for 1.
''' </summary>
Public Class ISHGSingleText
    Inherits ISHGBase

    ''' <summary>
    ''' Written as the Position child; AlignmentPoint is written separately and may stay Nothing.
    ''' </summary>
    Public Property Position As TORTERIOPoint
    Public Property Text As String
    Public Property Font As System.Drawing.Font
    Public Property AlignmentPoint As TORTERIOPoint
    ''' <summary>
    ''' The CAD justification (AttachmentPoint) as its number.
    ''' </summary>
    Public Property Alignment As Integer
    Public Property TextHeight As Double
    Public Property WidthFactor As Double
    Public Property UpsideDown As Boolean
    Public Property Backwards As Boolean
    Public Property Rotation As Double
    ''' <summary>
    ''' The unrotated text box in drawing units.
    ''' </summary>
    Public Property AcadBound As System.Drawing.RectangleF

    ''' <summary>
    ''' Only the name, position and text are set here; the font, justification, height and the other
    ''' fields keep their defaults until assigned.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByVal tPosition As TORTERIOPoint, ByVal tText As String)
        MyBase.New(tName)
        Position = tPosition
        Text = tText
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteText(w, "Text", Text)
        ' Without a Font, none of the three font values is written. FontStyle is written as the
        ' enum's name text, so Bold together with Italic comes out as "Bold, Italic".
        If Font IsNot Nothing Then
            XMLWriteTools.WriteText(w, "FontName", Font.Name)
            XMLWriteTools.WriteSingle(w, "FontSize", Font.Size)
            XMLWriteTools.WriteText(w, "FontStyle", Font.Style.ToString)
        End If
        XMLWriteTools.WriteInteger(w, "Alignment", Alignment)
        XMLWriteTools.WriteNumber(w, "TextHeight", TextHeight)
        ' The raw value is written, so a 0 reaches the XML unchanged and the 0-means-1 rule is
        ' left to the reader.
        XMLWriteTools.WriteNumber(w, "WidthFactor", WidthFactor)
        XMLWriteTools.WriteFlag(w, "UpsideDown", UpsideDown)
        XMLWriteTools.WriteFlag(w, "Backwards", Backwards)
        XMLWriteTools.WriteNumber(w, "Rotation", Rotation)
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WritePoint(w, "Position", Position)
        XMLWriteTools.WritePoint(w, "AlignmentPoint", AlignmentPoint)
        ' RectangleF.IsEmpty is true when the width or height is 0 or less, so the default box is
        ' left out, and so is a 12.5 by 0 box; a 12.5 by 3 box is written.
        If Not AcadBound.IsEmpty Then
            w.WriteStartElement("AcadBound")
            XMLWriteTools.WriteSingle(w, "X", AcadBound.X)
            XMLWriteTools.WriteSingle(w, "Y", AcadBound.Y)
            XMLWriteTools.WriteSingle(w, "Width", AcadBound.Width)
            XMLWriteTools.WriteSingle(w, "Height", AcadBound.Height)
            w.WriteEndElement()
        End If
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A block attribute: from an attribute definition (IsDefinition) or from an attribute of a
''' placed block.
''' </summary>
Public Class ISHGAttribute
    Inherits ISHGSingleText

    ''' <summary>
    ''' Defaults to False; nothing in the class sets it, so the caller marks definitions after
    ''' construction.
    ''' </summary>
    Public Property IsDefinition As Boolean
    Public Property Invisible As Boolean
    Public Property AcadTag As String
    Public Property AcadEingAufforderung As String
    Public Property AcadVorgabe As String
    Public Property AcadBezeichnung As String

    Public Sub New(ByVal tName As String, ByVal tPosition As TORTERIOPoint, ByVal tText As String)
        MyBase.New(tName, tPosition, tText)
    End Sub

    ''' <summary>
    ''' The attribute gets a new GUID as its name.
    ''' </summary>
    Public Sub New(ByVal tPosition As TORTERIOPoint, ByVal tText As String)
        ' Each call draws a fresh GUID, so two attributes built from the same position and text
        ' still get different names.
        Me.New(Guid.NewGuid.ToString, tPosition, tText)
    End Sub

    ''' <summary>
    ''' These values follow every single-text attribute, so one element carries the text, font and
    ''' justification as well as the tag and the three other Acad text values.
    ''' </summary>
    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteFlag(w, "IsDefinition", IsDefinition)
        XMLWriteTools.WriteFlag(w, "Invisible", Invisible)
        XMLWriteTools.WriteText(w, "AcadTag", AcadTag)
        XMLWriteTools.WriteText(w, "AcadEingAufforderung", AcadEingAufforderung)
        XMLWriteTools.WriteText(w, "AcadVorgabe", AcadVorgabe)
        XMLWriteTools.WriteText(w, "AcadBezeichnung", AcadBezeichnung)
    End Sub

End Class
End Namespace

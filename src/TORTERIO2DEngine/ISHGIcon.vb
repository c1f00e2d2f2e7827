Imports System.Xml
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure

Namespace TORTERIO2DEngine.TORTERIOGraphObjects
''' <summary>
''' A symbol image placed at a point. The image is either given as a bitmap (raster images inside
''' block definitions) or as a file (ISHGDocument.AddIcon), whose data the layer's image cache holds.
''' Rotation is in radians, as taken from the CAD element.
''' </summary>
Public Class ISHGIcon
    Inherits ISHGBase

    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property Rotation As Double
    Public Property Image As System.Drawing.Bitmap
    Public Property ImageFile As String
    Public Property Scaled As Boolean
    Public Property Scale As Double
    Public Property Width As Double
    Public Property Height As Double
    Public Property BasePointAlign As Integer
    Public Property TransparentColor As System.Drawing.Color
    ''' <summary>
    ''' True when the icon keeps a fixed size on screen and X/Y are not transformed.
    ''' </summary>
    Public Property FixedScreen As Boolean

    ''' <summary>
    ''' Position and rotation are taken from the anchor point; icon may be Nothing.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByVal tAnchor As TORTERIOPoint, ByVal tIcon As System.Drawing.Bitmap)
        MyBase.New(tName)
        If tAnchor IsNot Nothing Then
            X = tAnchor.X
            Y = tAnchor.Y
            Z = tAnchor.Z
            Rotation = tAnchor.Rotation
        End If
        Image = tIcon
    End Sub

    Public Sub SetFixedScreenWithoutCoordTransform()
        FixedScreen = True
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteNumber(w, "X", X)
        XMLWriteTools.WriteNumber(w, "Y", Y)
        If Z <> 0 Then XMLWriteTools.WriteNumber(w, "Z", Z)
        XMLWriteTools.WriteNumber(w, "Rotation", Rotation)
        XMLWriteTools.WriteText(w, "ImageFile", ImageFile)
        XMLWriteTools.WriteFlag(w, "Scaled", Scaled)
        XMLWriteTools.WriteNumber(w, "Scale", Scale)
        XMLWriteTools.WriteNumber(w, "Width", Width)
        XMLWriteTools.WriteNumber(w, "Height", Height)
        XMLWriteTools.WriteInteger(w, "BasePointAlign", BasePointAlign)
        XMLWriteTools.WriteColor(w, "TransparentColor", TransparentColor)
        XMLWriteTools.WriteFlag(w, "FixedScreen", FixedScreen)
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WriteImage(w, "Image", Nothing, Image)
        MyBase.WriteXmlContent(w)
    End Sub

End Class
End Namespace

Imports System.Xml
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure

Namespace TORTERIO2DEngine.TORTERIOGraphObjects
''' <summary>
''' A polyline through the given points. Closed joins the last point to the first; Filled fills the
''' closed outline.
''' </summary>
Public Class ISHGPolyLine
    Inherits ISHGBase

    ''' <summary>
    ''' Written in array order, one Point child per entry; when the array is Nothing, no Point
    ''' elements appear.
    ''' </summary>
    Public Property Points As TORTERIOPoint()
    ''' <summary>
    ''' Set through the constructor or afterwards by the caller; AddPolyLine always passes False.
    ''' </summary>
    Public Property Closed As Boolean
    ''' <summary>
    ''' Not set by the constructor, so it starts False; it is written as given, without checking
    ''' Closed.
    ''' </summary>
    Public Property Filled As Boolean
    ''' <summary>
    ''' The geometric (constant) width from the CAD polyline; used when LineWidth is -1.
    ''' </summary>
    Public Property LineWidthCAD As Double
    ''' <summary>
    ''' Handle of the label block belonging to the line.
    ''' </summary>
    Public Property AcadBlockHandle As String

    ''' <summary>
    ''' Only the array reference is stored, so later changes the caller makes to its elements appear
    ''' in the written XML.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByVal tPoints As TORTERIOPoint(), ByVal tClosed As Boolean)
        MyBase.New(tName)
        Points = tPoints
        Closed = tClosed
    End Sub

    ''' <summary>
    ''' Base attributes come first, so every graph object shares the same leading set. LineWidthCAD
    ''' is left out when it is 0: a width of 0.5 is written, and an absent value reads as 0.
    ''' </summary>
    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteFlag(w, "Closed", Closed)
        XMLWriteTools.WriteFlag(w, "Filled", Filled)
        If LineWidthCAD <> 0 Then XMLWriteTools.WriteNumber(w, "LineWidthCAD", LineWidthCAD)
        XMLWriteTools.WriteText(w, "AcadBlockHandle", AcadBlockHandle)
    End Sub

    ''' <summary>
    ''' Points go before the attached theme values, which the base call writes last.
    ''' </summary>
    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        If Points IsNot Nothing Then
            For Each Pt As TORTERIOPoint In Points
                XMLWriteTools.WritePoint(w, "Point", Pt)
            Next
        End If
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A straight line between two points, kept in the order given.
''' </summary>
Public Class ISHGLinie
    Inherits ISHGBase

    ''' <summary>
    ''' ISHGLinie does not override WriteXmlAttributes, so its element carries only the base
    ''' attributes, with both points as child elements.
    ''' </summary>
    Public Property Point1 As TORTERIOPoint
    Public Property Point2 As TORTERIOPoint

    Public Sub New(ByVal tName As String, ByVal tPoint1 As TORTERIOPoint, ByVal tPoint2 As TORTERIOPoint)
        MyBase.New(tName)
        Point1 = tPoint1
        Point2 = tPoint2
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WritePoint(w, "Point1", Point1)
        XMLWriteTools.WritePoint(w, "Point2", Point2)
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A full circle: the radius is written as an attribute and the centre as a child element, ahead of
''' the attached values.
''' </summary>
Public Class ISHGCircle
    Inherits ISHGBase

    Public Property Center As TORTERIOPoint
    Public Property Radius As Double

    Public Sub New(ByVal tName As String, ByVal tCenter As TORTERIOPoint, ByVal tRadius As Double)
        MyBase.New(tName)
        Center = tCenter
        Radius = tRadius
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteNumber(w, "Radius", Radius)
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WritePoint(w, "Center", Center)
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A circular arc. Angles in degrees; a negative TotalAngle runs clockwise.
''' </summary>
Public Class ISHGArc
    Inherits ISHGBase

    Public Property Center As TORTERIOPoint
    Public Property StartAngle As Double
    Public Property TotalAngle As Double
    Public Property Radius As Double
    ''' <summary>
    ''' StartPoint and EndPoint are not set by the constructor and stay Nothing until a caller
    ''' assigns them; they are passed to WritePoint either way.
    ''' </summary>
    Public Property StartPoint As TORTERIOPoint
    Public Property EndPoint As TORTERIOPoint

    ''' <summary>
    ''' An example of the angle rule: StartAngle 90 with TotalAngle -45 runs clockwise and ends at
    ''' 45 degrees, while 90 with 45 ends at 135.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByVal tCenter As TORTERIOPoint, ByVal tStartAngle As Double, ByVal tTotalAngle As Double, ByVal tRadius As Double)
        MyBase.New(tName)
        Center = tCenter
        StartAngle = tStartAngle
        TotalAngle = tTotalAngle
        Radius = tRadius
    End Sub

    ''' <summary>
    ''' All three numbers are written unconditionally, so a zero StartAngle still appears.
    ''' </summary>
    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteNumber(w, "StartAngle", StartAngle)
        XMLWriteTools.WriteNumber(w, "TotalAngle", TotalAngle)
        XMLWriteTools.WriteNumber(w, "Radius", Radius)
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WritePoint(w, "Center", Center)
        XMLWriteTools.WritePoint(w, "StartPoint", StartPoint)
        XMLWriteTools.WritePoint(w, "EndPoint", EndPoint)
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A full ellipse, given by its centre and the corners of its unrotated bounding box. The rotation
''' is in degrees.
''' </summary>
Public Class ISHGEllipse
    Inherits ISHGBase

    Public Property Center As TORTERIOPoint
    Public Property Corner1 As TORTERIOPoint
    Public Property Corner2 As TORTERIOPoint
    ''' <summary>
    ''' Not a constructor argument, so it stays 0 (unrotated) unless set afterwards.
    ''' </summary>
    Public Property EllipsRotation As Double

    Public Sub New(ByVal tName As String, ByVal tCenter As TORTERIOPoint, ByVal tCorner1 As TORTERIOPoint, ByVal tCorner2 As TORTERIOPoint)
        MyBase.New(tName)
        Center = tCenter
        Corner1 = tCorner1
        Corner2 = tCorner2
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteNumber(w, "EllipsRotation", EllipsRotation)
    End Sub

    ''' <summary>
    ''' The centre and both corners are written as separate child elements in that order, before the
    ''' attached values.
    ''' </summary>
    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WritePoint(w, "Center", Center)
        XMLWriteTools.WritePoint(w, "Corner1", Corner1)
        XMLWriteTools.WritePoint(w, "Corner2", Corner2)
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' An elliptical arc: centre and unrotated bounding box as for ISHGEllipse, angles in degrees.
''' </summary>
Public Class ISHGEllipticalArc
    Inherits ISHGBase

    Public Property Center As TORTERIOPoint
    Public Property Corner1 As TORTERIOPoint
    Public Property Corner2 As TORTERIOPoint
    Public Property StartAngle As Double
    Public Property TotalAngle As Double
    ''' <summary>
    ''' EndAngle is stored on its own and is not derived from StartAngle and TotalAngle here;
    ''' nothing in this class keeps the three in step.
    ''' </summary>
    Public Property EndAngle As Double
    Public Property EllipticalArcRotation As Double
    Public Property MainAngle As Double
    Public Property MinorAngle As Double
    Public Property StartPoint As TORTERIOPoint
    Public Property EndPoint As TORTERIOPoint

    ''' <summary>
    ''' Only the centre, the corners and the two angles are taken here. EndAngle, the rotation,
    ''' MainAngle, MinorAngle and both end points start at 0 or Nothing until set.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByVal tCenter As TORTERIOPoint, ByVal tCorner1 As TORTERIOPoint, ByVal tCorner2 As TORTERIOPoint, ByVal tStartAngle As Double, ByVal tTotalAngle As Double)
        MyBase.New(tName)
        Center = tCenter
        Corner1 = tCorner1
        Corner2 = tCorner2
        StartAngle = tStartAngle
        TotalAngle = tTotalAngle
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteNumber(w, "StartAngle", StartAngle)
        XMLWriteTools.WriteNumber(w, "TotalAngle", TotalAngle)
        XMLWriteTools.WriteNumber(w, "EndAngle", EndAngle)
        XMLWriteTools.WriteNumber(w, "EllipticalArcRotation", EllipticalArcRotation)
        XMLWriteTools.WriteNumber(w, "MainAngle", MainAngle)
        XMLWriteTools.WriteNumber(w, "MinorAngle", MinorAngle)
    End Sub

    ''' <summary>
    ''' Five points are written as named children in a fixed order, so a reader can find each one by
    ''' its element name.
    ''' </summary>
    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        XMLWriteTools.WritePoint(w, "Center", Center)
        XMLWriteTools.WritePoint(w, "Corner1", Corner1)
        XMLWriteTools.WritePoint(w, "Corner2", Corner2)
        XMLWriteTools.WritePoint(w, "StartPoint", StartPoint)
        XMLWriteTools.WritePoint(w, "EndPoint", EndPoint)
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A hatch: its outlines are filled polylines in GeomHatchDefinitions, added as (item, key).
''' </summary>
Public Class ISHGHatch
    Inherits ISHGBase

    ''' <summary>
    ''' A VB Collection, so an item can be added with a string key and looked up by it; its items
    ''' are 1-based.
    ''' </summary>
    Public ReadOnly Property GeomHatchDefinitions As New Microsoft.VisualBasic.Collection

    ''' <summary>
    ''' The block name goes into the base BlockName property and is written with the base
    ''' attributes.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByVal tBlockName As String)
        MyBase.New(tName)
        BlockName = tBlockName
    End Sub

    ''' <summary>
    ''' Items are written in the collection's order; anything that is not an ISHGBase is passed over
    ''' without a message.
    ''' </summary>
    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        For Each Outline As Object In GeomHatchDefinitions
            If TypeOf Outline Is ISHGBase Then CType(Outline, ISHGBase).WriteXml(w)
        Next
        MyBase.WriteXmlContent(w)
    End Sub

End Class
End Namespace

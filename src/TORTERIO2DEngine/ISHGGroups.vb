Imports System.Xml
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure

Namespace TORTERIO2DEngine.TORTERIOGraphObjects
''' <summary>
''' The geometry of a block, relative to its origin. GraphObjects takes (item, key).
''' Extents holds the lower-left and upper-right corner.
''' </summary>
Public Class ISHGGroupDefinition
    Inherits ISHGBase

    Public Property BlockUnit As String
    Public ReadOnly Property GraphObjects As New Microsoft.VisualBasic.Collection
    Public Property Extents As TORTERIOPoint()

    Public Sub New(ByVal tName As String)
        MyBase.New(tName)
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteText(w, "BlockUnit", BlockUnit)
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        If Extents IsNot Nothing Then
            w.WriteStartElement("Extents")
            For Each Pt As TORTERIOPoint In Extents
                XMLWriteTools.WritePoint(w, "Point", Pt)
            Next
            w.WriteEndElement()
        End If
        For Each GraphObj As Object In GraphObjects
            If TypeOf GraphObj Is ISHGBase Then CType(GraphObj, ISHGBase).WriteXml(w)
        Next
        MyBase.WriteXmlContent(w)
    End Sub

End Class

''' <summary>
''' A placed block: it refers to a group definition by name. Rotation is in degrees.
''' </summary>
Public Class ISHGGroupInstance
    Inherits ISHGBase

    Public Property GroupDefinitionName As String
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property Rotation As Double
    Public Property ScaleX As Double = 1.0
    Public Property ScaleY As Double = 1.0
    Public Property ColorInt As Integer
    Public ReadOnly Property Attributes As New List(Of ISHGAttribute)

    Public Sub New(ByVal tName As String, ByVal tGroupDefinitionName As String, ByVal tPosition As TORTERIOPoint)
        MyBase.New(tName)
        GroupDefinitionName = tGroupDefinitionName
        If tPosition IsNot Nothing Then
            X = tPosition.X
            Y = tPosition.Y
            Z = tPosition.Z
        End If
    End Sub

    ''' <summary>
    ''' Kept for the callers: the plain model has no automatic updates that could be suspended
    ''' while the instance is filled, so nothing is to do.
    ''' </summary>
    Public Sub SuspendAE()
    End Sub

    Protected Overrides Sub WriteXmlAttributes(ByVal w As XmlWriter)
        MyBase.WriteXmlAttributes(w)
        XMLWriteTools.WriteText(w, "GroupDefinition", GroupDefinitionName)
        XMLWriteTools.WriteNumber(w, "X", X)
        XMLWriteTools.WriteNumber(w, "Y", Y)
        If Z <> 0 Then XMLWriteTools.WriteNumber(w, "Z", Z)
        XMLWriteTools.WriteNumber(w, "Rotation", Rotation)
        XMLWriteTools.WriteNumber(w, "ScaleX", ScaleX)
        XMLWriteTools.WriteNumber(w, "ScaleY", ScaleY)
        XMLWriteTools.WriteInteger(w, "ColorInt", ColorInt)
    End Sub

    Protected Overrides Sub WriteXmlContent(ByVal w As XmlWriter)
        For Each Att As ISHGAttribute In Attributes
            If Att IsNot Nothing Then Att.WriteXml(w)
        Next
        MyBase.WriteXmlContent(w)
    End Sub

End Class
End Namespace

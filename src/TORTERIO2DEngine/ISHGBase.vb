Imports System.Xml
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.XMLStructure

Namespace TORTERIO2DEngine.TORTERIOGraphObjects
''' <summary>
''' Common part of all graph objects: name, layers, colour, the CAD source of the element and the
''' values attached to it. XMLDoc.Save writes each object as an element named after its class.
''' </summary>
Public MustInherit Class ISHGBase

    Private pName As String

    Protected Sub New(ByVal tName As String)
        pName = tName
    End Sub

    ''' <summary>
    ''' The object's key, fixed when it is created.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' The document the object belongs to. Not written.
    ''' </summary>
    Public Property Document As ISHGDocument
    ''' <summary>
    ''' The graph layer the object is drawn on.
    ''' </summary>
    Public Property LayerName As String
    ''' <summary>
    ''' The plain CAD layer of the source element.
    ''' </summary>
    Public Property AcadLayer As String
    Public Property AcadHandle As String
    Public Property AcadXRefPath As String
    Public Property AcadElementColorInt As String
    ''' <summary>
    ''' True when the object takes the colour of the inserting group instance (ByBlock, or ByLayer
    ''' on layer 0).
    ''' </summary>
    Public Property UseAcadInstColor As Boolean
    Public Property Color As System.Drawing.Color
    Public Property BlockName As String
    Public Property LayerPlotable As Boolean
    ''' <summary>
    ''' Line width in millimetres; -1 when a geometric width applies instead.
    ''' </summary>
    Public Property LineWidth As Single
    Public Property GewerkID As Integer
    Public Property ConfigId As Integer
    Public Property RKVId As String
    Public Property HID As String
    Public Property IsReadonly As Boolean
    ''' <summary>
    ''' The theme values attached to the object.
    ''' </summary>
    Public Property AttachedObjects As TORTERIOGraphNode

    ''' <summary>
    ''' Writes the object as one element: its attributes first, then its child elements.
    ''' </summary>
    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement(Me.GetType.Name)
        WriteXmlAttributes(w)
        WriteXmlContent(w)
        w.WriteEndElement()
    End Sub

    Protected Overridable Sub WriteXmlAttributes(ByVal w As XmlWriter)
        XMLWriteTools.WriteText(w, "Name", Name)
        XMLWriteTools.WriteText(w, "LayerName", LayerName)
        XMLWriteTools.WriteText(w, "AcadLayer", AcadLayer)
        XMLWriteTools.WriteText(w, "AcadHandle", AcadHandle)
        XMLWriteTools.WriteText(w, "AcadXRefPath", AcadXRefPath)
        XMLWriteTools.WriteText(w, "AcadElementColorInt", AcadElementColorInt)
        XMLWriteTools.WriteFlag(w, "UseAcadInstColor", UseAcadInstColor)
        XMLWriteTools.WriteColor(w, "Color", Color)
        XMLWriteTools.WriteText(w, "BlockName", BlockName)
        XMLWriteTools.WriteFlag(w, "LayerPlotable", LayerPlotable)
        If LineWidth <> 0 Then XMLWriteTools.WriteSingle(w, "LineWidth", LineWidth)
        If GewerkID <> 0 Then XMLWriteTools.WriteInteger(w, "GewerkID", GewerkID)
        If ConfigId <> 0 Then XMLWriteTools.WriteInteger(w, "ConfigId", ConfigId)
        XMLWriteTools.WriteText(w, "RKVId", RKVId)
        XMLWriteTools.WriteText(w, "HID", HID)
        XMLWriteTools.WriteFlag(w, "IsReadonly", IsReadonly)
    End Sub

    Protected Overridable Sub WriteXmlContent(ByVal w As XmlWriter)
        If AttachedObjects IsNot Nothing Then AttachedObjects.WriteXml(w)
    End Sub

End Class
End Namespace

Imports System.Xml
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers

Namespace TORTERIO2DEngine.TORTERIODocuments
''' <summary>
''' The graph model of one XML document: its layers, the group definitions (blocks) and the graph
''' objects in the order they were added. Objects added here go to the current layer.
''' </summary>
Public Class ISHGDocument

    Private pGraphObjects As New List(Of ISHGBase)

    Public ReadOnly Property LayerManager As New TORTERIOLayerManager
    ''' <summary>
    ''' Group definitions by name. A name may map to Nothing for blocks that give no definition.
    ''' </summary>
    Public ReadOnly Property GeomGroupDefinitions As New Dictionary(Of String, ISHGGroupDefinition)

    ''' <summary>
    ''' Adds an icon showing the image file at the point (position and rotation from the point).
    ''' </summary>
    Public Function AddIcon(ByVal name As String, ByVal position As TORTERIOPoint, ByVal imageFile As String) As ISHGIcon
        Dim ReturnValue As New ISHGIcon(name, position, Nothing)
        ReturnValue.ImageFile = imageFile
        AddGraphObject(ReturnValue)
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds an open polyline through the points.
    ''' </summary>
    Public Function AddPolyLine(ByVal name As String, ByVal points As TORTERIOPoint()) As ISHGPolyLine
        Dim ReturnValue As New ISHGPolyLine(name, points, False)
        AddGraphObject(ReturnValue)
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Stores a group definition under the name, replacing one stored before. The definition may be
    ''' Nothing; the name then counts as known, so it is not built again.
    ''' </summary>
    Public Function AddGroupDefiniton(ByVal name As String, ByVal groupDefinition As ISHGGroupDefinition) As ISHGGroupDefinition
        Dim ReturnValue As ISHGGroupDefinition = groupDefinition
        GeomGroupDefinitions(name) = groupDefinition
        If ReturnValue IsNot Nothing Then ReturnValue.Document = Me
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds a placed block referring to the group definition of that name.
    ''' </summary>
    Public Function AddGroupInstance(ByVal name As String, ByVal groupDefinitionName As String, ByVal position As TORTERIOPoint) As ISHGGroupInstance
        Dim ReturnValue As New ISHGGroupInstance(name, groupDefinitionName, position)
        AddGraphObject(ReturnValue)
        Return ReturnValue
    End Function

    Private Sub AddGraphObject(ByVal graphObject As ISHGBase)
        graphObject.Document = Me
        If LayerManager.CurrentLayer IsNot Nothing Then graphObject.LayerName = LayerManager.CurrentLayer.Name
        pGraphObjects.Add(graphObject)
    End Sub

    ''' <summary>
    ''' Writes layers, group definitions and graph objects.
    ''' </summary>
    Friend Sub WriteXml(ByVal w As XmlWriter)
        LayerManager.WriteXml(w)
        w.WriteStartElement("GroupDefinitions")
        For Each GroupDef As ISHGGroupDefinition In GeomGroupDefinitions.Values
            If GroupDef IsNot Nothing Then GroupDef.WriteXml(w)
        Next
        w.WriteEndElement()
        w.WriteStartElement("GraphObjects")
        For Each GraphObj As ISHGBase In pGraphObjects
            GraphObj.WriteXml(w)
        Next
        w.WriteEndElement()
    End Sub

End Class
End Namespace

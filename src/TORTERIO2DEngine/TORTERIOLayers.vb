Imports System.Xml
Imports TORTERIO.XMLStructure

Namespace TORTERIO2DEngine.TORTERIOLayers
''' <summary>
''' What the importing viewer does with a layer of the document.
''' </summary>
Public Enum LayerImportActionEnum
    None = 0
    ''' <summary>
    ''' The layer is added where it is missing.
    ''' </summary>
    AddMissing = 1
End Enum

''' <summary>
''' A graph layer. Layers form a tree through ParentName. The layer also caches the images of the
''' icons drawn on it, so each image file is loaded once; the cached images are written with it.
''' </summary>
Public Class TORTERIOLayer

    Private pName As String
    Private pImages As New Dictionary(Of String, System.Drawing.Image)(StringComparer.OrdinalIgnoreCase)
    Private pImageFiles As New List(Of String)

    Public Sub New(ByVal tName As String, ByVal tParentName As String)
        pName = tName
        ParentName = tParentName
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return pName
        End Get
    End Property

    Public Property ParentName As String
    Public Property InheritFromParent As Boolean = True
    Public Property Color As System.Drawing.Color
    Public Property Alpha As Integer
    Public Property DrawOrder As Integer
    Public Property Frozen As Boolean
    Public Property OutLineFullAlpha As Boolean
    Public Property ImportAction As LayerImportActionEnum

    ''' <summary>
    ''' The cached image of a file, Nothing when it is not cached.
    ''' </summary>
    Public Function GetImage(ByVal file As String) As System.Drawing.Image
        Dim ReturnValue As System.Drawing.Image = Nothing
        If file IsNot Nothing Then pImages.TryGetValue(file, ReturnValue)
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Caches an image under its file name; an image cached before for that file is replaced.
    ''' </summary>
    Public Sub AddImage(ByVal file As String, ByVal img As System.Drawing.Image)
        If file Is Nothing Then Exit Sub
        If Not pImages.ContainsKey(file) Then pImageFiles.Add(file)
        pImages(file) = img
    End Sub

    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement("Layer")
        XMLWriteTools.WriteText(w, "Name", Name)
        XMLWriteTools.WriteText(w, "Parent", ParentName)
        XMLWriteTools.WriteFlag(w, "InheritFromParent", InheritFromParent)
        XMLWriteTools.WriteColor(w, "Color", Color)
        XMLWriteTools.WriteInteger(w, "Alpha", Alpha)
        XMLWriteTools.WriteInteger(w, "DrawOrder", DrawOrder)
        XMLWriteTools.WriteFlag(w, "Frozen", Frozen)
        XMLWriteTools.WriteFlag(w, "OutLineFullAlpha", OutLineFullAlpha)
        XMLWriteTools.WriteText(w, "ImportAction", ImportAction.ToString)
        For Each ImageFile As String In pImageFiles
            XMLWriteTools.WriteImage(w, "Image", ImageFile, pImages(ImageFile))
        Next
        w.WriteEndElement()
    End Sub

End Class

''' <summary>
''' The layers of a graph document and its current layer. Names are compared exactly.
''' </summary>
Public Class TORTERIOLayerManager

    Private pLayers As New List(Of TORTERIOLayer)

    ''' <summary>
    ''' The layer new objects go to; Nothing until SetCurrentLayer names an existing layer.
    ''' </summary>
    Public ReadOnly Property CurrentLayer As TORTERIOLayer

    ''' <summary>
    ''' The layer of that name, Nothing when it does not exist.
    ''' </summary>
    Public Function GetLayer(ByVal name As String) As TORTERIOLayer
        Dim ReturnValue As TORTERIOLayer = Nothing
        For Each Layer As TORTERIOLayer In pLayers
            If String.Equals(Layer.Name, name, StringComparison.Ordinal) Then
                ReturnValue = Layer
                Exit For
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds a layer below the parent layer and returns it. A layer that exists already is returned
    ''' as it is. The parent need not exist as a layer ("TORTERIO" names the root).
    ''' </summary>
    Public Function AddLayer(ByVal name As String, ByVal parentName As String) As TORTERIOLayer
        Dim ReturnValue As TORTERIOLayer = GetLayer(name)
        If ReturnValue Is Nothing Then
            ReturnValue = New TORTERIOLayer(name, parentName)
            pLayers.Add(ReturnValue)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Makes the named layer current; a missing name leaves no current layer.
    ''' </summary>
    Public Sub SetCurrentLayer(ByVal name As String)
        _CurrentLayer = GetLayer(name)
    End Sub

    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement("Layers")
        If CurrentLayer IsNot Nothing Then XMLWriteTools.WriteText(w, "Current", CurrentLayer.Name)
        For Each Layer As TORTERIOLayer In pLayers
            Layer.WriteXml(w)
        Next
        w.WriteEndElement()
    End Sub

End Class
End Namespace

Imports System.Xml
Imports TORTERIO.TORTERIOGeometrics

Namespace XMLStructure
''' <summary>
''' Small helpers for XMLDoc.Save and the WriteXml methods of the model classes. Numbers are written
''' culture-independent; empty texts, False flags and empty colours are left out.
''' </summary>
Friend NotInheritable Class XMLWriteTools

    Private Sub New()
    End Sub

    Public Shared Sub WriteText(ByVal w As XmlWriter, ByVal name As String, ByVal value As String)
        If Not String.IsNullOrEmpty(value) Then w.WriteAttributeString(name, value)
    End Sub

    Public Shared Sub WriteFlag(ByVal w As XmlWriter, ByVal name As String, ByVal value As Boolean)
        If value Then w.WriteAttributeString(name, XmlConvert.ToString(True))
    End Sub

    Public Shared Sub WriteNumber(ByVal w As XmlWriter, ByVal name As String, ByVal value As Double)
        w.WriteAttributeString(name, XmlConvert.ToString(value))
    End Sub

    Public Shared Sub WriteSingle(ByVal w As XmlWriter, ByVal name As String, ByVal value As Single)
        w.WriteAttributeString(name, XmlConvert.ToString(value))
    End Sub

    Public Shared Sub WriteInteger(ByVal w As XmlWriter, ByVal name As String, ByVal value As Integer)
        w.WriteAttributeString(name, XmlConvert.ToString(value))
    End Sub

    ''' <summary>
    ''' A colour as "#AARRGGBB". Example: opaque red gives "#FFFF0000".
    ''' </summary>
    Public Shared Sub WriteColor(ByVal w As XmlWriter, ByVal name As String, ByVal value As System.Drawing.Color)
        If Not value.IsEmpty Then w.WriteAttributeString(name, "#" & value.ToArgb.ToString("X8"))
    End Sub

    ''' <summary>
    ''' A point as an element with X and Y, plus Z and Rotation when they are not 0.
    ''' </summary>
    Public Shared Sub WritePoint(ByVal w As XmlWriter, ByVal elementName As String, ByVal pt As TORTERIOPoint)
        If pt Is Nothing Then Exit Sub
        w.WriteStartElement(elementName)
        WriteNumber(w, "X", pt.X)
        WriteNumber(w, "Y", pt.Y)
        If pt.Z <> 0 Then WriteNumber(w, "Z", pt.Z)
        If pt.Rotation <> 0 Then WriteNumber(w, "Rotation", pt.Rotation)
        w.WriteEndElement()
    End Sub

    ''' <summary>
    ''' An image as an element holding the PNG data in Base64, with its file name and pixel size.
    ''' </summary>
    Public Shared Sub WriteImage(ByVal w As XmlWriter, ByVal elementName As String, ByVal fileName As String, ByVal img As System.Drawing.Image)
        If img Is Nothing Then Exit Sub
        Dim PngData() As Byte
        Using ms As New IO.MemoryStream
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            PngData = ms.ToArray
        End Using
        w.WriteStartElement(elementName)
        WriteText(w, "File", fileName)
        WriteInteger(w, "Width", img.Width)
        WriteInteger(w, "Height", img.Height)
        w.WriteBase64(PngData, 0, PngData.Length)
        w.WriteEndElement()
    End Sub

End Class
End Namespace

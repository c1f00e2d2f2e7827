Imports System.Xml

Namespace XMLStructure
''' <summary>
''' A thematic view: the DWF layers (name patterns) shown together under a short text.
''' </summary>
Public Class LayerSetting

    Public Property ShowIcon As Boolean
    Public Property IconShortText As String
    ''' <summary>
    ''' Layer name patterns such as "MN*"; may be Nothing.
    ''' </summary>
    Public Property DWFLayerNames As System.Collections.Specialized.StringCollection

    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement("LayerSetting")
        XMLWriteTools.WriteFlag(w, "ShowIcon", ShowIcon)
        XMLWriteTools.WriteText(w, "IconShortText", IconShortText)
        If DWFLayerNames IsNot Nothing Then
            For Each DWFLayerName As String In DWFLayerNames
                w.WriteElementString("DWFLayerName", DWFLayerName)
            Next
        End If
        w.WriteEndElement()
    End Sub

End Class
End Namespace

Imports System.Xml
Imports TORTERIO.TORTERIOCollections

Namespace XMLStructure
''' <summary>
''' The values attached to a graph object: the theme they belong to and the values by field name.
''' </summary>
Public Class TORTERIOGraphNode

    Public Property ImportedTheme As String
    Public Property ImportedValues As New TORTERIOStringDictonary

    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement("AttachedObjects")
        XMLWriteTools.WriteText(w, "Theme", ImportedTheme)
        If ImportedValues IsNot Nothing Then
            For Each Key As String In ImportedValues.Keys
                w.WriteStartElement("Value")
                w.WriteAttributeString("Name", Key)
                w.WriteString(ImportedValues(Key))
                w.WriteEndElement()
            Next
        End If
        w.WriteEndElement()
    End Sub

End Class
End Namespace

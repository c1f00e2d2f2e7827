Imports System.IO.Compression
Imports System.Xml
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments

Namespace XMLStructure
''' <summary>
''' One export document: its properties, themes, thematic views and the graph model. Save writes it
''' to XMLPath as plain XML, or as binary XML (Binary), gzip-compressed (Compress) or as a zip
''' archive holding the XML file (ZipPackage).
''' </summary>
Public Class XMLDoc

    Public Property XMLPath As String
    Public Property DWGPath As String
    Public Property LayoutName As String
    Public Property IsTemplate As Boolean
    Public Property ToImport As Boolean
    Public Property Compress As Boolean
    Public Property Binary As Boolean
    Public Property ZipPackage As Boolean
    ''' <summary>
    ''' The thematic views; may be Nothing.
    ''' </summary>
    Public Property LayerSettings As LayerSetting()
    Public ReadOnly Property Themes As New TORTERIOThemeList
    Public ReadOnly Property GraphDoc As New ISHGDocument

    ''' <summary>
    ''' Writes the document to XMLPath. An existing file is replaced only when overwrite is True.
    ''' With ZipPackage the file is a zip archive holding one entry named like XMLPath; otherwise
    ''' Compress gzips the file. Binary writes binary XML instead of text, in either case.
    ''' Returns False on failure, which is also reported as a message.
    ''' </summary>
    Public Function Save(ByVal overwrite As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            If String.IsNullOrEmpty(XMLPath) Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd("XML-Datei ohne Pfad kann nicht gespeichert werden", "TORTERIO.XMLStructure.XMLDoc.Save", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ElseIf IO.File.Exists(XMLPath) AndAlso Not overwrite Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd("XML-Datei existiert bereits (" & XMLPath & ")", "TORTERIO.XMLStructure.XMLDoc.Save", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            Else
                '+++ document into memory
                Dim XmlData() As Byte = GetXmlData()
                '+++ write file
                Using fs As New IO.FileStream(XMLPath, IO.FileMode.Create)
                    If ZipPackage Then
                        Using zip As New ZipArchive(fs, ZipArchiveMode.Create)
                            Using es As IO.Stream = zip.CreateEntry(IO.Path.GetFileName(XMLPath)).Open
                                es.Write(XmlData, 0, XmlData.Length)
                            End Using
                        End Using
                    ElseIf Compress Then
                        Using gz As New GZipStream(fs, CompressionMode.Compress)
                            gz.Write(XmlData, 0, XmlData.Length)
                        End Using
                    Else
                        fs.Write(XmlData, 0, XmlData.Length)
                    End If
                End Using
                ReturnValue = True
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler beim Speichern der XML-Datei (" & XMLPath & ")", "TORTERIO.XMLStructure.XMLDoc.Save", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The document as XML text (UTF-8) or, with Binary, as binary XML.
    ''' </summary>
    Private Function GetXmlData() As Byte()
        Dim ReturnValue() As Byte
        Using ms As New IO.MemoryStream
            Dim w As XmlWriter
            If Binary Then
                w = XmlDictionaryWriter.CreateBinaryWriter(ms)
            Else
                Dim Settings As New XmlWriterSettings
                Settings.Indent = True
                Settings.Encoding = New System.Text.UTF8Encoding(False)
                w = XmlWriter.Create(ms, Settings)
            End If
            Using w
                WriteXml(w)
            End Using
            ReturnValue = ms.ToArray
        End Using
        Return ReturnValue
    End Function

    Private Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartDocument()
        w.WriteStartElement("XMLDoc")
        '+++ document properties
        XMLWriteTools.WriteText(w, "LayoutName", LayoutName)
        XMLWriteTools.WriteText(w, "DWGPath", DWGPath)
        XMLWriteTools.WriteFlag(w, "IsTemplate", IsTemplate)
        XMLWriteTools.WriteFlag(w, "ToImport", ToImport)
        '+++ themes
        Themes.WriteXml(w)
        '+++ thematic views
        w.WriteStartElement("LayerSettings")
        If LayerSettings IsNot Nothing Then
            For Each View As LayerSetting In LayerSettings
                If View IsNot Nothing Then View.WriteXml(w)
            Next
        End If
        w.WriteEndElement()
        '+++ layers, group definitions, graph objects
        GraphDoc.WriteXml(w)
        w.WriteEndElement()
        w.WriteEndDocument()
    End Sub

End Class
End Namespace

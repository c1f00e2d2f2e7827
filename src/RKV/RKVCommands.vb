Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports TORTERIO.TORTERIOTools

Namespace RKV
''' <summary>
''' The commands BricsCAD calls. Each works on the active document and writes the messages
''' collected while it ran to the command line.
''' </summary>
Public Class RKVCommands

    ''' <summary>
    ''' Export of the layouts marked by the configured title block to XML and DWF.
    ''' </summary>
    <CommandMethod("RKVEXPORT")>
    Public Shared Sub RKVExport()
        Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
        Try
            '+++ read the export configuration
            Dim ConfigItem As RKVConfigItem = readConfig()
            Dim RKVSett As New RKVSettings
            '+++ collect the result objects of each trade
            Dim ResObjects As List(Of RKVResultObj) = collectResultObjects(AcadDoc, ConfigItem.Gewerke)
            '+++ find the export layouts and rate the elements per layout
            Dim Layouts As List(Of TORTERIOLayout) = DrareLin.getDwfLayouts(AcadDoc, ConfigItem.TitleBlockName, ConfigItem.TitleBlockLayer)
            If Layouts Is Nothing Then Layouts = New List(Of TORTERIOLayout)
            For Each ExportLayout As TORTERIOLayout In Layouts
                Dim LayoutPnts As Teigha.Geometry.Point3dCollection = DrareLin.GetViewPEdges(AcadDoc, ExportLayout.objID, True)
                If LayoutPnts IsNot Nothing Then MultiLayout.BewerteElemLayout(AcadDoc, ExportLayout, ResObjects, LayoutPnts, RKVSett, "", False)
            Next
            '+++ export
            DrareLin.exportGeom(AcadDoc, ConfigItem, ConfigItem.Gewerke, ResObjects, DrareLin.getExportActivated(1), DrareLin.getExportActivated(2), New Collection, RKVSett, Nothing,
                                ConfigItem.CopyLayout, Layouts, "", False, False, ConfigItem.IgnoreMoreViewports, DrareLin.getExportActivated(3))
            RKVPlot.ResetLayer0(AcadDoc)
            DrareLinSettings.saveSettings()
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler beim RKV-Export", "TORTERIO.RKV.RKVCommands.RKVExport", ex, TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        writeMessages(AcadDoc)
    End Sub

    ''' <summary>
    ''' Draws the outlines of a picked hatch as polylines.
    ''' </summary>
    <CommandMethod("RKVHATCHOUTLINE")>
    Public Shared Sub RKVHatchOutline()
        Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
        Tools.cHatchOutline.getHatchOutlineHandles(AcadDoc)
        writeMessages(AcadDoc)
    End Sub

    ''' <summary>
    ''' The configuration file named by the setting RKVConfigFile, relative to the plug-in's folder.
    ''' </summary>
    Private Shared Function readConfig() As RKVConfigItem
        Dim ReturnValue As RKVConfigItem
        Dim ConfigFile As String = IO.Path.Combine(My.Application.Info.DirectoryPath, My.Settings.RKVConfigFile)
        Using Reader As New IO.StreamReader(ConfigFile)
            ReturnValue = CType(New Xml.Serialization.XmlSerializer(GetType(RKVConfigItem)).Deserialize(Reader), RKVConfigItem)
        End Using
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Block references become points, hatches areas and other curves lines; other entities on a
    ''' trade's layers are skipped.
    ''' </summary>
    Private Shared Function collectResultObjects(ByVal AcadDoc As Document, ByVal GewerkItems As List(Of RKVGewerkItem)) As List(Of RKVResultObj)
        Dim ReturnValue As New List(Of RKVResultObj)
        Using TrAct As Transaction = AcadDoc.TransactionManager.StartTransaction
            For Each GewerkItem As RKVGewerkItem In GewerkItems
                Dim SelRes As PromptSelectionResult = AcadDoc.Editor.SelectAll(New SelectionFilter({New TypedValue(8, GewerkItem.CadLayers)}))
                If SelRes.Status <> PromptStatus.OK Then Continue For
                For Each EntId As ObjectId In SelRes.Value.GetObjectIds
                    Dim Ent As DBObject = TrAct.GetObject(EntId, OpenMode.ForRead)
                    If TypeOf Ent Is BlockReference Then
                        ReturnValue.Add(New RKVResultPoint(TrAct, Ent, GewerkItem))
                    ElseIf TypeOf Ent Is Hatch Then
                        ReturnValue.Add(New RKVResultArea(TrAct, Ent, GewerkItem))
                    ElseIf TypeOf Ent Is Curve Then
                        ReturnValue.Add(New RKVResultLine(TrAct, Ent, GewerkItem))
                    End If
                Next
            Next
        End Using
        Return ReturnValue
    End Function

    Private Shared Sub writeMessages(ByVal AcadDoc As Document)
        For Each Msg As String In TORTERIOMessaging.GetMessages(TORTERIOMessaging.MsgTypes.All)
            AcadDoc.Editor.WriteMessage(vbLf & Msg)
        Next
        AcadDoc.Editor.WriteMessage(vbLf)
        TORTERIOMessaging.Clear()
    End Sub

End Class
End Namespace

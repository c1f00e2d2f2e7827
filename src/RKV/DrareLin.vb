' Exports the result objects of a CAD drawing to XML graphics documents and to DWF plots, and
' holds helpers that read and write plan tables in the RKV database schema. exportGeom is the
' entry point. It turns layer filters named rkvview_* into thematic views and settles the output
' folder. For each layout it then writes either one XML per layout or one per Gewerk item through
' saveGeomToXML, which hands points to addPointSymb2XML and lines and areas to addPoly2XML. For
' DWF it plots either a temporary "~Print" copy made by getLayoutCopy or the original layout after
' moveLayoutContent has shifted it to the origin, and saveViewPortToXML then serializes the
' viewport geometry from GetViewpFromLayout beside the DWF. The shared SQL log in RKVConfigDb,
' which RunNonQuery appends to, is written out as a .sql file next to each layout's XML.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports BricscadApp
Imports BricscadDb
Imports BricscadGr = Teigha.GraphicsInterface
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.LayerManager

Imports TORTERIO.TORTERIO2DEngine
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure
Imports TORTERIO.XMLStructure.XMLDocument
Imports TORTERIO.RKVBase
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports System.Drawing


Namespace RKV
Public Class DrareLin
    ''' <summary>
    ''' Type name written into every field that addFieldtoTheme adds to a theme, so every exported
    ''' attribute field is declared with this one string type.
    ''' </summary>
    Private Const FieldTypeString As String = "Zeichenfolge"
    Private Const IFCDefaultHeight As Double = 10.0
    Private Shared m_IFCGewerke As Dictionary(Of Integer, String)

    ''' <summary>
    ''' pExportTypesSupported and pExportTypesActivated are parallel arrays: index 0 is MapGuide, 1
    ''' DWF, 2 XML and 3 IFC, and getExportActivated reads a flag by that shared index.
    ''' </summary>
    Private Shared pExportTypesSupported() As String = {"MapGuide", "DWF", "XML", "IFC"}
    ''' <summary>
    ''' Shared field initializers run once, when the class is first used, so these flags keep the
    ''' My.Settings values of that moment; later changes to the settings are not seen through
    ''' getExportActivated.
    ''' </summary>
    Private Shared pExportTypesActivated() As Boolean = {My.Settings.ExportAsMapGuide, My.Settings.ExportAsDwf, My.Settings.ExportAsXml, My.Settings.ExportAsIFC}

    ''' <summary>
    ''' Extracts the layer-name patterns from a layer-filter expression. The text is split at " OR
    ''' ", only parts that test NAME== are kept, the prefix and the double quotes are stripped, and
    ''' the names are gathered into a ';'-terminated string that is split again. Example:
    ''' NAME=="MN*" OR NAME=="MP*" gives "MN*;MP*;", which becomes the collection {MN*, MP*}.
    ''' Wildcards stay in the names. Parts that test any other property are dropped without notice.
    ''' </summary>
    Public Shared Function FilterExpression2strLst(ByVal expr As String) As System.Collections.Specialized.StringCollection
        '(NAME=="MN*" OR NAME=="MP*" OR NAME=="MRP*" OR NAME=="MTA*") 
        Dim parts() As String = expr.Split(New String() {" OR "}, StringSplitOptions.None)
        ' Names are gathered with a trailing ';' each, so the second loop can split them and skip
        ' the empty entry that the last separator leaves.
        Dim newexp As String = ""

        For Each part In parts
            If part.Trim <> String.Empty Then
                If part.Trim.ToUpper Like "NAME==*" Then
                    Dim newpart As String = part.Trim.Replace("NAME==", "").Replace("""", "")
                    newexp &= newpart.Trim & ";"
                End If
            End If
        Next
        '+++ Rückgabe
        FilterExpression2strLst = Nothing
        ' The collection is created only when at least one name was found; otherwise the result is
        ' Nothing, and exportGeom stores that value directly in DWFLayerNames.
        If Not newexp.Trim = String.Empty Then
            FilterExpression2strLst = New System.Collections.Specialized.StringCollection
            Dim parts2() As String = newexp.Split(";".ToCharArray())
            For Each part In parts2
                If part <> String.Empty Then
                    FilterExpression2strLst.Add(part)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Runs the whole export for one drawing and returns whether it succeeded. A missing AcadDoc is
    ''' logged and gives False. The XML stage runs before the DWF stage, and any XML failure sets
    ''' isOK to False, which then keeps the DWF stage from running. Inside the DWF stage, isOK is
    ''' reset for each layout, so the returned value reports only the last layout plotted. Settings
    ''' come from My.Settings, DrareLinSettings and the RKVSettings tolerances.
    ''' </summary>
    Public Shared Function exportGeom(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                      ByRef ConfigItem As RKVConfigItem, _
                                      ByRef GewerkItems As List(Of RKVGewerkItem), _
                                      ByRef ResObjects As List(Of RKVResultObj), _
                                      ByVal toDWF As Boolean, _
                                      ByVal toXML As Boolean, _
                                      ByRef AttTransColl As Collection, _
                                      ByRef RKVSettings As RKVSettings, _
                                      ByRef DocLock As Bricscad.ApplicationServices.DocumentLock, _
                                      ByVal CopyLayout As Boolean, _
                                      ByVal layouts2export As List(Of TORTERIOLayout), _
                                      ByVal PathFromMultiImp As String, _
                                      ByVal RebuildStructure As Boolean, _
                                      ByVal ExportXRefItems As Boolean, _
                                      ByVal ignoreMoreViewports As Boolean, _
                                      ByVal toIFC As Boolean) As Boolean
        ' isOK starts as True, and branches that skip all work leave it at that value.
        Dim isOK As Boolean = True
        '+++ check parameters
        If AcadDoc IsNot Nothing Then
            '+++ collect LayerFilters defining thematic views
            Dim ViewTemplates As New List(Of LayerSetting)
            ' Only filters directly under the root are examined. A name matching rkvview_ in any
            ' letter case becomes a LayerSetting whose short text is the part after the
            ' 8-character prefix. For example, "RKVVIEW_Water" gives "Water". Its layer list comes
            ' from FilterExpression2strLst.
            If AcadDoc.Database.LayerFilters.Root IsNot Nothing Then
                Dim lfRoot As LayerFilter = AcadDoc.Database.LayerFilters.Root
                For Each lf As LayerFilter In lfRoot.NestedFilters
                    If lf.Name.ToLower Like "rkvview_*" Then
                        Dim newViewTemplate As New LayerSetting
                        newViewTemplate.ShowIcon = False
                        newViewTemplate.IconShortText = lf.Name.Substring(8)
                        Dim expr As String = lf.FilterExpression
                        newViewTemplate.DWFLayerNames = FilterExpression2strLst(expr)
                        ViewTemplates.Add(newViewTemplate)
                    End If
                Next
            End If
            '+++ get DWG-Output directory
            Dim isOKDir As Boolean = True
            ' toIFC only widens this condition; no later step in this method reads it.
            If toDWF OrElse toXML OrElse toIFC Then
                ' When asking is enabled, the chosen folder is written back to My.Settings, so the
                ' next call starts there. A cancelled dialog or a folder that does not exist sets
                ' isOKDir to False and leaves the stored setting unchanged.
                If My.Settings.ExportDwfXml_OutputDirectory_DoAsk Then
                    '+++ get Output directory
                    Dim myDlg As New System.Windows.Forms.FolderBrowserDialog
                    myDlg.SelectedPath = My.Settings.ExportDwfXml_OutputDirectory
                    myDlg.ShowDialog()
                    If myDlg.SelectedPath <> String.Empty AndAlso IO.Directory.Exists(myDlg.SelectedPath) Then
                        My.Settings.ExportDwfXml_OutputDirectory = myDlg.SelectedPath
                        isOKDir = True
                    Else
                        isOKDir = False
                    End If
                End If
                ' The base folder is read from the settings in both cases. If it does not exist it
                ' is created here, and a creation failure is logged and blocks all export below.
                Dim OutputDir As String = My.Settings.ExportDwfXml_OutputDirectory

                '+++ check output directory
                If Not IO.Directory.Exists(OutputDir) Then
                    Try
                        IO.Directory.CreateDirectory(OutputDir)
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd("Ausgabepfad existiert nicht und kann nicht angelegt werden.(" & OutputDir & ")", "ExportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        isOKDir = False
                    End Try
                End If

                ' When isOKDir is False, none of the export branches run and isOK keeps its
                ' initial True.
                If isOKDir Then
                    If DrareLinSettings.checkSettings Then
                        If RebuildStructure Then
                            ' Mirrors the drawing's folder below the output folder. Example:
                            ' drawing C:\Plans\A\B\x.dwg with PathFromMultiImp C:\Plans and
                            ' OutputDir D:\Out. The folder C:\Plans\A\B minus its 8-character
                            ' prefix is "\A\B", which gives D:\Out\\A\B, and the doubled separator
                            ' is collapsed below. The drawing folder must be at least as long as
                            ' PathFromMultiImp, otherwise Substring throws and the exception
                            ' leaves exportGeom.
                            OutputDir &= "\" & IO.Path.GetDirectoryName(AcadDoc.Name).Substring(PathFromMultiImp.Length)
                        ElseIf My.Settings.ExportDwfXml_DWGRootFolder <> String.Empty Then
                            ' Same mirroring against the configured DWG root folder. Example: root
                            ' C:\Plans and folder C:\Plans\A give "\A", then "A" once the leading
                            ' separator is cut. With OutputDir "D:\Out\" this becomes D:\Out\A.
                            Dim DWGSubLoc As String = IO.Path.GetDirectoryName(AcadDoc.Name).Substring(My.Settings.ExportDwfXml_DWGRootFolder.Length)
                            If DWGSubLoc.StartsWith("\") Then DWGSubLoc = DWGSubLoc.Substring(1)
                            If OutputDir.EndsWith("\") Then OutputDir = OutputDir.Substring(0, OutputDir.Length - 1)
                            OutputDir &= "\" & DWGSubLoc
                        End If
                        ' An optional fixed subfolder is appended after the mirroring; for example
                        ' D:\Out\A plus "Export" gives D:\Out\A\Export.
                        If DrareLinSettings.RKVConfExport_DwfXml_OutputDirectorySub <> String.Empty Then
                            OutputDir = IO.Path.Combine(OutputDir, DrareLinSettings.RKVConfExport_DwfXml_OutputDirectorySub)
                        End If

                        ' Collapses the doubled separators that the concatenation above can
                        ' produce. Paths beginning with "\\" are left unchanged, so a network
                        ' share's leading "\\server" survives, but doubled separators later in
                        ' such a path also remain.
                        If Not OutputDir.StartsWith("\\") Then
                            OutputDir = OutputDir.Replace("\\", "\")
                        End If
                        ' CreateDirectory also builds any missing intermediate folders. An
                        ' exception here is not caught locally and leaves exportGeom.
                        If Not IO.Directory.Exists(OutputDir) Then IO.Directory.CreateDirectory(OutputDir)
                        '+++ export data
                        If My.Computer.FileSystem.DirectoryExists(OutputDir) Then
                            '+++ xml export
                            If toXML AndAlso GewerkItems IsNot Nothing AndAlso GewerkItems.Count > 0 AndAlso ResObjects IsNot Nothing AndAlso ResObjects.Count > 0 Then
                                isOK = True
                                Try
                                    '+++ export for each layout
                                    For Each exportLayout As TORTERIOLayout In layouts2export
                                        '+++ check export necessary
                                        Dim layoutEx2XML As Boolean = False
                                        '+++ open xmlDocuments
                                        Dim layoutXmlDoc As New XMLDoc
                                        ' One layout document is prepared for every layout, even
                                        ' in per-item mode, because its path also fixes the DWF
                                        ' path and the .sql file name below.
                                        layoutXmlDoc.IsTemplate = ConfigItem.isTemplateUebernahme
                                        layoutXmlDoc.XMLPath = getXmlFullName(AcadDoc, Nothing, exportLayout, OutputDir)
                                        layoutXmlDoc.ToImport = Not My.Settings.ExportSingleDocument
                                        layoutXmlDoc.LayoutName = exportLayout.Layoutname
                                        layoutXmlDoc.Compress = My.Settings.ExportXmlCompressed
                                        layoutXmlDoc.Binary = My.Settings.ExportXmlBinary
                                        layoutXmlDoc.ZipPackage = My.Settings.ExportMode2015
                                        ' The DWF path is the XML path with a .dwf extension. For
                                        ' example, D:\Out\Plan1_L1.xml gives D:\Out\Plan1_L1.dwf,
                                        ' which matches what getDwfFullName returns for the same
                                        ' layout and folder.
                                        exportLayout.DWFFullPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(layoutXmlDoc.XMLPath), System.IO.Path.GetFileNameWithoutExtension(layoutXmlDoc.XMLPath) & ".dwf")
                                        '+++ Thematic views definitions necessary
                                        If ViewTemplates.Count > 0 Then
                                            layoutXmlDoc.LayerSettings = ViewTemplates.ToArray
                                        End If
                                        '+++ loop GewerkItems
                                        For Each GewerkItem As RKVGewerkItem In GewerkItems
                                            '+++ GewerkItem export to xml ?
                                            Dim ExportXmlEnable As System.Nullable(Of Boolean) = GewerkItem.ExportXmlEnable
                                            ' Together with the check below, an item is exported
                                            ' only when ExportXmlEnable explicitly holds True and
                                            ' ExportXmlLayer is not empty. An unset value passes
                                            ' this test but fails the HasValue check that follows.
                                            If Not ExportXmlEnable.HasValue OrElse ExportXmlEnable.Value = True Then
                                                '+++ GewerkItem export to xml ?
                                                If GewerkItem.ExportXmlLayer <> String.Empty AndAlso ExportXmlEnable.HasValue Then
                                                    layoutEx2XML = True
                                                    Dim keycnt As Int16 = 0
                                                    ' In single-document mode every item is added to
                                                    ' layoutXmlDoc, which is saved once per layout
                                                    ' further down. The Boolean returned by
                                                    ' saveGeomToXML is not checked on this path, so a
                                                    ' failure here leaves isOK unchanged.
                                                    If My.Settings.ExportSingleDocument Then
                                                        Dim tmpobj As List(Of RKVResultObj) = RKVResultObj.getFilteredObjs(ResObjects, GewerkItem, False)
                                                        saveGeomToXML(AcadDoc, layoutXmlDoc, GewerkItem, tmpobj, AttTransColl, RKVSettings.RKVImport_Hatch2OutlineSegDist, RKVSettings.RKVImport_Tolerance, exportLayout.Layoutname, ExportXRefItems, ConfigItem.isTemplateUebernahme)
                                                    Else
                                                        ' In per-item mode each item gets its own file,
                                                        ' named with the item's layer key. The file is saved
                                                        ' only when saveGeomToXML succeeded; a failure sets
                                                        ' isOK to False, which later blocks the DWF stage.
                                                        Dim gewerkXmlDoc As New XMLDoc
                                                        gewerkXmlDoc.XMLPath = getXmlFullName(AcadDoc, GewerkItem, exportLayout, OutputDir)
                                                        gewerkXmlDoc.Compress = My.Settings.ExportXmlCompressed
                                                        gewerkXmlDoc.Binary = My.Settings.ExportXmlBinary
                                                        gewerkXmlDoc.ZipPackage = My.Settings.ExportMode2015
                                                        '+++ add nodes to xml for each ResultObject
                                                        Dim resObjs As List(Of RKVResultObj) = RKVResultObj.getFilteredObjs(ResObjects, GewerkItem, False)
                                                        If saveGeomToXML(AcadDoc, gewerkXmlDoc, GewerkItem, resObjs, AttTransColl, RKVSettings.RKVImport_Hatch2OutlineSegDist, RKVSettings.RKVImport_Tolerance, exportLayout.Layoutname, ExportXRefItems, ConfigItem.isTemplateUebernahme) = False Then
                                                            isOK = False
                                                        Else
                                                            gewerkXmlDoc.Save(True)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' AllSQLCmdStBld is shared state in RKVConfigDb;
                                        ' RunNonQuery at the end of this class appends to it.
                                        ' Every occurrence of the concat_null_yields_null line is
                                        ' removed first, and for MSSQL a single copy is put at the
                                        ' front, so the file starts with that statement exactly
                                        ' once. The file sits beside the layout XML with a .sql
                                        ' extension, and write errors are ignored.
                                        If RKVConfigDb.AllSQLCmdStBld.ToString <> String.Empty AndAlso My.Settings.ExportSQLFile Then
                                            '+++ Write SQL-file
                                            Try
                                                Dim sqlstr As String = RKVConfigDb.AllSQLCmdStBld.ToString.Replace("set concat_null_yields_null off" & vbCrLf, "")
                                                If RKVConfigDb.pCurDbType = RKVConfigDb.DBType.DBMSSQL Then sqlstr = "set concat_null_yields_null off" & vbCrLf & sqlstr
                                                System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(layoutXmlDoc.XMLPath), System.IO.Path.GetFileNameWithoutExtension(layoutXmlDoc.XMLPath) & ".sql"), sqlstr)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        ' Only single-document mode saves the layout document; in
                                        ' per-item mode each item file has already been saved
                                        ' inside the loop.
                                        If My.Settings.ExportSingleDocument Then
                                            '+++ save xml
                                            layoutXmlDoc.Save(True)
                                        End If
                                    Next
                                Catch ex As Exception
                                    ' Any exception ends the remaining layouts, is logged, and
                                    ' sets isOK to False, which then skips the DWF stage.
                                    TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei XML-Ausgabe", "TORTERIO.RKV.DrareLin.exportGeom", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    isOK = False
                                End Try
                            End If
                            '+++ DWF Export
                            If (toDWF AndAlso ConfigItem.ExportDwfEnabled) AndAlso isOK Then
                                ' The current layout is saved here and restored after the loop,
                                ' because copying, moving and plotting switch layouts.
                                Dim activeLayout As String
                                With Teigha.DatabaseServices.LayoutManager.Current
                                    activeLayout = .CurrentLayout
                                    If layouts2export IsNot Nothing AndAlso layouts2export.Count > 0 Then
                                        For Each exportLayout As TORTERIOLayout In layouts2export
                                            ' isOK is set False for every layout and becomes True
                                            ' only after both the plot and the viewport XML
                                            ' succeed.
                                            isOK = False
                                            Dim MoveVector As New Teigha.Geometry.Vector3d(0, 0, 0)
                                            Dim DidMove As Boolean = False
                                            If ConfigItem.ExportDwfEnabled Then
                                                Dim DwfFile As String = getDwfFullName(AcadDoc, exportLayout, OutputDir)
                                                Dim PlotLayout As String = exportLayout.Layoutname
                                                If exportLayout.Layoutname = "" Then
                                                    TORTERIOMessaging.MessageAdd("Kein Layout für DwfExport definiert", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                    isOK = False
                                                Else
                                                    ' The default plot target is the name of the
                                                    ' temporary copy, for example "Plan" becomes
                                                    ' "Plan~Print". The branches without a copy replace
                                                    ' it with the original layout name.
                                                    PlotLayout = exportLayout.Layoutname & "~Print"
                                                    If toXML AndAlso GewerkItems IsNot Nothing AndAlso GewerkItems.Count > 0 Then
                                                        ' With CopyLayout, the layout is duplicated under
                                                        ' the "~Print" name with the configured CTB. When
                                                        ' the copy succeeds, zoom extents and a regeneration
                                                        ' of all viewports run through COM before plotting.
                                                        If CopyLayout Then
                                                            '+++ check for result objects in specified layout and create a printlayout with the same data
                                                            If Not getLayoutCopy(AcadDoc, exportLayout.Layoutname, PlotLayout, ConfigItem.ExportDwfCtb) Then
                                                            Else
                                                                TORTERIOAcConn.AcadAppCOM.ZoomExtents()
                                                                TORTERIOAcConn.AcadDocCOM.Regen(BricscadDb.AcRegenType.acAllViewports)
                                                            End If
                                                        Else
                                                            ' Without a copy, the original layout is shifted so
                                                            ' that the lower-left corner of its extents sits at
                                                            ' 0,0. Example: a minimum of (120, 35) gives the
                                                            ' vector (-120, -35), whose length of 125 exceeds
                                                            ' 50, so a warning is logged; the shift still
                                                            ' happens.
                                                            Dim ext As New Teigha.DatabaseServices.Extents3d
                                                            If GetLayoutExtents(AcadDoc, exportLayout.Layoutname, ext) Then
                                                                MoveVector = New Teigha.Geometry.Vector3d(-ext.MinPoint.X, -ext.MinPoint.Y, 0)
                                                                If MoveVector.Length > 50 Then
                                                                    TORTERIOMessaging.MessageAdd("Layout-Geometrie liegt nicht auf Basis 0,0,0 (mehr als 50mm verschoben)" & vbCrLf & _
                                                                                  "das kann zu Anzeigeproblemen in RKVView führen", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                                End If
                                                                ' DidMove records whether the shift was applied, so
                                                                ' that only a shifted layout is moved back after
                                                                ' plotting.
                                                                DidMove = moveLayoutContent(AcadDoc, exportLayout.Layoutname, MoveVector)
                                                            End If
                                                            PlotLayout = exportLayout.Layoutname
                                                        End If
                                                    Else
                                                        ' Without XML output or Gewerk items, the original
                                                        ' layout is plotted as it stands, with no copy and
                                                        ' no shift.
                                                        PlotLayout = exportLayout.Layoutname
                                                    End If

                                                    '+++ Do the Plot itself
                                                    If RKVPlot.Plot(AcadDoc, DwfFile, 400, ConfigItem.ExportDwfCtb, DrareLinSettings.RKVConfExport_DwfPrinter, DrareLinSettings.RKVConfExport_DwfPageFormat, PlotLayout, False, False) = False Then
                                                        '+++ Plot failed
                                                    Else
                                                        '+++ create and save Viewport information
                                                        If saveViewPortToXML(AcadDoc, PlotLayout, False, DwfFile, ignoreMoreViewports) = False Then
                                                            '+++ Plot failed
                                                        Else
                                                            ' Reached only when the plot and saveViewPortToXML
                                                            ' both returned True.
                                                            isOK = True
                                                        End If
                                                    End If
                                                    '+++ move objects back
                                                    If DidMove Then
                                                        ' Negating the vector reverses the earlier shift, so
                                                        ' (-120, -35) becomes (120, 35). DidMove stays True
                                                        ' if moving back fails.
                                                        MoveVector = New Teigha.Geometry.Vector3d(-MoveVector.X, -MoveVector.Y, 0)
                                                        DidMove = Not moveLayoutContent(AcadDoc, exportLayout.Layoutname, MoveVector)
                                                    End If
                                                    '+++ remove temp-layout

                                                    Try
                                                    Catch ex As Exception
                                                        TORTERIOMessaging.MessageAdd("Temporäres Layout konnte nicht gelöscht werden", "TORTERIO.RKV.DrareLin.exportGeom", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                    End Try
                                                End If
                                            End If

                                        Next
                                    Else
                                        ' An empty or missing layout list only logs a message;
                                        ' isOK keeps whatever the XML stage left.
                                        TORTERIOMessaging.MessageAdd("Kein Layout zum exportieren gefunden.", "", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    End If
                                    ' Restores the layout that was current before the DWF stage,
                                    ' whatever happened to each layout.
                                    .CurrentLayout = activeLayout
                                End With
                            End If
                        Else
                            ' The folder still does not exist after the creation attempt, so
                            ' nothing is exported and the call fails.
                            TORTERIOMessaging.MessageAdd("Ausgabeverzeichnis existiert nicht oder ist nicht richtig konfiguriert:" & vbCrLf & "'" & My.Settings.ExportDwfXml_OutputDirectory & "'", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            isOK = False
                        End If
                    Else
                        ' DrareLinSettings.checkSettings returned False, so nothing is exported.
                        TORTERIOMessaging.MessageAdd("DrareLin-Einstellungen fehlerhaft, Abbruch" & My.Settings.ExportDwfXml_OutputDirectory & "'", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        isOK = False
                    End If
                End If
            Else
                ' Reached when none of the DWF, XML or IFC flags is set; this is logged as
                ' information and counts as success.
                TORTERIOMessaging.MessageAdd("Ausgabe sowohl für DWF wie auch für XML deaktiviert, Export abgebrochen", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                isOK = True
            End If
        Else
            TORTERIOMessaging.MessageAdd("Unzureichende Parameter bei Funktionsaufruf", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            isOK = False
        End If
        Return isOK
    End Function

    ''' <summary>
    ''' Builds the XML path from OutputDir, a base name and an optional item key. Example: drawing
    ''' C:\P\Plan1.dwg, layout suffix "_L1", OutputDir D:\Out and item key "W" give
    ''' D:\Out\Plan1_L1_W.xml. Without an item the result is D:\Out\Plan1_L1.xml.
    ''' </summary>
    Private Shared Function getXmlFullName(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                           ByRef GewerkItem As RKVGewerkItem, _
                                           Layout As TORTERIOLayout, _
                                           OutputDir As String) As String
        Dim ReturnValue As String = ""
        ' The directory taken from the drawing is replaced by OutputDir further down, so the
        ' result always lies in OutputDir.
        Dim DirName As String = IO.Path.GetDirectoryName(AcadDoc.Name)
        Dim FileName As String = IO.Path.GetFileNameWithoutExtension(AcadDoc.Name) & Layout.DWFNameSuffix
        ' A non-empty DWFName on the layout replaces the drawing name together with its suffix.
        If Layout.DWFName <> String.Empty Then
            FileName = Layout.DWFName
        End If
        DirName = OutputDir
        ' getXMLLayerKey receives the setting that decides whether the Gewerk ID is part of the
        ' key, so the same flag shapes both the file names and the layer keys used in
        ' saveGeomToXML.
        If GewerkItem IsNot Nothing Then FileName &= "_" & GewerkItem.getXMLLayerKey(My.Settings.ExportFileNameIncludesGewerkID)
        ReturnValue = IO.Path.Combine(DirName, FileName) & ".xml"
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns OutputDir plus the drawing's base name with .ifc and no layout suffix; for example,
    ''' Plan1.dwg gives D:\Out\Plan1.ifc.
    ''' </summary>
    Private Shared Function getIFCFullName(ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                           OutputDir As String) As String
        Dim ReturnValue As String = ""
        Dim DirName As String = IO.Path.GetDirectoryName(AcadDoc.Name)
        Dim FileName As String = IO.Path.GetFileNameWithoutExtension(AcadDoc.Name)
        DirName = OutputDir
        ReturnValue = IO.Path.Combine(DirName, FileName) & ".ifc"
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Replaces the last four characters of the DWF path, the ".dwf" extension, with
    ''' "_~Viewp~_.xml". For example, D:\Out\Plan1_L1.dwf gives D:\Out\Plan1_L1_~Viewp~_.xml. Input
    ''' shorter than four characters makes Substring throw.
    ''' </summary>
    Private Shared Function getXMLViewpName(ByVal AcadDoc As Bricscad.ApplicationServices.Document, ByVal ExportDir As String, ByVal dwffilename As String) As String
        Return dwffilename.Substring(0, dwffilename.Length - 4) & "_~Viewp~_.xml"
    End Function

    ''' <summary>
    ''' Follows the same rules as getXmlFullName without an item key and with the .dwf extension, so
    ''' the DWF and the layout XML share a base name.
    ''' </summary>
    Public Shared Function getDwfFullName(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                          layout As TORTERIOLayout, _
                                          Outputdir As String) As String
        Dim ReturnValue As String = ""
        Dim DirName As String = IO.Path.GetDirectoryName(AcadDoc.Name)
        Dim FileName = IO.Path.GetFileNameWithoutExtension(AcadDoc.Name) & layout.DWFNameSuffix
        If layout.DWFName <> String.Empty Then
            FileName = layout.DWFName
        End If
        DirName = Outputdir
        ReturnValue = IO.Path.Combine(DirName, FileName) & ".dwf"
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Finds the layout that holds the first reference to the marker block and returns its name, or
    ''' an empty string when no reference exists or an error occurs. Missing parameters are only
    ''' logged.
    ''' </summary>
    Private Shared Function getDwfLayoutName(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                             DwfMarkBlockName As String, _
                                             DwfMarkBlockLayerName As String) As String
        Dim ReturnValue As String = ""
        If AcadDoc IsNot Nothing AndAlso DwfMarkBlockName IsNot Nothing AndAlso DwfMarkBlockName.Length > 0 Then
            Dim TrAct As Transaction = Nothing
            Dim LayerName As String = ""
            Try
                TrAct = AcadDoc.TransactionManager.StartTransaction
                ' Without a layer name, "*" is passed as the layer, so references on every layer
                ' qualify.
                If DwfMarkBlockLayerName IsNot Nothing AndAlso DwfMarkBlockLayerName.Trim.Length > 0 Then
                    LayerName = DwfMarkBlockLayerName.Trim
                Else
                    LayerName = "*"
                End If
                Dim SelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, DwfMarkBlockName.Trim, LayerName, False, False, "")
                '+++ work thrue elements
                If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
                    ' The path from the block reference runs to its owner block table record, then
                    ' through LayoutId to the Layout. Only the first selected reference is used.
                    Dim blkref As BlockReference = getObjectByObjectID(TrAct, SelSet.GetObjectIds(0), OpenMode.ForRead)
                    Dim btr As BlockTableRecord = getObjectByObjectID(TrAct, blkref.OwnerId, OpenMode.ForRead)
                    ReturnValue = CType(getObjectByObjectID(TrAct, btr.LayoutId, OpenMode.ForRead), Layout).LayoutName
                Else
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei DwfLayoutName-Suche", "TORTERIO.RKV.DrareLin.getDwfLayoutName", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                ' The transaction is only read from, so it is disposed without committing.
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        Else
            TORTERIOMessaging.MessageAdd("Unzureichende Parameter bei Funktionsaufruf", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns one TORTERIOLayout for each reference to the marker block. Two markers in the same
    ''' layout therefore give two entries with the same layout name. The result is an empty list
    ''' when no marker exists, and Nothing when the parameters are missing or the outer Try fails.
    ''' </summary>
    Public Shared Function getDwfLayouts(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                         DwfMarkBlockName As String, _
                                         DwfMarkBlockLayerName As String) As List(Of TORTERIOLayout)
        Dim ReturnValue As List(Of TORTERIOLayout)
        If AcadDoc IsNot Nothing AndAlso DwfMarkBlockName IsNot Nothing AndAlso DwfMarkBlockName.Length > 0 Then
            Dim TrAct As Transaction = Nothing
            Try
                ReturnValue = New List(Of TORTERIOLayout)
                Dim LayerName As String = ""
                Try
                    TrAct = AcadDoc.TransactionManager.StartTransaction
                    If DwfMarkBlockLayerName IsNot Nothing AndAlso DwfMarkBlockLayerName.Trim.Length > 0 Then
                        LayerName = DwfMarkBlockLayerName.Trim
                    Else
                        LayerName = "*"
                    End If
                    Dim SelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, DwfMarkBlockName.Trim, LayerName, False, False, "")
                    '+++ work thrue elements
                    If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
                        ' Each marker contributes its layout's name and ID, its own ObjectId, its
                        ' HID attribute value and a drawing configuration built from the block.
                        For i As Integer = 0 To SelSet.Count - 1
                            Dim blkref As BlockReference = getObjectByObjectID(TrAct, SelSet.GetObjectIds(i), OpenMode.ForRead)
                            Dim btr As BlockTableRecord = getObjectByObjectID(TrAct, blkref.OwnerId, OpenMode.ForRead)
                            Dim AktLayoutName As String = CType(getObjectByObjectID(TrAct, btr.LayoutId, OpenMode.ForRead), Layout).LayoutName


                            '+++ Get layout specific informations
                            Dim layoutHID As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(TrAct, blkref.AttributeCollection, "HID")
                            Dim torterioLayoutKonfig As New TORTERIODrawingKonfig()
                            torterioLayoutKonfig.AddBlk(TrAct, blkref)
                            Dim dwfLayout As TORTERIOLayout = New TORTERIOLayout(TrAct, AktLayoutName, btr.LayoutId, blkref.ObjectId, layoutHID, torterioLayoutKonfig)
                            '+++ collect informations in class
                            ReturnValue.Add(dwfLayout)
                        Next
                    Else
                    End If
                Catch ex As Exception
                    ' An error inside the loop is logged, and the list filled so far is still
                    ' returned.
                    TORTERIOMessaging.MessageAdd("Fehler bei DwfLayoutName-Suche", "TORTERIO.RKV.DrareLin.getDwfLayoutName", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Finally
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                End Try
            Catch ex As Exception
                ' The outer handler disposes any open transaction and returns Nothing instead of a
                ' partial list.
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                End If
                ReturnValue = Nothing
            End Try

        Else
            TORTERIOMessaging.MessageAdd("Kein Layout zum Exportieren gefunden", "TORTERIO.RKV.DrareLin.exportGeom", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ReturnValue = Nothing
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Writes the result objects of one Gewerk item into an XML document for one layout. It ensures
    ''' a theme and a layer chain exist, makes the item's layer current, and then turns each
    ''' qualifying object into graphics with attached attribute values. Returns False only when an
    ''' exception escapes the object loop; a failed point or polyline helper does not change the
    ''' result.
    ''' </summary>
    Private Shared Function saveGeomToXML(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                          ByRef XMLDoc As XMLDoc, _
                                          ByRef GewerkItem As RKVGewerkItem, _
                                          ByRef ResultObjs As List(Of RKVResultObj), _
                                          ByRef AttTransColl As Collection, _
                                          SegSize As Double, _
                                          Tolerance As Double, _
                                          Layoutname As String, _
                                          ExportXRefItems As Boolean, _
                                          istemplateUebernahme As Boolean) As Boolean
        Dim ReturnValue As Boolean = True
        Dim GDoc As ISHGDocument = XMLDoc.GraphDoc
        ' The theme is keyed by GewerkUntergruppe and reused if the document already holds it, so
        ' several items with the same subgroup share one theme.
        Dim ThemeName As String = GewerkItem.GewerkUntergruppe
        Dim Theme As TORTERIOTheme = Nothing
        Dim xmlLayer As TORTERIOLayer = Nothing

        '+++ get Theme
        If XMLDoc.Themes.Count = 0 OrElse _
                XMLDoc.Themes(ThemeName) Is Nothing Then
            Theme = New TORTERIOTheme(ThemeName)
            XMLDoc.Themes.Add(Theme, Theme.ThemeName)
        Else
            Theme = XMLDoc.Themes(ThemeName)
        End If

        XMLDoc.DWGPath = AcadDoc.Name
        XMLDoc.LayoutName = Layoutname


        '+++ Layer administartion
        If GDoc.LayerManager.GetLayer(GewerkItem.getXMLLayerKey(My.Settings.ExportFileNameIncludesGewerkID)) Is Nothing Then
            Dim layers() As String = GewerkItem.ExportXmlLayer.Split(New Char() {";"c})
            For layerindex As Integer = 0 To layers.GetUpperBound(0)
                Dim layer2check As String = layers(layerindex)
                If layerindex = layers.GetUpperBound(0) Then layer2check = GewerkItem.getXMLLayerKey(My.Settings.ExportFileNameIncludesGewerkID)
                Dim parent2use As String = "TORTERIO"
                If layerindex > 0 Then parent2use = layers(layerindex - 1)
                ' A colour text "0;128;255" gives RGB(0, 128, 255). Fewer than three parts fall
                ' back to grey 128,128,128. A non-numeric part makes CInt throw, and that
                ' exception is caught by the caller's handler.
                Dim rgb() As String = GewerkItem.ExportXmlLayerColor.Split(New Char() {";"c})
                If rgb.GetUpperBound(0) < 2 Then rgb = {"128", "128", "128"}
                xmlLayer = GDoc.LayerManager.AddLayer(layer2check, parent2use)
                xmlLayer.InheritFromParent = False
                xmlLayer.Color = System.Drawing.Color.FromArgb(CInt(rgb(0)), CInt(rgb(1)), CInt(rgb(2)))
                xmlLayer.Alpha = GewerkItem.ExportXmlLayerAlpha
                '+++ DrawORder
                xmlLayer.DrawOrder = GewerkItem.ExportXmlDrawOrder
                '+++ Visibility
                xmlLayer.Frozen = Not GewerkItem.ExportXmlShow
                xmlLayer.OutLineFullAlpha = GewerkItem.ExportXmlOutlineBold
                xmlLayer.ImportAction = LayerImportActionEnum.AddMissing
            Next
        End If
        ' The key layer is looked up again because the loop above runs only when the layer was
        ' missing.
        xmlLayer = GDoc.LayerManager.GetLayer(GewerkItem.getXMLLayerKey(My.Settings.ExportFileNameIncludesGewerkID))

        xmlLayer.ImportAction = LayerImportActionEnum.AddMissing

        ' The key layer is made current so that addPointSymb2XML finds its image cache through
        ' CurrentLayer.
        GDoc.LayerManager.SetCurrentLayer(xmlLayer.Name)

        Dim HIDAdded As Boolean = False
        Dim ResultValueIDAdded As Boolean = False
        XMLDoc.ToImport = Not My.Settings.ExportSingleDocument

        ' The objects are filtered by the item again here, independently of any filtering the
        ' caller did.
        Dim TmpObjs As List(Of RKVResultObj) = RKVResultObj.getFilteredObjs(ResultObjs, GewerkItem, False)

        If TmpObjs IsNot Nothing AndAlso TmpObjs.Count > 0 Then
            Dim TrAct As Transaction = Nothing
            Try
                ' One transaction serves all reads from the host drawing. It is disposed without
                ' committing, so temporary changes made through it, such as the transforms in
                ' addPointSymb2XML, are discarded.
                TrAct = AcadDoc.TransactionManager.StartTransaction
                '+++ Result Values
                For Each resobj As RKVResultObj In TmpObjs
                    '+++ Get Acis transaction for original values (if imported from xref)
                    Dim iTrAct As Transaction = TrAct
                    ' An object imported from an xref is read through that xref drawing's
                    ' transaction, which RKVConfigDb supplies by drawing name and handle.
                    If resobj.pIsFromXRef Then
                        iTrAct = RKVConfigDb.GetXrefTrAct(resobj.XRefDwgName, resobj.XRefHandle)
                    End If
                    ' An xref object is exported only when ExportXRefItems is set, and an object
                    ' is skipped unless its Layouts table contains this layout's name.
                    If Not resobj.pIsFromXRef OrElse (resobj.pIsFromXRef AndAlso ExportXRefItems) Then
                        If resobj.Layouts IsNot Nothing AndAlso resobj.Layouts.ContainsKey(Layoutname) Then

                            '+++ get AcadAttributes
                            Dim AcadAtts As New TORTERIOStringDictonary
                            Dim AttItems As List(Of RKVResultAttItem) = Nothing
                            ' The dispatch compares the exact runtime type name, so an object of a
                            ' type derived from these classes matches no branch and gets no
                            ' attributes.
                            Dim ObjTyp As String = resobj.GetType.ToString
                            If ObjTyp = GetType(RKVResultArea).ToString Then
                                Dim areaobj As RKVResultArea = CType(resobj, RKVResultArea)
                                ' Areas and lines take their attributes from their label object,
                                ' but only when exactly one label exists; with none or several,
                                ' the values stay empty.
                                If areaobj.pLabelObjs IsNot Nothing AndAlso areaobj.pLabelObjs.Count = 1 Then
                                    Dim tmpobj As RKVResultObj = areaobj.pLabelObjs(0)
                                    AttItems = tmpobj.getAttributes(iTrAct, AttTransColl)
                                End If
                            ElseIf ObjTyp = GetType(RKVResultLine).ToString Then
                                Dim lineobj As RKVResultLine = CType(resobj, RKVResultLine)
                                If lineobj.pLabelObjs IsNot Nothing AndAlso lineobj.pLabelObjs.Count = 1 Then
                                    Dim tmpobj As RKVResultObj = lineobj.pLabelObjs(0)
                                    AttItems = tmpobj.getAttributes(iTrAct, AttTransColl)
                                End If
                            ElseIf ObjTyp = GetType(RKVResultPoint).ToString Then
                                Dim pointobj As RKVResultPoint = CType(resobj, RKVResultPoint)
                                AttItems = pointobj.getAttributes(iTrAct, AttTransColl)
                            Else
                            End If
                            If AttItems IsNot Nothing AndAlso AttItems.Count > 0 Then
                                For Each Attitem As RKVResultAttItem In AttItems
                                    ' Keys are stored in upper case and values trimmed; when an
                                    ' attribute name repeats, the first value is kept.
                                    If Not AcadAtts.ContainsKey(Attitem.pNameTranslated) Then AcadAtts.Add(Attitem.pNameTranslated.ToUpper, Attitem.pValue.Trim)
                                Next
                            End If

                            '+++ 
                            Dim GraphNode As New TORTERIOGraphNode
                            ' The GraphNode carries the theme name and the attribute values; the
                            ' add helpers attach it to the graphic they create.
                            GraphNode.ImportedTheme = Theme.ThemeName
                            GraphNode.ImportedValues = AcadAtts
                            '+++ HIDAdded:=True bewirkt gruppierung der Zeile in RKVView nach HID
                            If resobj.pIDResultValue <> String.Empty Then ResultValueIDAdded = True
                            If resobj.pIDResultValue_HID <> String.Empty Then HIDAdded = True

                            ' The colour index is read once here and passed to whichever helper
                            ' runs below.
                            Dim ColorIndex As Integer = resobj.GetColor(iTrAct, AcadDoc)

                            ObjTyp = resobj.GetType.ToString
                            If ObjTyp = GetType(RKVResultPoint).ToString Then
                                '+++ point
                                Dim GraphNodeOrg As TORTERIOGraphNode = GraphNode
                                Dim ptRes As RKVResultPoint
                                '+++ check shortcircuit RKV-block name to RKV-Theme only for Template-export
                                If istemplateUebernahme Then
                                    Dim pntBlkName As String = CType(resobj, RKVResultPoint).getBlockName(iTrAct)
                                    '+++ create/receive Theme for current Point Blockname
                                    If XMLDoc.Themes.Count = 0 OrElse _
                                            XMLDoc.Themes(pntBlkName) Is Nothing Then
                                        Theme = New TORTERIOTheme(pntBlkName)
                                        XMLDoc.Themes.Add(Theme, pntBlkName)
                                    Else
                                        Theme = XMLDoc.Themes(pntBlkName)
                                    End If

                                    '+++ rebuild GraphNode-structure
                                    GraphNode = New TORTERIOGraphNode
                                    GraphNode.ImportedTheme = Theme.ThemeName

                                    '+++ get all Attributes
                                    AttItems = resobj.getAttributes(iTrAct, AttTransColl)
                                    If AttItems IsNot Nothing AndAlso AttItems.Count > 0 Then
                                        For Each Attitem As RKVResultAttItem In AttItems
                                            AcadAtts.Add(Attitem.pNameTranslated, Attitem.pValue.Trim)
                                        Next

                                        GraphNode.ImportedValues = AcadAtts
                                    End If
                                End If
                                '+++ Done RKVTemplateTheme <-> RKVResultThemes
                                ptRes = CType(resobj, RKVResultPoint)
                                If Not addPointSymb2XML(iTrAct, GDoc, Theme, GraphNode, ptRes, GewerkItem, False, ColorIndex, SegSize) Then
                                    '+++ revert RKVTemplate-Process on error
                                    GraphNode = GraphNodeOrg
                                End If
                            ElseIf ObjTyp = GetType(RKVResultLine).ToString Then
                                '+++ a polyline
                                If Not addPoly2XML(iTrAct, GDoc, Theme, GraphNode, CType(resobj, RKVResultLine), GewerkItem, SegSize, Tolerance, ColorIndex) Then
                                    '+++ Error
                                End If
                            ElseIf ObjTyp = GetType(RKVResultArea).ToString Then
                                '+++ a area
                                If Not addPoly2XML(iTrAct, GDoc, Theme, GraphNode, CType(resobj, RKVResultArea), GewerkItem, SegSize, Tolerance, ColorIndex) Then
                                    '+++ Error
                                End If
                            Else
                                '+++ Something wrong
                            End If
                        End If
                    End If
                Next

                If ResultValueIDAdded Then
                Else
                End If
                If HIDAdded = True Then
                Else
                End If
            Catch ex As Exception
                ' An exception ends the remaining objects, is logged, and makes the result False;
                ' graphics already added stay in the document.
                TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei XML-Export", "TORTERIO.RKV.DrareLin.saveGeomToXML", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ReturnValue = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Stores the viewport geometry of a plotted layout as a SOAP file whose name is derived from
    ''' the DWF path. Returns True only after the file has been written. Any exception is swallowed
    ''' silently and gives False, which exportGeom treats as a failed layout.
    ''' </summary>
    Private Shared Function saveViewPortToXML(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                              LayoutName As String, _
                                              ResetToCurrentSpace As Boolean, _
                                              dwffilename As String, _
                                              IgnoreMoreViewports As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Try
                '+++
                Dim viewportColl As New Collection

                ' GetViewpFromLayout may return Nothing on error; that value is serialized as the
                ' collection's only item.
                Dim nxtViewp As TORTERIOAcadViewport = GetViewpFromLayout(AcadDoc, LayoutName, ResetToCurrentSpace, IgnoreMoreViewports)
                viewportColl.Add(nxtViewp)
                '+++ Clean up old xml-file
                Dim xmlfile As String = getXMLViewpName(AcadDoc, DrareLinSettings.RKVConfExport_DwfXml_OutputDirectory, dwffilename)
                ' The old file is deleted first because FileMode.CreateNew throws when the file
                ' already exists.
                If IO.File.Exists(xmlfile) Then IO.File.Delete(xmlfile)
                ' SoapFormatter serializes the whole Collection, so every type reachable from the
                ' viewport object must be serializable.
                Dim SoapSerializer = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter()
                Dim xmlfs As New IO.FileStream(xmlfile, IO.FileMode.CreateNew)

                SoapSerializer.Serialize(xmlfs, viewportColl)
                xmlfs.Close()
                ReturnValue = True
            Catch ex As Exception
            End Try
        Finally
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Computes the model-space and paper-space rectangles of the widest viewport in a layout,
    ''' together with paper size, margins, twist and inked area. It switches to the layout and
    ''' toggles model and paper space through COM to read VIEWCTR. Returns Nothing when no viewport
    ''' is selectable or an error occurs; the current layout is restored only when
    ''' ResetToCurrentSpace is True.
    ''' </summary>
    Public Shared Function GetViewpFromLayout(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                              LayoutName As String, _
                                              ResetToCurrentSpace As Boolean, _
                                              IgnoreMoreViewports As Boolean) As TORTERIOAcadViewport
        Dim ReturnValue As TORTERIOAcadViewport = Nothing
        With Teigha.DatabaseServices.LayoutManager.Current
            ' The current layout name is captured so that the Finally block can switch back to it.
            Dim currentLayout As String = .CurrentLayout
            Dim TrAct As Transaction = Nothing
            Try
                Dim AcadDocCom As AcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                currentLayout = .CurrentLayout
                ' The layout must be current for the COM MSpace toggles and for VIEWCTR to refer
                ' to its viewports.
                If .CurrentLayout.ToUpper <> LayoutName Then .CurrentLayout = LayoutName
                Dim VpSset As SelectionSet = getViewports(AcadDoc.Editor, LayoutName)
                If VpSset IsNot Nothing Then
                    TrAct = AcadDoc.TransactionManager.StartTransaction()
                    ' The warning appears when the selection holds more than two viewport IDs,
                    ' unless IgnoreMoreViewports is set.
                    If VpSset.GetObjectIds.Length > 2 AndAlso IgnoreMoreViewports = False Then
                        TORTERIOMessaging.MessageAdd("ACHTUNG: Es ist mehr als 1 Ansichtsfenster im Layout " & LayoutName & " vorhanden. Dies kann zu falscher Anzeige in RKV-View führen", "DrareLin-->saveViewportToXML", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    '+++ collect all ViewPorts in plotareas
                    Dim ViewP As Viewport = Nothing
                    ' The loop stops one short of the last selected ID, so that entry never takes
                    ' part in choosing the widest viewport.
                    For i As Integer = 0 To VpSset.GetObjectIds.Count - 2
                        Dim aktViewP As Viewport = TryCast(getObjectByObjectID(TrAct, VpSset.GetObjectIds(i), OpenMode.ForWrite), Viewport)
                        If ViewP Is Nothing OrElse aktViewP.Width > ViewP.Width Then
                            ViewP = aktViewP
                        End If
                    Next
                    If ViewP IsNot Nothing Then
                        ' The sequence of MSpace toggles, regenerations and space switches leaves
                        ' a floating viewport active in model space, which is what VIEWCTR reports
                        ' on.
                        AcadDocCom.MSpace = False
                        AcadDocCom.Regen(BricscadDb.AcRegenType.acAllViewports)
                        AcadDoc.Editor.SwitchToPaperSpace()

                        AcadDoc.Editor.Regen()

                        AcadDoc.Editor.SwitchToModelSpace()
                        AcadDoc.Editor.Regen()

                        AcadDocCom.MSpace = True

                        Try
                            ' VIEWCTR is given in the current UCS, so a UCS named WCS is made
                            ' active. When Item throws because none exists, the catch adds one at
                            ' the origin with the world X and Y axes.
                            AcadDocCom.ActiveUCS = AcadDocCom.UserCoordinateSystems.Item("WCS")
                        Catch ex As Exception
                            AcadDocCom.ActiveUCS = AcadDocCom.UserCoordinateSystems.Add(New Double() {0.0, 0.0, 0.0}, New Double() {1.0, 0.0, 0.0}, New Double() {0.0, 1.0, 0.0}, "WCS")
                        End Try

                        AcadDocCom.Regen(BricscadDb.AcRegenType.acAllViewports)
                        Dim VPWEcs() As Double
                        ' VIEWCTR arrives as a Double array; only its X and Y entries are used.
                        VPWEcs = AcadDocCom.GetVariable("VIEWCTR")

                        AcadDocCom.MSpace = False
                        AcadDocCom.Regen(BricscadDb.AcRegenType.acAllViewports)

                        ' The centre actually used is the VIEWCTR reading, because the line after
                        ' the rotation replaces the rotated ViewCenter.
                        Dim ViewpPaperCtr As New Teigha.Geometry.Point3d(ViewP.ViewCenter.X, ViewP.ViewCenter.Y, 0)
                        ViewpPaperCtr = mmath.RotateVector(Teigha.Geometry.Point3d.Origin, ViewpPaperCtr, ViewP.TwistAngle * -1)
                        ViewpPaperCtr = New Teigha.Geometry.Point3d(VPWEcs(0), VPWEcs(1), 0)
                        ' The model-space width follows from the paper aspect ratio. Example: a
                        ' paper viewport of 200 x 100 showing a ViewHeight of 500 has a factor of
                        ' 5, so VPWidth is 1000.
                        Dim VPWidth As Double = ViewP.Width * (ViewP.ViewHeight / ViewP.Height)
                        '+++ Compute a half-ViewRectangle

                        Dim ViewEdges3d1 As New TORTERIOAcadVPPoint(ViewpPaperCtr.X - (VPWidth / 2), ViewpPaperCtr.Y - (ViewP.ViewHeight / 2))
                        ' With the centre at (2000, 1000), VPWidth 1000 and ViewHeight 500, the
                        ' model corners are (1500, 750) and (2500, 1250).
                        Dim ViewEdges3d2 As New TORTERIOAcadVPPoint(ViewpPaperCtr.X + (VPWidth / 2), ViewpPaperCtr.Y + (ViewP.ViewHeight / 2))
                        ' The paper corners come from the viewport's paper CenterPoint and its
                        ' paper Width and Height.
                        Dim ViewEdges3dPaper1 As New TORTERIOAcadVPPoint(ViewP.CenterPoint.X - ViewP.Width / 2, ViewP.CenterPoint.Y - ViewP.Height / 2)
                        Dim ViewEdges3dPaper2 As New TORTERIOAcadVPPoint(ViewP.CenterPoint.X + ViewP.Width / 2, ViewP.CenterPoint.Y + ViewP.Height / 2)

                        Dim pltvldtr As PlotSettingsValidator = PlotSettingsValidator.Current
                        Dim ViewPPlotSettings As PlotSettings = New PlotSettings(False)
                        Try
                            Dim PageFormat As String = DrareLinSettings.RKVConfExport_DwfPageFormat
                            ' Except for user-defined formats, spaces in the page format become
                            ' underscores; "ISO A3" becomes "ISO_A3".
                            If Not PageFormat.ToLower.Contains("userdefined") Then PageFormat = PageFormat.Replace(" ", "_")

                            ' Errors here are ignored, so the paper size and margins below may
                            ' come from PlotSettings that were never configured.
                            pltvldtr.SetPlotConfigurationName(ViewPPlotSettings, DrareLinSettings.RKVConfExport_DwfPrinter, PageFormat)
                        Catch ex As Exception
                        End Try

                        Try
                            ' The twist is reduced modulo 2π; for example 7.0 radians becomes
                            ' about 0.717.
                            Dim retViewp As New TORTERIOAcadViewport(ViewEdges3d1, ViewEdges3d2, ViewEdges3dPaper1, ViewEdges3dPaper2, ViewP.TwistAngle Mod (2 * System.Math.PI))
                            retViewp.PaperSize = New TORTERIOAcadVPPoint(ViewPPlotSettings.PlotPaperSize.X, ViewPPlotSettings.PlotPaperSize.Y)
                            retViewp.PaperMarginMinPoint = New TORTERIOAcadVPPoint(ViewPPlotSettings.PlotPaperMargins.MinPoint.X, ViewPPlotSettings.PlotPaperMargins.MinPoint.Y)
                            retViewp.PaperMarginMaxPoint = New TORTERIOAcadVPPoint(ViewPPlotSettings.PlotPaperMargins.MaxPoint.X, ViewPPlotSettings.PlotPaperMargins.MaxPoint.Y)
                            '+++ look for layout extents
                            Dim TmpLayoutID As ObjectId = .GetLayoutId(LayoutName)
                            Dim TmpLayout As Teigha.DatabaseServices.Layout = CType(getObjectByObjectID(TrAct, TmpLayoutID, OpenMode.ForRead), Teigha.DatabaseServices.Layout)
                            ' The inked area uses the extents overload that leaves out frozen, off
                            ' and non-plotting layers, xref references and viewports.
                            Dim Layoutext As Extents3d = GetLayoutExtents(AcadDoc, TmpLayout, TrAct)
                            retViewp.InkedAreaPaperLL = New TORTERIOAcadVPPoint(Layoutext.MinPoint.X, Layoutext.MinPoint.Y)
                            retViewp.InkedAreaPaperUR = New TORTERIOAcadVPPoint(Layoutext.MaxPoint.X, Layoutext.MaxPoint.Y)
                            ReturnValue = retViewp
                        Catch ex As System.Exception
                            TORTERIOMessaging.MessageAdd("Fehler bei Ausgabe der Layout-Xml-Informationen", "TORTERIO.RKV.DrareLin.saveViewPortToXML", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            ReturnValue = Nothing
                        End Try
                        ' The warning fires when the viewport's lower-left paper corner lies more
                        ' than 30 units right of or above the origin.
                        If ViewEdges3dPaper1.x > 30 OrElse ViewEdges3dPaper1.y > 30 Then
                            TORTERIOMessaging.MessageAdd("Das Ansichtsfenster befindet sich ungewöhnlich weit weg vom Ursprung. Kontrollieren sie bitte Ihr Layout.", "", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                        End If

                    End If
                Else
                    TORTERIOMessaging.MessageAdd("Fehler bei Ausgabe der LayoutInformationen: keine ViewPorts in Layout '" & LayoutName & "'", "TORTERIO.RKV.DrareLin.saveViewPortToXML", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    ReturnValue = Nothing
                End If
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Ausgabe der LayoutInformationen an RKV-XML", "TORTERIO.RKV.DrareLin.saveViewPortToXML", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ReturnValue = Nothing
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                ' The layout is switched back only when asked to, when a previous layout name is
                ' known, and when it differs from the current one.
                If ResetToCurrentSpace AndAlso Not .Equals(Nothing) AndAlso _
                    currentLayout.Trim.Length > 0 AndAlso _
                .CurrentLayout <> currentLayout Then
                    .CurrentLayout = currentLayout
                End If
            End Try
        End With
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the combined extents of a layout's plottable entities. Entities on frozen, off or
    ''' non-plotting layers, references to xref blocks and viewports are left out. Entities whose
    ''' extents cannot be computed are skipped by the catch. The result is an empty Extents3d when
    ''' nothing qualifies.
    ''' </summary>
    Private Shared Function GetLayoutExtents(ByVal acaddoc As Bricscad.ApplicationServices.Document,
                                             ByVal tlayout As Teigha.DatabaseServices.Layout,
                                             ByVal ta As Teigha.DatabaseServices.Transaction) As Teigha.DatabaseServices.Extents3d
        Dim TmpExt3d As New Teigha.DatabaseServices.Extents3d
        ' The block table record is opened for write here although it is only read from.
        Dim TmpBTR As Teigha.DatabaseServices.BlockTableRecord = CType(ta.GetObject(tlayout.BlockTableRecordId, OpenMode.ForWrite), Teigha.DatabaseServices.BlockTableRecord)
        For Each obid As ObjectId In TmpBTR
            Dim obj As Teigha.DatabaseServices.Entity = ta.GetObject(obid, OpenMode.ForRead)

            Try
                Dim isok As Boolean = True
                Dim htLayer As Teigha.DatabaseServices.LayerTableRecord = ta.GetObject(obj.LayerId, OpenMode.ForRead)
                ' The layer test clears isok, but the block-reference and viewport checks still
                ' run before the extents are added.
                If htLayer.IsFrozen = True OrElse htLayer.IsOff = True OrElse htLayer.IsPlottable = False Then
                    isok = False
                End If
                If TypeOf obj Is BlockReference Then

                    Dim TmpBT As BlockTableRecord = ta.GetObject(CType(obj, BlockReference).BlockTableRecord, OpenMode.ForRead)
                    If TmpBT.IsFromExternalReference Then
                        isok = False
                    End If
                ElseIf TypeOf obj Is Viewport Then
                    isok = False
                Else
                End If

                ' If reading GeometricExtents throws for an entity, the catch skips that entity.
                Dim tmpx As Integer = CInt(obj.GeometricExtents.MaxPoint.X.ToString("0"))

                If isok Then
                    TmpExt3d.AddExtents(obj.GeometricExtents)
                End If
            Catch ex As System.Exception
            End Try
        Next
        Return TmpExt3d
    End Function

    ''' <summary>
    ''' Returns the frame of the widest viewport in a layout as five model-space points, with the
    ''' first repeated to close the ring. The corners are rotated by the negated twist angle.
    ''' Returns Nothing on any failure, and restores the previous layout when ResetToCurrentSpace is
    ''' True.
    ''' </summary>
    Public Shared Function GetViewPEdges(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                          LayoutID As ObjectId, _
                                          ResetToCurrentSpace As Boolean) As Teigha.Geometry.Point3dCollection
        Dim TmpPtColl As Teigha.Geometry.Point3dCollection = Nothing
        With Teigha.DatabaseServices.LayoutManager.Current
            Dim currentLayout As String = .CurrentLayout
            Dim TrAct As Transaction = Nothing
            Try
                Dim AcadDocCom As AcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                currentLayout = .CurrentLayout
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                ' A first transaction is used only to read the layout name; it is disposed before
                ' the layout switch.
                Dim Layout2Plot As Teigha.DatabaseServices.Layout = CType(TrAct.GetObject(LayoutID, OpenMode.ForRead), Teigha.DatabaseServices.Layout)
                Dim LayoutName As String = Layout2Plot.LayoutName
                TrAct.Dispose()

                '+++ toggle Layout if necessary
                If .CurrentLayout.ToUpper <> LayoutName Then .CurrentLayout = LayoutName

                TrAct = AcadDoc.TransactionManager.StartTransaction()
                Dim VpSset As SelectionSet = getViewports(AcadDoc.Editor, LayoutName)
                Dim ViewP As Viewport = Nothing

                ' Like GetViewpFromLayout, the loop leaves out the last selected ID. A VpSset of
                ' Nothing makes this line throw, which the outer handler logs.
                For i As Integer = 0 To VpSset.GetObjectIds.Count - 2
                    Dim aktViewP As Viewport = TryCast(getObjectByObjectID(TrAct, VpSset.GetObjectIds(i), OpenMode.ForRead), Viewport)
                    If ViewP Is Nothing OrElse aktViewP.Width > ViewP.Width Then
                        ViewP = aktViewP
                    End If
                Next

                If ViewP IsNot Nothing Then
                    Dim VP2Plot As Viewport = TryCast(getObjectByObjectID(TrAct, ViewP.Id, OpenMode.ForRead), Viewport)
                    If VP2Plot IsNot Nothing Then
                        ' The model-space width uses the same factor as in GetViewpFromLayout; a
                        ' 200 x 100 viewport with ViewHeight 500 gives 1000.
                        Dim VPWidth As Double = VP2Plot.Width * (VP2Plot.ViewHeight / VP2Plot.Height)
                        '+++ set ModelSpace active in basislayout
                        Try
                            ' MSpace is set False twice and then True, so that model space is
                            ' active in a viewport before VIEWCTR is read.
                            AcadDocCom.MSpace = False
                            AcadDocCom.MSpace = False
                            AcadDocCom.MSpace = True

                            Try
                                AcadDocCom.ActiveUCS = AcadDocCom.UserCoordinateSystems.Item("WCS")
                            Catch ex As Exception
                                AcadDocCom.ActiveUCS = AcadDocCom.UserCoordinateSystems.Add(New Double() {0.0, 0.0, 0.0}, New Double() {1.0, 0.0, 0.0}, New Double() {0.0, 1.0, 0.0}, "WCS")
                            End Try


                            AcadDocCom.Regen(BricscadDb.AcRegenType.acAllViewports)
                            Dim VPWEcs() As Double
                            VPWEcs = AcadDocCom.GetVariable("VIEWCTR")

                            AcadDocCom.MSpace = False


                            Dim ViewpPaperCtr As New Teigha.Geometry.Point3d(VP2Plot.ViewCenter.X, VP2Plot.ViewCenter.Y, 0)
                            ViewpPaperCtr = mmath.RotateVector(Teigha.Geometry.Point3d.Origin, ViewpPaperCtr, ViewP.TwistAngle * -1)
                            ' The centre used is VIEWCTR in WCS; the rotated ViewCenter on the
                            ' line before is replaced.
                            ViewpPaperCtr = New Teigha.Geometry.Point3d(VPWEcs(0), VPWEcs(1), 0)


                            Dim VPHeight As Double = VP2Plot.ViewHeight
                            ' The corners run lower-left, lower-right, upper-right, upper-left
                            ' around the centre.
                            Dim PltFrmP1 As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d(ViewpPaperCtr.X - VPWidth / 2, ViewpPaperCtr.Y - VPHeight / 2, 0)
                            Dim PltFrmP2 As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d(ViewpPaperCtr.X + VPWidth / 2, ViewpPaperCtr.Y - VPHeight / 2, 0)
                            Dim PltFrmP3 As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d(ViewpPaperCtr.X + VPWidth / 2, ViewpPaperCtr.Y + VPHeight / 2, 0)
                            Dim PltFrmP4 As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d(ViewpPaperCtr.X - VPWidth / 2, ViewpPaperCtr.Y + VPHeight / 2, 0)
                            TmpPtColl = New Teigha.Geometry.Point3dCollection
                            ' Each corner is passed through mmath.RotateVector about the centre
                            ' with the negated twist. P1 is added again at the end, giving five
                            ' points.
                            TmpPtColl.Add(mmath.RotateVector(ViewpPaperCtr, PltFrmP1, -(VP2Plot.TwistAngle)))
                            TmpPtColl.Add(mmath.RotateVector(ViewpPaperCtr, PltFrmP2, -(VP2Plot.TwistAngle)))
                            TmpPtColl.Add(mmath.RotateVector(ViewpPaperCtr, PltFrmP3, -(VP2Plot.TwistAngle)))
                            TmpPtColl.Add(mmath.RotateVector(ViewpPaperCtr, PltFrmP4, -(VP2Plot.TwistAngle)))
                            TmpPtColl.Add(mmath.RotateVector(ViewpPaperCtr, PltFrmP1, -(VP2Plot.TwistAngle)))
                            ' Returning inside the Try still runs the Finally block, so the
                            ' transaction is disposed and the layout restored before the caller
                            ' gets the points.
                            Return TmpPtColl
                        Catch ex As System.Exception

                            TORTERIOMessaging.MessageAdd("Setzen von MSpace nicht moeglich", "TORTERIO.RKV.DrareLin.GetViewPEdges", ex, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                        End Try
                    End If
                Else
                    TORTERIOMessaging.MessageAdd("Fehler bei Ausgabe der LayoutInformationen: keine ViewPorts in Layout '" & Layout2Plot.LayoutName & "'", "TORTERIO.RKV.DrareLin.GetViewPEdges", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Ausgabe der LayoutInformationen an RKV-XML", "TORTERIO.RKV.DrareLin.GetViewPEdges", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If ResetToCurrentSpace AndAlso Not .Equals(Nothing) AndAlso _
                    currentLayout.Trim.Length > 0 AndAlso _
                .CurrentLayout <> currentLayout Then
                    .CurrentLayout = currentLayout
                End If
            End Try
        End With
        Return TmpPtColl
    End Function

    ''' <summary>
    ''' Adds one point object to the graphics document, in one of three ways. If a symbol image file
    ''' is found, it adds an icon. If neither a path nor a symbol name is configured, or the name is
    ''' "Kein Symbol", it adds a group instance rebuilt from the block geometry with its attributes.
    ''' Otherwise it logs and returns False. Either way, the GraphNode's keys are added to the theme
    ''' as fields.
    ''' </summary>
    Private Shared Function addPointSymb2XML _
            (ByRef TrAct As Transaction, _
             ByRef GraphDoc As ISHGDocument, _
             ByRef Theme As TORTERIOTheme, _
             ByRef GraphNode As TORTERIOGraphNode, _
             ByRef ResPntObj As RKVResultPoint, _
             ByRef GewerkItem As RKVGewerkItem, _
             IsFromLayout As Boolean, _
             ColorInt As Integer, _
             SegSize As Double) As Boolean
        Dim ReturnValue As Boolean = True
        Dim ImageFile As String = String.Empty

        Try
            '+++ Get symbol informations 
            Dim ResAcadBlkName As String = ResPntObj.getBlockName(TrAct)
            ' 260 and 248 are the classic Windows limits for a full path and for a directory name.
            Dim SymbolnamePathLength As Integer = 260
            Dim SymbolPathLength As Integer = 248
            ' The image is looked up in this order: the configured path and name, then any file
            ' named after the block in the configured path, then the img folder derived from the
            ' application folder.
            If GewerkItem.ExportXmlSymbPath <> String.Empty AndAlso GewerkItem.ExportXmlSymbName <> String.Empty Then
                ImageFile = System.IO.Path.Combine(GewerkItem.ExportXmlSymbPath, GewerkItem.ExportXmlSymbName)
                If Not IO.File.Exists(ImageFile) Then
                End If
            ElseIf GewerkItem.ExportXmlSymbPath <> String.Empty AndAlso GewerkItem.ExportXmlSymbPath.Length < SymbolnamePathLength AndAlso IO.Directory.Exists(GewerkItem.ExportXmlSymbPath) Then
                ' The first file named after the block with any extension is used; "PUMP.png"
                ' matches the block PUMP. If several files match, the first one returned wins.
                Dim tmpFiles() As String = IO.Directory.GetFiles(GewerkItem.ExportXmlSymbPath, ResAcadBlkName & ".*")
                If tmpFiles.Length > 0 Then
                    ImageFile = tmpFiles(0)
                Else
                    ' Without a match, the path keeps the literal ".*", which fails the
                    ' File.Exists test below and leads to the error branch unless the
                    ' group-instance conditions hold.
                    ImageFile = System.IO.Path.Combine(GewerkItem.ExportXmlSymbPath, ResAcadBlkName & ".*")
                End If
            Else
                '+++ search in developed solution img folder
                Dim exepath As String = System.IO.Path.GetDirectoryName(My.Application.Info.DirectoryPath)
                exepath = System.IO.Path.Combine(exepath, "img")
                If exepath.Length < SymbolPathLength AndAlso IO.Directory.Exists(exepath) Then
                    Try
                        Dim tmpFiles() As String = IO.Directory.GetFiles(exepath, ResAcadBlkName & ".*")
                        If tmpFiles.Length > 0 Then
                            ImageFile = tmpFiles(0)
                        Else
                            ImageFile = System.IO.Path.Combine(exepath, GewerkItem.ExportXmlSymbName)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' A found path longer than 260 characters is dropped, which turns the icon case into
            ' one of the other two.
            If ImageFile.Length > SymbolnamePathLength Then ImageFile = String.Empty

            Dim PtPos As Teigha.Geometry.Point3d = ResPntObj.getPosition(TrAct)
            Dim torterioPt As New TORTERIOPoint(PtPos.X, PtPos.Y, PtPos.Z, ResPntObj.getRotation(TrAct))

            If ImageFile <> String.Empty AndAlso IO.File.Exists(ImageFile) Then
                '+++ check and open image
                Dim img1 As System.Drawing.Image = Nothing
                ' Images are cached on the current layer, so each file is loaded from disk once
                ' per layer.
                Dim aktlayer As TORTERIOLayer = GraphDoc.LayerManager.CurrentLayer
                img1 = aktlayer.GetImage(ImageFile)


                If img1 Is Nothing Then
                    If ImageFile.ToLower.EndsWith(".emf") OrElse ImageFile.ToLower.EndsWith(".wmf") Then
                        img1 = System.Drawing.Image.FromFile(ImageFile)
                    Else
                        img1 = System.Drawing.Image.FromFile(ImageFile)
                    End If
                    aktlayer.AddImage(ImageFile, img1)
                End If

                ' The icon name combines the block name, the hex entity handle and the xref
                ' handle. For example, block PUMP with handle 2A3 and xref handle 5F gives
                ' PUMP_2A3_5F.
                Dim XIcon As ISHGIcon = GraphDoc.AddIcon(ResAcadBlkName & "_" & Hex(ResPntObj.pOrigEntID.Handle.Value) & "_" & ResPntObj.XRefHandle, torterioPt, ImageFile)
                XIcon.AcadElementColorInt = ColorInt.ToString
                '+++ Set Symbol attributes to xml
                XIcon.GewerkID = GewerkItem.GewerkID
                '+++ sets the RKV ConfigId (RelatedItems!!) - Line 1 set to negativ ConfigID
                XIcon.ConfigId = ResPntObj.pConfigID
                XIcon.BlockName = ResAcadBlkName

                '+++ align orightine
                If IsFromLayout Then
                    '+++ transform fixed size Icon
                    XIcon.SetFixedScreenWithoutCoordTransform()
                    ' Layout-bound icons get a fixed screen size and are parked at -1000,-1000;
                    ' saveGeomToXML always passes False, so its points never take this branch.
                    XIcon.X = -1000
                    XIcon.Y = -1000
                Else
                End If

                ' With a positive scale, the icon takes its width and height from the block
                ' reference's scale factors, measured in host coordinates.
                If GewerkItem.ExportXmlSymbScale > 0 Then
                    '+++ get blockref for scale factors 
                    Dim TmpBlkRef As Teigha.DatabaseServices.BlockReference
                    Dim TmpXRefTrAct As Teigha.DatabaseServices.Transaction = TrAct
                    If ResPntObj.pIsFromXRef Then TmpXRefTrAct = RKVConfigDb.GetXrefTrAct(ResPntObj.XRefDwgName, ResPntObj.XRefHandle)
                    ' The reference is opened for write, transformed by XRefMatrix to read its
                    ' scale factors, and transformed back by the inverse two lines later. The
                    ' surrounding transaction is never committed, so nothing of this is saved.
                    TmpBlkRef = TmpXRefTrAct.GetObject(ResPntObj.pOrigEntID, OpenMode.ForWrite)
                    TmpBlkRef.TransformBy(ResPntObj.XRefMatrix)

                    XIcon.Scaled = True
                    XIcon.Scale = GewerkItem.ExportXmlSymbScale
                    XIcon.Width = TmpBlkRef.ScaleFactors.X
                    XIcon.Height = TmpBlkRef.ScaleFactors.Y
                    TmpBlkRef.TransformBy(ResPntObj.XRefMatrix.Inverse)
                Else
                    '+++ GewerkItem.ExportXmlSymbScale <= 0
                    XIcon.Scaled = True
                    ' A zero or negative scale is used as a fixed size: -16 gives Scale, Width and
                    ' Height of 16, and 0 gives 0.
                    XIcon.Scale = GewerkItem.ExportXmlSymbScale * -1
                    XIcon.Width = GewerkItem.ExportXmlSymbScale * -1
                    XIcon.Height = GewerkItem.ExportXmlSymbScale * -1
                End If

                XIcon.BasePointAlign = GewerkItem.ExportXmlSymbAlignment

                If GewerkItem.ExportXmlSymbTranspColor = "" Then
                    '+++ No transparent color defined
                Else
                    Dim rgb() As String
                    Try
                        rgb = GewerkItem.ExportXmlSymbTranspColor.Split(New Char() {";"c})
                        If rgb.GetUpperBound(0) < 2 Then
                            ' A colour text with fewer than three parts is padded with 128; for
                            ' example "255" gives RGB(255, 128, 128). A parse failure sets the
                            ' transparent colour to Nothing.
                            Do While rgb.GetUpperBound(0) < 2
                                ReDim Preserve rgb(rgb.GetUpperBound(0) + 1)
                                rgb(rgb.GetUpperBound(0)) = "128"
                            Loop
                        End If
                        XIcon.TransparentColor = System.Drawing.Color.FromArgb(CInt(rgb(0)), CInt(rgb(1)), CInt(rgb(2)))
                    Catch ex As Exception
                        XIcon.TransparentColor = Nothing
                    End Try
                End If
                '+++ check for existing PointXmlFields in Theme and Add description to theme
                For i As Integer = 0 To GraphNode.ImportedValues.Count - 1

                    ' Each attribute key missing from the theme is added as a string field, so the
                    ' theme lists every value the icon carries.
                    If Theme.GetField(GraphNode.ImportedValues.Keys(i)) Is Nothing Then
                        If addFieldtoTheme(Theme, GraphNode.ImportedValues.Keys(i), FieldTypeString) = False Then
                        End If
                    End If
                Next

                XIcon.IsReadonly = True

                XIcon.Rotation = ResPntObj.getRotation(TrAct)
                '+++ Attach XML-attributes
                XIcon.AttachedObjects = GraphNode

                XIcon.RKVId = ResPntObj.pIDResultValue
                XIcon.HID = ResPntObj.pIDResultValue_HID
                XIcon.AcadHandle = Hex(ResPntObj.pOrigEntID.Handle.Value)
                XIcon.AcadLayer = ResPntObj.getLayerName(TrAct)
                XIcon.AcadXRefPath = ResPntObj.XRefDwgName
            ElseIf GewerkItem.ExportXmlSymbPath = String.Empty AndAlso (GewerkItem.ExportXmlSymbName = String.Empty OrElse GewerkItem.ExportXmlSymbName = "Kein Symbol") Then


                ' Group-instance case: the point is rebuilt from its block geometry, with the
                ' block reference temporarily transformed into host coordinates by XRefMatrix.
                Dim tmpTrAct As Transaction = TrAct
                If ResPntObj.pIsFromXRef Then tmpTrAct = RKVConfigDb.GetXrefTrAct(ResPntObj.XRefDwgName, ResPntObj.XRefHandle)
                Dim TmpBlkRef As BlockReference = tmpTrAct.GetObject(ResPntObj.pOrigEntID, OpenMode.ForWrite)
                TmpBlkRef.TransformBy(ResPntObj.XRefMatrix)

                ' A group definition is built once per block name and shared by all later
                ' instances of that block in the document.
                If Not GraphDoc.GeomGroupDefinitions.ContainsKey(ResAcadBlkName) Then
                    Dim BTR As BlockTableRecord = tmpTrAct.GetObject(TmpBlkRef.BlockTableRecord, OpenMode.ForRead)
                    '+++ we might need a group definition
                    Dim GGroupDef As ISHGGroupDefinition = mBlockdefs.GetBlockDefinition(BTR, tmpTrAct, GraphDoc, SegSize / System.Math.Abs(TmpBlkRef.ScaleFactors.X))
                    ' The segment size is divided by the absolute X scale, so curves are split in
                    ' block units that come out at SegSize after scaling. Example: SegSize 0.5
                    ' with scale 2 gives 0.25.
                    GraphDoc.AddGroupDefiniton(ResAcadBlkName, GGroupDef)
                End If

                ' The instance uses the same naming scheme as icons: block name, hex handle and
                ' xref handle.
                Dim GrInst As ISHGGroupInstance = GraphDoc.AddGroupInstance(ResAcadBlkName & "_" & Hex(ResPntObj.pOrigEntID.Handle.Value) & "_" & ResPntObj.XRefHandle, TmpBlkRef.Name, torterioPt)
                GrInst.SuspendAE()
                GrInst.AcadElementColorInt = ColorInt.ToString
                GrInst.ColorInt = ColorInt
                '+++ Set Symbol attributes to xml
                GrInst.GewerkID = GewerkItem.GewerkID
                '+++ sets the RKV ConfigId (RelatedItems!!) - Line 1 set to negativ ConfigID
                GrInst.ConfigId = ResPntObj.pConfigID

                GrInst.IsReadonly = True

                ' The rotation is converted from radians to degrees. A reference with a negative
                ' normal Z has its angle mirrored, so 0.5236 radians gives 30° normally and 330°
                ' when mirrored.
                If TmpBlkRef.Normal.Z > 0 Then
                    GrInst.Rotation = 180 * ResPntObj.getRotation(tmpTrAct) / System.Math.PI
                Else
                    GrInst.Rotation = 360 - 180 * ResPntObj.getRotation(tmpTrAct) / System.Math.PI
                End If

                GrInst.ScaleX = TmpBlkRef.ScaleFactors.X
                GrInst.ScaleY = TmpBlkRef.ScaleFactors.Y
                GrInst.AttachedObjects = GraphNode
                '+++ sets the RKV ConfigId (RelatedItems!!) - Line 1 set to negativ ConfigID
                GrInst.RKVId = ResPntObj.pIDResultValue
                GrInst.HID = ResPntObj.pIDResultValue_HID

                GrInst.AcadHandle = Hex(ResPntObj.pOrigEntID.Handle.Value)
                GrInst.AcadLayer = ResPntObj.getLayerName(tmpTrAct)
                GrInst.AcadXRefPath = ResPntObj.XRefDwgName

                ' Each attribute item of the point is matched by its original name to the block's
                ' attribute reference, which supplies its layer, style, colour and placement.
                If ResPntObj IsNot Nothing AndAlso ResPntObj.Attributes IsNot Nothing Then
                    For Each CompAttItem As RKVResultAttItem In ResPntObj.Attributes
                        Dim TmpBlkAttRef As AttributeReference = BlockRefGetAttRef(tmpTrAct, TmpBlkRef.AttributeCollection, CompAttItem.pNameOrig, OpenMode.ForRead)
                        Dim blAttLay As LayerTableRecord = tmpTrAct.GetObject(TmpBlkAttRef.LayerId, OpenMode.ForRead, False)
                        ' An attribute's position is stored relative to the instance insertion
                        ' point, so it moves with the instance.
                        Dim AttPos As New TORTERIOPoint(CompAttItem.pPosition.X - GrInst.X, CompAttItem.pPosition.Y - GrInst.Y, CompAttItem.pPosition.Z - GrInst.Z, 0)
                        Dim GAtt As New ISHGAttribute(AttPos, CompAttItem.pValue)

                        Dim TmpColor As System.Drawing.Color = mBlockdefs.GetElementColor(TmpBlkAttRef.Color, GAtt, TmpBlkAttRef.Layer, TmpBlkAttRef.Database, tmpTrAct)

                        ''+++ LayerName := GroupDefName + "_" + Entity.Layer
                        Dim AttLayerName As String = GrInst.Name & "_" & TmpBlkAttRef.Layer
                        Dim AttAlignPt As TORTERIOPoint = mBlockdefs.Point3dToTORTERIOPoint(TmpBlkAttRef.AlignmentPoint)
                        GAtt.Document = GraphDoc
                        ' The attribute layer name joins the instance name and the attribute's own
                        ' layer with "_".
                        GAtt.LayerName = AttLayerName
                        GAtt.AcadLayer = TmpBlkAttRef.Layer
                        GAtt.AcadHandle = Hex(TmpBlkAttRef.Handle.Value)
                        GAtt.LineWidth = mBlockdefs.GetElementWidth(TmpBlkAttRef.LineWeight, GAtt, TmpBlkAttRef.Database, tmpTrAct)
                        GAtt.AlignmentPoint = AttAlignPt
                        GAtt.Alignment = TmpBlkAttRef.Justify
                        GAtt.TextHeight = TmpBlkAttRef.Height
                        GAtt.WidthFactor = TmpBlkAttRef.WidthFactor
                        ' A width factor of exactly 1 is stored as 0.
                        If GAtt.WidthFactor = 1 Then GAtt.WidthFactor = 0
                        GAtt.UpsideDown = TmpBlkAttRef.IsMirroredInY
                        GAtt.Backwards = TmpBlkAttRef.IsMirroredInX
                        GAtt.Rotation = TORTERIO2DEngine.Math.Math.RadToDegree(TmpBlkAttRef.Rotation)

                        GAtt.Color = TmpColor
                        GAtt.Invisible = TmpBlkAttRef.Invisible
                        ' An attribute counts as invisible when either its Invisible flag is set
                        ' or it is not visible.
                        If TmpBlkAttRef.Visible = False Then
                            GAtt.Invisible = True
                        End If
                        GAtt.AcadTag = TmpBlkAttRef.Tag

                        GAtt.BlockName = GrInst.Name
                        GAtt.LayerPlotable = blAttLay.IsPlottable


                        Dim TmpTextStyle As Teigha.DatabaseServices.TextStyleTableRecord = tmpTrAct.GetObject(TmpBlkAttRef.TextStyleId, OpenMode.ForRead)
                        If TmpTextStyle IsNot Nothing Then
                            Dim PFD As BricscadGr.FontDescriptor = TmpTextStyle.Font
                            Dim tfs As FontStyle = FontStyle.Regular
                            ' The text style's font falls back to Arial when no typeface is given,
                            ' and its size falls back to 12 when PitchAndFamily is 0.
                            Dim tfn As String = If(PFD.TypeFace = "", "Arial", PFD.TypeFace)
                            Dim tff As Integer = If(PFD.PitchAndFamily = 0, 12, PFD.PitchAndFamily)
                            If PFD.Bold Then tfs = tfs Or FontStyle.Bold
                            If PFD.Italic Then tfs = tfs Or FontStyle.Italic
                            Dim tmpFont As Font = New Font(tfn, CSng(tff), tfs)
                            GAtt.Font = tmpFont
                        End If
                        '+++ turn the UpsideDown and backwards
                        If GAtt.Backwards AndAlso GAtt.UpsideDown Then
                            ' Text mirrored in both X and Y looks the same as text turned by 180°,
                            ' so both flags are cleared and 180 is added to the rotation.
                            GAtt.Backwards = False
                            GAtt.UpsideDown = False
                            GAtt.Rotation += 180
                        End If
                        GrInst.Attributes.Add(GAtt)
                    Next
                End If

                ' Undoes the XRefMatrix transform applied at the start of this branch; being in an
                ' uncommitted transaction, the change is discarded anyway.
                TmpBlkRef.TransformBy(ResPntObj.XRefMatrix.Inverse)

                '+++ check for existing ResultXmlFields in Theme and Add description to theme
                If GraphNode.ImportedValues IsNot Nothing Then
                    For i As Integer = 0 To GraphNode.ImportedValues.Count - 1
                        If Theme.GetField(GraphNode.ImportedValues.Keys(i)) Is Nothing Then
                            If addFieldtoTheme(Theme, GraphNode.ImportedValues.Keys(i), FieldTypeString) = False Then
                            End If
                        End If
                    Next
                End If
            Else
                ' Neither an image nor the group-instance conditions apply, so no graphic is added
                ' and the helper returns False.
                TORTERIOMessaging.MessageAdd("Fehler bei XML-Punkterstellung, ImageFile nicht gefunden ('" & ImageFile & "')", "TORTERIO.RKV.DrareLin.addPointSymb2XML", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ReturnValue = False
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler bei XML-Punkterstellung", "TORTERIO.RKV.DrareLin.addPointSymb2XML, ImageFile ('" & ImageFile & "')", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ReturnValue = False
        Finally
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds a line or area result as a polyline, built from vertices segmented to SegSize. An area
    ''' is always closed. A line is closed when its own isClosed check passes within Tolerance, and
    ''' a closed polyline is also filled. Returns False when no vertices come back or an exception
    ''' occurs.
    ''' </summary>
    Private Shared Function addPoly2XML _
            (ByRef TrAct As Transaction, _
             ByRef GraphDoc As ISHGDocument, _
             ByRef Theme As TORTERIOTheme, _
             ByRef GraphNode As TORTERIOGraphNode, _
             ByRef ResObj As RKVResultObj, _
             ByRef GewerkItem As RKVGewerkItem, _
             SegSize As Double, _
             Tolerance As Double, _
             ColorInt As Integer) As Boolean
        Dim ReturnValue As Boolean = True
        Try
            Dim Vertizes As Teigha.Geometry.Point3dCollection = ResObj.getSegmentedVertizes(TrAct, SegSize)
            If Vertizes IsNot Nothing Then
                ' The point array is sized from the vertex count, so an empty vertex collection
                ' gives an empty polyline rather than an error.
                Dim TmpPts(Vertizes.Count - 1) As TORTERIOGeometrics.TORTERIOPoint
                Dim rkvptnr As Integer = 0
                For Each k As Teigha.Geometry.Point3d In Vertizes
                    TmpPts(rkvptnr) = New TORTERIOGeometrics.TORTERIOPoint(k.X, k.Y, k.Z)
                    rkvptnr += 1
                Next
                ' The polyline name is "POLY_" plus the hex handle and the xref handle; for
                ' example, handle 1F and xref 5F give POLY_1F_5F.
                Dim torterioPline As ISHGPolyLine = GraphDoc.AddPolyLine("POLY_" & Hex(ResObj.pOrigEntID.Handle.Value) & "_" & ResObj.XRefHandle, TmpPts)

                For j As Integer = 0 To GraphNode.ImportedValues.Count - 1
                    If Theme.GetField(GraphNode.ImportedValues.Keys(j)) Is Nothing Then
                        addFieldtoTheme(Theme, GraphNode.ImportedValues.Keys(j), FieldTypeString)
                    End If
                Next
                torterioPline.AcadElementColorInt = ColorInt.ToString
                torterioPline.GewerkID = GewerkItem.GewerkID
                '+++ sets the RKV ConfigId (RelatedItems!!) - Line 1 set to negativ ConfigID
                torterioPline.ConfigId = ResObj.pConfigID
                '+++ Set Symbol attributes to xml
                torterioPline.AttachedObjects = GraphNode

                torterioPline.RKVId = ResObj.pIDResultValue
                torterioPline.HID = ResObj.pIDResultValue_HID
                ' OrElse short-circuits, so the cast to RKVResultLine runs only for objects that
                ' are not areas.
                torterioPline.Closed = ((ResObj.GetType).Equals(GetType(RKVResultArea))) OrElse CType(ResObj, RKVResultLine).isClosed(TrAct, Tolerance)
                torterioPline.Filled = torterioPline.Closed

                torterioPline.IsReadonly = True
                torterioPline.AttachedObjects = GraphNode

                torterioPline.AcadHandle = Hex(ResObj.pOrigEntID.Handle.Value)
                If TypeOf ResObj Is RKVResultLine AndAlso CType(ResObj, RKVResultLine).Labels IsNot Nothing AndAlso CType(ResObj, RKVResultLine).Labels.Count > 0 Then
                    ' For a labelled line, the handle of its first label block is also recorded.
                    torterioPline.AcadBlockHandle = Hex(CType(ResObj, RKVResultLine).Labels(0).pOrigEntID.Handle.Value)
                End If
                torterioPline.AcadLayer = ResObj.getLayerName(TrAct)
                torterioPline.AcadXRefPath = ResObj.XRefDwgName
            Else
                TORTERIOMessaging.MessageAdd("Element (Linienzug) lieferte keine Vertizes", "TORTERIO.RKV.DrareLin.addPoly2XML", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ReturnValue = False
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler bei XML-Polylinienerstellung", "TORTERIO.RKV.DrareLin.addPoly2XML", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ReturnValue = False
        Finally
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Appends one read-only field row to the theme's field table. The same type text goes into
    ''' both Type and TypeInt, the creating user is "RKV", the default value is empty, and the
    ''' timestamp is 14 digits from year to second. Any exception is logged and gives False.
    ''' </summary>
    Private Shared Function addFieldtoTheme _
            (ByRef tTheme As TORTERIOTheme, _
             ByVal FieldName As String, _
             Fieldtype As String) As Boolean
        Dim ReturnValue As Boolean = True
        Try
            Dim dRow2Att As DataRow = tTheme.FieldTable.NewRow
            dRow2Att(TORTERIOTheme.ThemeFieldCols.Name) = FieldName
            dRow2Att(TORTERIOTheme.ThemeFieldCols.Type) = Fieldtype
            dRow2Att(TORTERIOTheme.ThemeFieldCols.TypeInt) = Fieldtype
            dRow2Att(TORTERIOTheme.ThemeFieldCols.CreateUser) = "RKV"
            dRow2Att(TORTERIOTheme.ThemeFieldCols.CreateTime) = Format(Now, "yyyyMMddHHmmss")
            dRow2Att(TORTERIOTheme.ThemeFieldCols.StdValue) = ""
            dRow2Att(TORTERIOTheme.ThemeFieldCols.ReadOnlyF) = True
            '+++ addTextItem to theme
            tTheme.AddField(dRow2Att)
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Fehler bei Field to Theme", "TORTERIO.RKV.DrareLin.addFieldtoTheme", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Group code 0 filters by entity type and 410 by layout name, so the selection holds the
    ''' viewports of that layout only. Returns Nothing when nothing matches or the selection fails.
    ''' </summary>
    Private Shared Function getViewports(ByRef AcadDocED As Editor, LayoutName As String) As SelectionSet
        Dim TmpSSet As SelectionSet = Nothing
        Try
            Dim values() As TypedValue = New TypedValue() {New TypedValue(0, "VIEWPORT"), _
                                                                        New TypedValue(410, LayoutName)}
            Dim ssfilter As SelectionFilter = New SelectionFilter(values)
            Dim selres As PromptSelectionResult
            selres = AcadDocED.SelectAll(ssfilter)
            If selres IsNot Nothing AndAlso selres.Status = PromptStatus.OK AndAlso selres.Value.Count > 0 Then
                TmpSSet = selres.Value
            End If
        Catch ex As Exception
            TmpSSet = Nothing
        End Try
        Return TmpSSet
    End Function

    ''' <summary>
    ''' Selects every entity in the named layout through group code 410 alone. Returns Nothing when
    ''' the layout is empty or the selection fails.
    ''' </summary>
    Private Shared Function getLayoutObjects(ByRef AcadDocED As Editor, LayoutName As String) As SelectionSet
        Dim TmpSSet As SelectionSet = Nothing
        Try
            Dim values() As TypedValue = New TypedValue() {New TypedValue(410, LayoutName)}
            Dim ssfilter As SelectionFilter = New SelectionFilter(values)
            Dim selres As PromptSelectionResult
            selres = AcadDocED.SelectAll(ssfilter)
            If selres IsNot Nothing AndAlso selres.Status = PromptStatus.OK AndAlso selres.Value.Count > 0 Then
                TmpSSet = selres.Value
            End If
        Catch ex As Exception
            TmpSSet = Nothing
        End Try
        Return TmpSSet
    End Function

    ''' <summary>
    ''' Builds a fresh layout DestLayoutName as a copy of SourceLayoutName for plotting. It replaces
    ''' any existing layout of that name, sets the CTB, clones all entities other than viewports
    ''' shifted near the origin, and rebuilds the viewport from the source's. Returns True only
    ''' after the commit.
    ''' </summary>
    Private Shared Function getLayoutCopy(ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                          SourceLayoutName As String, _
                                          DestLayoutName As String, _
                                          CtbFileName As String) As Boolean
        Dim ReturnValue As Boolean = False
        With Teigha.DatabaseServices.LayoutManager.Current
            Dim TrAct As Transaction = Nothing
            ' LayoutCreateViewport is forced to True so that the new layout gets a default
            ' viewport that can be reused below. The Finally block restores the old preference.
            Dim oldLayoutCreateViewport As Boolean = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True).Application.Preferences.Display.LayoutCreateViewport

            Try
                AcadVersionSpecific.getAcadDocCOM(AcadDoc, True).Application.Preferences.Display.LayoutCreateViewport = True
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                Dim sourceLayoutId As ObjectId = .GetLayoutId(SourceLayoutName)

                Dim sourceLayout As Teigha.DatabaseServices.Layout = _
                              getObjectByObjectID(TrAct, sourceLayoutId, OpenMode.ForRead)

                Dim destLayoutId As ObjectId


                Try
                    ' An existing layout with the destination name is deleted first; errors from
                    ' this lookup or deletion are ignored.
                    destLayoutId = .GetLayoutId(DestLayoutName)
                    If destLayoutId.IsValid AndAlso Not destLayoutId.IsErased Then
                        .DeleteLayout(DestLayoutName)
                    End If
                Catch ex As Exception
                End Try

                destLayoutId = .CreateLayout(DestLayoutName)
                Dim destLayout As Teigha.DatabaseServices.Layout = _
                    CType(getObjectByObjectID(TrAct, destLayoutId, OpenMode.ForWrite), Teigha.DatabaseServices.Layout)
                If CtbFileName IsNot Nothing AndAlso CtbFileName.Trim.Length > 0 Then
                    ' "<VONLAYOUT>" copies the source layout's style sheet; any other text is used
                    ' as a CTB file path if that file exists. Failures are only logged, and the
                    ' copy continues.
                    If CtbFileName.ToUpper.Contains("<VONLAYOUT>") Then
                        Dim styleSheetname As String = ""
                        Try
                            styleSheetname = CType(sourceLayout.AcadObject, AcadLayout).StyleSheet
                            CType(destLayout.AcadObject, AcadLayout).StyleSheet = styleSheetname
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd("Das CTB-File kann nicht eingestellt werden (" & styleSheetname & ")" & vbCrLf & _
                                          "Dem zu plottenden Layout ist keine (oder keine gültige) ctb-Datei zugewiesen", "TORTERIO.RKV.DrareLin.getLayoutCopy", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End Try

                    Else
                        If My.Computer.FileSystem.FileExists(CtbFileName) Then
                            Try
                                CType(destLayout.AcadObject, AcadLayout).StyleSheet = CtbFileName
                            Catch ex As Exception
                                TORTERIOMessaging.MessageAdd("Das CTB-File kann nicht eingestellt werden (" & CtbFileName & ")" & vbCrLf & _
                                           "Derzeit einzig bekannter Workaround ist leider Zeichnung schliessen und neu oeffnen", "TORTERIO.RKV.DrareLin.getLayoutCopy", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            End Try
                        Else
                            TORTERIOMessaging.MessageAdd("Das angegebene CTB-File kann nicht gefunden/eingestellt werden (" & CtbFileName & ")", "TORTERIO.RKV.DrareLin.getLayoutCopy", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    End If
                End If
                ' The new layout is made current before the viewport search below, which selects
                ' its viewports through the editor.
                .CurrentLayout = DestLayoutName
                If sourceLayout IsNot Nothing AndAlso destLayout IsNot Nothing Then
                    Dim SourceSset As SelectionSet = getLayoutObjects(AcadDoc.Editor, SourceLayoutName)
                    If SourceSset IsNot Nothing AndAlso SourceSset.Count > 0 Then
                        Dim sourceBtr As BlockTableRecord = _
                        getObjectByObjectID(TrAct, sourceLayout.BlockTableRecordId, OpenMode.ForWrite)

                        Dim destBtr As BlockTableRecord = _
                        getObjectByObjectID(TrAct, destLayout.BlockTableRecordId, OpenMode.ForWrite)
                        Dim SourceExt As Teigha.DatabaseServices.Extents3d = sourceLayout.Extents

                        Dim TrfMat As Teigha.Geometry.Matrix3d
                        ' Moves the content so that its lower-left corner lands at (1, 1). For
                        ' example, a minimum of (120, 35) gives the displacement (-119, -34).
                        TrfMat = Teigha.Geometry.Matrix3d.Displacement(New Teigha.Geometry.Vector3d(-(SourceExt.MinPoint.X - 1), -(SourceExt.MinPoint.Y - 1), 0))

                        Dim srcViewP As Viewport = Nothing
                        Dim tmpBldViewP As Viewport = Nothing
                        '+++ copy Viewport
                        For Each ObjId As ObjectId In sourceBtr
                            Dim aktObj As DBObject = getObjectByObjectID(TrAct, ObjId, OpenMode.ForRead)
                            If Not TypeOf aktObj Is Viewport Then
                                Dim newObj As Teigha.DatabaseServices.Entity = CType(aktObj.Clone, Teigha.DatabaseServices.Entity)
                                destBtr.AppendEntity(newObj)
                                newObj.TransformBy(TrfMat)
                                TrAct.AddNewlyCreatedDBObject(newObj, True)
                            Else
                                srcViewP = CType(aktObj, Viewport)
                            End If
                        Next
                        If srcViewP IsNot Nothing Then
                            ' The viewport the new layout got by default is reused; a new Viewport
                            ' is appended only when none can be selected.
                            SourceSset = getViewports(AcadDoc.Editor, DestLayoutName)
                            If SourceSset Is Nothing OrElse SourceSset.Count = 0 Then
                                tmpBldViewP = New Viewport
                                destBtr.AppendEntity(tmpBldViewP)
                                TrAct.AddNewlyCreatedDBObject(tmpBldViewP, True)
                            Else
                                tmpBldViewP = getObjectByObjectID(TrAct, SourceSset.GetObjectIds(0), OpenMode.ForWrite)
                            End If
                            If tmpBldViewP IsNot Nothing Then
                                tmpBldViewP.ViewTarget = srcViewP.ViewTarget

                                tmpBldViewP.Layer = srcViewP.Layer

                                tmpBldViewP.ViewHeight = srcViewP.ViewHeight
                                tmpBldViewP.ViewCenter = srcViewP.ViewCenter
                                tmpBldViewP.Width = srcViewP.Width
                                tmpBldViewP.Height = srcViewP.Height
                                tmpBldViewP.TwistAngle = srcViewP.TwistAngle
                                tmpBldViewP.CenterPoint = srcViewP.CenterPoint
                                ' The viewport's view and size are copied from the source and then
                                ' shifted by the same displacement as the other entities, so the
                                ' frame stays aligned with them.
                                tmpBldViewP.TransformBy(TrfMat)

                                tmpBldViewP.VisualStyleId = srcViewP.VisualStyleId
                                ' Layer visibility is rebuilt by thawing everything and then
                                ' freezing the source's frozen layers.
                                tmpBldViewP.ThawAllLayersInViewport()
                                tmpBldViewP.FreezeLayersInViewport(srcViewP.GetFrozenLayers.GetEnumerator)

                                tmpBldViewP.On = True

                                ' The commit happens only on this path; on every other path the
                                ' Finally disposes the transaction uncommitted, so the cloned
                                ' entities are discarded.
                                TrAct.Commit()
                                ReturnValue = True

                                AcadDoc.Editor.Regen()
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd("Fehler bei Anlegen eines temporären Layouts (keine ViewPorts in Basislayout selektierbar)", "TORTERIO.RKV.DrareLin.getLayoutCopy", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd("Fehler bei Anlegen eines temporären Layouts (keine Elemente in Basislayout selektierbar)", "TORTERIO.RKV.DrareLin.getLayoutCopy", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                Else
                    TORTERIOMessaging.MessageAdd("Fehler bei Anlegen eines temporären Layouts", "TORTERIO.RKV.DrareLin.getLayoutCopy", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unbekannter Fehler: Anlegen einer Layout-Kopie", "TORTERIO.RKV.DrareLin.getLayoutCopy", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                AcadVersionSpecific.getAcadDocCOM(AcadDoc, True).Application.Preferences.Display.LayoutCreateViewport = oldLayoutCreateViewport
            End Try
        End With
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Collects the extents of every valid, non-erased entity in a layout, passed back through
    ''' RetExtents. A corner lying exactly at the origin is not added. Example: an entity spanning
    ''' (0,0) to (10,5) contributes only (10,5). Returns False only when the lookup itself fails,
    ''' and RetExtents stays empty when nothing was added.
    ''' </summary>
    Private Shared Function GetLayoutExtents(ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                             LayoutName As String,
                                             ByRef RetExtents As Teigha.DatabaseServices.Extents3d) As Boolean
        Dim ReturnValue As Boolean = True
        RetExtents = New Teigha.DatabaseServices.Extents3d
        With Teigha.DatabaseServices.LayoutManager.Current
            Dim TrAct As Transaction = Nothing

            Try
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                Dim sourceLayoutId As ObjectId = .GetLayoutId(LayoutName)

                Dim sourceLayout As Teigha.DatabaseServices.Layout = _
                              getObjectByObjectID(TrAct, sourceLayoutId, OpenMode.ForRead)
                Dim sourceBtr As BlockTableRecord = _
                    getObjectByObjectID(TrAct, sourceLayout.BlockTableRecordId, OpenMode.ForRead)
                For Each ObjId As ObjectId In sourceBtr
                    If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                        Dim aktObj As Teigha.DatabaseServices.Entity = getObjectByObjectID(TrAct, ObjId, OpenMode.ForRead)
                        Try
                            Dim exts As Teigha.DatabaseServices.Extents3d = aktObj.GeometricExtents
                            ' Entities without computable extents throw here and are skipped by
                            ' the empty catch.
                            If exts.MinPoint.DistanceTo(Teigha.Geometry.Point3d.Origin) > 0 Then
                                RetExtents.AddPoint(exts.MinPoint)
                            End If
                            If exts.MaxPoint.DistanceTo(Teigha.Geometry.Point3d.Origin) > 0 Then
                                RetExtents.AddPoint(exts.MaxPoint)
                            End If
                        Catch ex As Exception
                        End Try

                    End If
                Next
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unbekannter Fehler: Auswertung der Layout-Extents", "TORTERIO.RKV.DrareLin.getLayoutExtents", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ReturnValue = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End With
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Shifts every valid, non-erased entity of a layout by MoveVector and commits. exportGeom
    ''' calls it once with the negated minimum and once with its inverse to restore the layout. Any
    ''' exception is logged, leaves the layout unchanged because the transaction is not committed,
    ''' and gives False.
    ''' </summary>
    Private Shared Function moveLayoutContent(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                              LayoutName As String,
                                              MoveVector As Teigha.Geometry.Vector3d) As Boolean
        Dim ReturnValue As Boolean = True
        With Teigha.DatabaseServices.LayoutManager.Current
            Dim TrAct As Transaction = Nothing

            Try
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                Dim sourceLayoutId As ObjectId = .GetLayoutId(LayoutName)

                Dim sourceLayout As Teigha.DatabaseServices.Layout = _
                              getObjectByObjectID(TrAct, sourceLayoutId, OpenMode.ForRead)
                Dim sourceBtr As BlockTableRecord = _
                    getObjectByObjectID(TrAct, sourceLayout.BlockTableRecordId, OpenMode.ForRead)
                Dim TrfMat As Matrix3d = Matrix3d.Displacement(MoveVector)

                For Each ObjId As ObjectId In sourceBtr
                    If ObjId.IsValid AndAlso Not ObjId.IsErased Then
                        Dim aktObj As Entity = getObjectByObjectID(TrAct, ObjId, OpenMode.ForWrite)
                        aktObj.TransformBy(TrfMat)
                    End If
                Next

                TrAct.Commit()
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unbekannter Fehler: Verschieben der Layout-Elemente", "TORTERIO.RKV.DrareLin.moveLayoutContent", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ReturnValue = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End With
        Return ReturnValue
    End Function

    Private Class TempDBObj
        Private pID As Guid
        Private pParentID As Guid
        Private pElementName As String
        Private pPlanInstanceID As String
    End Class

    ''' <summary>
    ''' Returns the shared array itself, so a caller that changes an element changes it for every
    ''' later reader.
    ''' </summary>
    Public Shared ReadOnly Property ExportTypesSupported() As String()
        Get
            Return pExportTypesSupported
        End Get
    End Property

    ''' <summary>
    ''' Indices outside 0 to 3 return False instead of throwing; inside that range the flag for the
    ''' matching entry of ExportTypesSupported is returned.
    ''' </summary>
    Public Shared Function getExportActivated(ByVal Index As Integer) As Boolean
        If Index < 0 OrElse Index > pExportTypesActivated.GetUpperBound(0) Then
            Return False
        Else
            Return pExportTypesActivated(Index)
        End If
    End Function

    ''' <summary>
    ''' Returns a SQL Server script that creates the plan tables in the RKV schema. GO is a batch
    ''' separator for client tools and not a SQL statement, so the text has to be split at those
    ''' lines before it can be sent as separate commands. T_PLAN_ELEMENT_TYPES is created without a
    ''' primary key.
    ''' </summary>
    Private Shared Function DBCreateString() As String
        Dim ReturnValue As String = ""
        ReturnValue = "
SET ANSI_NULLS ON 
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_ATTRIBUTE_TYPES](
       [PLAN_ATTRIBUTE_TYPE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ATTRIBUTE_NAME] [nvarchar](200) NOT NULL,
       [PLAN_ATTRIBUTE_DATATYPE] [nvarchar](200) NOT NULL,
CONSTRAINT [PK_T_PLAN_ATTRIBUTE_TYPES] PRIMARY KEY CLUSTERED 
(
       [PLAN_ATTRIBUTE_TYPE_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_DEFINITIONS](
       [PLAN_ID] [uniqueidentifier] NOT NULL,
       [PLAN_PATH_NAME] [nvarchar](500) NOT NULL,
       [PLAN_FILE_NAME] [nvarchar](300) NOT NULL,
       [PLAN_TYPE_ID] [uniqueidentifier] NOT NULL,
       [CRDAT] [datetime] NOT NULL,
       [CRUID] [int] NOT NULL,
CONSTRAINT [PK_T_PLAN_DEFINITIONS] PRIMARY KEY CLUSTERED 
(
       [PLAN_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_ELEMENT_DEFINITIONS](
       [PLAN_ELEMENT_DEFINITION_ID] [uniqueidentifier] NOT NULL,
       [PLAN_INSTANCE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ELEMENT_TYPE_ID] [uniqueidentifier] NOT NULL,
       [ELEMENT_NAME] [nvarchar](300) NOT NULL,
CONSTRAINT [PK_T_PLAN_ELEMENT_DEFINITIONS] PRIMARY KEY CLUSTERED 
(
       [PLAN_ELEMENT_DEFINITION_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_ELEMENT_INSTANCE_ATTRIBUTES](
       [PLAN_ELEMENT_ATTRIBUTE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ELEMENT_INSTANCE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ATTRIBUTE_TYPE_ID] [uniqueidentifier] NOT NULL,
       [VALUE_STRING] [nvarchar](max) NULL,
       [VALUE_INT] [int] NULL,
       [VALUE_FLOAT] [float] NULL,
       [VALUE_GUID] [uniqueidentifier] NULL,
CONSTRAINT [PK_T_PLAN_ELEMENT_INSTANCE_ATTRIBUTES] PRIMARY KEY CLUSTERED 
(
       [PLAN_ELEMENT_ATTRIBUTE_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_ELEMENT_INSTANCES](
       [PLAN_ELEMENT_INSTANCE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ELEMENT_PARENT_ID] [uniqueidentifier] NULL,
       [PLAN_ELEMENT_REFID] [uniqueidentifier] NULL,
       [PLAN_INSTANCE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ELEMENT_DEFINITION_ID] [uniqueidentifier] NOT NULL,
       [FOREIGN_KEY] [nvarchar](300) NOT NULL,
CONSTRAINT [PK_T_PLAN_ELEMENT_INSTANCES] PRIMARY KEY CLUSTERED 
(
       [PLAN_ELEMENT_INSTANCE_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_ELEMENT_TYPES](
       [PLAN_ELEMENT_TYPE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ELEMENT_NAME] [nvarchar](300) NOT NULL
) ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_INSTANCES](
       [PLAN_INSTANCE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_ID] [uniqueidentifier] NOT NULL,
       [END_DATE] [datetime] NULL,
       [CRDAT] [datetime] NOT NULL,
       [CRUID] [int] NOT NULL,
CONSTRAINT [PK_T_PLAN_INSTANCES] PRIMARY KEY CLUSTERED 
(
       [PLAN_INSTANCE_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
GO

SET ANSI_NULLS ON
GO
SET QUOTED_IDENTIFIER ON
GO
CREATE TABLE [RKV].[T_PLAN_TYPES](
       [PLAN_TYPE_ID] [uniqueidentifier] NOT NULL,
       [PLAN_TYPE_NAME] [nvarchar](300) NOT NULL,
CONSTRAINT [PK_T_PLAN_TYPES] PRIMARY KEY CLUSTERED 
(
       [PLAN_TYPE_ID] ASC
)WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
) ON [PRIMARY]
GO
"
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Required attribute types are checked only while the table holds fewer rows than there are
    ''' required names. A type is added only for a required name that the table does not hold
    ''' yet.
    ''' </summary>
    Private Shared Sub CheckDBAttTypes()
        ' Maps each required attribute name to the data type written when the name is missing.
        Dim required As New Dictionary(Of String, String)
        required.Add("NAME", "STRING")
        required.Add("ATTRIBUTE_VALUE", "STRING")
        required.Add("LOCATION_X", "FLOAT")
        required.Add("LOCATION_Y", "FLOAT")
        required.Add("LOCATION_Z", "FLOAT")

        ' The query reads only the names; the comparison below is case-insensitive, so "name" in
        ' the table satisfies NAME.
        Dim TabAttTypes As DataTable = RKVConfigDb.RunQuery("SELECT PLAN_ATTRIBUTE_NAME FROM RKV.T_PLAN_ATTRIBUTE_TYPES", True)
        If TabAttTypes.Rows.Count < required.Count Then
            For Each reqkvpair As KeyValuePair(Of String, String) In required
                Dim found As Boolean = False
                For Each row As DataRow In TabAttTypes.Rows
                    If row.ItemArray(0).ToString.ToUpper = reqkvpair.Key.ToUpper Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    AddAttributeType(reqkvpair.Key, reqkvpair.Value)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new plan type with a fresh GUID and returns that GUID as a 36-character hyphenated
    ''' string.
    ''' </summary>
    Private Shared Function AddPlanType(ByVal TypeName As String) As String
        Dim newId As Guid = Guid.NewGuid
        DBInsertRow("RKV.T_PLAN_TYPES", {"PLAN_TYPE_ID", "PLAN_TYPE_NAME"}, {newId, TypeName})
        Return newId.ToString
    End Function

    ''' <summary>
    ''' Same pattern as AddPlanType, for the element types table.
    ''' </summary>
    Private Shared Function AddElementType(ByVal TypeName As String) As String
        Dim newId As Guid = Guid.NewGuid
        DBInsertRow("RKV.T_PLAN_ELEMENT_TYPES", {"PLAN_ELEMENT_TYPE_ID", "PLAN_ELEMENT_NAME"}, {newId, TypeName})
        Return newId.ToString
    End Function

    ''' <summary>
    ''' Same pattern, with an extra data-type column, for the attribute types table.
    ''' </summary>
    Private Shared Function AddAttributeType(ByVal TypeName As String, ByVal DataType As String) As String
        Dim newId As Guid = Guid.NewGuid
        DBInsertRow("RKV.T_PLAN_ATTRIBUTE_TYPES", {"PLAN_ATTRIBUTE_TYPE_ID", "PLAN_ATTRIBUTE_NAME", "PLAN_ATTRIBUTE_DATATYPE"}, {newId, TypeName, DataType})
        Return newId.ToString
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can be placed inside a quoted SQL literal: "Main's
    ''' Plan" becomes "Main''s Plan". Nothing gives an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    Private Shared Function GetPlanGUIDFromDB(ByVal FilePath As String, ByVal FileName As String) As String
        Dim ReturnString As String = ""
        ' Returns the PLAN_ID of the first row that matches both path and file name, or an empty
        ' string when none matches.
        Dim SQLString As String = "SELECT PLAN_ID FROM RKV.T_PLAN_DEFINITIONS WHERE PLAN_PATH_NAME = '" & SqlText(FilePath) & "' AND PLAN_FILE_NAME = '" & SqlText(FileName) & "'"
        Dim ReturnTable As DataTable = RKVConfigDb.RunQuery(SQLString, True)
        If ReturnTable.Rows.Count > 0 Then
            ReturnString = ReturnTable.Rows(0).ItemArray(0).ToString
        End If
        Return ReturnString
    End Function

    Private Shared Function GetElementDefinitionGUIDFromDB(ByVal ElementName As String, ByVal PlanInstanceID As String) As String
        Dim ReturnString As String = ""
        ' Same lookup pattern for an element definition by name within one plan instance.
        Dim SQLString As String = "SELECT PLAN_ELEMENT_DEFINITION_ID FROM RKV.T_PLAN_ELEMENT_DEFINITIONS WHERE ELEMENT_NAME = '" & SqlText(ElementName) & "' AND PLAN_INSTANCE_ID ='" & SqlText(PlanInstanceID) & "'"
        Dim ReturnTable As DataTable = RKVConfigDb.RunQuery(SQLString, True)
        If ReturnTable.Rows.Count > 0 Then
            ReturnString = ReturnTable.Rows(0).ItemArray(0).ToString
        End If
        Return ReturnString
    End Function

    ''' <summary>
    ''' Builds a map from type name to GUID text. Dictionary.Add throws on a repeated name here,
    ''' whereas the element and attribute variants keep the first row.
    ''' </summary>
    Private Shared Function getPlanTypesFromDB() As Dictionary(Of String, String)
        Dim ReturnValue As New Dictionary(Of String, String)
        Dim ReturnTable As DataTable = RKVConfigDb.RunQuery("SELECT PLAN_TYPE_ID, PLAN_TYPE_NAME FROM RKV.T_PLAN_TYPES", True)
        For Each tmprow As DataRow In ReturnTable.Rows
            Dim Tmpguid As String = tmprow.ItemArray(0).ToString
            Dim TmpName As String = tmprow.ItemArray(1).ToString
            ReturnValue.Add(TmpName, Tmpguid)
        Next
        Return ReturnValue
    End Function

    Private Shared Function getElementTypesFromDB() As Dictionary(Of String, String)
        Dim ReturnValue As New Dictionary(Of String, String)
        ' SELECT * relies on the column order of the create script: ID first, name second.
        Dim ReturnTable As DataTable = RKVConfigDb.RunQuery("SELECT * FROM RKV.T_PLAN_ELEMENT_TYPES", True)
        For Each tmprow As DataRow In ReturnTable.Rows
            Dim Tmpguid As String = tmprow.ItemArray(0).ToString
            Dim TmpName As String = tmprow.ItemArray(1).ToString
            If Not ReturnValue.ContainsKey(TmpName) Then ReturnValue.Add(TmpName, Tmpguid)
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Maps each attribute name to its GUID and data type. SELECT * relies on the script's column
    ''' order of ID, name and data type; a repeated name keeps its first row.
    ''' </summary>
    Private Shared Function getAttTypesFromDB() As Dictionary(Of String, (String, String))
        Dim ReturnValue As New Dictionary(Of String, (String, String))
        Dim ReturnTable As DataTable = RKVConfigDb.RunQuery("SELECT * FROM RKV.T_PLAN_ATTRIBUTE_TYPES", True)
        For Each tmprow As DataRow In ReturnTable.Rows
            Dim Tmpguid As String = tmprow.ItemArray(0).ToString
            Dim TmpName As String = tmprow.ItemArray(1).ToString
            Dim TmpDataType As String = tmprow.ItemArray(2).ToString
            If Not ReturnValue.ContainsKey(TmpName) Then ReturnValue.Add(TmpName, (Tmpguid, TmpDataType))
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Builds and runs an INSERT statement. Every non-Nothing value is written as quoted text
    ''' through SqlText, and Nothing becomes NULL. Example: table T with columns {A, B} and values
    ''' {5, Nothing} gives INSERT T (A,B) VALUES ('5',NULL). The caller must pass as many values as
    ''' columns.
    ''' </summary>
    Private Shared Sub DBInsertRow(ByVal TableName As String, ByVal Columns() As String, ByVal Values() As Object)
        Dim SQLstr As String
        SQLstr = "INSERT " & TableName & " ("
        SQLstr &= String.Join(",", Columns)
        SQLstr &= ") VALUES ("
        For Each val As Object In Values
            If val IsNot Nothing Then
                SQLstr &= "'" & SqlText(val.ToString) & "',"
            Else
                SQLstr &= "NULL,"
            End If
        Next
        ' Removes the comma left after the last value.
        SQLstr = SQLstr.TrimEnd(","c)
        SQLstr &= ")"
        RKVConfigDb.RunNonQuery(SQLstr, True)
    End Sub

    ''' <summary>
    ''' Opens the shared connection if needed and records the command in AllSQLCmdStBld before
    ''' executing it, so a statement that fails still appears in the .sql file that exportGeom
    ''' writes.
    ''' </summary>
    Private Shared Sub RunNonQuery(ByVal SQLString As String)
        Dim mydbconn As System.Data.OleDb.OleDbConnection = RKVConfigDb.getDbConn
        If mydbconn.State <> ConnectionState.Open Then
            mydbconn.Open()
        End If
        Dim mydbcmd As New System.Data.OleDb.OleDbCommand(SQLString, mydbconn)
        RKVConfigDb.AllSQLCmdStBld.Append(SQLString & vbCrLf)
        mydbcmd.ExecuteNonQuery()
    End Sub
End Class
End Namespace

' Exports a BricsCAD layout to a DWF file through the Teigha export API, after it optionally hides
' layer 0 and its xref-dependent and bound copies so they are left out of the output.
' TurnOffLayer0 records in the shared TurnedOffLayers dictionary each layer it switches off, and
' ResetLayer0 switches back on only those layers, so callers that enable the TurnOffLayer0 setting
' must call ResetLayer0 after Plot to restore visibility. Both layer methods act on the active
' document and not on the document passed to them.
Option Strict Off
Option Explicit On

Imports TORTERIODefinitions

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.Interfaces.TORTERIOAcadConnection
Imports BricscadApp
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

Namespace RKV
Public Class RKVPlot

    Const ModellName As String = "Modell"

    Const TempLayoutName As String = "TORTERIO_TEMP_DWF"
    Private Enum TORTERIO_PlotRotation
        Landscape = 0
        Portrait = 1
    End Enum

    ''' <summary>
    ''' Holds the names of the layers that TurnOffLayer0 switched off, with each name as both key
    ''' and value. Each call to TurnOffLayer0 replaces the dictionary, so ResetLayer0 restores only
    ''' the layers from the most recent call.
    ''' </summary>
    Private Shared TurnedOffLayers As Specialized.StringDictionary = New Specialized.StringDictionary()

    ''' <summary>
    ''' Switches off every visible layer named "0", "&lt;xref&gt;|0" or "&lt;xref&gt;$0$0" in the
    ''' active drawing and records each one. Any exception is swallowed, and the uncommitted
    ''' transaction is then discarded.
    ''' </summary>
    Public Shared Sub TurnOffLayer0(ByVal acaddoc As Bricscad.ApplicationServices.Document)
        TurnedOffLayers = New Specialized.StringDictionary()
        Dim myTr As Teigha.DatabaseServices.Transaction = Nothing
        Dim myLock As Bricscad.ApplicationServices.DocumentLock = Nothing

        Try
            ' The parameter is replaced by the active document, so the drawing that is changed is
            ' always the one in the active window.
            acaddoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ' The document lock is required to write to the layer table from outside a command
            ' context, and the Finally block releases it.
            myLock = acaddoc.LockDocument()
            myTr = acaddoc.Database.TransactionManager.StartTransaction

            Dim LayerTable As Teigha.DatabaseServices.LayerTable = myTr.GetObject(acaddoc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite)

            For Each id As ObjectId In LayerTable
                Dim layRec As LayerTableRecord = myTr.GetObject(id, OpenMode.ForWrite)
                ' Example: "0" matches directly, "Plan|0" splits on "|" into "Plan" and "0", and
                ' "Plan$0$0" splits on "$0$" into "Plan" and "0". A matching layer that is already
                ' off is neither changed nor recorded, so ResetLayer0 leaves it off.
                If (layRec.Name = "0" OrElse _
                (layRec.Name.Contains("|") AndAlso layRec.Name.Split("|")(1) = "0") OrElse _
                (layRec.Name.Contains("$0$") AndAlso Split(layRec.Name, "$0$")(1) = "0")) AndAlso _
                layRec.IsOff = False Then
                    layRec.IsOff = True
                    TurnedOffLayers.Add(layRec.Name, layRec.Name)
                End If
            Next id
            ' The change takes effect only on commit. If an exception occurs before this point,
            ' Finally disposes the transaction uncommitted and the layers stay on, although the
            ' names added so far remain in TurnedOffLayers.
            myTr.Commit()
        Catch ex As System.Exception

        Finally
            If Not myTr Is Nothing Then
                myTr.Dispose()
                myTr = Nothing
            End If
            If Not myLock Is Nothing Then
                myLock.Dispose()
                myLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Switches every layer listed in TurnedOffLayers back on in the active document. The
    ''' dictionary is not cleared, so calling this again turns the same layers on again.
    ''' </summary>
    Public Shared Sub ResetLayer0(ByVal acaddoc As Bricscad.ApplicationServices.Document)
        Dim myTr As Teigha.DatabaseServices.Transaction = Nothing
        Dim myLock As Bricscad.ApplicationServices.DocumentLock = Nothing

        Try
            If Not TurnedOffLayers Is Nothing Then
                acaddoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                myLock = acaddoc.LockDocument()
                myTr = acaddoc.Database.TransactionManager.StartTransaction

                Dim LayerTable As Teigha.DatabaseServices.LayerTable = myTr.GetObject(acaddoc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite)
                For Each id As ObjectId In LayerTable
                    Dim layRec As LayerTableRecord = myTr.GetObject(id, OpenMode.ForWrite)
                    ' StringDictionary keys are case-insensitive, so the lookup matches layer
                    ' names regardless of case.
                    If TurnedOffLayers.ContainsKey(layRec.Name) Then
                        layRec.IsOff = False
                    End If
                Next id
                myTr.Commit()
                myTr.Dispose()
                If Not myLock Is Nothing Then
                    myLock.Dispose()
                End If

            End If
        Catch ex As System.Exception
            If Not myTr Is Nothing Then
                myTr.Dispose()
            End If
            If Not myLock Is Nothing Then
                myLock.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Layout von BricsCAD als DWF exportieren
    ''' </summary>
    ''' <param name="AcadDoc">Das Zeichnungs-Dokument</param>
    ''' <param name="DWFFilename">Der Dateiname für das DWF-Dokument</param>
    ''' <param name="Massstab">Der Plotmaßstab für den Layerviewport.Outputmasstab</param>
    ''' <param name="CTB_Name">Der Name der CTB-Datei</param>
    ''' <param name="PlotConfigName">Der Name des Druckers</param>
    ''' <param name="Papername">Format des Ausdrukes FORMAT_A4_211X294 oder FORMAT_A3_297X420 </param>
    ''' <returns>TRUE bei OK sonst FALSE</returns>
    Public Shared Function Plot(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                ByVal DWFFilename As String, _
                            ByVal Massstab As Double, _
                            ByVal CTB_Name As String, _
                            ByVal PlotConfigName As String, _
                            ByVal Papername As String, _
                            ByVal LayoutName As String, _
                            ByVal ResetToCurrentSpace As Boolean, _
                            ByVal PlotLayoutAsExtents As Boolean) As Boolean

        Dim myTr As Teigha.DatabaseServices.Transaction = Nothing
        Try
            ' Starts as True and is set to False only when the parameter check fails; an exception
            ' returns False directly.
            Plot = True

            ' The file name, paper name and printer name must all be non-empty and the document
            ' must be set; LayoutName is not checked here, so a bad name fails inside the Try and
            ' returns False.
            If Not AcadDoc Is Nothing AndAlso DWFFilename <> "" AndAlso Papername <> "" AndAlso PlotConfigName <> "" Then
                myTr = AcadDoc.TransactionManager.StartTransaction()
                ' This is the same setting that DrareLinSettings exposes as
                ' RKVConfExport_TurnOffLayerNull; Plot never restores the layers itself.
                If My.Settings.TurnOffLayer0 Then
                    TurnOffLayer0(AcadDoc)
                End If
                Dim AcadDocCom As BricscadApp.AcadDocument = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                Dim LayoutMan As Teigha.DatabaseServices.LayoutManager = Teigha.DatabaseServices.LayoutManager.Current

                ' Looks up the layout to export by name in the current layout manager. The
                ' transaction is used only for this lookup and is disposed without a commit.
                Dim PlotLayout As Teigha.DatabaseServices.Layout = myTr.GetObject(LayoutMan.GetLayoutId(LayoutName), Teigha.DatabaseServices.OpenMode.ForWrite)
                Dim BackgroundPlot As Integer = AcadDocCom.GetVariable("BACKGROUNDPLOT")
                Dim OldLayout As String = LayoutMan.CurrentLayout
                ' Collapses doubled backslashes in local paths, for example "C:\\out\\a.dwf"
                ' becomes "C:\out\a.dwf". A UNC path starting with "\\" is left untouched,
                ' including any doubled separators later in the path.
                If Not DWFFilename.StartsWith("\\") Then
                    DWFFilename = DWFFilename.Replace("\\", "\")
                End If

                Dim ComLayout As BricscadDb.AcadLayout = PlotLayout.AcadObject
                ' Activates the layout through COM before the zoom, so ZoomExtents acts on the
                ' layout being exported.
                TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False).ActiveLayout = ComLayout

                Dim acadApp As BricscadApp.AcadApplication = AcadDocCom.Application
                acadApp.ZoomExtents()

                Dim dwfParam As New Teigha.Export_Import.mDwfExportParams()
                dwfParam.Database = AcadDoc.Database
                dwfParam.FileName = DWFFilename
                dwfParam.ColorMapOptimize = False
                dwfParam.Format = Teigha.Export_Import.DwfFormat.ASCII
                dwfParam.Version = Teigha.Export_Import.DwfVersion.nDwf_v60
                ' Layers that are switched off, including layer 0 when TurnOffLayer0 ran, are left
                ' out of the DWF.
                dwfParam.ExportInvisibleLayers = False
                dwfParam.MaxRasterResolution = My.Settings.BricsMaxRasterResolution

                dwfParam.MaxPointsInPolygon = 30
                ' The page collection holds exactly one entry, so each call writes a single-page
                ' DWF for this layout.
                Dim DWFPageData As New Teigha.Export_Import.DWFPageData()
                DWFPageData.Layout = PlotLayout.LayoutName
                Dim DWFPageDataColl As New Teigha.Export_Import.DwfPageDataCollection()
                DWFPageDataColl.Add(DWFPageData)
                dwfParam.PageData = DWFPageDataColl
                Teigha.Export_Import.Export_Import.ExportDwf(dwfParam)
                ' Returns to the layout that was current before the export only when the caller
                ' asks for it; otherwise the exported layout stays active.
                If ResetToCurrentSpace Then LayoutMan.CurrentLayout = OldLayout

            Else
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unzureichende Parameter bei Funktionsaufruf", _
                    GetType(RKVPlot).FullName + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
                Plot = False
            End If

            myTr.Dispose()

            Return Plot
        Catch ex As System.Exception
            ' Any exception returns False with no message logged; the open transaction is
            ' disposed, which drops any changes made through it.
            If Not myTr Is Nothing Then
                myTr.Dispose()
            End If
            Return False
        End Try
    End Function

End Class
End Namespace

' Rates how much of each result object lies within one layout and records that rating on the
' object. BewerteElemLayout prepares the export folder and opens a transaction on the drawing. It
' then walks the result objects. Model-space and xref objects get a percentage from GetBewertVal,
' which tests sampled points against the layout's area points. Objects drawn in paper space get
' 100 when their owning layout has this layout's name. Ratings are stored per object in a Layouts
' list keyed by layout name, created on first use. Any failure is reported through
' TORTERIOMessaging.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports RKVBase

Namespace RKV
Public Class MultiLayout

    ''' <summary>
    ''' Bewertet alle Elemente eines Layouts
    ''' </summary>
    ''' <param name="PathFromMultiImp">enthält das Verzeichnis in dem die RKV Export Strukur angelegt wurde</param>
    Public Shared Sub BewerteElemLayout(ByVal acaddoc As Document, ByVal tmpLay As TORTERIOLayout,
                                        ByRef ResObjects As List(Of RKVResultObj), ByVal Layoutpnts As Teigha.Geometry.Point3dCollection,
                                        ByVal RKVSett As RKVSettings, ByVal PathFromMultiImp As String, ByVal RebuildStructure As Boolean)
        Dim layMgr As LayoutManager = LayoutManager.Current
        Dim actlayout = layMgr.CurrentLayout
        Dim tr As Teigha.DatabaseServices.Transaction = Nothing

        Try

            ' The base output folder comes from application settings; with RebuildStructure off,
            ' every drawing writes into this same folder.
            Dim OutDir = My.Settings.ExportDwfXml_OutputDirectory

            If RebuildStructure Then
                ' Mirrors the drawing's folder below PathFromMultiImp, as exportGeom does. The
                ' drawing folder must start with PathFromMultiImp.
                OutDir &= "\" & IO.Path.GetDirectoryName(acaddoc.Name).Substring(PathFromMultiImp.Length)
            End If

            ' CreateDirectory also creates any missing parent folders.
            If Not System.IO.Directory.Exists(OutDir) Then System.IO.Directory.CreateDirectory(OutDir)

            Dim doc As BricscadApp.AcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(acaddoc, True)
            actlayout = layMgr.CurrentLayout

            ' One transaction on the active drawing serves all non-xref objects; it is disposed
            ' after the loop, or in the catch if an error occurs.
            tr = acaddoc.TransactionManager.StartTransaction()
            Dim DwfFullName As String = DrareLin.getDwfFullName(acaddoc, tmpLay, OutDir)

            'Alle Elemente durchlaufen
            For Each rkvResObj In ResObjects
                Dim TrAct As Teigha.DatabaseServices.Transaction = tr
                ' Xref objects are read through the transaction returned for their xref drawing
                ' name and handle instead.
                If rkvResObj.pIsFromXRef Then TrAct = RKVConfigDb.GetXrefTrAct(rkvResObj.XRefDwgName, rkvResObj.XRefHandle)

                If rkvResObj.pOrigEntInModelSpace OrElse rkvResObj.pIsFromXRef Then

                    Dim bwrtVal = GetBewertVal(TrAct, rkvResObj, Layoutpnts, RKVSett)
                    ' A rating of 0 means no sampled point lies inside the layout area, so no
                    ' entry is added.
                    If bwrtVal > 0 Then
                        Dim bwert As New TORTERIOLayoutBewert(tmpLay.Layoutname, bwrtVal, DrareLin.getDwfFullName(acaddoc, tmpLay, OutDir))
                        If rkvResObj.Layouts Is Nothing Then rkvResObj.Layouts = New SortedList(Of String, TORTERIOLayoutBewert)
                        rkvResObj.Layouts.Add(bwert.LayoutName, bwert)
                    End If
                Else
                    ' Objects outside model space are in paper space; going from the entity to its
                    ' owning block table record to that record's layout shows which layout holds
                    ' them.
                    Dim BaseEnt = CType(TrAct.GetObject(rkvResObj.pOrigEntID, OpenMode.ForRead), Teigha.DatabaseServices.Entity)
                    Dim BaseEntbtr = CType(TrAct.GetObject(BaseEnt.BlockId, OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                    Dim layout = CType(TrAct.GetObject(BaseEntbtr.LayoutId, OpenMode.ForRead), Teigha.DatabaseServices.Layout)
                    ' Names are compared case-insensitively, and a match rates the object fully at
                    ' 100.
                    If layout.LayoutName.ToLower = tmpLay.Layoutname.ToLower Then
                        Dim bwert As New TORTERIOLayoutBewert(tmpLay.Layoutname, 100, DrareLin.getDwfFullName(acaddoc, tmpLay, OutDir))
                        If rkvResObj.Layouts Is Nothing Then rkvResObj.Layouts = New SortedList(Of String, TORTERIOLayoutBewert)
                        ' The key check keeps an existing entry when this layout was already
                        ' recorded for the object.
                        If Not rkvResObj.Layouts.ContainsKey(layout.LayoutName) Then rkvResObj.Layouts.Add(layout.LayoutName, bwert)
                    End If
                End If
            Next
            tr.Dispose()

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei der Bewertung der Elemente im Layout " & tmpLay.Layoutname, "TORTERIO.RKV.MultiLayout.BewerteElemLayout", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            If tr IsNot Nothing Then tr.Dispose()
        End Try
    End Sub

    Private Shared Function GetBewertVal(ta As Transaction, obj As RKVResultObj, ByVal ViewpPnts As Point3dCollection, ByVal RKVSett As RKVSettings) As Integer
        ' Point objects are rated by their single point; other objects by vertices sampled along
        ' their outline at the segment distance from the settings.
        Dim ratingPnts = If(TypeOf (obj) Is RKVResultPoint, New Point3dCollection, obj.getSegmentedVertizes(ta, RKVSett.RKVImport_Hatch2OutlineSegDist))
        If TypeOf (obj) Is RKVResultPoint Then ratingPnts.Add(CType(obj, RKVResultPoint).Point)

        Dim nrMatches As Integer = 0
        If ratingPnts IsNot Nothing AndAlso ratingPnts.Count > 0 Then

            For Each Pnt As Point3d In ratingPnts
                If TORTERIOMath.PointInArea(Pnt, ViewpPnts) Then
                    nrMatches = nrMatches + 1
                End If
            Next
            ' Gives the percentage of sampled points inside the area: for example, 3 of 10 gives
            ' 30. CInt rounds halves to even, so 1 of 8 (12.5) gives 12.
            Return CInt(nrMatches / ratingPnts.Count * 100)
        End If
        ' A Nothing or empty sample collection rates 0.
        Return 0
    End Function
End Class

End Namespace

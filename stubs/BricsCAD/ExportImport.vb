' Stand-in for BricsCAD's .NET API (Teigha.Export_Import): a plain in-memory host, not BricsCAD itself.
' ExportDwf makes no real DWF: it writes a small text file listing what each page would draw.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

Namespace Teigha.Export_Import

    Public Enum DwfFormat
        ASCII
    End Enum

    Public Enum DwfVersion
        nDwf_v60
    End Enum

    ''' <summary>One page of the export: the layout it shows.</summary>
    Public Class DWFPageData
        Public Property Layout As String
    End Class

    Public Class DwfPageDataCollection
        Implements IEnumerable

        Private ReadOnly mItems As New List(Of DWFPageData)

        Public Sub Add(value As DWFPageData)
            mItems.Add(value)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class mDwfExportParams
        Public Property Database As Database
        Public Property FileName As String
        Public Property ColorMapOptimize As Boolean
        Public Property Format As DwfFormat
        Public Property Version As DwfVersion
        Public Property ExportInvisibleLayers As Boolean
        Public Property MaxRasterResolution As UShort
        Public Property MaxPointsInPolygon As Integer
        Public Property PageData As DwfPageDataCollection
    End Class

    Public NotInheritable Class Export_Import
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Renders each page's layout to the text file FileName: one line per entity drawn (type, layer,
        ''' handle in hex), from the layout's paper space ("paper") and, when it has a floating viewport,
        ''' the model space seen through it ("model", the plain list). Frozen layers are never drawn;
        ''' layers that are off only with ExportInvisibleLayers. No pages: the current layout. An
        ''' unknown layout throws.
        ''' </summary>
        Public Shared Sub ExportDwf(params As mDwfExportParams)
            If params Is Nothing Then Throw New ArgumentNullException(NameOf(params))
            If params.Database Is Nothing Then Throw New ArgumentException("No database to export.")
            If String.IsNullOrEmpty(params.FileName) Then Throw New ArgumentException("No file name for the export.")
            Dim db As Database = params.Database

            Dim layoutNames As New List(Of String)
            If params.PageData IsNot Nothing Then
                For Each page As DWFPageData In params.PageData
                    layoutNames.Add(page.Layout)
                Next
            End If
            If layoutNames.Count = 0 Then layoutNames.Add(db.CurrentLayoutName)

            Dim text As New System.Text.StringBuilder()
            text.AppendLine("DWF stand-in export (" & params.Format.ToString() & ", " & params.Version.ToString() & "), no real DWF")
            Dim pageNumber As Integer = 0
            For Each layoutName As String In layoutNames
                Dim space As LayoutSpace = HostDrawing.FindLayout(db, layoutName)
                If space Is Nothing Then Throw New ArgumentException("Unknown layout: " & layoutName)
                pageNumber += 1
                text.AppendLine("Page " & pageNumber & ": " & space.Name)

                Dim isModel As Boolean = String.Equals(space.Name, "Model", StringComparison.OrdinalIgnoreCase)
                Dim seesModel As Boolean = isModel
                For Each ent As Entity In HostDrawing.Entities(space.Block)
                    Dim vp As Viewport = TryCast(ent, Viewport)
                    If vp IsNot Nothing Then
                        ' The layout's own paper viewport is the sheet itself, not drawn.
                        If vp.Number = 1 Then Continue For
                        seesModel = True
                    End If
                    WriteEntity(text, If(isModel, "model", "paper"), ent, params.ExportInvisibleLayers)
                Next

                If seesModel AndAlso Not isModel Then
                    Dim modelSpace As LayoutSpace = HostDrawing.FindLayout(db, "Model")
                    If modelSpace IsNot Nothing Then
                        For Each ent As Entity In HostDrawing.Entities(modelSpace.Block)
                            WriteEntity(text, "model", ent, params.ExportInvisibleLayers)
                        Next
                    End If
                End If
            Next

            System.IO.File.WriteAllText(params.FileName, text.ToString())
        End Sub

        Private Shared Sub WriteEntity(text As System.Text.StringBuilder, source As String, ent As Entity, exportInvisibleLayers As Boolean)
            Dim layer As LayerTableRecord = HostDrawing.LayerOf(ent)
            If layer IsNot Nothing Then
                If layer.IsFrozen Then Return
                If layer.IsOff AndAlso Not exportInvisibleLayers Then Return
            End If
            text.AppendLine(source & vbTab & HostDrawing.DxfName(ent) & vbTab & ent.Layer & vbTab & ent.Handle.Value.ToString("X"))
        End Sub
    End Class

End Namespace

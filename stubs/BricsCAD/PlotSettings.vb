' Stand-in for BricsCAD's .NET API (Teigha.DatabaseServices.PlotSettings and PlotSettingsValidator):
' a plain in-memory host, not BricsCAD itself. Paper sizes come from the media name alone.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>Page setup: only the paper size and margins. No media set: size 0 x 0, no margins.</summary>
    Public Class PlotSettings
        Inherits DBObject

        Friend PaperWidth As Double
        Friend PaperHeight As Double
        Friend Margin As Double

        Public Sub New(modelType As Boolean)
        End Sub

        ''' <summary>X = width, Y = height, in millimetres.</summary>
        Public ReadOnly Property PlotPaperSize As Point2d
            Get
                Return New Point2d(PaperWidth, PaperHeight)
            End Get
        End Property

        ''' <summary>The unprintable margins: MinPoint (left, bottom), MaxPoint (right, top), in millimetres.</summary>
        Public ReadOnly Property PlotPaperMargins As Extents2d
            Get
                Return New Extents2d(New Point2d(Margin, Margin), New Point2d(Margin, Margin))
            End Get
        End Property
    End Class

    Public Class PlotSettingsValidator
        Private Shared ReadOnly mCurrent As New PlotSettingsValidator()

        ''' <summary>The fixed margin of every media, in millimetres.</summary>
        Private Const MediaMargin As Double = 5.0

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As PlotSettingsValidator
            Get
                Return mCurrent
            End Get
        End Property

        ''' <summary>
        ''' Any device; the media name must end in _(W_x_H_MM), e.g. ISO_A3_(420.00_x_297.00_MM)
        ''' (invariant number format). Another media name throws.
        ''' </summary>
        Public Sub SetPlotConfigurationName(plotSettings As PlotSettings, plotDeviceName As String, mediaName As String)
            If plotSettings Is Nothing Then Throw New ArgumentNullException(NameOf(plotSettings))
            Dim m As Match = Regex.Match(If(mediaName, ""), "_\((\d+(?:\.\d+)?)_x_(\d+(?:\.\d+)?)_MM\)$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("Unknown media name: " & mediaName)
            plotSettings.PaperWidth = Double.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            plotSettings.PaperHeight = Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
            plotSettings.Margin = MediaMargin
        End Sub
    End Class

End Namespace

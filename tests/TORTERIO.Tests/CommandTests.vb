Imports System.Xml.Linq
Imports Teigha.DatabaseServices

''' <summary>
''' One test a job, through the commands as the host calls them on the example host's drawing.
''' </summary>
Public Class CommandTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh host for each test, released in Dispose.
    ''' </summary>
    Private ReadOnly Host As New TestHost()

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    <Fact>
    Public Sub ExportWritesTheLayoutXmlWithTheElementsItsViewportShows()
        ' Run returns the command-line text. It is used as the assert message, so a missing file
        ' shows what the command printed.
        Dim CommandLine As String = Host.Run("RKVEXPORT")
        Assert.True(IO.File.Exists(Host.OutputFile("Plan-EG.xml")), CommandLine)

        Dim Doc As XDocument = XDocument.Load(Host.OutputFile("Plan-EG.xml"))
        Dim Instances = Doc.Descendants("ISHGGroupInstance").Select(Function(e) e.Attribute("X").Value & "," & e.Attribute("Y").Value).ToList()
        ' Only the two instances the viewport shows are expected, in this order.
        Assert.Equal({"20,0", "80,20"}, Instances)
        Assert.Equal({"V1", "V2"}, Doc.Descendants("Value").Where(Function(e) e.Attribute("Name").Value = "NR").Select(Function(e) e.Value))
        Assert.Equal(3, Doc.Descendants("ISHGPolyLine").Count())
        Assert.Equal({"Versorgung", "Gas", "Flaechen", "Raum"}, Doc.Descendants("Layer").Select(Function(e) e.Attribute("Name").Value))
        Assert.Equal("GAS*", Doc.Descendants("LayerSetting").Single().Value)
    End Sub

    <Fact>
    Public Sub ExportPlotsTheLayoutWithoutLayer0AndTurnsLayer0OnAgain()
        '+++ a second export layout: the title block on a new layout with its floating viewport
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = TrAct.GetObject(Host.Doc.Database.BlockTableId, OpenMode.ForRead)
            Dim Layout2 As Layout = TrAct.GetObject(LayoutManager.Current.CreateLayout("Layout2"), OpenMode.ForRead)
            ' The frame's first attribute is OG, so this layout's plot is expected as Plan-OG.dwf.
            RKVExampleHost.SampleDrawing.AddBlockRef(TrAct.GetObject(Layout2.BlockTableRecordId, OpenMode.ForWrite), Blocks("RKV_RAHMEN"), New Teigha.Geometry.Point3d(5, 5, 0), "RAHMEN", {"OG", "", "H2"})
            TrAct.Commit()
        End Using

        Host.Run("RKVEXPORT")

        Dim Dwf As String = IO.File.ReadAllText(Host.OutputFile("Plan-EG.dwf"))
        Assert.Contains("Layout1", Dwf)
        Assert.Contains("GAS_LEITUNG", Dwf)
        ' A field that is exactly 0 between tabs would mean layer 0 was among the plotted layers.
        Assert.DoesNotContain(vbTab & "0" & vbTab, Dwf)
        Dim Dwf2 As String = IO.File.ReadAllText(Host.OutputFile("Plan-OG.dwf"))
        Assert.Contains("Layout2", Dwf2)
        Assert.DoesNotContain(vbTab & "0" & vbTab, Dwf2)
        Dim ViewportXml As String = IO.File.ReadAllText(Host.OutputFile("Plan-EG_~Viewp~_.xml"))
        Assert.Contains("TORTERIOAcadViewport", ViewportXml)
        Assert.Contains("<x>-100</x>", ViewportXml)
        '+++ plotted with the layout's content shifted to the origin, and put back afterwards
        Using Stream As IO.FileStream = IO.File.OpenRead(Host.OutputFile("Plan-EG_~Viewp~_.xml"))
            ' The SOAP file holds a VB Collection, which is 1-based, so item 1 is the first
            ' viewport.
            Dim ViewP As TORTERIO.XMLStructure.TORTERIOAcadViewport = CType(New Runtime.Serialization.Formatters.Soap.SoapFormatter().Deserialize(Stream), Collection)(1)
            Assert.Equal({0.0, 0.0}, {ViewP.InkedAreaPaperLL.x, ViewP.InkedAreaPaperLL.y})
        End Using
        ' After the export the frame must be back at (5,5,0), where it was before the content was
        ' shifted for plotting.
        Assert.Equal(New Teigha.Geometry.Point3d(5, 5, 0), Host.Entities(BlockTableRecord.PaperSpace).OfType(Of BlockReference).First().Position)
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Layers As LayerTable = TrAct.GetObject(Host.Doc.Database.LayerTableId, OpenMode.ForRead)
            Assert.False(CType(TrAct.GetObject(Layers("0"), OpenMode.ForRead), LayerTableRecord).IsOff)
        End Using
    End Sub

    <Fact>
    Public Sub ExportWithCopyLayoutPlotsACopyOfTheLayout()
        Dim Config As String = Host.OutputFile("CopyConfig.xml")
        ' The CopyLayout switch is turned on by plain text replacement. If that exact text is
        ' missing, the config stays unchanged and the test fails.
        IO.File.WriteAllText(Config, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RKVConfig.xml")).Replace("<CopyLayout>false</CopyLayout>", "<CopyLayout>true</CopyLayout>"))
        TORTERIO.My.MySettings.Default.RKVConfigFile = Config

        Host.Run("RKVEXPORT")

        ' The page is named after the copy of Layout1, not Layout1 itself.
        Assert.Contains("Page 1: Layout1~Print", IO.File.ReadAllText(Host.OutputFile("Plan-EG.dwf")))
        Assert.True(IO.File.Exists(Host.OutputFile("Plan-EG_~Viewp~_.xml")))
    End Sub

    <Fact>
    Public Sub ExportStopsWithItsMessageWhenThePrinterIsBlank()
        TORTERIO.My.MySettings.Default.ExportDwf_Printer = " "

        Dim CommandLine As String = Host.Run("RKVEXPORT")

        Assert.Contains("Kein Dwf-Printer", CommandLine)
        ' An empty output folder shows that the check stops the export before any file is written.
        Assert.Empty(IO.Directory.GetFiles(Host.OutputDir))
    End Sub

    <Fact>
    Public Sub ExportReportsTheRatingFailingOnAnOutputFolderThatCannotBeMade()
        ' A file named Blocked already exists, so a folder of that name cannot be made.
        IO.File.WriteAllText(Host.OutputFile("Blocked"), "")
        TORTERIO.My.MySettings.Default.ExportDwfXml_OutputDirectory = Host.OutputFile("Blocked")

        Assert.Contains("Fehler bei der Bewertung der Elemente im Layout Layout1", Host.Run("RKVEXPORT"))
    End Sub

    <Fact>
    Public Sub HatchOutlineAddsThePickedHatchsOutlineAndNothingWithoutAPick()
        Dim Before As Integer = Host.Entities(BlockTableRecord.ModelSpace).Count
        ' Without a queued pick the command must add nothing to model space.
        Host.Run("RKVHATCHOUTLINE")
        Assert.Equal(Before, Host.Entities(BlockTableRecord.ModelSpace).Count)

        Host.Doc.Editor.QueuePick(RKVExampleHost.SampleDrawing.HatchId)
        Host.Run("RKVHATCHOUTLINE")

        ' The new outline is expected as the last model-space entity.
        Dim Outline As Polyline = Assert.IsType(Of Polyline)(Host.Entities(BlockTableRecord.ModelSpace).Last())
        Assert.Equal(Before + 1, Host.Entities(BlockTableRecord.ModelSpace).Count)
        Dim Corners = Enumerable.Range(0, Outline.NumberOfVertices).Select(Function(i) Outline.GetPoint2dAt(i)).ToList()
        Assert.Equal(120, Corners.Min(Function(p) p.X))
        Assert.Equal(160, Corners.Max(Function(p) p.X))
        Assert.Equal(100, Corners.Max(Function(p) p.Y))
        Assert.True(Outline.Closed)
    End Sub

    <Fact>
    Public Sub ExportWritesOneFilePerTradeWithoutSingleDocument()
        TORTERIO.My.MySettings.Default.ExportSingleDocument = False

        Host.Run("RKVEXPORT")

        ' With single documents off, each trade gets its own file: Plan-EG_Gas and Plan-EG_Raum.
        ' The combined Plan-EG.xml must not appear.
        Assert.Equal(2, XDocument.Load(Host.OutputFile("Plan-EG_Gas.xml")).Descendants("ISHGGroupInstance").Count())
        Assert.Equal(2, XDocument.Load(Host.OutputFile("Plan-EG_Raum.xml")).Descendants("ISHGPolyLine").Count())
        Assert.False(IO.File.Exists(Host.OutputFile("Plan-EG.xml")))
    End Sub

    <Fact>
    Public Sub ExportWritesPointsAsIconsWhenTheSymbolImageIsFound()
        Using Symbol As New System.Drawing.Bitmap(8, 8)
            ' An 8 x 8 PNG named after the GASVENTIL block, placed in the folder the config below
            ' names as the symbol path.
            Symbol.Save(Host.OutputFile("GASVENTIL.png"), System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim Config As String = Host.OutputFile("IconConfig.xml")
        IO.File.WriteAllText(Config, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RKVConfig.xml")).Replace("<CadLayers>GAS_*</CadLayers>", "<CadLayers>GAS_*</CadLayers><ExportXmlSymbPath>" & Host.OutputDir & "</ExportXmlSymbPath>"))
        TORTERIO.My.MySettings.Default.RKVConfigFile = Config

        Host.Run("RKVEXPORT")

        Dim Doc As XDocument = XDocument.Load(Host.OutputFile("Plan-EG.xml"))
        ' With a symbol image found, the two valves become icons and no group instances are
        ' written.
        Assert.Equal(2, Doc.Descendants("ISHGIcon").Count())
        Assert.Empty(Doc.Descendants("ISHGGroupInstance"))
    End Sub

End Class

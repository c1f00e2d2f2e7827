Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Linq
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure

''' <summary>
''' The rules the XML export rests on: XMLDoc.Save and its model, the graph document, the small
''' collections and mBlockdefs on the example host's drawing.
''' </summary>
Public Class GraphModelTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets a freshly built sample
    ''' drawing and its own temporary output folder, and Dispose deletes that folder again.
    ''' </summary>
    Private ReadOnly Host As New TestHost()

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    ''' <summary>
    ''' Every document from here holds one theme "Gas" with a single field "NR" and one layer "Gas"
    ''' under parent "TORTERIO"; the save test finds these with Single(), so any extra Field or
    ''' Layer element written by Save would fail it.
    ''' </summary>
    Private Function NewDoc(ByVal Name As String) As XMLDoc
        IO.Directory.CreateDirectory(Host.OutputDir)
        Dim Doc As New XMLDoc With {.XMLPath = Host.OutputFile(Name), .LayoutName = "EG"}
        Dim Theme As New TORTERIOTheme("Gas")
        Dim Field As DataRow = Theme.FieldTable.NewRow()
        Field(TORTERIOTheme.ThemeFieldCols.Name) = "NR"
        Theme.AddField(Field)
        Doc.Themes.Add(Theme, Theme.ThemeName)
        Doc.GraphDoc.LayerManager.AddLayer("Gas", "TORTERIO")
        Return Doc
    End Function

    <Theory>
    <InlineData("Plain")>
    <InlineData("Binary")>
    <InlineData("Compress")>
    <InlineData("ZipPackage")>
    Public Sub SaveWritesTheDocumentInEachFormReadableBack(ByVal Form As String)
        ' At most one of the three flags ends up True, and all stay False for "Plain"; Save(True)
        ' may overwrite, so a file left in the folder cannot make it fail.
        Dim Doc As XMLDoc = NewDoc("Plan-EG.xml")
        Doc.Binary = Form = "Binary"
        Doc.Compress = Form = "Compress"
        Doc.ZipPackage = Form = "ZipPackage"
        Assert.True(Doc.Save(True))

        Dim Data() As Byte = IO.File.ReadAllBytes(Doc.XMLPath)
        Dim Read As XDocument
        Select Case Form
            Case "Binary"
                ' Binary output is read back with the binary XML dictionary reader, using maximum
                ' quotas so that reader limits cannot reject the document.
                Using r As XmlDictionaryReader = XmlDictionaryReader.CreateBinaryReader(Data, XmlDictionaryReaderQuotas.Max)
                    Read = XDocument.Load(r)
                End Using
            Case "Compress"
                Using gz As New GZipStream(New IO.MemoryStream(Data), CompressionMode.Decompress)
                    Read = XDocument.Load(gz)
                End Using
            Case "ZipPackage"
                Using zip As New ZipArchive(New IO.MemoryStream(Data), ZipArchiveMode.Read)
                    ' The archive is written to XMLPath itself, yet it must hold exactly one entry
                    ' whose name is the file name "Plan-EG.xml".
                    Assert.Equal("Plan-EG.xml", zip.Entries.Single().Name)
                    Read = XDocument.Load(zip.Entries.Single().Open())
                End Using
            Case Else
                Read = XDocument.Load(New IO.MemoryStream(Data))
        End Select
        ' The same three checks apply to every form: the root's LayoutName attribute, the one
        ' Field named "NR" and the one Layer whose Parent is "TORTERIO".
        Assert.Equal("EG", Read.Root.Attribute("LayoutName").Value)
        Assert.Equal("NR", Read.Descendants("Field").Single().Attribute("Name").Value)
        Assert.Equal("TORTERIO", Read.Descendants("Layer").Single().Attribute("Parent").Value)
    End Sub

    <Fact>
    Public Sub SaveRefusesAnExistingFileWithoutOverwriteAndAMissingPath()
        Dim Doc As XMLDoc = NewDoc("Plan-EG.xml")
        ' A file already holding "old" must survive Save(False) unchanged, Save(True) must then
        ' succeed over it, and an empty XMLPath must make Save return False even when overwriting
        ' is allowed.
        IO.File.WriteAllText(Doc.XMLPath, "old")
        Assert.False(Doc.Save(False))
        Assert.Equal("old", IO.File.ReadAllText(Doc.XMLPath))
        Assert.True(Doc.Save(True))
        Doc.XMLPath = ""
        Assert.False(Doc.Save(True))
    End Sub

    <Fact>
    Public Sub ThemesAndFieldsAreFoundByNameAndMissingOnesGiveNothing()
        Dim Doc As XMLDoc = NewDoc("unused.xml")
        Assert.Null(Doc.Themes("Strom"))
        Dim Theme As TORTERIOTheme = Doc.Themes("Gas")
        Assert.Null(Theme.GetField("TYP"))
        ' Field lookup ignores case: "nr" finds the row stored as "NR", and Assert.Same requires
        ' that exact DataRow, not a copy.
        Assert.Same(Theme.FieldTable.Rows(0), Theme.GetField("nr"))
        ' The key is the second argument, not ThemeName, and adding under an existing key replaces
        ' the entry: the count stays 1 and "Gas" now yields the theme named "Gas2".
        Doc.Themes.Add(New TORTERIOTheme("Gas2"), "Gas")
        Assert.Equal(1, Doc.Themes.Count)
        Assert.Equal("Gas2", Doc.Themes("Gas").ThemeName)
    End Sub

    <Fact>
    Public Sub ViewportRoundTripsThroughSoapFormatter()
        Dim ViewP As New TORTERIOAcadViewport(New TORTERIOAcadVPPoint(-100, -88.5), New TORTERIOAcadVPPoint(300, 188.5), New TORTERIOAcadVPPoint(10, 10), New TORTERIOAcadVPPoint(410, 287), 0.25)
        ViewP.PaperSize = New TORTERIOAcadVPPoint(420, 297)
        Dim Soap As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter()
        Using ms As New IO.MemoryStream()
            Soap.Serialize(ms, ViewP)
            ms.Position = 0
            Dim Back As TORTERIOAcadViewport = Soap.Deserialize(ms)
            ' Model corners, paper size and twist must survive SOAP serialisation exactly; the
            ' third and fourth constructor points are not checked here.
            Assert.Equal({-100, -88.5, 300, 188.5, 420, 297, 0.25}, {Back.ModelLL.x, Back.ModelLL.y, Back.ModelUR.x, Back.ModelUR.y, Back.PaperSize.x, Back.PaperSize.y, Back.TwistAngle})
            ' InkedAreaPaperLL is never set, so it must still be Nothing after deserialising.
            Assert.Null(Back.InkedAreaPaperLL)
        End Using
    End Sub

    <Fact>
    Public Sub LayerManagerAndGroupDefinitionsKeepOneEntryAName()
        Dim GraphDoc As New ISHGDocument()
        Dim Layers = GraphDoc.LayerManager
        Assert.Null(Layers.GetLayer("Gas"))
        Dim Gas = Layers.AddLayer("Gas", "TORTERIO")
        ' Adding an existing layer name returns the layer already there and keeps its first parent
        ' "TORTERIO"; "Other" is dropped.
        Assert.Same(Gas, Layers.AddLayer("Gas", "Other"))
        Assert.Equal("TORTERIO", Layers.GetLayer("Gas").ParentName)
        ' Unlike theme and field lookups, layer names are matched with case: "gas" does not find
        ' "Gas".
        Assert.Null(Layers.GetLayer("gas"))
        GraphDoc.AddGroupDefiniton("XREF", Nothing)
        Assert.True(GraphDoc.GeomGroupDefinitions.ContainsKey("XREF"))
        ' RadToDegree(π/2) must give 90 to nine decimal places.
        Assert.Equal(90.0, TORTERIO.TORTERIO2DEngine.Math.Math.RadToDegree(System.Math.PI / 2), 9)
    End Sub

    <Fact>
    Public Sub StringDictionaryReplacesByKeyIgnoringCaseAndKeepsFirstOrder()
        Dim Values As New TORTERIOStringDictonary()
        Values.Add("NR", "V1")
        Values.Add("Typ", "Kugelhahn")
        ' "TYP" differs from "Typ" only in case, so it replaces the value "Kugelhahn" with
        ' "Schieber". The key keeps its first spelling "Typ" and its slot at index 1, and the
        ' count stays 2.
        Values.Add("TYP", "Schieber")
        Assert.Equal(2, Values.Count)
        Assert.Equal("Typ", Values.Keys(1))
        Assert.Equal("Schieber", Values("typ"))
        ' A missing key gives Nothing instead of throwing.
        Assert.Null(Values("HID"))
    End Sub

    <Fact>
    Public Sub PointsAreEqualByXYZIgnoringRotation()
        ' Equality compares X, Y and Z only, so a different fourth constructor argument still
        ' counts as equal.
        Assert.True(New TORTERIOPoint(1, 2, 3, 0.5) = New TORTERIOPoint(1, 2, 3))
        Assert.False(New TORTERIOPoint(1, 2, 3) = New TORTERIOPoint(1, 2, 4))
        ' Comparing a point with Nothing gives False, while two Nothing values compare as equal.
        Assert.False(New TORTERIOPoint(1, 2) = Nothing)
        Assert.True(CType(Nothing, TORTERIOPoint) = Nothing)
    End Sub

    <Fact>
    Public Sub BlockDefinitionIsRelativeToTheOriginAndLeavesTheBlockInPlace()
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = TrAct.GetObject(Host.Doc.Database.BlockTableId, OpenMode.ForRead)
            Dim Block As BlockTableRecord = TrAct.GetObject(Blocks("GASVENTIL"), OpenMode.ForWrite)
            ' With the origin at (5,5), converted coordinates are relative to it: the circle at
            ' the block's (0,0) comes out centred at (-5,-5), and its extents run from (-7,-7) to
            ' (-3,-3), which is two units either side.
            Block.Origin = New Teigha.Geometry.Point3d(5, 5, 0)
            Dim GroupDef As ISHGGroupDefinition = TORTERIO.mBlockdefs.GetBlockDefinition(Block, TrAct, New ISHGDocument(), 1)

            Dim Objects = GroupDef.GraphObjects.Cast(Of ISHGBase)().ToList()
            Assert.True(New TORTERIOPoint(-5, -5) = Objects.OfType(Of ISHGCircle)().Single().Center)
            ' Attributes must come out in block order, NR before TYP.
            Assert.Equal({"NR", "TYP"}, Objects.OfType(Of ISHGAttribute)().Select(Function(a) a.AcadTag))
            Assert.True(New TORTERIOPoint(-7, -7) = GroupDef.Extents(0))
            Assert.True(New TORTERIOPoint(-3, -3) = GroupDef.Extents(1))
            ' Afterwards the block's own entities must be where they were, circle at the origin
            ' and first attribute at (0,-3), so any move made during conversion is undone.
            Dim Shapes = Block.Cast(Of ObjectId)().Select(Function(id) TrAct.GetObject(id, OpenMode.ForRead)).ToList()
            Assert.Equal(Teigha.Geometry.Point3d.Origin, Shapes.OfType(Of Circle)().Single().Center)
            Assert.Equal(New Teigha.Geometry.Point3d(0, -3, 0), Shapes.OfType(Of AttributeDefinition)().First().Position)
        End Using
    End Sub

    <Fact>
    Public Sub BlockDefinitionPutsAnElementBackWhenItsConversionFails()
        ' A .png file holding only text, so converting the raster image must fail.
        IO.File.WriteAllText(Host.OutputFile("Broken.png"), "no image")
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = TrAct.GetObject(Host.Doc.Database.BlockTableId, OpenMode.ForRead)
            Dim Block As BlockTableRecord = TrAct.GetObject(Blocks("GASVENTIL"), OpenMode.ForWrite)
            Block.Origin = New Teigha.Geometry.Point3d(5, 5, 0)
            Dim Image As New RasterImage() With {.Path = Host.OutputFile("Broken.png"), .Width = 2, .Height = 2}
            Block.AppendEntity(Image)
            Image.Layer = "0"

            ' When the conversion throws, the image must still have its origin at (0,0), so an
            ' element is put back even on failure.
            Assert.ThrowsAny(Of Exception)(Function() TORTERIO.mBlockdefs.GetBlockDefinition(Block, TrAct, New ISHGDocument(), 1))
            Assert.Equal(Teigha.Geometry.Point3d.Origin, Image.Orientation.Origin)
        End Using
    End Sub

    <Fact>
    Public Sub EllipticalArcOverParameterZeroKeepsItsSweep()
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = TrAct.GetObject(Host.Doc.Database.BlockTableId, OpenMode.ForRead)
            Dim Block As BlockTableRecord = TrAct.GetObject(Blocks("GASVENTIL"), OpenMode.ForWrite)
            ' The arc starts at parameter 5π/3 (300°) and ends at π/3 (60°), so it crosses zero.
            ' Counting forward, 300° → 360° → 60° gives 120°, which TotalAngle must match to six
            ' places rather than giving -240 or 240.
            Dim Arc As New Ellipse(Teigha.Geometry.Point3d.Origin, Teigha.Geometry.Vector3d.ZAxis, New Teigha.Geometry.Vector3d(4, 0, 0), 0.5, 5 * System.Math.PI / 3, System.Math.PI / 3)
            Block.AppendEntity(Arc)
            Arc.Layer = "0"

            Assert.Equal(120, TORTERIO.mBlockdefs.EllipticalArcOptions(Arc, Block, TrAct, New ISHGDocument()).TotalAngle, 6)
        End Using
    End Sub

    <Fact>
    Public Sub ByLayerColourComesFromTheNamedLayerAndLayerZeroTakesTheInstanceColour()
        Dim Db As Database = Host.Doc.Database
        ' Colour index 256 with method ByLayer marks the element as taking its layer's colour.
        Dim ByLayer = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
        Using TrAct As Transaction = Host.Doc.TransactionManager.StartTransaction()
            Dim Layers As LayerTable = TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead)
            ' ACI 1 is red, which is why the expected ARGB below is (255,0,0).
            CType(TrAct.GetObject(Layers("GAS_ARMATUR"), OpenMode.ForWrite), LayerTableRecord).Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 1)
            Dim OnGas As New ISHGCircle("c1", New TORTERIOPoint(0, 0), 1)
            ' On a named layer a ByLayer colour resolves to that layer's colour, and the element
            ' does not take the instance's colour.
            Assert.Equal(Drawing.Color.FromArgb(255, 0, 0).ToArgb, TORTERIO.mBlockdefs.GetElementColor(ByLayer, OnGas, "GAS_ARMATUR", Db, TrAct).ToArgb)
            Assert.False(OnGas.UseAcadInstColor)
            Dim OnZero As New ISHGCircle("c2", New TORTERIOPoint(0, 0), 1)
            ' On layer "0" the result is black, and UseAcadInstColor is set so the colour comes
            ' from the block instance.
            Assert.Equal(Drawing.Color.Black.ToArgb, TORTERIO.mBlockdefs.GetElementColor(ByLayer, OnZero, "0", Db, TrAct).ToArgb)
            Assert.True(OnZero.UseAcadInstColor)
        End Using
    End Sub

End Class

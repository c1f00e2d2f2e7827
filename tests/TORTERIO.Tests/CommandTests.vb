Imports System.Xml.Linq
Imports Teigha.DatabaseServices

''' <summary>
''' One test a job, through the commands as the host calls them on the example host's drawing.
''' </summary>
Public Class CommandTests
    Implements IDisposable

    Private ReadOnly Host As New TestHost()

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    <Fact>
    Public Sub ExportWritesTheLayoutXmlWithTheElementsItsViewportShows()
        Dim CommandLine As String = Host.Run("RKVEXPORT")
        Assert.True(IO.File.Exists(Host.OutputFile("Plan-EG.xml")), CommandLine)

        Dim Doc As XDocument = XDocument.Load(Host.OutputFile("Plan-EG.xml"))
        Dim Instances = Doc.Descendants("ISHGGroupInstance").Select(Function(e) e.Attribute("X").Value & "," & e.Attribute("Y").Value).ToList()
        Assert.Equal({"20,0", "80,20"}, Instances)
        Assert.Equal({"V1", "V2"}, Doc.Descendants("Value").Where(Function(e) e.Attribute("Name").Value = "NR").Select(Function(e) e.Value))
        Assert.Equal(3, Doc.Descendants("ISHGPolyLine").Count())
        Assert.Equal({"Versorgung", "Gas", "Flaechen", "Raum"}, Doc.Descendants("Layer").Select(Function(e) e.Attribute("Name").Value))
        Assert.Equal("GAS*", Doc.Descendants("LayerSetting").Single().Value)
    End Sub

End Class

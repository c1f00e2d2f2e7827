Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the example host's drawing as the active document, an output folder of
''' its own, the commands called as the host calls them, and the settings put back afterwards.
''' </summary>
Public Class TestHost
    Implements IDisposable

    Public ReadOnly Doc As Document
    Public ReadOnly OutputDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "RKVTest_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        TORTERIO.My.MySettings.Default.Reset()
        IO.Directory.CreateDirectory(OutputDir)
        TORTERIO.My.MySettings.Default.ExportDwfXml_OutputDirectory = OutputDir
        TORTERIO.TORTERIOTools.TORTERIOMessaging.Clear()
        Doc = RKVExampleHost.SampleDrawing.Build(IO.Path.Combine(OutputDir, "Plan.dwg"))
        Application.DocumentManager.MdiActiveDocument = Doc
    End Sub

    ''' <summary>Calls the command as the host does; returns what it wrote to the command line.</summary>
    Public Function Run(ByVal CommandName As String) As String
        Dim CommandLine As New IO.StringWriter()
        Dim Console0 As IO.TextWriter = Console.Out
        Console.SetOut(CommandLine)
        Try
            RKVExampleHost.Program.RunCommand(CommandName)
        Finally
            Console.SetOut(Console0)
        End Try
        Return CommandLine.ToString()
    End Function

    Public Function OutputFile(ByVal Name As String) As String
        Return IO.Path.Combine(OutputDir, Name)
    End Function

    ''' <summary>The entities of a space, opened in a transaction of the test's own.</summary>
    Public Function Entities(ByVal SpaceName As String) As List(Of Entity)
        Dim ReturnValue As New List(Of Entity)
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            Dim Blocks As BlockTable = TrAct.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
            For Each EntId As ObjectId In CType(TrAct.GetObject(Blocks(SpaceName), OpenMode.ForRead), BlockTableRecord)
                ReturnValue.Add(TrAct.GetObject(EntId, OpenMode.ForRead))
            Next
        End Using
        Return ReturnValue
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        TORTERIO.My.MySettings.Default.Reset()
        If IO.Directory.Exists(OutputDir) Then IO.Directory.Delete(OutputDir, True)
    End Sub

End Class

Imports System.Reflection
Imports Bricscad.ApplicationServices

''' <summary>
''' The example host: does BricsCAD's part and no more. It builds the user's drawing in the
''' stand-in, makes it the active document, queues the pick for the hatch prompt and calls the
''' plug-in's commands by their command names, then prints what was written.
''' </summary>
Public Module Program

    Public Sub Main()
        Dim Doc As Document = SampleDrawing.Build(IO.Path.Combine(Environment.CurrentDirectory, "Plan.dwg"))
        Application.DocumentManager.MdiActiveDocument = Doc

        RunCommand("RKVEXPORT")
        Dim OutputDir As String = "RKVExport"
        If IO.Directory.Exists(OutputDir) Then
            For Each OutFile As String In IO.Directory.GetFiles(OutputDir)
                Console.WriteLine("== " & OutFile)
                Console.WriteLine(IO.File.ReadAllText(OutFile))
            Next
        End If

        Doc.Editor.QueuePick(SampleDrawing.HatchId)
        RunCommand("RKVHATCHOUTLINE")
        Using TrAct = Doc.TransactionManager.StartTransaction()
            Dim Blocks As Teigha.DatabaseServices.BlockTable = TrAct.GetObject(Doc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead)
            Dim Model As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(Blocks(Teigha.DatabaseServices.BlockTableRecord.ModelSpace), Teigha.DatabaseServices.OpenMode.ForRead)
            Console.WriteLine("== Model space after RKVHATCHOUTLINE")
            For Each EntId As Teigha.DatabaseServices.ObjectId In Model
                Dim Ent As Teigha.DatabaseServices.Entity = TrAct.GetObject(EntId, Teigha.DatabaseServices.OpenMode.ForRead)
                Console.WriteLine(Ent.GetType.Name & " on " & Ent.Layer & ", handle " & Hex(Ent.Handle.Value))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' As the host does when the user types a command: find the plug-in method that carries the
    ''' command's CommandMethod name and invoke it.
    ''' </summary>
    Public Sub RunCommand(ByVal CommandName As String)
        Dim PlugIn As Assembly = Assembly.Load("TORTERIO")
        For Each PlugInType As Type In PlugIn.GetTypes()
            For Each Method As MethodInfo In PlugInType.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
                Dim Command As Teigha.Runtime.CommandMethodAttribute = Method.GetCustomAttribute(Of Teigha.Runtime.CommandMethodAttribute)()
                If Command IsNot Nothing AndAlso Command.GlobalName = CommandName Then
                    Console.WriteLine("Command: " & CommandName)
                    Method.Invoke(If(Method.IsStatic, Nothing, Activator.CreateInstance(PlugInType)), Nothing)
                    Return
                End If
            Next
        Next
        Throw New ArgumentException("Unknown command " & CommandName)
    End Sub

End Module

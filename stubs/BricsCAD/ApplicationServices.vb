' Stand-in for BricsCAD's .NET API (Bricscad.ApplicationServices): a plain in-memory host, not BricsCAD itself.
' The host part (DocumentCollection.Add) lets a host program or a test open a drawing it built.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    ''' <summary>The application: only its document manager.</summary>
    Public NotInheritable Class Application
        Private Shared ReadOnly mDocuments As New DocumentCollection()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return mDocuments
            End Get
        End Property
    End Class

    ''' <summary>The open documents and the active one.</summary>
    Public Class DocumentCollection
        Private ReadOnly mItems As New List(Of Document)
        Private mActive As Document

        Friend Sub New()
        End Sub

        ''' <summary>Setting it also makes its database the working database.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return mActive
            End Get
            Set(value As Document)
                mActive = value
                HostApplicationServices.WorkingDatabase = If(value Is Nothing, Nothing, value.Database)
            End Set
        End Property

        ''' <summary>Host part: opens a document on a drawing built in memory and makes it active.</summary>
        Public Function Add(db As Database, name As String) As Document
            If db Is Nothing Then Throw New ArgumentNullException(NameOf(db))
            Dim doc As New Document(db, name)
            mItems.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function
    End Class

    ''' <summary>One open drawing: its file name, database, editor and COM view.</summary>
    Public Class Document
        Private ReadOnly mName As String
        Private ReadOnly mDatabase As Database
        Private ReadOnly mEditor As Bricscad.EditorInput.Editor
        Private ReadOnly mAcadDocument As BricscadApp.AcadDocument

        ''' <summary>True while a layout's floating viewport is active (MSPACE); Editor and COM MSpace share it.</summary>
        Friend InModelSpace As Boolean

        Friend Sub New(db As Database, name As String)
            mDatabase = db
            mName = If(name, "")
            mEditor = New Bricscad.EditorInput.Editor(Me)
            mAcadDocument = New BricscadApp.AcadDocument(Me)
        End Sub

        ''' <summary>The drawing's full file path.</summary>
        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDatabase
            End Get
        End Property

        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor
            Get
                Return mEditor
            End Get
        End Property

        Public ReadOnly Property TransactionManager As Teigha.DatabaseServices.TransactionManager
            Get
                Return mDatabase.TransactionManager
            End Get
        End Property

        Public ReadOnly Property AcadDocument As BricscadApp.AcadDocument
            Get
                Return mAcadDocument
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function
    End Class

    ''' <summary>A document lock; Dispose releases it. Nothing else waits on it here.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Private mDocument As Document

        Friend Sub New(doc As Document)
            mDocument = doc
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mDocument = Nothing
        End Sub
    End Class

    ''' <summary>A layout of a drawing with its space block (not part of the API).</summary>
    Friend Class LayoutSpace
        Public Name As String
        Public Layout As Layout
        Public Block As BlockTableRecord
    End Class

    ''' <summary>Reads a drawing through the public database API, for the editor, COM and export stand-ins.</summary>
    Friend NotInheritable Class HostDrawing
        Private Sub New()
        End Sub

        ''' <summary>The layouts (model space "Model" included) in block table order.</summary>
        Public Shared Function LayoutSpaces(db As Database) As List(Of LayoutSpace)
            Dim result As New List(Of LayoutSpace)
            Dim bt As BlockTable = CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)
            For Each btrId As ObjectId In bt
                If btrId.IsErased Then Continue For
                Dim btr As BlockTableRecord = TryCast(btrId.GetObject(OpenMode.ForRead), BlockTableRecord)
                If btr Is Nothing OrElse Not btr.IsLayout OrElse btr.LayoutId.IsNull Then Continue For
                If btr.LayoutId.IsErased Then Continue For
                Dim lay As Layout = TryCast(btr.LayoutId.GetObject(OpenMode.ForRead), Layout)
                If lay Is Nothing Then Continue For
                result.Add(New LayoutSpace With {.Name = lay.LayoutName, .Layout = lay, .Block = btr})
            Next
            Return result
        End Function

        ''' <summary>The layout of that name (case-insensitive), or Nothing.</summary>
        Public Shared Function FindLayout(db As Database, name As String) As LayoutSpace
            For Each space As LayoutSpace In LayoutSpaces(db)
                If String.Equals(space.Name, name, StringComparison.OrdinalIgnoreCase) Then Return space
            Next
            Return Nothing
        End Function

        ''' <summary>The entities of a space block in order, erased ones left out.</summary>
        Public Shared Function Entities(btr As BlockTableRecord) As List(Of Entity)
            Dim result As New List(Of Entity)
            For Each id As ObjectId In btr
                If id.IsErased Then Continue For
                Dim ent As Entity = TryCast(id.GetObject(OpenMode.ForRead), Entity)
                If ent IsNot Nothing Then result.Add(ent)
            Next
            Return result
        End Function

        ''' <summary>The layout's viewports: floating ones first, its own paper viewport (Number 1) last.</summary>
        Public Shared Function Viewports(space As LayoutSpace) As List(Of Viewport)
            Dim floating As New List(Of Viewport)
            Dim paper As New List(Of Viewport)
            For Each ent As Entity In Entities(space.Block)
                Dim vp As Viewport = TryCast(ent, Viewport)
                If vp Is Nothing Then Continue For
                If vp.Number = 1 Then paper.Add(vp) Else floating.Add(vp)
            Next
            floating.AddRange(paper)
            Return floating
        End Function

        ''' <summary>The DXF entity type name (group code 0).</summary>
        Public Shared Function DxfName(ent As Entity) As String
            Select Case ent.GetType().Name
                Case "Line" : Return "LINE"
                Case "Circle" : Return "CIRCLE"
                Case "Arc" : Return "ARC"
                Case "Ellipse" : Return "ELLIPSE"
                Case "Spline" : Return "SPLINE"
                Case "Polyline" : Return "LWPOLYLINE"
                Case "Polyline2d", "Polyline3d" : Return "POLYLINE"
                Case "BlockReference" : Return "INSERT"
                Case "DBText" : Return "TEXT"
                Case "MText" : Return "MTEXT"
                Case "AttributeDefinition" : Return "ATTDEF"
                Case "AttributeReference" : Return "ATTRIB"
                Case "Hatch" : Return "HATCH"
                Case "Solid" : Return "SOLID"
                Case "RasterImage" : Return "IMAGE"
                Case "Viewport" : Return "VIEWPORT"
                Case Else : Return ent.GetType().Name.ToUpperInvariant()
            End Select
        End Function

        ''' <summary>The entity's layer record, or Nothing when it cannot be read.</summary>
        Public Shared Function LayerOf(ent As Entity) As LayerTableRecord
            Try
                If ent.LayerId.IsNull Then Return Nothing
                Return TryCast(ent.LayerId.GetObject(OpenMode.ForRead), LayerTableRecord)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function
    End Class

End Namespace

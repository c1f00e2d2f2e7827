' Stand-in for BricsCAD's .NET API (namespace Teigha.DatabaseServices, part 3): a plain in-memory
' host, not BricsCAD itself. This file: layouts, the layout manager and viewports.
'
' Choices of this stand-in:
' - Each layout has its own space block. A paper layout's first viewport (Number 1) is its own
'   paper viewport, the whole ISO A3 sheet (420 x 297, lower left at 0,0); floating viewports are
'   numbered 2, 3, ... as they are appended.
' - Block names do not swap with the current layout: "*Paper_Space" stays Layout1's block, new
'   layouts get "*Paper_Space0", "*Paper_Space1", ...
' - LayoutManager works on HostApplicationServices.WorkingDatabase at each call.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Class Layout
        Inherits DBObject

        Friend Sub New(name As String, blockTableRecordId As ObjectId)
            LayoutName = name
            Me.BlockTableRecordId = blockTableRecordId
        End Sub

        Public ReadOnly Property LayoutName As String

        ''' <summary>The layout's space block.</summary>
        Public ReadOnly Property BlockTableRecordId As ObjectId

        ''' <summary>The box around the layout's entities (its own paper viewport and entities
        ''' without extents left out); empty when there are none.</summary>
        Public ReadOnly Property Extents As Extents3d
            Get
                Dim ext As New Extents3d()
                Dim btr As BlockTableRecord = DirectCast(Transaction.Open(BlockTableRecordId, False), BlockTableRecord)
                For Each ent As Entity In btr.Entities()
                    Dim vp As Viewport = TryCast(ent, Viewport)
                    Dim box As Extents3d? = ent.Bounds
                    If box.HasValue AndAlso (vp Is Nothing OrElse vp.Number <> 1) Then ext.AddExtents(box.Value)
                Next
                Return ext
            End Get
        End Property

        Public Overrides ReadOnly Property AcadObject As Object
            Get
                Return New BricscadDb.AcadLayout(Me)
            End Get
        End Property

        Friend Overrides Sub AfterClone()
            Throw New NotSupportedException("The stand-in does not clone layouts.")
        End Sub
    End Class

    ''' <summary>The layouts of the working drawing.</summary>
    Public NotInheritable Class LayoutManager
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As New LayoutManager()

        ''' <summary>Whether CreateLayout also makes a floating viewport (COM: LayoutCreateViewport).</summary>
        Friend Shared Property CreateViewportOnNewLayout As Boolean = True

        Private Shared ReadOnly Property Db As Database
            Get
                If HostApplicationServices.WorkingDatabase Is Nothing Then Throw New InvalidOperationException("eNoDatabase: there is no working drawing.")
                Return HostApplicationServices.WorkingDatabase
            End Get
        End Property

        ''' <summary>Setting an unknown name throws; setting the current one changes nothing.</summary>
        Public Property CurrentLayout As String
            Get
                Return Db.CurrentLayoutName
            End Get
            Set(value As String)
                Dim lay As Layout = Db.FindLayout(value)
                If lay Is Nothing Then Throw New ArgumentException("eKeyNotFound: no layout '" & value & "'.", NameOf(value))
                Db.CurrentLayoutName = lay.LayoutName
            End Set
        End Property

        ''' <summary>The null id when there is no layout of that name.</summary>
        Public Function GetLayoutId(name As String) As ObjectId
            Dim lay As Layout = Db.FindLayout(name)
            Return If(lay Is Nothing, New ObjectId(), lay.ObjectId)
        End Function

        ''' <summary>A new paper layout with its space block and own paper viewport; when
        ''' CreateViewportOnNewLayout is on also a floating viewport (Number 2) on the sheet showing
        ''' the whole model space. Throws for a name in use.</summary>
        Public Function CreateLayout(name As String) As ObjectId
            Dim drawing As Database = Db
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("eInvalidInput: a layout needs a name.", NameOf(name))
            If drawing.FindLayout(name) IsNot Nothing Then Throw New ArgumentException("eDuplicateKey: layout '" & name & "' exists already.", NameOf(name))
            Dim suffix As Integer = 0
            While drawing.Blocks.Has(BlockTableRecord.PaperSpace & suffix)
                suffix += 1
            End While
            Dim lay As Layout = drawing.AddLayout(name, BlockTableRecord.PaperSpace & suffix)
            If CreateViewportOnNewLayout Then
                Dim vp As New Viewport() With {
                    .CenterPoint = New Point3d(Database.SheetWidth / 2, Database.SheetHeight / 2, 0),
                    .Width = Database.SheetWidth - 20, .Height = Database.SheetHeight - 20, .ViewHeight = Database.SheetHeight - 20, .On = True}
                Dim model As Extents3d = drawing.FindLayout("Model").Extents
                If Not model.IsEmpty Then
                    vp.ViewCenter = New Point2d((model.MinPoint.X + model.MaxPoint.X) / 2, (model.MinPoint.Y + model.MaxPoint.Y) / 2)
                    Dim fit As Double = System.Math.Max(model.MaxPoint.Y - model.MinPoint.Y, (model.MaxPoint.X - model.MinPoint.X) * vp.Height / vp.Width)
                    If fit > 0 Then vp.ViewHeight = fit
                End If
                DirectCast(lay.BlockTableRecordId.mTarget, BlockTableRecord).AppendEntity(vp)
            End If
            Return lay.ObjectId
        End Function

        ''' <summary>Erases the layout, its block and entities. Model cannot be deleted; when the
        ''' current layout goes, Model becomes current.</summary>
        Public Sub DeleteLayout(name As String)
            Dim drawing As Database = Db
            Dim lay As Layout = drawing.FindLayout(name)
            If lay Is Nothing Then Throw New ArgumentException("eKeyNotFound: no layout '" & name & "'.", NameOf(name))
            If String.Equals(lay.LayoutName, "Model", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("eInvalidInput: Model cannot be deleted.", NameOf(name))
            If String.Equals(drawing.CurrentLayoutName, lay.LayoutName, StringComparison.OrdinalIgnoreCase) Then drawing.CurrentLayoutName = "Model"
            lay.BlockTableRecordId.mTarget.Erase()
            lay.Erase()
        End Sub
    End Class

    ''' <summary>
    ''' A Width x Height window at CenterPoint (paper units) onto model space, showing ViewHeight model
    ''' units high around ViewCenter (relative to ViewTarget, turned by TwistAngle, radians).
    ''' </summary>
    Public Class Viewport
        Inherits Entity

        Private mFrozenLayers As New List(Of ObjectId)
        Friend mNumber As Integer

        Public Sub New()
        End Sub

        Public Property CenterPoint As Point3d
        Public Property Width As Double
        Public Property Height As Double
        Public Property ViewCenter As Point2d
        Public Property ViewHeight As Double
        Public Property ViewTarget As Point3d
        Public Property TwistAngle As Double
        Public Property [On] As Boolean
        Public Property VisualStyleId As ObjectId

        ''' <summary>1 for a layout's own paper viewport, 2.. floating ones, 0 while on no layout.</summary>
        Public ReadOnly Property Number As Integer
            Get
                Return mNumber
            End Get
        End Property

        Public Sub ThawAllLayersInViewport()
            mFrozenLayers.Clear()
        End Sub

        ''' <summary>The layers frozen in this viewport only.</summary>
        Public Function GetFrozenLayers() As ObjectIdCollection
            Dim result As New ObjectIdCollection()
            mFrozenLayers.ForEach(AddressOf result.Add)
            Return result
        End Function

        ''' <summary>Freezes in this viewport the layers whose ids the enumerator yields.</summary>
        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            While layerIds.MoveNext()
                Dim layerId As ObjectId = DirectCast(layerIds.Current, ObjectId)
                If Not mFrozenLayers.Contains(layerId) Then mFrozenLayers.Add(layerId)
            End While
        End Sub

        ''' <summary>The window's box on the sheet.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return DbGeom.TextBox(CenterPoint, Width, Height, 0.5, 0.5, 0)
            End Get
        End Property

        ''' <summary>Moves (and scales) the window on the sheet; the view stays.</summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            CenterPoint = CenterPoint.TransformBy(transform)
            If DbGeom.IsDisplacement(transform) Then Return
            Width *= DbGeom.ScaleOf(transform)
            Height *= DbGeom.ScaleOf(transform)
        End Sub

        Friend Overrides Sub AfterClone()
            mFrozenLayers = New List(Of ObjectId)(mFrozenLayers)
            mNumber = 0
        End Sub
    End Class

End Namespace

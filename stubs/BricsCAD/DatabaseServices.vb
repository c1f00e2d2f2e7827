' Stand-in for BricsCAD's .NET API (namespace Teigha.DatabaseServices): a plain in-memory host, not
' BricsCAD itself. This file: enums, ids, extents, collections, the database with its tables,
' transactions, DBObject and symbol tables. Entities, layouts and helpers: DatabaseServices.*.vb.
'
' Choices of this stand-in:
' - Transactions: GetObject returns the stored object itself (its exact class) and throws for a
'   null, unknown or erased id. Every change applies to the drawing at once, whatever the open
'   mode. A transaction started while another is open is nested in it. The first time an object
'   is opened ForWrite through a transaction, it notes the object's fields (lists copied); Commit
'   hands its notes to the enclosing transaction (which keeps an earlier note of its own), and
'   Dispose without Commit puts the noted fields back. Objects not opened ForWrite through it
'   (e.g. a layout made by LayoutManager.CreateLayout) are not rolled back.
' - Extents3d: a fresh value (New Extents3d()) is EMPTY: MinPoint = MaxPoint = origin, it takes no
'   part in a union (AddPoint / AddExtents on it give just what is added), and all empty values
'   are equal under =. So an empty value never pins a union to the origin.
' - New objects (New Line, Clone, MText.Explode pieces) are in no drawing until AppendEntity,
'   SymbolTable.Add, AppendAttribute or AddNewlyCreatedDBObject: Database Nothing, ObjectId null,
'   Handle 0. They still answer geometry. Handles count 1, 2, 3, ... as objects join a drawing.
' - Symbol names (layers, blocks, text styles, layouts) compare case-insensitively.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    ''' <summary>Hundredths of a millimetre; ByLayer, ByBlock and the default are negative.</summary>
    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight005 = 5
        LineWeight009 = 9
        LineWeight013 = 13
        LineWeight015 = 15
        LineWeight018 = 18
        LineWeight020 = 20
        LineWeight025 = 25
        LineWeight030 = 30
        LineWeight035 = 35
        LineWeight040 = 40
        LineWeight050 = 50
        LineWeight053 = 53
        LineWeight060 = 60
        LineWeight070 = 70
        LineWeight080 = 80
        LineWeight090 = 90
        LineWeight100 = 100
        LineWeight106 = 106
        LineWeight120 = 120
        LineWeight140 = 140
        LineWeight158 = 158
        LineWeight200 = 200
        LineWeight211 = 211
    End Enum

    ''' <summary>Drawing units of a block definition (the names are exported as text).</summary>
    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
    End Enum

    ''' <summary>Text justification: where the text sits on its alignment point.</summary>
    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
        BaseCenter = 11
        BaseRight = 12
        BaseAlign = 13
        BaseFit = 17
        BaseMid = 21
    End Enum

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Derived = 4
        Textbox = 8
        Outermost = 16
        NotClosed = 32
    End Enum

    Public Enum HatchStyle
        Normal = 0
        Outer = 1
        Ignore = 2
    End Enum

    ''' <summary>Every kind is drawn through its vertices (no curve fitting).</summary>
    Public Enum Poly2dType
        SimplePoly = 0
        FitCurvePoly = 1
        QuadSplinePoly = 2
        CubicSplinePoly = 3
    End Enum

    ''' <summary>Every kind is drawn through its vertices (no curve fitting).</summary>
    Public Enum Poly3dType
        SimplePoly = 0
        QuadSplinePoly = 1
        CubicSplinePoly = 2
    End Enum

    ''' <summary>An object's handle, unique within its database; 0 for an object in none.</summary>
    Public Structure Handle
        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Long

        ''' <summary>Upper-case hex, e.g. "FF".</summary>
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>Refers to one object. The default value is the null id.</summary>
    Public Structure ObjectId
        Friend ReadOnly mTarget As DBObject

        Friend Sub New(target As DBObject)
            mTarget = target
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return mTarget Is Nothing
            End Get
        End Property

        ''' <summary>Not null and the object is in a drawing (it may be erased).</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return mTarget IsNot Nothing AndAlso mTarget.mDatabase IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return mTarget IsNot Nothing AndAlso mTarget.mErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return If(mTarget Is Nothing, New Handle(0), mTarget.Handle)
            End Get
        End Property

        ''' <summary>As Transaction.GetObject.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Return Transaction.Open(Me, False)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).mTarget Is mTarget
        End Function

        ''' <summary>The handle in parentheses, e.g. "(1A)".</summary>
        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    ''' <summary>An axis-aligned box; a fresh value is empty (see the file head).</summary>
    Public Structure Extents3d
        Private mMin As Point3d
        Private mMax As Point3d
        Private mHasPoints As Boolean

        ''' <summary>The box spanned by the two corners (taken per coordinate).</summary>
        Public Sub New(min As Point3d, max As Point3d)
            AddPoint(min)
            AddPoint(max)
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return mMin
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return mMax
            End Get
        End Property

        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return Not mHasPoints
            End Get
        End Property

        Public Sub AddPoint(point As Point3d)
            If Not mHasPoints Then
                mMin = point
                mMax = point
                mHasPoints = True
                Return
            End If
            mMin = New Point3d(System.Math.Min(mMin.X, point.X), System.Math.Min(mMin.Y, point.Y), System.Math.Min(mMin.Z, point.Z))
            mMax = New Point3d(System.Math.Max(mMax.X, point.X), System.Math.Max(mMax.Y, point.Y), System.Math.Max(mMax.Z, point.Z))
        End Sub

        Public Sub AddExtents(src As Extents3d)
            If Not src.mHasPoints Then Return
            AddPoint(src.mMin)
            AddPoint(src.mMax)
        End Sub

        Public Shared Operator =(a As Extents3d, b As Extents3d) As Boolean
            If Not a.mHasPoints OrElse Not b.mHasPoints Then Return a.mHasPoints = b.mHasPoints
            Return a.mMin = b.mMin AndAlso a.mMax = b.mMax
        End Operator

        Public Shared Operator <>(a As Extents3d, b As Extents3d) As Boolean
            Return Not a = b
        End Operator
    End Structure

    Public Structure Extents2d
        Public Sub New(min As Point2d, max As Point2d)
            MinPoint = min
            MaxPoint = max
        End Sub

        Public ReadOnly Property MinPoint As Point2d
        Public ReadOnly Property MaxPoint As Point2d
    End Structure

    ''' <summary>A DXF group code with its value (selection filters).</summary>
    Public Structure TypedValue
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub

        Public ReadOnly Property TypeCode As Integer
        Public ReadOnly Property Value As Object
    End Structure

    ''' <summary>An ordered list of objects; Remove works by reference.</summary>
    Public Class DBObjectCollection
        Implements IEnumerable

        Private ReadOnly mItems As New List(Of DBObject)

        Public Sub Add(value As DBObject)
            mItems.Add(value)
        End Sub

        Public Sub Remove(value As DBObject)
            Dim index As Integer = mItems.FindIndex(Function(o) o Is value)
            If index >= 0 Then mItems.RemoveAt(index)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class ObjectIdCollection
        Implements IEnumerable

        Private ReadOnly mItems As New List(Of ObjectId)

        Public Sub Add(value As ObjectId)
            mItems.Add(value)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return mItems(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class HostApplicationServices
        Private Sub New()
        End Sub

        ''' <summary>The drawing commands work on; the document manager sets it.</summary>
        Public Shared Property WorkingDatabase As Database
    End Class

    ''' <summary>
    ''' A drawing in memory. New() builds the default drawing: layer "0", text style "Standard",
    ''' block "*Model_Space" with layout "Model", and block "*Paper_Space" with layout "Layout1"
    ''' and its own paper viewport (Number 1: an ISO A3 sheet, 420 x 297, lower left at 0,0).
    ''' </summary>
    Public Class Database
        Friend Const SheetWidth As Double = 420
        Friend Const SheetHeight As Double = 297

        Private mNextHandle As Long = 1
        Private ReadOnly mLayoutIds As New List(Of ObjectId)

        Public Sub New()
            TransactionManager = New TransactionManager(Me)
            BlockTableId = AddObject(New BlockTable(), New ObjectId())
            LayerTableId = AddObject(New LayerTable(), New ObjectId())
            TextStyleTableId = AddObject(New TextStyleTable(), New ObjectId())
            Layers.Add(New LayerTableRecord() With {.Name = "0"})
            TextStyles.Add(New TextStyleTableRecord() With {.Name = "Standard"})
            AddLayout("Model", BlockTableRecord.ModelSpace)
            AddLayout("Layout1", BlockTableRecord.PaperSpace)
            CurrentLayoutName = "Model"
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property TextStyleTableId As ObjectId
        Public ReadOnly Property TransactionManager As TransactionManager
        Public Property LayerFilters As New Teigha.LayerManager.LayerFilterTree()

        ''' <summary>The active layout's name ("Model" for model space); LayoutManager sets it.</summary>
        Friend Property CurrentLayoutName As String

        Friend ReadOnly Property Blocks As BlockTable
            Get
                Return DirectCast(BlockTableId.mTarget, BlockTable)
            End Get
        End Property

        Friend ReadOnly Property Layers As LayerTable
            Get
                Return DirectCast(LayerTableId.mTarget, LayerTable)
            End Get
        End Property

        Friend ReadOnly Property TextStyles As TextStyleTable
            Get
                Return DirectCast(TextStyleTableId.mTarget, TextStyleTable)
            End Get
        End Property

        ''' <summary>Puts a new object into this drawing with the next handle and its owner.</summary>
        Friend Function AddObject(obj As DBObject, ownerId As ObjectId) As ObjectId
            If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
            If obj.mDatabase IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb: the object is in a drawing already.")
            obj.mDatabase = Me
            obj.mHandle = mNextHandle
            mNextHandle += 1
            obj.mOwnerId = ownerId
            obj.OnAddedToDatabase()
            Return New ObjectId(obj)
        End Function

        ''' <summary>The id of the record of that name in the table, or the null id.</summary>
        Friend Shared Function RecordId(table As SymbolTable, name As String) As ObjectId
            Dim record As SymbolTableRecord = table.Find(name)
            Return If(record Is Nothing, New ObjectId(), record.ObjectId)
        End Function

        ''' <summary>The layouts not erased, in the order they were made.</summary>
        Friend Function Layouts() As List(Of Layout)
            Return mLayoutIds.Where(Function(i) Not i.IsErased).Select(Function(i) DirectCast(i.mTarget, Layout)).ToList()
        End Function

        Friend Function FindLayout(name As String) As Layout
            Return Layouts().FirstOrDefault(Function(l) String.Equals(l.LayoutName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A layout with its own space block; a paper layout also gets its own paper
        ''' viewport (Number 1), the whole sheet.</summary>
        Friend Function AddLayout(name As String, blockName As String) As Layout
            Dim btr As New BlockTableRecord() With {.Name = blockName}
            Blocks.Add(btr)
            Dim lay As New Layout(name, btr.ObjectId)
            btr.mLayoutId = AddObject(lay, New ObjectId())
            mLayoutIds.Add(lay.ObjectId)
            If Not String.Equals(blockName, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) Then
                btr.AppendEntity(New Viewport() With {
                    .CenterPoint = New Point3d(SheetWidth / 2, SheetHeight / 2, 0), .Width = SheetWidth, .Height = SheetHeight,
                    .ViewCenter = New Point2d(SheetWidth / 2, SheetHeight / 2), .ViewHeight = SheetHeight, .On = True})
            End If
            Return lay
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly mDatabase As Database

        ''' <summary>The open transactions, the outermost first.</summary>
        Friend ReadOnly mOpen As New List(Of Transaction)

        Friend Sub New(db As Database)
            mDatabase = db
        End Sub

        ''' <summary>Nested in the innermost open transaction, if there is one.</summary>
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(mDatabase, Me)
            mOpen.Add(tr)
            Return tr
        End Function
    End Class

    ''' <summary>Opens the stored objects; changes apply at once. Dispose without Commit puts back
    ''' the objects opened ForWrite through it, nested commits included.</summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly mDatabase As Database
        Private ReadOnly mManager As TransactionManager

        ''' <summary>Each object's fields as they were when first opened ForWrite through this.</summary>
        Private ReadOnly mNotes As New Dictionary(Of DBObject, Object())

        Friend Sub New(db As Database, manager As TransactionManager)
            mDatabase = db
            mManager = manager
        End Sub

        ''' <summary>The stored object; throws for a null, unknown or erased id.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        ''' <summary>The stored object; an erased one only when openErased is True.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Dim obj As DBObject = Open(id, openErased)
            If mode = OpenMode.ForWrite AndAlso Not mNotes.ContainsKey(obj) Then mNotes.Add(obj, obj.SaveState())
            Return obj
        End Function

        Friend Shared Function Open(id As ObjectId, openErased As Boolean) As DBObject
            If id.IsNull Then Throw New ArgumentException("eNullObjectId: the object id is null.", NameOf(id))
            If Not id.IsValid Then Throw New InvalidOperationException("eUnknownHandle: the object is in no drawing.")
            If id.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased: object " & id.ToString() & " was erased.")
            Return id.mTarget
        End Function

        ''' <summary>With add True an object in no drawing joins this one (with no owner); one
        ''' appended already stays as it is.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If obj Is Nothing Then Throw New ArgumentNullException(NameOf(obj))
            If add AndAlso obj.Database Is Nothing Then mDatabase.AddObject(obj, New ObjectId())
        End Sub

        ''' <summary>Ends the transaction; its notes go to the enclosing one.</summary>
        Public Sub Commit()
            Dim index As Integer = mManager.mOpen.IndexOf(Me)
            If index > 0 Then
                Dim outer As Transaction = mManager.mOpen(index - 1)
                For Each note As KeyValuePair(Of DBObject, Object()) In mNotes
                    If Not outer.mNotes.ContainsKey(note.Key) Then outer.mNotes.Add(note.Key, note.Value)
                Next
            End If
            mNotes.Clear()
            mManager.mOpen.Remove(Me)
        End Sub

        ''' <summary>After Commit nothing more; else puts the noted objects back and ends.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each note As KeyValuePair(Of DBObject, Object()) In mNotes
                note.Key.RestoreState(note.Value)
            Next
            mNotes.Clear()
            mManager.mOpen.Remove(Me)
        End Sub
    End Class

    Public MustInherit Class DBObject
        Inherits Teigha.GraphicsInterface.Drawable

        Friend mDatabase As Database
        Friend mHandle As Long
        Friend mOwnerId As ObjectId
        Friend mErased As Boolean

        Protected Sub New()
        End Sub

        ''' <summary>The null id while the object is in no drawing.</summary>
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(mDatabase Is Nothing, New ObjectId(), New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mHandle)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return mOwnerId
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDatabase
            End Get
        End Property

        ''' <summary>Always False: there are no proxy objects here.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The COM view: a layout gives its BricscadDb.AcadLayout, others Nothing.</summary>
        Public Overridable ReadOnly Property AcadObject As Object
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>An independent copy of the same class, in no drawing.</summary>
        Public Overridable Function Clone() As Object
            Dim copy As DBObject = DirectCast(MemberwiseClone(), DBObject)
            copy.mDatabase = Nothing
            copy.mHandle = 0
            copy.mOwnerId = New ObjectId()
            copy.mErased = False
            copy.AfterClone()
            Return copy
        End Function

        ''' <summary>The values of this object's fields, lists copied (a transaction's note).</summary>
        Friend Function SaveState() As Object()
            Return StateFields().Select(Function(f) CopyList(f.GetValue(Me))).ToArray()
        End Function

        ''' <summary>Puts back the fields noted by SaveState.</summary>
        Friend Sub RestoreState(state As Object())
            Dim fields As List(Of Reflection.FieldInfo) = StateFields()
            For i As Integer = 0 To fields.Count - 1
                fields(i).SetValue(Me, CopyList(state(i)))
            Next
        End Sub

        Private Function StateFields() As List(Of Reflection.FieldInfo)
            Dim result As New List(Of Reflection.FieldInfo)
            Dim t As Type = Me.GetType()
            While t IsNot Nothing
                result.AddRange(t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return result
        End Function

        Private Shared Function CopyList(value As Object) As Object
            If TypeOf value Is IList AndAlso value.GetType().IsGenericType Then Return Activator.CreateInstance(value.GetType(), value)
            Return value
        End Function

        ''' <summary>Ids still refer to an erased object, but opening it throws.</summary>
        Public Sub [Erase]()
            If mDatabase Is Nothing Then Throw New InvalidOperationException("eNoDatabase: the object is in no drawing.")
            mErased = True
            OnErased()
        End Sub

        Friend Overridable Sub OnAddedToDatabase()
        End Sub

        Friend Overridable Sub OnErased()
        End Sub

        ''' <summary>Called on a fresh MemberwiseClone to copy mutable members.</summary>
        Friend Overridable Sub AfterClone()
        End Sub
    End Class

    ''' <summary>A table of named records; enumerates the ids of those not erased, in order.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable

        Private ReadOnly mRecords As New List(Of ObjectId)

        Friend Sub New()
        End Sub

        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        ''' <summary>Throws when there is no record of that name.</summary>
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim record As SymbolTableRecord = Find(name)
                If record Is Nothing Then Throw New ArgumentException("eKeyNotFound: no record '" & name & "'.", NameOf(name))
                Return record.ObjectId
            End Get
        End Property

        ''' <summary>Adds a new record whose name is not used in this table yet.</summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            If Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase: the table is in no drawing.")
            If Not Accepts(value) Then Throw New ArgumentException("eWrongObjectType: " & value.GetType().Name, NameOf(value))
            If String.IsNullOrEmpty(value.Name) Then Throw New ArgumentException("eInvalidInput: the record has no name.", NameOf(value))
            If Has(value.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & value.Name, NameOf(value))
            Dim newId As ObjectId = Database.AddObject(value, ObjectId)
            mRecords.Add(newId)
            Return newId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mRecords.Where(Function(r) Not r.IsErased).ToList().GetEnumerator()
        End Function

        Friend Function Find(name As String) As SymbolTableRecord
            Return mRecords.Where(Function(r) Not r.IsErased).Select(Function(r) DirectCast(r.mTarget, SymbolTableRecord)).
                FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend MustOverride Function Accepts(record As SymbolTableRecord) As Boolean

        Friend Overrides Sub AfterClone()
            Throw New NotSupportedException("The stand-in does not clone symbol tables.")
        End Sub
    End Class

    Public Class BlockTable
        Inherits SymbolTable

        Friend Sub New()
        End Sub

        Friend Overrides Function Accepts(record As SymbolTableRecord) As Boolean
            Return TypeOf record Is BlockTableRecord
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable

        Friend Sub New()
        End Sub

        Friend Overrides Function Accepts(record As SymbolTableRecord) As Boolean
            Return TypeOf record Is LayerTableRecord
        End Function
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable

        Friend Sub New()
        End Sub

        Friend Overrides Function Accepts(record As SymbolTableRecord) As Boolean
            Return TypeOf record Is TextStyleTableRecord
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private mName As String = ""

        ''' <summary>Unique within its table.</summary>
        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then Throw New ArgumentException("eInvalidInput: a record needs a name.", NameOf(value))
                Dim table As SymbolTable = TryCast(OwnerId.mTarget, SymbolTable)
                Dim other As SymbolTableRecord = If(table Is Nothing, Nothing, table.Find(value))
                If other IsNot Nothing AndAlso other IsNot Me Then Throw New ArgumentException("eDuplicateRecordName: " & value, NameOf(value))
                mName = value
            End Set
        End Property
    End Class

    ''' <summary>A block definition or a layout's space block; enumerates the ids of its entities
    ''' not erased, in the order they were appended.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Private mEntities As New List(Of ObjectId)
        Friend mLayoutId As ObjectId

        Public Sub New()
        End Sub

        ''' <summary>The insertion base point.</summary>
        Public Property Origin As Point3d
        Public Property Units As UnitsValue

        ''' <summary>A "*" name (e.g. "*U12") that is no layout's block.</summary>
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*", StringComparison.Ordinal) AndAlso Not IsLayout
            End Get
        End Property

        ''' <summary>A layout's space block (model space included).</summary>
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not mLayoutId.IsNull
            End Get
        End Property

        ''' <summary>Always False: there are no external references here.</summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Always False: there are no external references here.</summary>
        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The null id for a block definition.</summary>
        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return mLayoutId
            End Get
        End Property

        ''' <summary>Puts a new entity into this block, which must be in a drawing. A viewport on a
        ''' paper layout is numbered: the first 1 (the layout's own), later ones 2, 3, ...</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
            If Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase: the block is in no drawing.")
            Dim vp As Viewport = TryCast(entity, Viewport)
            Dim number As Integer = 0
            If vp IsNot Nothing AndAlso IsLayout AndAlso Not String.Equals(Name, ModelSpace, StringComparison.OrdinalIgnoreCase) Then
                number = 1 + Entities().OfType(Of Viewport)().Select(Function(v) v.Number).DefaultIfEmpty(0).Max()
            End If
            Dim newId As ObjectId = Database.AddObject(entity, ObjectId)
            mEntities.Add(newId)
            If vp IsNot Nothing Then vp.mNumber = number
            Return newId
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mEntities.Where(Function(e) Not e.IsErased).ToList().GetEnumerator()
        End Function

        Friend Function Entities() As List(Of Entity)
            Return mEntities.Where(Function(e) Not e.IsErased).Select(Function(e) DirectCast(e.mTarget, Entity)).ToList()
        End Function

        Friend Overrides Sub OnErased()
            For Each ent As Entity In Entities()
                ent.Erase()
            Next
        End Sub

        ''' <summary>A clone holds no entities and belongs to no layout.</summary>
        Friend Overrides Sub AfterClone()
            mEntities = New List(Of ObjectId)
            mLayoutId = New ObjectId()
        End Sub
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Public Property IsOff As Boolean
        Public Property IsFrozen As Boolean
        Public Property IsPlottable As Boolean = True
        Public Property Color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 7)
        Public Property LineWeight As LineWeight = Teigha.DatabaseServices.LineWeight.ByLineWeightDefault
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord

        ''' <summary>By default an SHX font (TypeFace "").</summary>
        Public Property Font As New Teigha.GraphicsInterface.FontDescriptor("", False, False, 0, 0)
    End Class

End Namespace

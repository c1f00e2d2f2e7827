' Stand-in for BricsCAD's .NET API (namespace Teigha.GraphicsInterface): a plain in-memory host,
' not BricsCAD itself. Only what the plug-in reads: the bounds of a drawable and a text style's font.
Namespace Teigha.GraphicsInterface

    ''' <summary>Anything that can be drawn. Database objects derive from it.</summary>
    Public MustInherit Class Drawable
        Implements IDisposable

        ''' <summary>The box around what would be drawn, or Nothing when there is none
        ''' (the default; entities give their geometric extents).</summary>
        Public Overridable ReadOnly Property Bounds As Nullable(Of Teigha.DatabaseServices.Extents3d)
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Nothing to release in memory: an object in a drawing stays there.</summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A text style's font. TypeFace is "" for SHX (non-TrueType) fonts. The character
    ''' set is taken by the constructor and not kept.</summary>
    Public Structure FontDescriptor
        Private ReadOnly mTypeFace As String
        Private ReadOnly mBold As Boolean
        Private ReadOnly mItalic As Boolean
        Private ReadOnly mPitchAndFamily As Integer

        Public Sub New(typeFace As String, bold As Boolean, italic As Boolean, characterSet As Integer, pitchAndFamily As Integer)
            mTypeFace = If(typeFace, "")
            mBold = bold
            mItalic = italic
            mPitchAndFamily = pitchAndFamily
        End Sub

        Public ReadOnly Property TypeFace As String
            Get
                Return If(mTypeFace, "")
            End Get
        End Property

        Public ReadOnly Property Bold As Boolean
            Get
                Return mBold
            End Get
        End Property

        Public ReadOnly Property Italic As Boolean
            Get
                Return mItalic
            End Get
        End Property

        Public ReadOnly Property PitchAndFamily As Integer
            Get
                Return mPitchAndFamily
            End Get
        End Property
    End Structure

End Namespace

' Stand-in for BricsCAD's .NET API (Teigha.LayerManager): a plain in-memory host, not BricsCAD itself.
' Layer filters are held as given (name and expression); nothing evaluates them here.

Namespace Teigha.LayerManager

    ''' <summary>A drawing's layer filters (Database.LayerFilters), under a root filter named "All".</summary>
    Public Class LayerFilterTree
        Private ReadOnly mRoot As LayerFilter

        Public Sub New()
            mRoot = New LayerFilter()
            mRoot.Name = "All"
        End Sub

        Public ReadOnly Property Root As LayerFilter
            Get
                Return mRoot
            End Get
        End Property
    End Class

    Public Class LayerFilter
        Private ReadOnly mNestedFilters As New LayerFilterCollection()

        Public Property Name As String = ""

        ''' <summary>e.g. NAME=="MN*" OR NAME=="MP*"</summary>
        Public Property FilterExpression As String = ""

        Public ReadOnly Property NestedFilters As LayerFilterCollection
            Get
                Return mNestedFilters
            End Get
        End Property
    End Class

    Public Class LayerFilterCollection
        Implements IEnumerable

        Private ReadOnly mItems As New List(Of LayerFilter)

        Friend Sub New()
        End Sub

        Public Sub Add(value As LayerFilter)
            mItems.Add(value)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

End Namespace

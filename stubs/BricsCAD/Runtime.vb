' Stand-in for BricsCAD's .NET API (Teigha.Runtime): a plain in-memory host, not BricsCAD itself.

Namespace Teigha.Runtime

    ''' <summary>Marks a method as the command the host calls when the user types GlobalName.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Private ReadOnly mGlobalName As String

        Public Sub New(globalName As String)
            mGlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
            Get
                Return mGlobalName
            End Get
        End Property
    End Class

End Namespace

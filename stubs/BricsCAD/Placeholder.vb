' Stand-in for BricsCAD's .NET API (placeholder, replaced by the real stand-in files).
Namespace Teigha.Runtime
    Public Class Placeholder
    End Class
End Namespace

Namespace RKVBase
''' <summary>
''' The import settings used while rating and exporting. Every property reads and writes
''' My.Settings directly, as DrareLinSettings does; DrareLinSettings.saveSettings writes them to
''' disk.
''' </summary>
Public Class RKVSettings

    ''' <summary>
    ''' Segment length used to turn arcs of lines and hatch outlines into points.
    ''' </summary>
    Public Property RKVImport_Hatch2OutlineSegDist As Double
        Get
            Return My.Settings.RKVImport_Hatch2OutlineSegDist
        End Get
        Set(ByVal value As Double)
            My.Settings.RKVImport_Hatch2OutlineSegDist = value
        End Set
    End Property

    ''' <summary>
    ''' Distance up to which the two ends of a line count as one point (the line is closed).
    ''' </summary>
    Public Property RKVImport_Tolerance As Double
        Get
            Return My.Settings.RKVImport_Tolerance
        End Get
        Set(ByVal value As Double)
            My.Settings.RKVImport_Tolerance = value
        End Set
    End Property

End Class
End Namespace

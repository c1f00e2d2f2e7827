Namespace RKVBase
''' <summary>
''' The export configuration, read from an XML file with XmlSerializer (hence the public
''' parameterless constructor and read/write properties).
''' </summary>
Public Class RKVConfigItem

    ''' <summary>
    ''' Template export: each point block name becomes its own theme.
    ''' </summary>
    Public Property isTemplateUebernahme As Boolean = False
    Public Property ExportDwfEnabled As Boolean = False
    ''' <summary>
    ''' A CTB file for the plotted layout copy, or "&lt;VONLAYOUT&gt;" to keep the layout's own; empty
    ''' for none.
    ''' </summary>
    Public Property ExportDwfCtb As String = ""
    ''' <summary>
    ''' The title block (and its layer; empty for any) that marks the layouts to export.
    ''' </summary>
    Public Property TitleBlockName As String = ""
    Public Property TitleBlockLayer As String = ""
    ''' <summary>
    ''' exportGeom options: plot a copy of each layout, and use only the first viewport.
    ''' </summary>
    Public Property CopyLayout As Boolean = False
    Public Property IgnoreMoreViewports As Boolean = False
    ''' <summary>
    ''' The trades to export.
    ''' </summary>
    Public Property Gewerke As List(Of RKVGewerkItem) = New List(Of RKVGewerkItem)

End Class
End Namespace

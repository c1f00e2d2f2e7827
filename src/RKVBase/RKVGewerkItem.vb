Namespace RKVBase
''' <summary>
''' One trade (Gewerk): which CAD layers belong to it and how it is written to the XML export.
''' Read from the configuration file with XmlSerializer (hence the public parameterless
''' constructor and read/write properties).
''' </summary>
Public Class RKVGewerkItem

    Public Property GewerkID As Integer = 0
    ''' <summary>
    ''' The theme the trade's objects are exported under.
    ''' </summary>
    Public Property GewerkUntergruppe As String = ""
    ''' <summary>
    ''' The CAD layers whose entities belong to the trade: comma-separated names with * wildcards,
    ''' e.g. "GAS_*,WASSER".
    ''' </summary>
    Public Property CadLayers As String = ""
    ''' <summary>
    ''' The trade is written to XML only when this is True (Nothing when the file leaves it out).
    ''' </summary>
    Public Property ExportXmlEnable As Nullable(Of Boolean)
    ''' <summary>
    ''' The export layer path, levels separated by ";", e.g. "Versorgung;Gas".
    ''' </summary>
    Public Property ExportXmlLayer As String = ""
    ''' <summary>
    ''' The export layer's colour as "r;g;b".
    ''' </summary>
    Public Property ExportXmlLayerColor As String = ""
    Public Property ExportXmlLayerAlpha As Integer = 255
    Public Property ExportXmlDrawOrder As Integer = 0
    Public Property ExportXmlShow As Boolean = True
    Public Property ExportXmlOutlineBold As Boolean = False
    ''' <summary>
    ''' The folder and file of the point symbol image; both empty (or the name "Kein Symbol")
    ''' exports the block geometry instead.
    ''' </summary>
    Public Property ExportXmlSymbPath As String = ""
    Public Property ExportXmlSymbName As String = ""
    ''' <summary>
    ''' Above 0: the symbol is scaled by this and sized by the block's scale factors. 0 or below:
    ''' the magnitude is the fixed symbol size.
    ''' </summary>
    Public Property ExportXmlSymbScale As Double = 1
    Public Property ExportXmlSymbAlignment As Integer = 0
    ''' <summary>
    ''' The symbol image's transparent colour as "r;g;b"; empty for none.
    ''' </summary>
    Public Property ExportXmlSymbTranspColor As String = ""

    ''' <summary>
    ''' The last level of the export layer path, with "_" and the GewerkID appended when asked.
    ''' Example: "Versorgung;Gas", GewerkID 3 gives "Gas" or "Gas_3".
    ''' </summary>
    Public Function getXMLLayerKey(ByVal includeGewerkID As Boolean) As String
        Dim ReturnValue As String = ""
        If ExportXmlLayer IsNot Nothing Then
            Dim layers() As String = ExportXmlLayer.Split(New Char() {";"c})
            ReturnValue = layers(layers.GetUpperBound(0))
        End If
        If includeGewerkID Then ReturnValue &= "_" & GewerkID.ToString
        Return ReturnValue
    End Function

End Class
End Namespace

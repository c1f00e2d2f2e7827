' Exposes the application's persisted export configuration as shared properties, each of which
' reads or writes one My.Settings value directly, so a change is visible at once but persists only
' after saveSettings runs. The attributes drive a property grid: DisplayName, Description and
' Category supply German labels and grouping, Browsable(False) hides an entry from the grid while
' leaving it usable from code, and the nested converter shows boolean flags as Ja/Nein.
' checkSettings validates the two DWF print settings by comparing the error-message ID before and
' after the checks.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization

Namespace RKV
Public Class DrareLinSettings

    ''' <summary>
    ''' Hidden from the property grid by Browsable(False), so this flag can only be changed from
    ''' code or by editing the stored settings.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("aktiviert")>
    <Description("Exportieren der FM-Daten nach MapGuide-SDF")>
    <Category("Export MapGuideSDF")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_AsMapGuide As Boolean
        Get
            Return My.Settings.ExportAsMapGuide
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportAsMapGuide = value
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("aktiviert")>
    <Description("Exportieren der FM-Daten nach RkvView-XML")>
    <Category("Export RKVViewXML")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_AsXml As Boolean
        Get
            Return My.Settings.ExportAsXml
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportAsXml = value
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("aktiviert")>
    <Description("Exportieren der FM-Daten nach RkvView-IFC")>
    <Category("Export RKVViewIFC")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_AsIFC As Boolean
        Get
            Return My.Settings.ExportAsIFC
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportAsIFC = value
        End Set
    End Property

    ''' <summary>
    ''' No TypeConverter is attached, so the grid edits this path as plain text and the value is
    ''' stored without any check that the file exists.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("Vorlage IFC-Pfad")>
    <Description("Vorlage IFC-Pfad")>
    <Category("Export RKVViewIFC")>
    Public Shared Property RKVConfImport_IFCTemplate As String
        Get
            Return My.Settings.ImportIFCTemplate
        End Get
        Set(ByVal value As String)
            My.Settings.ImportIFCTemplate = value
        End Set
    End Property

    ''' <summary>
    ''' Browsable(True) puts this flag in the grid under "Export XML", where the nested converter
    ''' shows it as Ja or Nein.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Export komprimiert")>
    <Description("XML-Daten komprimiert ausgeben")>
    <Category("Export XML")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_XmlCompressed As Boolean
        Get
            Return My.Settings.ExportXmlCompressed
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportXmlCompressed = value
        End Set
    End Property

    ''' <summary>
    ''' When False, the description says the output is ASCII, so this single flag selects between
    ''' the two encodings.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Export binär")>
    <Description("XML-Daten binär ausgeben (wenn deaktiviert, dann Ausgabe ASCII)")>
    <Category("Export XML")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_XmlBinary As Boolean
        Get
            Return My.Settings.ExportXmlBinary
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportXmlBinary = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Export SQL Datei")>
    <Description("SQL Datei schreiben")>
    <Category("Export XML")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_WriteSQLFile As Boolean
        Get
            Return My.Settings.ExportSQLFile
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportSQLFile = value
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("aktiviert")>
    <Description("Exportieren der FM-Daten nach DWF")>
    <Category("Export DWF")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_AsDwf As Boolean
        Get
            Return My.Settings.ExportAsDwf
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportAsDwf = value
        End Set
    End Property

    ''' <summary>
    ''' checkSettings reports an error when this value is empty or only whitespace.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Drucker")>
    <Description("Druckername für Dwf-Export")>
    <Category("Export DWF")>
    Public Shared Property RKVConfExport_DwfPrinter As String
        Get
            Return My.Settings.ExportDwf_Printer
        End Get
        Set(ByVal value As String)
            My.Settings.ExportDwf_Printer = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Layer 0 ausschalten")>
    <Description("Soll der Layer 0 beim drucken ausgeschaltet werden")>
    <Category("Export DWF")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVConfExport_TurnOffLayerNull As Boolean
        Get
            Return My.Settings.TurnOffLayer0
        End Get
        Set(ByVal value As Boolean)
            My.Settings.TurnOffLayer0 = value
        End Set
    End Property

    ''' <summary>
    ''' Like the printer name, checkSettings rejects an empty or whitespace-only page format.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Seitenformat")>
    <Description("Seitenformat für Dwf-Export")>
    <Category("Export DWF")>
    Public Shared Property RKVConfExport_DwfPageFormat As String
        Get
            Return My.Settings.ExportDwf_PageFormat
        End Get
        Set(ByVal value As String)
            My.Settings.ExportDwf_PageFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid like the MapGuide export flag, so the directory is kept in the settings
    ''' but cannot be edited through the grid.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("MapGuide-AusgabeVerzeichnis")>
    <Description("Verzeichnis für MapGuide-Dateien")>
    <Category("Export Verzeichnisse")>
    Public Shared Property RKVConfExport_MapGuide_OutputDirectory As String
        Get
            Return My.Settings.ExportMapGuide_OutputDirectory
        End Get
        Set(ByVal value As String)
            My.Settings.ExportMapGuide_OutputDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Together with the DWG root directory and the output directory below, this setting belongs to
    ''' the group that determines where exported DWF and XML files are written.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("DWF/XML-SubAusgabeVerzeichnis")>
    <Description("Unterverzeichnis für Dwf- und Xml-Dateien(für Cfg über Block)")>
    <Category("Export Verzeichnisse")>
    Public Shared Property RKVConfExport_DwfXml_OutputDirectorySub As String
        Get
            Return My.Settings.ExportDwfXml_OutputDirectorySub
        End Get
        Set(ByVal value As String)
            My.Settings.ExportDwfXml_OutputDirectorySub = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("DWG-Rootverzeichnis")>
    <Description("Verzeichnis von dem aus der Pfad für die Exportdateien berechnet wird")>
    <Category("Export Verzeichnisse")>
    Public Shared Property RKVConfExport_DwfXml_OutputDirectoryDWGRootDirectory As String
        Get
            Return My.Settings.ExportDwfXml_DWGRootFolder
        End Get
        Set(ByVal value As String)
            My.Settings.ExportDwfXml_DWGRootFolder = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("DWF/XML-AusgabeVerzeichnis")>
    <Description("Verzeichnis für Dwf- und Xml-Dateien")>
    <Category("Export Verzeichnisse")>
    Public Shared Property RKVConfExport_DwfXml_OutputDirectory As String
        Get
            Return My.Settings.ExportDwfXml_OutputDirectory
        End Get
        Set(ByVal value As String)
            My.Settings.ExportDwfXml_OutputDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' When True, the description says the output directory is asked for on every transfer instead
    ''' of reusing the stored directory.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("DWF/XML-AusgabeVerzeichnis abfragen")>
    <Description("Verzeichnis für Dwf- und Xml-Dateien wird bei jeder Übernahme abgefragt")>
    <Category("Export Verzeichnisse")>
    Public Shared Property RKVConfExport_DwfXml_OutputDirectory_Ask As Boolean
        Get
            Return My.Settings.ExportDwfXml_OutputDirectory_DoAsk
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportDwfXml_OutputDirectory_DoAsk = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("DateiNamen_incl_GewerkID")>
    <Description("bestimmt, ob bei XML-Ausgabe der ID-Wert des Gewerks uebergeben werden soll")>
    <Category("Export RKVViewXML")>
    Public Shared Property RKVConfExport_XmlIncludesGewerkID As Boolean
        Get
            Return My.Settings.ExportFileNameIncludesGewerkID
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportFileNameIncludesGewerkID = value
        End Set
    End Property

    ''' <summary>
    ''' With no Browsable attribute this entry uses the grid's default and is shown, like the
    ''' single-document flag below.
    ''' </summary>
    <DisplayName("Export nach neuer Struktur(2015)")>
    <Description("Soll nach neuer Struktur exportiert werden??")>
    <Category("Export XML")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVImport_ExportMode2015 As Boolean
        Get
            Return My.Settings.ExportMode2015
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportMode2015 = value
        End Set
    End Property

    <DisplayName("Export als Einzeldokument")>
    <Description("Soll als einzelnes Dokument exportiert werden?")>
    <Category("Export XML")>
    <TypeConverter(GetType(TORTERIOTypeConv_Boolean))>
    Public Shared Property RKVImport_ExportSingleDocument As Boolean
        Get
            Return My.Settings.ExportSingleDocument
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ExportSingleDocument = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as UShort, so the grid accepts only whole numbers from 0 to 65535; RKVPlot.Plot reads
    ''' the same setting for the DWF export's MaxRasterResolution.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("MaxRasterResolution")>
    <Description("Auflösung für Rasterimages in BricsCAD")>
    <Category("Export DWF")>
    Public Shared Property RKVConfExport_BricsMaxRasterResolution As UShort
        Get
            Return My.Settings.BricsMaxRasterResolution
        End Get
        Set(ByVal value As UShort)
            My.Settings.BricsMaxRasterResolution = value
        End Set
    End Property

    ''' <summary>
    ''' Writes every current My.Settings value to storage; without this call, setter changes last
    ''' only for the running session.
    ''' </summary>
    Public Shared Sub saveSettings()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Returns True when both DWF print settings are filled in; for each empty one it logs a Fehler
    ''' message so the user sees which one is missing.
    ''' </summary>
    Public Shared Function checkSettings() As Boolean
        ' Reads the ID of the last error message before the checks so the result depends only on
        ' messages added by this method.
        Dim lastID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
        ' Each check that fails adds one Fehler message naming the missing setting and this method
        ' as the source.
        If RKVConfExport_DwfPrinter.Trim().Length = 0 Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Kein Dwf-Printer in den Exporteinstellungen gewählt", "TORTERIO.RKV.DrareLinSettings.checkSettings", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        If RKVConfExport_DwfPageFormat.Trim().Length = 0 Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Kein Dwf-Printer-Papierformat in den Exporteinstellungen gewählt", "TORTERIO.RKV.DrareLinSettings.checkSettings", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        ' Example: printer set, page format empty gives one new Fehler message, so the ID read now
        ' differs from lastID and the result is False; with both values set no message is added
        ' and the result is True.
        Return lastID = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Fehler)
    End Function

    ''' <summary>
    ''' Shows boolean settings as the German words Ja and Nein in the grid and converts the user's
    ''' text back into a Boolean.
    ''' </summary>
    Private Class TORTERIOTypeConv_Boolean
        Inherits BooleanConverter

        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
            ' The comparison ignores case, so "ja" and "JA" give True, and any other text,
            ' including "Nein" or an empty string, gives False.
            Return value.ToString().ToUpper() = "JA"
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            ' Ignores culture and destinationType and always returns "Ja" for True and "Nein" for
            ' False.
            Return IIf(CBool(value), "Ja", "Nein").ToString()
        End Function
    End Class

End Class
End Namespace

Option Strict On
Option Explicit On


Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportAsMapGuide() As Boolean
            Get
                Return CType(Me("ExportAsMapGuide"),Boolean)
            End Get
            Set
                Me("ExportAsMapGuide") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExportAsXml() As Boolean
            Get
                Return CType(Me("ExportAsXml"),Boolean)
            End Get
            Set
                Me("ExportAsXml") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportAsIFC() As Boolean
            Get
                Return CType(Me("ExportAsIFC"),Boolean)
            End Get
            Set
                Me("ExportAsIFC") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExportAsDwf() As Boolean
            Get
                Return CType(Me("ExportAsDwf"),Boolean)
            End Get
            Set
                Me("ExportAsDwf") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ImportIFCTemplate() As String
            Get
                Return CType(Me("ImportIFCTemplate"),String)
            End Get
            Set
                Me("ImportIFCTemplate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportXmlCompressed() As Boolean
            Get
                Return CType(Me("ExportXmlCompressed"),Boolean)
            End Get
            Set
                Me("ExportXmlCompressed") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportXmlBinary() As Boolean
            Get
                Return CType(Me("ExportXmlBinary"),Boolean)
            End Get
            Set
                Me("ExportXmlBinary") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportSQLFile() As Boolean
            Get
                Return CType(Me("ExportSQLFile"),Boolean)
            End Get
            Set
                Me("ExportSQLFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("DWF6 ePlot.pc3")>  _
        Public Property ExportDwf_Printer() As String
            Get
                Return CType(Me("ExportDwf_Printer"),String)
            End Get
            Set
                Me("ExportDwf_Printer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property TurnOffLayer0() As Boolean
            Get
                Return CType(Me("TurnOffLayer0"),Boolean)
            End Get
            Set
                Me("TurnOffLayer0") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("ISO_A3_(420.00_x_297.00_MM)")>  _
        Public Property ExportDwf_PageFormat() As String
            Get
                Return CType(Me("ExportDwf_PageFormat"),String)
            End Get
            Set
                Me("ExportDwf_PageFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ExportMapGuide_OutputDirectory() As String
            Get
                Return CType(Me("ExportMapGuide_OutputDirectory"),String)
            End Get
            Set
                Me("ExportMapGuide_OutputDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ExportDwfXml_OutputDirectorySub() As String
            Get
                Return CType(Me("ExportDwfXml_OutputDirectorySub"),String)
            End Get
            Set
                Me("ExportDwfXml_OutputDirectorySub") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public Property ExportDwfXml_DWGRootFolder() As String
            Get
                Return CType(Me("ExportDwfXml_DWGRootFolder"),String)
            End Get
            Set
                Me("ExportDwfXml_DWGRootFolder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("RKVExport")>  _
        Public Property ExportDwfXml_OutputDirectory() As String
            Get
                Return CType(Me("ExportDwfXml_OutputDirectory"),String)
            End Get
            Set
                Me("ExportDwfXml_OutputDirectory") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportDwfXml_OutputDirectory_DoAsk() As Boolean
            Get
                Return CType(Me("ExportDwfXml_OutputDirectory_DoAsk"),Boolean)
            End Get
            Set
                Me("ExportDwfXml_OutputDirectory_DoAsk") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportFileNameIncludesGewerkID() As Boolean
            Get
                Return CType(Me("ExportFileNameIncludesGewerkID"),Boolean)
            End Get
            Set
                Me("ExportFileNameIncludesGewerkID") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ExportMode2015() As Boolean
            Get
                Return CType(Me("ExportMode2015"),Boolean)
            End Get
            Set
                Me("ExportMode2015") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property ExportSingleDocument() As Boolean
            Get
                Return CType(Me("ExportSingleDocument"),Boolean)
            End Get
            Set
                Me("ExportSingleDocument") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("300")>  _
        Public Property BricsMaxRasterResolution() As UShort
            Get
                Return CType(Me("BricsMaxRasterResolution"),UShort)
            End Get
            Set
                Me("BricsMaxRasterResolution") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("5")>  _
        Public Property RKVImport_Hatch2OutlineSegDist() As Double
            Get
                Return CType(Me("RKVImport_Hatch2OutlineSegDist"),Double)
            End Get
            Set
                Me("RKVImport_Hatch2OutlineSegDist") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.001")>  _
        Public Property RKVImport_Tolerance() As Double
            Get
                Return CType(Me("RKVImport_Tolerance"),Double)
            End Get
            Set
                Me("RKVImport_Tolerance") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("RKVConfig.xml")>  _
        Public Property RKVConfigFile() As String
            Get
                Return CType(Me("RKVConfigFile"),String)
            End Get
            Set
                Me("RKVConfigFile") = value
            End Set
        End Property

    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.TORTERIO.My.MySettings
            Get
                Return Global.TORTERIO.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace

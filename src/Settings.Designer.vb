Option Strict On
Option Explicit On


<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.3.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Friend NotInheritable Class Settings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As Settings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New Settings()),Settings)
    
    Public Shared ReadOnly Property [Default]() As Settings
        Get
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\OOCBasics;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_OOE_FLWI;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_OOE_MagLinz;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_NOE;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_BGLD;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_ALLG;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_ALLG_USER;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_OOE_OEEK;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_STMK_DLK;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GM_ALL_STKT;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\OOCKarten;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\OOCPlants;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_SALZ_FLWI;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_STMK_DLKGRAZ;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_STMK_FLWI;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\OOCMappenBlatt;<TORTERIOAcadAppsPath>\Symbols\TORTERIOOoC\GV_D_PlanzV90")>  _
    Public Property OOCSymbolDirNames() As String
        Get
            Return CType(Me("OOCSymbolDirNames"),String)
        End Get
        Set
            Me("OOCSymbolDirNames") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<TORTERIOAcadAppsPath>\TORTERIOOoC\ConfigDB\OOC_Config_RpOOE.sqlite")>  _
    Public Property OOCConfigDatabaseName() As String
        Get
            Return CType(Me("OOCConfigDatabaseName"),String)
        End Get
        Set
            Me("OOCConfigDatabaseName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<TORTERIOAcadAppsPath>\TORTERIOOoC\ConfigDB\OOCConfigMeta.sqlite")>  _
    Public Property OOCConfigMetaDatabaseName() As String
        Get
            Return CType(Me("OOCConfigMetaDatabaseName"),String)
        End Get
        Set
            Me("OOCConfigMetaDatabaseName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\WORK\TORTERIOAcadAppsBaseNET\TORTERIOOoC")>  _
    Public Property TORTERIOAcadAppsPath() As String
        Get
            Return CType(Me("TORTERIOAcadAppsPath"),String)
        End Get
        Set
            Me("TORTERIOAcadAppsPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_XX_XX_HELP")>  _
    Public Property TempLayer_Name() As String
        Get
            Return CType(Me("TempLayer_Name"),String)
        End Get
        Set
            Me("TempLayer_Name") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("6")>  _
    Public Property TempLayer_Color() As Short
        Get
            Return CType(Me("TempLayer_Color"),Short)
        End Get
        Set
            Me("TempLayer_Color") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property CadGeom_Delete() As Boolean
        Get
            Return CType(Me("CadGeom_Delete"),Boolean)
        End Get
        Set
            Me("CadGeom_Delete") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_XX_XX_CLN1")>  _
    Public Property GeomClean_Layer1() As String
        Get
            Return CType(Me("GeomClean_Layer1"),String)
        End Get
        Set
            Me("GeomClean_Layer1") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0.001")>  _
    Public Property GeomClean_Tolerance() As Double
        Get
            Return CType(Me("GeomClean_Tolerance"),Double)
        End Get
        Set
            Me("GeomClean_Tolerance") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_XX_XX_CLN2")>  _
    Public Property GeomClean_Layer2() As String
        Get
            Return CType(Me("GeomClean_Layer2"),String)
        End Get
        Set
            Me("GeomClean_Layer2") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_XX_XX_CLN3")>  _
    Public Property GeomClean_Layer3() As String
        Get
            Return CType(Me("GeomClean_Layer3"),String)
        End Get
        Set
            Me("GeomClean_Layer3") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCTemp01")>  _
    Public Property GeomClean_TopoName() As String
        Get
            Return CType(Me("GeomClean_TopoName"),String)
        End Get
        Set
            Me("GeomClean_TopoName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCSelect_IncludeEmptyGeom() As Boolean
        Get
            Return CType(Me("OOCSelect_IncludeEmptyGeom"),Boolean)
        End Get
        Set
            Me("OOCSelect_IncludeEmptyGeom") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCAssignConfigFile() As String
        Get
            Return CType(Me("OOCAssignConfigFile"),String)
        End Get
        Set
            Me("OOCAssignConfigFile") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_MBNRY")>  _
    Public Property OOCMBPlotAtt_MappenblattnummerY() As String
        Get
            Return CType(Me("OOCMBPlotAtt_MappenblattnummerY"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_MappenblattnummerY") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_PLTPC3")>  _
    Public Property OOCMBPlotAtt_PC3() As String
        Get
            Return CType(Me("OOCMBPlotAtt_PC3"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_PC3") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_PLTCTB")>  _
    Public Property OOCMBPlotAtt_CTB() As String
        Get
            Return CType(Me("OOCMBPlotAtt_CTB"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_CTB") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_PAGEFORMAT")>  _
    Public Property OOCMBPlotAtt_PaperFormatName() As String
        Get
            Return CType(Me("OOCMBPlotAtt_PaperFormatName"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_PaperFormatName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_LAYERNOPLOT")>  _
    Public Property OOCMBPlotAtt_LayerNoPlot() As String
        Get
            Return CType(Me("OOCMBPlotAtt_LayerNoPlot"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_LayerNoPlot") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_LAYOUTTEMPLATEDWG")>  _
    Public Property OOCMBPlotAtt_LayoutTemplateDwg() As String
        Get
            Return CType(Me("OOCMBPlotAtt_LayoutTemplateDwg"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_LayoutTemplateDwg") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_LAYOUTNAME")>  _
    Public Property OOCMBPlotAtt_LayoutName() As String
        Get
            Return CType(Me("OOCMBPlotAtt_LayoutName"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_LayoutName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCMBPlot_TiffErrCorrectionOn() As Boolean
        Get
            Return CType(Me("OOCMBPlot_TiffErrCorrectionOn"),Boolean)
        End Get
        Set
            Me("OOCMBPlot_TiffErrCorrectionOn") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
    Public Property GeomClean_MaxPassCount() As Integer
        Get
            Return CType(Me("GeomClean_MaxPassCount"),Integer)
        End Get
        Set
            Me("GeomClean_MaxPassCount") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowIslandObjectsInTree() As Boolean
        Get
            Return CType(Me("ShowIslandObjectsInTree"),Boolean)
        End Get
        Set
            Me("ShowIslandObjectsInTree") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property GeomClean_TopoIgnoreIncompleteAreas() As Boolean
        Get
            Return CType(Me("GeomClean_TopoIgnoreIncompleteAreas"),Boolean)
        End Get
        Set
            Me("GeomClean_TopoIgnoreIncompleteAreas") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property GeomAdd_AutoSetAnno() As Boolean
        Get
            Return CType(Me("GeomAdd_AutoSetAnno"),Boolean)
        End Get
        Set
            Me("GeomAdd_AutoSetAnno") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCAttReq() As Boolean
        Get
            Return CType(Me("OOCAttReq"),Boolean)
        End Get
        Set
            Me("OOCAttReq") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("OOCPLOT_MBNRX")>  _
    Public Property OOCMBPlotAtt_MappenblattnummerX() As String
        Get
            Return CType(Me("OOCMBPlotAtt_MappenblattnummerX"),String)
        End Get
        Set
            Me("OOCMBPlotAtt_MappenblattnummerX") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property OOCMBPlot_DrawPlineInOverview() As Boolean
        Get
            Return CType(Me("OOCMBPlot_DrawPlineInOverview"),Boolean)
        End Get
        Set
            Me("OOCMBPlot_DrawPlineInOverview") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCMBPlot_DrawHatchInOverview() As Boolean
        Get
            Return CType(Me("OOCMBPlot_DrawHatchInOverview"),Boolean)
        End Get
        Set
            Me("OOCMBPlot_DrawHatchInOverview") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_RA_AL_VIEW_G_LP")>  _
    Public Property OOCMBPlot_DrawPlineLayerName() As String
        Get
            Return CType(Me("OOCMBPlot_DrawPlineLayerName"),String)
        End Get
        Set
            Me("OOCMBPlot_DrawPlineLayerName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_RA_AL_VIEW_F_LP")>  _
    Public Property OOCMBPlot_DrawHatchLayerName() As String
        Get
            Return CType(Me("OOCMBPlot_DrawHatchLayerName"),String)
        End Get
        Set
            Me("OOCMBPlot_DrawHatchLayerName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property OOCExchange_ExportDissolvePolygons() As Boolean
        Get
            Return CType(Me("OOCExchange_ExportDissolvePolygons"),Boolean)
        End Get
        Set
            Me("OOCExchange_ExportDissolvePolygons") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
    Public Property AreaBal_Factor() As Double
        Get
            Return CType(Me("AreaBal_Factor"),Double)
        End Get
        Set
            Me("AreaBal_Factor") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute(",")>  _
    Public Property AreaBal_DecChar() As String
        Get
            Return CType(Me("AreaBal_DecChar"),String)
        End Get
        Set
            Me("AreaBal_DecChar") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
    Public Property AreaBal_DecPlaces() As Integer
        Get
            Return CType(Me("AreaBal_DecPlaces"),Integer)
        End Get
        Set
            Me("AreaBal_DecPlaces") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property AreaBal_Prefix() As String
        Get
            Return CType(Me("AreaBal_Prefix"),String)
        End Get
        Set
            Me("AreaBal_Prefix") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("m²")>  _
    Public Property AreaBal_Suffix() As String
        Get
            Return CType(Me("AreaBal_Suffix"),String)
        End Get
        Set
            Me("AreaBal_Suffix") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("P_XX_XX_AUDI")>  _
    Public Property GeomAudit_LayerName() As String
        Get
            Return CType(Me("GeomAudit_LayerName"),String)
        End Get
        Set
            Me("GeomAudit_LayerName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property OOCDissolve_AskForExcludes() As Boolean
        Get
            Return CType(Me("OOCDissolve_AskForExcludes"),Boolean)
        End Get
        Set
            Me("OOCDissolve_AskForExcludes") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<DwgDir>")>  _
    Public Property OOCMBPlot_TiffOutDir() As String
        Get
            Return CType(Me("OOCMBPlot_TiffOutDir"),String)
        End Get
        Set
            Me("OOCMBPlot_TiffOutDir") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCScalesToShowDefault() As String
        Get
            Return CType(Me("OOCScalesToShowDefault"),String)
        End Get
        Set
            Me("OOCScalesToShowDefault") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCLineTypeScale_RecalcByScale() As Boolean
        Get
            Return CType(Me("OOCLineTypeScale_RecalcByScale"),Boolean)
        End Get
        Set
            Me("OOCLineTypeScale_RecalcByScale") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCDissolve_IncludeNoWid() As Boolean
        Get
            Return CType(Me("OOCDissolve_IncludeNoWid"),Boolean)
        End Get
        Set
            Me("OOCDissolve_IncludeNoWid") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCAttReq_IfOnlyGlobalAtts() As Boolean
        Get
            Return CType(Me("OOCAttReq_IfOnlyGlobalAtts"),Boolean)
        End Get
        Set
            Me("OOCAttReq_IfOnlyGlobalAtts") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ShowFullTree() As Boolean
        Get
            Return CType(Me("ShowFullTree"),Boolean)
        End Get
        Set
            Me("ShowFullTree") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\")>  _
    Public Property OOCConfigDirectory_XmlExport() As String
        Get
            Return CType(Me("OOCConfigDirectory_XmlExport"),String)
        End Get
        Set
            Me("OOCConfigDirectory_XmlExport") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("$_____$CheckIgnore")>  _
    Public Property GeomAudit_CheckIgnoreSuffixLayerName() As String
        Get
            Return CType(Me("GeomAudit_CheckIgnoreSuffixLayerName"),String)
        End Get
        Set
            Me("GeomAudit_CheckIgnoreSuffixLayerName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("2")>  _
    Public Property OOCExchange_ExportType() As Integer
        Get
            Return CType(Me("OOCExchange_ExportType"),Integer)
        End Get
        Set
            Me("OOCExchange_ExportType") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property OOCExchange_SHPImportEvalMode() As Integer
        Get
            Return CType(Me("OOCExchange_SHPImportEvalMode"),Integer)
        End Get
        Set
            Me("OOCExchange_SHPImportEvalMode") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCExchange_ExportTemplateFullFileName() As String
        Get
            Return CType(Me("OOCExchange_ExportTemplateFullFileName"),String)
        End Get
        Set
            Me("OOCExchange_ExportTemplateFullFileName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCExchange_ExportTrimPolygons() As Boolean
        Get
            Return CType(Me("OOCExchange_ExportTrimPolygons"),Boolean)
        End Get
        Set
            Me("OOCExchange_ExportTrimPolygons") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property OOCExchange_ExportTrimLines() As Boolean
        Get
            Return CType(Me("OOCExchange_ExportTrimLines"),Boolean)
        End Get
        Set
            Me("OOCExchange_ExportTrimLines") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCExchange_ExportTrimPoints() As Boolean
        Get
            Return CType(Me("OOCExchange_ExportTrimPoints"),Boolean)
        End Get
        Set
            Me("OOCExchange_ExportTrimPoints") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property OOCExportPrimitiv_ScaleFilter() As Integer
        Get
            Return CType(Me("OOCExportPrimitiv_ScaleFilter"),Integer)
        End Get
        Set
            Me("OOCExportPrimitiv_ScaleFilter") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property ShowToolTips() As Boolean
        Get
            Return CType(Me("ShowToolTips"),Boolean)
        End Get
        Set
            Me("ShowToolTips") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property OOCOffsetGapType() As Integer
        Get
            Return CType(Me("OOCOffsetGapType"),Integer)
        End Get
        Set
            Me("OOCOffsetGapType") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("C:\TEMP")>  _
    Public Property mehrGeschossToLayout_DestDirName() As String
        Get
            Return CType(Me("mehrGeschossToLayout_DestDirName"),String)
        End Get
        Set
            Me("mehrGeschossToLayout_DestDirName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("FWP_mehrGeschWid_")>  _
    Public Property mehrGeschossToLayout_DestFileNamePrefix() As String
        Get
            Return CType(Me("mehrGeschossToLayout_DestFileNamePrefix"),String)
        End Get
        Set
            Me("mehrGeschossToLayout_DestFileNamePrefix") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("SK_GeschossBlatt")>  _
    Public Property mehrGeschossToLayout_TemplateBlockName_GeschossBlatt() As String
        Get
            Return CType(Me("mehrGeschossToLayout_TemplateBlockName_GeschossBlatt"),String)
        End Get
        Set
            Me("mehrGeschossToLayout_TemplateBlockName_GeschossBlatt") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property mehrGeschossToLayout_TemplateFile() As String
        Get
            Return CType(Me("mehrGeschossToLayout_TemplateFile"),String)
        End Get
        Set
            Me("mehrGeschossToLayout_TemplateFile") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Anhang 4")>  _
    Public Property mehrGeschossToLayout_TemplateLayout() As String
        Get
            Return CType(Me("mehrGeschossToLayout_TemplateLayout"),String)
        End Get
        Set
            Me("mehrGeschossToLayout_TemplateLayout") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCPlotByBlock_BlockName() As String
        Get
            Return CType(Me("OOCPlotByBlock_BlockName"),String)
        End Get
        Set
            Me("OOCPlotByBlock_BlockName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCPlotByBlock_LayoutName() As String
        Get
            Return CType(Me("OOCPlotByBlock_LayoutName"),String)
        End Get
        Set
            Me("OOCPlotByBlock_LayoutName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCPlotByBlock_BlockAttributeSchachtID() As String
        Get
            Return CType(Me("OOCPlotByBlock_BlockAttributeSchachtID"),String)
        End Get
        Set
            Me("OOCPlotByBlock_BlockAttributeSchachtID") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0.2")>  _
    Public Property OOCArcSegmentation_DGM_ChordHeight() As Double
        Get
            Return CType(Me("OOCArcSegmentation_DGM_ChordHeight"),Double)
        End Get
        Set
            Me("OOCArcSegmentation_DGM_ChordHeight") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("600, 380")>  _
    Public Property OOCAttForm_Size() As Global.System.Drawing.Size
        Get
            Return CType(Me("OOCAttForm_Size"),Global.System.Drawing.Size)
        End Get
        Set
            Me("OOCAttForm_Size") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("50")>  _
    Public Property OOCAttForm_SplitterPosPercent() As Integer
        Get
            Return CType(Me("OOCAttForm_SplitterPosPercent"),Integer)
        End Get
        Set
            Me("OOCAttForm_SplitterPosPercent") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
    Public Property OOCMBPlot_TiffOutVersion() As Integer
        Get
            Return CType(Me("OOCMBPlot_TiffOutVersion"),Integer)
        End Get
        Set
            Me("OOCMBPlot_TiffOutVersion") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("8")>  _
    Public Property GeomBufferDist() As Double
        Get
            Return CType(Me("GeomBufferDist"),Double)
        End Get
        Set
            Me("GeomBufferDist") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property OOCLegendBlock_OffsetX() As Double
        Get
            Return CType(Me("OOCLegendBlock_OffsetX"),Double)
        End Get
        Set
            Me("OOCLegendBlock_OffsetX") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property OOCLegendBlock_OffsetY() As Double
        Get
            Return CType(Me("OOCLegendBlock_OffsetY"),Double)
        End Get
        Set
            Me("OOCLegendBlock_OffsetY") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
    Public Property OOCLegendBlock_Scale() As Double
        Get
            Return CType(Me("OOCLegendBlock_Scale"),Double)
        End Get
        Set
            Me("OOCLegendBlock_Scale") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property OOCZTEXTLEGENDList_FileName() As String
        Get
            Return CType(Me("OOCZTEXTLEGENDList_FileName"),String)
        End Get
        Set
            Me("OOCZTEXTLEGENDList_FileName") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property OOCZTEXTLEGENDList_IndexOnly() As Boolean
        Get
            Return CType(Me("OOCZTEXTLEGENDList_IndexOnly"),Boolean)
        End Get
        Set
            Me("OOCZTEXTLEGENDList_IndexOnly") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property OOCZTEXTLEGENDList_IncludeHandle() As Boolean
        Get
            Return CType(Me("OOCZTEXTLEGENDList_IncludeHandle"),Boolean)
        End Get
        Set
            Me("OOCZTEXTLEGENDList_IncludeHandle") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property OOCMBPlotAtt_ConvertTiffTo24bit() As Boolean
        Get
            Return CType(Me("OOCMBPlotAtt_ConvertTiffTo24bit"),Boolean)
        End Get
        Set
            Me("OOCMBPlotAtt_ConvertTiffTo24bit") = value
        End Set
    End Property
End Class

Imports TORTERIO.OOC.OOCAcad

''' <summary>
''' Steps of the start that depend on the host process (the Oracle tab exists only where its
''' client can be loaded).
''' </summary>
Friend Module AcadProcArchSpecific

    ''' <summary>
    ''' Hands the configuration's themes to the Oracle tab once the configuration is loaded. Does
    ''' nothing while the tab or the configuration is missing.
    ''' </summary>
    Friend Sub setConfigData()
        If OOC_UiMain.pOOCOracle Is Nothing OrElse OOC_UiMain.OOCConfigData Is Nothing Then Exit Sub
        OOC_UiMain.pOOCOracle.Themes = OOC_UiMain.OOCConfigData.OOCThemeColl
    End Sub

End Module

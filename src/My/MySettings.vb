Namespace My

    ''' <summary>My.Settings over the project's Settings class (Settings.Designer.vb).</summary>
    Friend Class MySettings
        Friend Shared ReadOnly Property [Default] As Global.TORTERIO.OOC.Settings
            Get
                Return Global.TORTERIO.OOC.Settings.Default
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.TORTERIO.OOC.Settings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module

End Namespace

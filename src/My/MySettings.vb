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

''' <summary>
''' Mono's settings provider writes a setting that still holds its default (never set) as blank text, and the next
''' load reads that blank text back as the value; so each value is set to itself before saving and is written as its text.
''' </summary>
Partial Friend NotInheritable Class Settings
    Public Overrides Sub Save()
        For Each v As System.Configuration.SettingsPropertyValue In PropertyValues
            v.PropertyValue = v.PropertyValue
        Next
        MyBase.Save()
    End Sub
End Class

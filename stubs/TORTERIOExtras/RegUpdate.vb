' Stand-in for the maker's licence check TORTERIO.RegUpdate (registration). Not the real product: this check always refuses.

Namespace TORTERIO.RegUpdate.Registration

    Public Class Registration

        ''' <summary>
        ''' Licence check. The stand-in has no licences: it refuses every application and version
        ''' (no key, machine name, setting or switch passes) and records why.
        ''' </summary>
        Public Shared Function TORTERIO_isregistered(ByVal AppName As String, ByVal AppVersion As String, ByVal AppMajorVersion As String,
                                                     ByVal AppBuildDate As String, ByVal ShowDialog As Boolean, ByVal ShowMessage As Boolean,
                                                     ByVal HostVersionName As String, ByVal SilentMode As Boolean) As Boolean
            Dim what As String = AppName & " " & AppVersion & " (Version " & AppMajorVersion & ", Build " & AppBuildDate & ")"
            If Not String.IsNullOrEmpty(HostVersionName) Then what &= " für " & HostVersionName.Replace("$$", " ")
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültige Lizenz für " & what & " (Lizenzprüfung des Stand-ins lehnt immer ab)",
                                                                Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            Return False
        End Function

    End Class

End Namespace

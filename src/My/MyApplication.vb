Namespace My

    ''' <summary>My.Application.Info describes the plug-in's own assembly, as under the real host (no managed entry
    ''' assembly there); under Mono the managed host program is the entry assembly and ApplicationBase.Info would describe it.</summary>
    Partial Friend Class MyApplication
        Friend Shadows ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(MyApplication).Assembly)
    End Class

End Namespace

' Stand-in for the maker's helper library TORTERIO.TORTERIOTools: general output helper (TORTERIOGenFunc). Not the real product.

Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOGenFunc

        ''' <summary>Writes a text to the host's command line and records it as a message (type Standard).</summary>
        Public Sub MOut(ByVal Text As String)
            TORTERIOMessaging.MessageAdd2(Text, Nothing, TORTERIOMessaging.MsgTypes.Standard Or TORTERIOMessaging.MsgTypes.MsgLine)
        End Sub

    End Module

End Namespace

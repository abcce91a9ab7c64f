' Stand-in for the maker's helper library: key:value pairs kept in a Control's Tag (TORTERIO_Forms_TagHandling). Not the real product.

Namespace TORTERIO

    ''' <summary>
    ''' A control's Tag holds "key:value" pairs separated by ";" (keys without case). Other Tag
    ''' contents are kept as they are and new pairs are appended.
    ''' </summary>
    Public Module TORTERIO_Forms_TagHandling

        Private Function SplitPairs(Tag As Object) As List(Of String)
            Dim s As String = If(TypeOf Tag Is String, CStr(Tag), "")
            Return s.Split(";"c).Where(Function(p) p.Length > 0).ToList()
        End Function

        ''' <summary>The value stored under Key in Ctrl.Tag, or DefaultValue.</summary>
        Public Function Tag_ValGet(ByVal Ctrl As Control, ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
            If Ctrl Is Nothing Then Return DefaultValue
            For Each p As String In SplitPairs(Ctrl.Tag)
                Dim kv() As String = p.Split(New Char() {":"c}, 2)
                If kv.Length = 2 AndAlso String.Equals(kv(0).Trim, Key, StringComparison.OrdinalIgnoreCase) Then Return kv(1)
            Next
            Return DefaultValue
        End Function

        ''' <summary>Stores Value under Key in Ctrl.Tag (replacing an earlier value).</summary>
        Public Sub Tag_ValSave(ByVal Ctrl As Control, ByVal Key As String, ByVal Value As String)
            If Ctrl Is Nothing OrElse String.IsNullOrEmpty(Key) Then Return
            If Ctrl.Tag IsNot Nothing AndAlso Not TypeOf Ctrl.Tag Is String Then Return
            Dim pairs As List(Of String) = SplitPairs(Ctrl.Tag)
            Dim entry As String = Key & ":" & If(Value, "").Replace(";", ",")
            Dim idx As Integer = pairs.FindIndex(Function(p) String.Equals(p.Split(":"c)(0).Trim, Key, StringComparison.OrdinalIgnoreCase))
            If idx >= 0 Then pairs(idx) = entry Else pairs.Add(entry)
            Ctrl.Tag = String.Join(";", pairs)
        End Sub

    End Module

End Namespace

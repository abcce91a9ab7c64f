' Stand-in for the maker's helper library TORTERIO.TORTERIOTools: string helpers (TORTERIOString). Not the real product.

Namespace TORTERIO.TORTERIOTools

    Public Module TORTERIOString

        ''' <summary>
        ''' Part number Index (0-based) of Str split at Separator; negative indexes count from the
        ''' end (-1 = last part). "" when there is no such part.
        ''' </summary>
        Public Function TORTERIO_StringPart(ByVal Str As String, ByVal Index As Integer, ByVal Separator As String) As String
            If Str Is Nothing Then Return ""
            If String.IsNullOrEmpty(Separator) Then Return If(Index = 0 OrElse Index = -1, Str, "")
            Dim parts() As String = Str.Split(New String() {Separator}, StringSplitOptions.None)
            If Index < 0 Then Index = parts.Length + Index
            If Index < 0 OrElse Index >= parts.Length Then Return ""
            Return parts(Index)
        End Function

        ''' <summary>
        ''' The text between the Index-th (0-based) occurrence of StartDelimiter and the next
        ''' EndDelimiter after it, with the delimiters when IncludeDelimiters. "" if not found.
        ''' </summary>
        Public Function TORTERIO_StringPart2(ByVal Str As String, ByVal Index As Integer, ByVal StartDelimiter As String, ByVal EndDelimiter As String,
                                             Optional ByVal IncludeDelimiters As Boolean = False) As String
            If String.IsNullOrEmpty(Str) OrElse String.IsNullOrEmpty(StartDelimiter) OrElse String.IsNullOrEmpty(EndDelimiter) Then Return ""
            Dim pos As Integer = -1
            For i As Integer = 0 To Index
                pos = Str.IndexOf(StartDelimiter, pos + 1, StringComparison.Ordinal)
                If pos < 0 Then Return ""
            Next
            Dim inner As Integer = pos + StartDelimiter.Length
            Dim endPos As Integer = Str.IndexOf(EndDelimiter, inner, StringComparison.Ordinal)
            If endPos < 0 Then Return ""
            If IncludeDelimiters Then Return Str.Substring(pos, endPos + EndDelimiter.Length - pos)
            Return Str.Substring(inner, endPos - inner)
        End Function

        ''' <summary>How often Chars occurs in Str (non-overlapping).</summary>
        Public Function TORTERIO_CharCount(ByVal Str As String, ByVal Chars As String) As Integer
            If String.IsNullOrEmpty(Str) OrElse String.IsNullOrEmpty(Chars) Then Return 0
            Dim n As Integer = 0
            Dim pos As Integer = Str.IndexOf(Chars, StringComparison.Ordinal)
            While pos >= 0
                n += 1
                pos = Str.IndexOf(Chars, pos + Chars.Length, StringComparison.Ordinal)
            End While
            Return n
        End Function

        ''' <summary>
        ''' Strings.Replace that keeps the part before Start (when KeepStart) instead of cutting it
        ''' off, and returns "" for Nothing.
        ''' </summary>
        Public Function TORTERIO_StringReplace(ByVal Expression As String, ByVal Find As String, ByVal Replacement As String,
                                               Optional ByVal KeepStart As Boolean = True, Optional ByVal Start As Integer = 1,
                                               Optional ByVal Count As Integer = -1, Optional ByVal Compare As CompareMethod = CompareMethod.Binary) As String
            If String.IsNullOrEmpty(Expression) Then Return ""
            If String.IsNullOrEmpty(Find) OrElse Start > Expression.Length Then Return Expression
            Dim replaced As String = Strings.Replace(Expression, Find, If(Replacement, ""), Start, Count, Compare)
            If KeepStart AndAlso Start > 1 Then replaced = Expression.Substring(0, Start - 1) & replaced
            Return replaced
        End Function

    End Module

End Namespace

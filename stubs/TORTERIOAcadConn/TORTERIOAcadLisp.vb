' Stand-in for the maker's library TORTERIO.TORTERIOAcadConn: small LISP evaluator for command-line functions (TORTERIOAcadLisp). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' Evaluates LISP expressions as far as the plug-in uses them: defun, command (the tokens go to the command line; BPOLY
    ''' is run here on the boundary finder), setq, progn, if, princ, strcat and arithmetic. A command string sent to the
    ''' command line that calls a function defined here, e.g. "(OOCTemp)", is evaluated here (see AcSendCommand).
    ''' </summary>
    Public Module TORTERIOAcadLisp

        Private Class LSymbol
            Public ReadOnly Name As String
            Public Sub New(ByVal N As String)
                Name = N.ToUpperInvariant
            End Sub
        End Class

        Private Class LFunction
            Public Name As String
            Public Params As List(Of String)
            Public Body As List(Of Object)
        End Class

        Private ReadOnly pFunctions As New Dictionary(Of String, LFunction)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly pVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Evaluates all expressions of the text and returns the value of the last one; errors are reported (with the prefix) and give Nothing.</summary>
        Public Function LispEval(ByVal AcadAppCOM As Object, ByVal Expression As String, Optional ByVal ErrorPrefix As String = "") As Object
            Try
                Dim pos As Integer = 0
                Dim result As Object = Nothing
                Do
                    skipBlank(Expression, pos)
                    If pos >= Expression.Length Then Exit Do
                    ' AcadAppCOM is ignored in this stub, and each expression is read and
                    ' evaluated by this module alone, so any AutoLISP function that eval does not
                    ' handle ends in "unbekannte Funktion" instead of running as it would in
                    ' AutoLISP.
                    result = eval(read(Expression, pos), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
                Loop
                Return result
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2(If(String.IsNullOrEmpty(ErrorPrefix), "LISP-Fehler", ErrorPrefix) & ": " & ex.Message, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>True when the command-line text is a call "(NAME ...)" of a function defined with defun.</summary>
        Friend Function isDefinedCall(ByVal CommandText As String) As Boolean
            Dim t As String = If(CommandText, "").Trim
            If Not (t.StartsWith("(") AndAlso t.EndsWith(")")) Then Return False
            Dim name As String = t.Substring(1, t.Length - 2).Trim.Split(" "c)(0)
            Return pFunctions.ContainsKey(name)
        End Function

#Region "Reader"

        Private Sub skipBlank(ByVal S As String, ByRef Pos As Integer)
            While Pos < S.Length
                If Char.IsWhiteSpace(S(Pos)) Then
                    Pos += 1
                ElseIf S(Pos) = ";"c Then
                    While Pos < S.Length AndAlso S(Pos) <> vbLf(0)
                        Pos += 1
                    End While
                Else
                    Exit While
                End If
            End While
        End Sub

        Private Function read(ByVal S As String, ByRef Pos As Integer) As Object
            skipBlank(S, Pos)
            If Pos >= S.Length Then Throw New FormatException("unerwartetes Ende")
            Dim c As Char = S(Pos)
            If c = "("c Then
                Pos += 1
                Dim lst As New List(Of Object)
                Do
                    skipBlank(S, Pos)
                    If Pos >= S.Length Then Throw New FormatException("fehlende ')'")
                    If S(Pos) = ")"c Then
                        Pos += 1
                        Return lst
                    End If
                    lst.Add(read(S, Pos))
                Loop
            ElseIf c = ")"c Then
                Throw New FormatException("unerwartete ')'")
            ElseIf c = """"c Then
                Pos += 1
                Dim sb As New Text.StringBuilder
                While Pos < S.Length AndAlso S(Pos) <> """"c
                    If S(Pos) = "\"c AndAlso Pos + 1 < S.Length Then
                        Pos += 1
                        Select Case S(Pos)
                            Case "n"c : sb.Append(vbLf)
                            Case "t"c : sb.Append(vbTab)
                            Case Else : sb.Append(S(Pos))
                        End Select
                    Else
                        sb.Append(S(Pos))
                    End If
                    Pos += 1
                End While
                If Pos >= S.Length Then Throw New FormatException("fehlendes '""'")
                Pos += 1
                Return sb.ToString
            ElseIf c = "'"c Then
                Pos += 1
                Return New List(Of Object) From {New LSymbol("QUOTE"), read(S, Pos)}
            Else
                Dim start As Integer = Pos
                While Pos < S.Length AndAlso Not Char.IsWhiteSpace(S(Pos)) AndAlso S(Pos) <> "("c AndAlso S(Pos) <> ")"c
                    Pos += 1
                End While
                Dim tok As String = S.Substring(start, Pos - start)
                Dim num As Double
                If Double.TryParse(tok, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, num) Then
                    If Not tok.Contains(".") AndAlso Not tok.ToUpperInvariant.Contains("E") Then Return CInt(num)
                    Return num
                End If
                Return New LSymbol(tok)
            End If
        End Function

#End Region

#Region "Evaluator"

        Private Function eval(ByVal X As Object, ByVal Env As Dictionary(Of String, Object)) As Object
            If TypeOf X Is LSymbol Then
                Dim n As String = CType(X, LSymbol).Name
                If n = "NIL" Then Return Nothing
                If n = "T" Then Return True
                If Env.ContainsKey(n) Then Return Env(n)
                If pVariables.ContainsKey(n) Then Return pVariables(n)
                Return Nothing
            End If
            If Not TypeOf X Is List(Of Object) Then Return X
            Dim lst As List(Of Object) = CType(X, List(Of Object))
            If lst.Count = 0 Then Return Nothing
            Dim head As LSymbol = TryCast(lst(0), LSymbol)
            If head Is Nothing Then Throw New InvalidOperationException("keine Funktion am Listenanfang")
            Select Case head.Name
                Case "QUOTE"
                    Return lst(1)
                Case "DEFUN"
                    Return defineFunction(lst)
                Case "SETQ"
                    Dim v As Object = Nothing
                    For i As Integer = 1 To lst.Count - 2 Step 2
                        v = eval(lst(i + 1), Env)
                        Dim name As String = CType(lst(i), LSymbol).Name
                        If Env.ContainsKey(name) Then Env(name) = v Else pVariables(name) = v
                    Next
                    Return v
                Case "PROGN"
                    Return evalBody(lst.Skip(1), Env)
                Case "IF"
                    If isTrue(eval(lst(1), Env)) Then Return eval(lst(2), Env)
                    If lst.Count > 3 Then Return eval(lst(3), Env)
                    Return Nothing
            End Select
            Dim args As List(Of Object) = lst.Skip(1).Select(Function(a) eval(a, Env)).ToList()
            Select Case head.Name
                Case "COMMAND"
                    Return runCommand(args)
                ' Here PRINC, PRINT and PRIN1 all write the plain text. In AutoLISP, PRIN1 and
                ' PRINT put strings in quotes, and PRINT also adds a newline before and a space
                ' after.
                Case "PRINC", "PRINT", "PRIN1"
                    Dim txt As String = If(args.Count > 0, toText(args(0)), "")
                    Dim doc As Document = AcApp.DocumentManager.MdiActiveDocument
                    If doc IsNot Nothing Then doc.Editor.WriteMessage(txt)
                    Return If(args.Count > 0, args(0), Nothing)
                Case "STRCAT"
                    ' In this stub, nil becomes the text "nil" and numbers are converted to text.
                    ' AutoLISP's strcat accepts only strings and raises a bad-argument error for
                    ' anything else.
                    Return String.Concat(args.Select(Function(a) toText(a)))
                Case "+"
                    ' Results here are always Double, so (+ 1 2) gives 3.0. AutoLISP returns an
                    ' integer when every argument is an integer.
                    Return args.Aggregate(CObj(0), Function(a, b) num(a) + num(b))
                Case "*"
                    Return args.Aggregate(CObj(1), Function(a, b) num(a) * num(b))
                Case "-"
                    If args.Count = 1 Then Return -num(args(0))
                    Return args.Skip(1).Aggregate(args(0), Function(a, b) num(a) - num(b))
                Case "/"
                    ' (/ 7 2) gives 3.5 here, whereas AutoLISP divides integers to 3. A zero
                    ' divisor gives infinity or NaN here instead of AutoLISP's divide-by-zero
                    ' error.
                    Return args.Skip(1).Aggregate(args(0), Function(a, b) num(a) / num(b))
            End Select
            Dim f As LFunction = Nothing
            If pFunctions.TryGetValue(head.Name, f) Then Return callFunction(f, args)
            Throw New InvalidOperationException("unbekannte Funktion " & head.Name)
        End Function

        Private Function evalBody(ByVal Body As IEnumerable(Of Object), ByVal Env As Dictionary(Of String, Object)) As Object
            Dim r As Object = Nothing
            For Each b In Body
                r = eval(b, Env)
            Next
            Return r
        End Function

        Private Function isTrue(ByVal V As Object) As Boolean
            If V Is Nothing Then Return False
            If TypeOf V Is Boolean Then Return CBool(V)
            If TypeOf V Is List(Of Object) Then Return CType(V, List(Of Object)).Count > 0
            Return True
        End Function

        Private Function num(ByVal V As Object) As Double
            If V Is Nothing Then Return 0
            Return Convert.ToDouble(V, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Function toText(ByVal V As Object) As String
            If V Is Nothing Then Return "nil"
            If TypeOf V Is Double Then Return CDbl(V).ToString(Globalization.CultureInfo.InvariantCulture)
            If TypeOf V Is Point3d Then
                Dim p As Point3d = CType(V, Point3d)
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", p.X, p.Y, p.Z)
            End If
            Return V.ToString
        End Function

        ''' <summary>(defun NAME (params / locals) body...): stores the function (callable from later expressions and from the command line).</summary>
        Private Function defineFunction(ByVal Lst As List(Of Object)) As Object
            Dim name As String = CType(Lst(1), LSymbol).Name
            Dim pars As New List(Of String)
            If TypeOf Lst(2) Is List(Of Object) Then
                For Each p In CType(Lst(2), List(Of Object))
                    Dim ps As String = CType(p, LSymbol).Name
                    ' Names after "/" are dropped here rather than bound, so a setq on such a name
                    ' inside the body writes the global pVariables. AutoLISP sets these locals to
                    ' nil on entry and discards them on return.
                    If ps = "/" Then Exit For
                    pars.Add(ps)
                Next
            End If
            Dim f As New LFunction With {.Name = name, .Params = pars, .Body = Lst.Skip(3).ToList()}
            pFunctions(name) = f
            Return New LSymbol(name)
        End Function

        Private Function callFunction(ByVal F As LFunction, ByVal Args As List(Of Object)) As Object
            Dim env As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To F.Params.Count - 1
                env(F.Params(i)) = If(i < Args.Count, Args(i), Nothing)
            Next
            Return evalBody(F.Body, env)
        End Function

#End Region

#Region "command"

        ''' <summary>
        ''' (command "name" args...): BPOLY is run here (its options are not needed: islands are never detected, the nearest
        ''' line work is used; the inner points are asked until Enter);
        ''' any other command goes with its arguments, one input per line, to the command line of the document.
        ''' </summary>
        Private Function runCommand(ByVal Args As List(Of Object)) As Object
            If Args.Count = 0 Then Return Nothing
            Dim doc As Document = AcApp.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return Nothing
            Dim cmd As String = toText(Args(0)).TrimStart("_"c, "."c).ToUpperInvariant
            If cmd = "BPOLY" OrElse cmd = "BOUNDARY" Then
                ' Any arguments after the command name, such as the options and points that
                ' AutoLISP would pass to BOUNDARY, are ignored; the inner points are always asked
                ' for interactively.
                Return runBPoly(doc)
            End If
            Dim sb As New Text.StringBuilder
            For Each a In Args
                sb.Append(toText(a)).Append(vbLf)
            Next
            ' SendStringToExecute only queues the input, so the command runs after the whole LISP
            ' evaluation has returned. AutoLISP's command runs before the next expression is
            ' evaluated.
            doc.SendStringToExecute(sb.ToString, True, False, False)
            Return Nothing
        End Function

        ''' <summary>
        ''' Boundary command: a closed polyline on the current layer around each inner point shown, found among the lines and
        ''' polylines crossing the current view (islands are not detected).
        ''' </summary>
        Private Function runBPoly(ByVal Doc As Document) As Object
            Dim ed As Editor = Doc.Editor
            Dim made As Integer = 0
            Using lk As DocumentLock = Doc.LockDocument()
                Do
                    Dim res As PromptPointResult = ed.GetPoint(New PromptPointOptions(vbLf & "Internen Punkt wählen: ") With {.AllowNone = True})
                    If res.Status <> PromptStatus.OK Then Exit Do
                    Dim pnt As Point3d = res.Value.TransformBy(ed.CurrentUserCoordinateSystem)
                    Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
                        Dim corners As Point3dCollection = TORTERIOAcBPoly.getActiveViewPortCorners(Doc, tr, "Ansicht nicht ermittelbar")
                        Dim ids As ObjectIdCollection = TORTERIOAcBPoly.getBaseSelection(Doc, tr, corners, "*LINE*", "*")
                        Dim data As TORTERIOAcBPoly.BPolyData = TORTERIOAcBPoly.prepareBaseSelection(Doc, tr, ids)
                        Dim outline As Curve = TORTERIOAcBPoly.findOutline(Doc, tr, pnt, data)
                        data.myFinalize()
                        If outline Is Nothing Then
                            ed.WriteMessage(vbLf & "Keine geschlossene Umgrenzung gefunden.")
                        Else
                            outline.LayerId = Doc.Database.Clayer
                            Dim ms As BlockTableRecord = CType(tr.GetObject(Doc.Database.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
                            ms.AppendEntity(outline)
                            tr.AddNewlyCreatedDBObject(outline, True)
                            made += 1
                        End If
                        tr.Commit()
                    End Using
                Loop
            End Using
            ed.WriteMessage(vbLf & "BPOLY: " & made.ToString & " Umgrenzung(en) erstellt." & vbLf)
            Return made
        End Function

#End Region

    End Module

End Namespace

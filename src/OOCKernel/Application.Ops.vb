Imports NetTopologySuite.Geometries
Imports NetTopologySuite.LinearReferencing
Imports NetTopologySuite.Operation.Buffer
Imports Jint
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel

    Partial Public Class Application

#Region "Formulas (JavaScript)"
        ''' <summary>
        ''' Evaluates a formula as JavaScript. Attributes are known by name (and as &lt;&lt;Name&gt;&gt; or &lt;&lt;Name;Format&gt;&gt;),
        ''' the point as OOCPntAbsX/Y/Z, OOCPntRot, the display scale as OOCDispRepScale.
        ''' Text that is no valid expression is returned with the variables replaced.
        ''' </summary>
        Public Function OOCFormulaEvalJS(ByVal FormulaStr As String, ByVal Attributes As Collection, ByVal Pnt As OOCGeomBaseXYZR, ByVal DispRepScale As Double) As String
            ' An empty or blank formula returns "" before any JavaScript engine is built.
            If FormulaStr Is Nothing OrElse FormulaStr.Trim.Length = 0 Then Return ""
            ' One variable table serves two purposes: it fills the <<...>> placeholders, and its
            ' entries become globals of the script.
            Dim tVars As Dictionary(Of String, Object) = FormulaVars(Attributes, Pnt, DispRepScale)
            '<<Name>> or <<Name;Format>> (e.g. <<OOCEntArea;0.00>>) are replaced by the value
            Dim tExpr As String = Text.RegularExpressions.Regex.Replace(FormulaStr, "<<([^<>;]+)(?:;([^<>]*))?>>",
                Function(mt As Text.RegularExpressions.Match) As String
                    Dim tVal As Object = Nothing
                    ' A placeholder whose name is not in the table stays in the text unchanged,
                    ' for example <<Unknown>>.
                    If Not tVars.TryGetValue(mt.Groups(1).Value.Trim, tVal) Then Return mt.Value
                    ' The format is applied only to numeric values, using the invariant culture:
                    ' 12.345 with <<OOCEntArea;0.00>> becomes "12.35". String values ignore the
                    ' format.
                    If mt.Groups(2).Success AndAlso TypeOf tVal Is Double Then Return DirectCast(tVal, Double).ToString(mt.Groups(2).Value, Globalization.CultureInfo.InvariantCulture)
                    ' Numbers are inserted in round-trip form. Strings are inserted without
                    ' quotes, so the script reads them as code or identifiers, not as string
                    ' literals.
                    Return JsLiteral(tVal)
                End Function)
            Try
                ' Evaluation can throw on a syntax error, an unknown identifier or the two-second
                ' timeout set in EvalJS. Every such case falls into the Catch below.
                Dim tResult As Object = EvalJS(tExpr, tVars)
                If tResult Is Nothing Then Return ""
                ' Doubles are written with the invariant culture, so the decimal separator is
                ' always a dot, for example 2.5 gives "2.5".
                If TypeOf tResult Is Double Then Return DirectCast(tResult, Double).ToString(Globalization.CultureInfo.InvariantCulture)
                Return tResult.ToString
            Catch ex As Exception
                ' On any failure the caller gets the text after placeholder substitution, so plain
                ' text with <<...>> placeholders works as a template.
                Return tExpr
            End Try
        End Function

        'filter expression true for the attributes? ("=" compares)
        Private Function FilterMatch(ByVal FilterStr As String, ByVal Attributes As Collection) As Boolean
            ' A lone "=" becomes "==", while "==", "!=", "<=" and ">=" are left alone. For
            ' example, "Typ=3" becomes "Typ==3" and "a>=2" stays as it is.
            Dim tExpr As String = Text.RegularExpressions.Regex.Replace(FilterStr, "(?<![=!<>])=(?!=)", "==")
            Try
                ' No point is passed and the scale is 0, so the OOCPnt variables do not exist here
                ' and OOCDispRepScale is 0.
                Dim tResult As Object = EvalJS(tExpr, FormulaVars(Attributes, Nothing, 0))
                ' Only a real JavaScript boolean true counts as a match. A result of 1 or a
                ' non-empty string gives False.
                Return tResult IsNot Nothing AndAlso TypeOf tResult Is Boolean AndAlso CBool(tResult)
            Catch ex As Exception
                ' An expression that cannot be evaluated is logged and treated as no match, so the
                ' filter never throws.
                MessageAdd2("Kernel: Filter '" & FilterStr & "' nicht auswertbar", ex, MsgTypes.Kernel)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds the name/value table used both for placeholder substitution and for the
        ''' JavaScript globals.
        ''' </summary>
        Private Shared Function FormulaVars(ByVal Attributes As Collection, ByVal Pnt As OOCGeomBaseXYZR, ByVal DispRepScale As Double) As Dictionary(Of String, Object)
            ' Names are compared without regard to case, so "area" and "Area" share one entry, and
            ' a later attribute overwrites an earlier one of the same name.
            Dim tVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If Attributes IsNot Nothing Then
                For Each tAtt As Object In Attributes
                    ' Items in the collection that are not attributes are skipped.
                    If TypeOf tAtt Is TORTERIOAttribute Then
                        Dim tA As TORTERIOAttribute = tAtt
                        Dim tVal As String = If(tA.Value, "").ToString
                        Dim tNum As Double
                        ' A comma is read as the decimal separator, so "3,5" becomes the number
                        ' 3.5. A value that still does not parse, such as "1,234.5" (which becomes
                        ' "1.234.5"), stays a string.
                        If Double.TryParse(tVal.Replace(",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, tNum) Then tVars(tA.Name) = tNum Else tVars(tA.Name) = tVal
                    End If
                Next
            End If
            ' The point variables exist only when a point is given.
            If Pnt IsNot Nothing Then
                tVars("OOCPntAbsX") = Pnt.X : tVars("OOCPntAbsY") = Pnt.Y : tVars("OOCPntAbsZ") = Pnt.Z : tVars("OOCPntRot") = Pnt.Rotation
            End If
            ' The scale is set last, so it replaces any attribute that has the same name in any
            ' letter case.
            tVars("OOCDispRepScale") = DispRepScale
            Return tVars
        End Function

        Private Shared Function JsLiteral(ByVal Value As Object) As String
            ' The "R" format lets JavaScript read back exactly the same double. Any other value,
            ' including Nothing, goes in as plain text.
            If TypeOf Value Is Double Then Return DirectCast(Value, Double).ToString("R", Globalization.CultureInfo.InvariantCulture)
            Return If(Value, "").ToString
        End Function

        Private Shared Function EvalJS(ByVal Expr As String, ByVal Vars As Dictionary(Of String, Object)) As Object
            ' A new engine is created for each call, so no script state carries over from one
            ' evaluation to the next. The two-second timeout stops runaway scripts by raising an
            ' exception.
            Dim tEngine As New Engine(Sub(o As Options) o.TimeoutInterval(TimeSpan.FromSeconds(2)))
            For Each tVar In Vars
                ' Only names that are valid JavaScript identifiers become globals. Names such as
                ' "Wall Type" or "Höhe" are skipped and can be reached only through <<...>>.
                If Text.RegularExpressions.Regex.IsMatch(tVar.Key, "^[A-Za-z_$][A-Za-z0-9_$]*$") Then tEngine.SetValue(tVar.Key, tVar.Value)
            Next
            ' ToObject converts the JavaScript value to a .NET value. JavaScript numbers come back
            ' as Double, which the callers check for.
            Return tEngine.Evaluate(Expr).ToObject
        End Function
#End Region

#Region "Cut / connect / split"
        ''' <summary>Unites the polygons (handles) of the theme; the first keeps its ID, the others are deleted. 0 = ok, -1 = not connected.</summary>
        Public Function GISPolyConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray) As Integer
            ' A missing theme or a null ID list returns 1 before anything is touched.
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing OrElse ObjColl Is Nothing Then Return 1
            Dim tObjs As New List(Of OOCGeomBase)
            For Each tID As Object In ObjColl
                ' Any unknown ID aborts with 1, and no object has been changed at that point.
                Dim tObj As OOCGeomBase = FindObjOrMsg(tTheme, CLng(tID))
                If tObj Is Nothing Then Return 1
                ' Duplicate IDs are dropped, so no object is united with itself or deleted while
                ' it survives.
                If Not tObjs.Contains(tObj) Then tObjs.Add(tObj)
            Next
            ' ConnectPolys reports success as True, which becomes 0; failure becomes -1.
            Return If(ConnectPolys(MsgID, tObjs), 0, -1)
        End Function

        ''' <summary>
        ''' Shared by GISPolyConnect and DissolvePolys. The first object in the list survives and
        ''' takes the united outline, and the rest are removed from their theme.
        ''' </summary>
        Private Function ConnectPolys(ByVal MsgID As OOCKernelMessage, ByVal Objs As List(Of OOCGeomBase)) As Boolean
            ' With fewer than two objects there is nothing to unite, and the method reports
            ' failure.
            If Objs.Count < 2 Then Return False
            'plain union; tiny gaps between the borders are closed by a mitred buffer there and back
            Dim gU As Geometry = KernelGeom.UnionAll(Objs.Select(Function(o) KernelGeom.ToGeometry(o)))
            ' A result of exactly one polygon means the objects form one connected area.
            Dim tPolys As List(Of Polygon) = KernelGeom.Polygons(gU)
            If tPolys.Count <> 1 Then
                Dim tMitre As New BufferParameters With {.JoinStyle = JoinStyle.Mitre, .MitreLimit = 10}
                ' Each outline grows by Tol/2 and the union then shrinks by Tol/2, which closes
                ' gaps narrower than Tol. For example, with Tol 0.01 two squares 0.004 apart
                ' overlap after growing. Mitre joins with limit 10 keep the corners sharp instead
                ' of rounded.
                gU = KernelGeom.UnionAll(Objs.Select(Function(o) KernelGeom.ToGeometry(o).Buffer(Tol / 2, tMitre))).Buffer(-Tol / 2, tMitre)
                tPolys = KernelGeom.Polygons(gU)
            End If
            ' If there is still not exactly one polygon, the method returns before any object is
            ' modified.
            If tPolys.Count <> 1 Then
                MessageAdd2("Kernel: Polygone berühren sich nicht, keine Vereinigung", Nothing, MsgTypes.Kernel)
                Return False
            End If
            Dim tDrawList As New TORTERIOArray
            Dim tFirst As OOCGeomBase = Objs(0)
            ' Only the exterior ring of the united polygon becomes the survivor's vertex list.
            tFirst.Vertizes = KernelGeom.FromCoords(tPolys(0).ExteriorRing.Coordinates)
            tFirst.IsChanged = True
            AddDraw(tDrawList, tFirst)
            Dim tRemoved As New TORTERIOArray
            For i As Integer = 1 To Objs.Count - 1
                ' The labels of each absorbed object move to the survivor so they are not lost
                ' with it. ToArray takes a snapshot before the lists change.
                For Each tAnno As OOCGeomAnnotation In Objs(i).LabelObjects.ToArray
                    tAnno.GeomObject = tFirst : tFirst.LabelObjects.Add(tAnno)
                Next
                Objs(i).LabelObjects.Clear()
                ' Each object is taken out of its theme first. The delete and the redraw are then
                ' sent once for the whole batch.
                RemoveObj(Objs(i))
                tRemoved.Add(Objs(i))
            Next
            ' Parent relations in a polygon theme depend on the outlines, so they are recomputed
            ' after the survivor's shape changes.
            If tFirst.Theme.IsPoly Then CalcParents(tFirst.Theme)
            DeleteObjects(MsgID, tRemoved)
            DrawObjects(MsgID, tDrawList, True)
            Return True
        End Function

        ''' <summary>Cuts the polygons (handles) by the polyline PointArr; the biggest part keeps the ID. Returns the number of new parts.</summary>
        Public Function GISPolyCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ObjColl As TORTERIOArray, ByVal PointArr As TORTERIOArray, Optional ByVal CutAll As Boolean = False) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            ' The cut line is built from the point array. If no line results, or the theme is
            ' missing, the count is 0.
            Dim gCut As LineString = KernelGeom.ToLine(PointArr)
            If tTheme Is Nothing OrElse gCut Is Nothing Then Return 0
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            ' With CutAll set or no ID list, every object of the theme is cut. Otherwise unknown
            ' IDs are skipped, not fatal. The list is materialized first because cutting adds new
            ' objects to the theme.
            Dim tObjs As IEnumerable(Of OOCGeomBase) = If(CutAll OrElse ObjColl Is Nothing, tTheme.GeomObjects.Cast(Of OOCGeomBase).ToList, ObjColl.Cast(Of Object).Select(Function(id) FindObjOrMsg(tTheme, CLng(id))).Where(Function(o) o IsNot Nothing).ToList)
            For Each tObj As OOCGeomBase In tObjs
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                ' Objects that the cut line does not touch are left alone.
                If g Is Nothing OrElse Not g.Intersects(gCut) Then Continue For
                Dim tPieces As List(Of Polygon) = KernelGeom.SplitPolygon(g, {gCut})
                ' Pieces are ordered by area, largest first, so the piece that keeps the ID is the
                ' biggest. An object only counts when it falls into more than one piece.
                If tPieces.Count > 1 Then tCount += ApplyPieces(MsgID, tObj, tPieces.OrderByDescending(Function(p) p.Area).Select(Function(p) KernelGeom.FromCoords(p.ExteriorRing.Coordinates)), tDrawList)
            Next
            ' Parents are recomputed once, after all cuts are done.
            CalcParents(tTheme)
            DrawObjects(MsgID, tDrawList, True)
            Return tCount
        End Function

        ''' <summary>The outlines of the closed polygons in PolyArr (vertex arrays that make no polygon are left out).</summary>
        Private Shared Function CutterOutlines(ByVal PolyArr As TORTERIOArray) As List(Of Geometry)
            ' Closed polygons are turned into their boundary lines, so they act as cutting lines
            ' rather than as areas.
            Dim tCutters As New List(Of Geometry)
            For Each tVerts As Object In PolyArr
                Dim g As Geometry = KernelGeom.ToPolygon(TryCast(tVerts, TORTERIOArray))
                If g IsNot Nothing Then tCutters.Add(g.Boundary)
            Next
            Return tCutters
        End Function

        ''' <summary>Cuts every polygon of the theme by the closed outlines of PolyArr (inside and outside parts).</summary>
        Public Function SplitPolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray, Optional ByVal ExternalIDs As TORTERIOArray = Nothing, Optional ByVal DeleteOutside As Boolean = False) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing OrElse PolyArr Is Nothing Then Return 0
            Dim tCutters As List(Of Geometry) = CutterOutlines(PolyArr)
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            ' ToArray takes a snapshot, because new pieces are added to the theme during the loop.
            For Each tObj As OOCGeomBase In tTheme.GeomObjects.ToArray
                ' When ExternalIDs is given, only the listed objects are split.
                If ExternalIDs IsNot Nothing AndAlso Not ExternalIDs.Contains(tObj.ExternalID) Then Continue For
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                If g Is Nothing Then Continue For
                ' Only the outlines that touch this polygon are passed to the split.
                Dim tHit As Geometry() = tCutters.Where(Function(c) c.Intersects(g)).ToArray
                If tHit.Length = 0 Then Continue For
                Dim tPieces As List(Of Polygon) = KernelGeom.SplitPolygon(g, tHit)
                ' The order is largest first, as in GISPolyCut, and only real splits are counted.
                If tPieces.Count > 1 Then tCount += ApplyPieces(MsgID, tObj, tPieces.OrderByDescending(Function(p) p.Area).Select(Function(p) KernelGeom.FromCoords(p.ExteriorRing.Coordinates)), tDrawList)
            Next
            CalcParents(tTheme)
            DrawObjects(MsgID, tDrawList, True)
            Return tCount
        End Function

        ''' <summary>Breaks a line between the projections of Pnt1 and Pnt2 (equal points: split in two). Returns 0, 1 unknown, 2 not possible.</summary>
        Public Function GISArcCut(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As OOCGeomBaseXYZR, ByVal Pnt2 As OOCGeomBaseXYZR) As Integer
            Dim tObj As OOCGeomBase = FindObjOrMsg(ThemeOrMsg(ThemeID), ExternalID)
            ' A missing object gives 1. A non-line object or one with no usable line gives 2.
            If tObj Is Nothing Then Return 1
            Dim gLine As LineString = KernelGeom.ToLine(tObj.Vertizes)
            If gLine Is Nothing OrElse Not TypeOf tObj Is OOCGeomArc Then Return 2
            Dim tIdx As New LengthIndexedLine(gLine)
            ' Both points are projected onto the line as distances from its start.
            Dim s1 As Double = tIdx.Project(New Coordinate(Pnt1.X, Pnt1.Y)), s2 As Double = tIdx.Project(New Coordinate(Pnt2.X, Pnt2.Y))
            ' The two values are swapped so that s1 <= s2, which makes the order of the two points
            ' irrelevant.
            If s1 > s2 Then Dim t As Double = s1 : s1 = s2 : s2 = t
            Dim tPieces As New List(Of TORTERIOArray)
            ' The pieces 0..s1 and s2..end are kept only if they are longer than Tol. For example,
            ' on a line of length 100 with s1=30 and s2=40, the pieces are 0..30 and 40..100. If
            ' both are 50, the pieces are 0..50 and 50..100.
            If s1 > Tol Then tPieces.Add(KernelGeom.FromCoords(tIdx.ExtractLine(0, s1).Coordinates))
            If gLine.Length - s2 > Tol Then tPieces.Add(KernelGeom.FromCoords(tIdx.ExtractLine(s2, gLine.Length).Coordinates))
            ' If both points cover the whole line, for instance at 0 and at the end, nothing is
            ' left and the result is 2.
            If tPieces.Count = 0 Then Return 2
            Dim tDrawList As New TORTERIOArray
            ApplyPieces(MsgID, tObj, tPieces, tDrawList)
            DrawObjects(MsgID, tDrawList, False)
            Return 0
        End Function

        ''' <summary>Splits the lines of the theme where they cross the outlines of PolyArr; returns the number of new parts.</summary>
        Public Function SplitArcs(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal PolyArr As TORTERIOArray) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing OrElse PolyArr Is Nothing Then Return 0
            Dim tCutters As List(Of Geometry) = CutterOutlines(PolyArr)
            ' All cutter outlines are joined into one geometry, so each line is cut against all of
            ' them at once.
            Dim gCut As Geometry = KernelGeom.UnionAll(tCutters)
            If gCut Is Nothing Then Return 0
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            For Each tObj As OOCGeomBase In tTheme.GeomObjects.ToArray
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                ' Only simple LineStrings are split. Multi-part geometries and lines that touch no
                ' outline are skipped.
                If g Is Nothing OrElse Not TypeOf g Is LineString OrElse Not g.Intersects(gCut) Then Continue For
                ' Subtracting the outlines splits the line at each crossing. For example, a line
                ' passing through a square's outline twice yields 3 parts.
                Dim tParts As List(Of LineString) = KernelGeom.Lines(g.Difference(gCut))
                If tParts.Count > 1 Then tCount += ApplyPieces(MsgID, tObj, tParts.Select(Function(l) KernelGeom.FromCoords(l.Coordinates)), tDrawList)
            Next
            DrawObjects(MsgID, tDrawList, False)
            Return tCount
        End Function

        ''' <summary>Joins two lines whose ends meet within Tolerance; the first keeps its ID, the second is deleted. 0 = ok, -1 = ends do not meet.</summary>
        Public Function GISArcConnect(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Tolerance As Double) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            ' At least two IDs are needed, and only the first two are used.
            If tTheme Is Nothing OrElse ExternalIDs Is Nothing OrElse ExternalIDs.Count < 2 Then Return -1
            Dim tA As OOCGeomBase = FindObjOrMsg(tTheme, CLng(ExternalIDs(0))), tB As OOCGeomBase = FindObjOrMsg(tTheme, CLng(ExternalIDs(1)))
            ' The same object given twice is refused.
            If tA Is Nothing OrElse tB Is Nothing OrElse tA Is tB OrElse Not TypeOf tA Is OOCGeomArc Then Return -1
            ' The tolerance is never smaller than the kernel's Tol.
            Dim tTol As Double = Math.Max(Tolerance, Tol)
            Dim vA As TORTERIOArray = tA.Vertizes, vB As TORTERIOArray = tB.Vertizes
            Dim pAS As OOCGeomBaseXYZR = vA(0), pAE As OOCGeomBaseXYZR = vA(vA.Count - 1), pBS As OOCGeomBaseXYZR = vB(0), pBE As OOCGeomBaseXYZR = vB(vB.Count - 1)
            ' The ends are oriented so that A's last vertex meets B's first. The first matching
            ' case wins: if it is end-to-start, nothing is reversed, so that branch is empty.
            If pAE.DistanceTo(pBS) <= tTol Then
            ElseIf pAE.DistanceTo(pBE) <= tTol Then
                vB = ReverseVerts(vB)
            ElseIf pAS.DistanceTo(pBE) <= tTol Then
                vA = ReverseVerts(vA) : vB = ReverseVerts(vB)
            ElseIf pAS.DistanceTo(pBS) <= tTol Then
                vA = ReverseVerts(vA)
            Else
                MessageAdd2("Kernel: Linienenden treffen sich nicht", Nothing, MsgTypes.Kernel)
                Return -1
            End If
            Dim tJoined As TORTERIOArray = vA.ClonePAr
            ' Starting at index 1 skips B's first vertex, which coincides within tolerance with
            ' A's last vertex.
            For i As Integer = 1 To vB.Count - 1
                tJoined.Add(DirectCast(vB(i), OOCGeomBaseXYZR).Clone)
            Next
            ' The vertex at the joint takes the bulge of B's first vertex, which keeps the arc
            ' data of the segment leaving the joint. For example, A with 3 vertices and B with 4
            ' give 6 vertices, with the joint at index 2.
            DirectCast(tJoined(vA.Count - 1), OOCGeomBaseXYZR).Buldge = DirectCast(vB(0), OOCGeomBaseXYZR).Buldge
            tA.Vertizes = tJoined
            tA.IsChanged = True
            RemoveObj(tB)
            DeleteObjects(MsgID, New TORTERIOArray From {tB})
            DrawObjects(MsgID, New TORTERIOArray From {tA}, False)
            Return 0
        End Function

        ''' <summary>
        ''' Dissolves the borders between touching polygons of the theme with equal attributes (all, or MatchAttNames);
        ''' objects matching an attribute set of ExcludeObjectsArr stay. Returns the number of polygons merged away.
        ''' </summary>
        Public Function DissolvePolys(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal MatchAttNames As String(), ByVal AllAttributes As Boolean, ByVal ExcludeObjectsArr As TORTERIOArray) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing Then Return 0
            ' The key lists the compared attributes as "NAME=value", sorted and joined by "|", for
            ' example "NR=5|TYP=A", so the order of attributes does not matter. Names are
            ' uppercased but values are compared exactly. Attributes starting with OOCEnt are
            ' ignored. If MatchAttNames is Nothing, all attributes count.
            Dim tKeyOf = Function(o As OOCGeomBase) As String
                             Dim tParts As New List(Of String)
                             For Each tA As TORTERIOAttribute In o.Attributes
                                 If tA.Name.StartsWith("OOCEnt", StringComparison.OrdinalIgnoreCase) Then Continue For
                                 If Not AllAttributes AndAlso MatchAttNames IsNot Nothing AndAlso Not MatchAttNames.Contains(tA.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                                 tParts.Add(tA.Name.ToUpper & "=" & If(tA.Value, "").ToString)
                             Next
                             tParts.Sort()
                             Return String.Join("|", tParts)
                         End Function
            Dim tCount As Integer = 0
            ' tDone holds objects already placed in a group; tMerged holds the survivors of
            ' successful merges.
            Dim tDone As New HashSet(Of OOCGeomBase), tMerged As New HashSet(Of OOCGeomBase)
            ' The candidate filter compares parent objects, so stale parents are recomputed first.
            If tTheme.ParentsDirty Then CalcParents(tTheme)
            'polygons grouped by their attribute key (excluded objects left out)
            Dim tByKey As Dictionary(Of String, List(Of OOCGeomBase)) = tTheme.GeomObjects.Cast(Of OOCGeomBase).Where(Function(o) tTheme.IsPoly AndAlso Not AttsMatchAny(o.Attributes, ExcludeObjectsArr)).GroupBy(Function(o) tKeyOf(o)).ToDictionary(Function(g) g.Key, Function(g) g.ToList)
            For Each tKey As String In tByKey.Keys
                For Each tObj As OOCGeomBase In tByKey(tKey)
                    ' Objects already grouped, or already deleted by an earlier merge, are
                    ' skipped.
                    If tDone.Contains(tObj) OrElse Not tTheme.GeomObjects.Contains(tObj) Then Continue For
                    ' Only objects with the same parent object, including both having none, that
                    ' are still in the theme can join the group.
                    Dim tCand As List(Of OOCGeomBase) = tByKey(tKey).Where(Function(o) o.ParentObject Is tObj.ParentObject AndAlso tTheme.GeomObjects.Contains(o)).ToList
                    Dim tGroup As List(Of OOCGeomBase) = ConnectedGroup(tObj, tCand)
                    ' Every member is marked done whether or not the merge succeeds, so each
                    ' object is tried only once.
                    For Each o In tGroup : tDone.Add(o) : Next
                    ' Merging a group of n polygons removes n-1 of them; for example, three
                    ' touching polygons add 2. The first member is the survivor.
                    If tGroup.Count > 1 AndAlso ConnectPolys(MsgID, tGroup) Then tCount += tGroup.Count - 1 : tMerged.Add(tGroup(0))
                Next
            Next
            'merged groups are drawn by ConnectPolys; every other object of the theme (a group of one is its own outline) as they are
            DrawObjects(MsgID, New TORTERIOArray(tTheme.GeomObjects.Cast(Of OOCGeomBase).Where(Function(o) Not tMerged.Contains(o)).ToArray), True)
            Return tCount
        End Function

        ''' <summary>
        ''' Clips all objects to the closed outlines of PolyArr: polygons and lines are cut to the part inside
        ''' (KeepInside) or outside, points outside are deleted. Returns the number of objects changed or deleted.
        ''' </summary>
        Public Function ClipObjectsAll(ByVal PolyArr As TORTERIOArray, ByVal KeepInside As Boolean, ByVal ClipPolygons As Boolean, ByVal ClipArcs As Boolean, ByVal ClipPoints As Boolean) As Integer
            ' The clip area is the union of all closed polygons in PolyArr.
            Dim gClip As Geometry = KernelGeom.UnionAll(PolyArr.Cast(Of Object).Select(Function(v) KernelGeom.ToPolygon(TryCast(v, TORTERIOArray))))
            If gClip Is Nothing Then
                MessageAdd2("Kernel: Clip-Polygon ungültig oder nicht geschlossen", Nothing, MsgTypes.Kernel)
                Return 0
            End If
            ' This method has no message parameter, so one message object collects all deletes and
            ' redraws.
            Dim tMsg As New OOCKernelMessage
            Dim tDrawList As New TORTERIOArray, tRemoved As New TORTERIOArray
            For Each tTheme As cOOCTheme In pThemes
                ' The theme kind picks the flag: polygon themes use ClipPolygons, OOCLine themes
                ' use ClipArcs, and all others use ClipPoints.
                Dim tDo As Boolean = If(tTheme.IsPoly, ClipPolygons, If(tTheme.Type = cOOCTheme.ThemeTypes.OOCLine, ClipArcs, ClipPoints))
                If Not tDo Then Continue For
                ' ToArray takes a snapshot, because objects are removed and pieces added while
                ' iterating.
                For Each tObj As OOCGeomBase In tTheme.GeomObjects.ToArray
                    Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                    If g Is Nothing Then Continue For
                    ' KeepInside keeps the intersection with the clip area; otherwise the part
                    ' outside it is kept.
                    Dim gRest As Geometry = If(KeepInside, g.Intersection(gClip), g.Difference(gClip))
                    ' An empty remainder, or a polygon remainder of area at most Tol², is deleted.
                    ' For example, with Tol 0.01 anything up to 0.0001 goes.
                    If gRest.IsEmpty OrElse (tTheme.IsPoly AndAlso gRest.Area <= Tol * Tol) Then
                        RemoveObj(tObj) : tRemoved.Add(tObj)
                    ElseIf Not gRest.EqualsExact(g, Tol) AndAlso Math.Abs(gRest.Length - g.Length) > Tol Then
                        ' Polygon remainders become rings and line remainders become separate
                        ' lines.
                        Dim tPieces As IEnumerable(Of TORTERIOArray) = If(tTheme.IsPoly, RingsOf(gRest), KernelGeom.Lines(gRest).Select(Function(l) KernelGeom.FromCoords(l.Coordinates)))
                        If tPieces.Count > 0 Then ApplyPieces(tMsg, tObj, tPieces, tDrawList)
                    End If
                Next
                If tTheme.IsPoly Then CalcParents(tTheme)
            Next
            DeleteObjects(tMsg, tRemoved)
            DrawObjects(tMsg, tDrawList, False)
            ' The result adds the redrawn entries to the deleted objects.
            Return tDrawList.Count + tRemoved.Count
        End Function
#End Region

#Region "Segmentation"
        ''' <summary>
        ''' The polygon cut across the centre lines of theme ThemeID_CenterLine lying in it, at stations with
        ''' distances alternating SegDists(0), SegDists(1). The cut direction follows the normal of the centre line,
        ''' turning per station by SegmentPolyAngleSpeed (0..1) of the change. Returns the pieces in order along the line.
        ''' </summary>
        Public Function GetSegmentetPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID_CenterLine As Integer, ByVal ThemeID_Polygon As Integer, ByVal ExternalID As Long, ByVal SegDists As TORTERIOArray) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tPoly As OOCGeomPoly = TryCast(FindObjOrMsg(ThemeOrMsg(ThemeID_Polygon), ExternalID), OOCGeomPoly)
            ' A missing polygon or an empty distance list gives an empty result.
            If tPoly Is Nothing OrElse SegDists Is Nothing OrElse SegDists.Count = 0 Then Return RetArr
            Dim gPoly As Geometry = KernelGeom.ToGeometry(tPoly)
            If gPoly Is Nothing Then Return RetArr
            ' Width plus height exceeds the envelope's diagonal, so a cut of ±tReach through any
            ' station crosses the whole polygon.
            Dim tReach As Double = gPoly.EnvelopeInternal.Width + gPoly.EnvelopeInternal.Height
            ' A speed outside the range (0, 1] is treated as 1, which means the cut follows the
            ' local normal at once.
            Dim tSpeed As Double = If(SegmentPolyAngleSpeed > 0 AndAlso SegmentPolyAngleSpeed <= 1, SegmentPolyAngleSpeed, 1)
            Dim tCutters As New List(Of Geometry)
            ' Centre lines are ordered longest first; the longest one is later used to order the
            ' pieces.
            Dim tLines As List(Of Geometry) = GetArcsInPolygon(tPoly, ThemeID_CenterLine, False).Cast(Of OOCGeomBase).Select(Function(o) KernelGeom.ToGeometry(o)).Where(Function(g) g IsNot Nothing).OrderByDescending(Function(g) g.Length).ToList
            If tLines.Count = 0 Then Return RetArr
            For Each gLine As Geometry In tLines
                Dim tIdx As New LengthIndexedLine(gLine)
                ' Stations and the smoothed angle start over for each centre line.
                Dim s As Double = 0, k As Integer = 0, tAngle As Double = Double.NaN
                Do
                    ' Distances cycle through SegDists, each at least 10·Tol so the loop always
                    ' moves forward. For example, {5,10} gives stations 5, 15, 20, 30.
                    s += Math.Max(CDbl(SegDists(k Mod SegDists.Count)), Tol * 10) : k += 1
                    ' No station is placed within Tol of the line's end.
                    If s >= gLine.Length - Tol Then Exit Do
                    Dim c As Coordinate = tIdx.ExtractPoint(s)
                    Dim c1 As Coordinate = tIdx.ExtractPoint(Math.Max(0, s - Tol)), c2 As Coordinate = tIdx.ExtractPoint(Math.Min(gLine.Length, s + Tol))
                    ' The direction is taken from points Tol before and after the station, and a
                    ' quarter turn gives the normal.
                    Dim tLocal As Double = Math.Atan2(c2.Y - c1.Y, c2.X - c1.X) + Math.PI / 2
                    If Double.IsNaN(tAngle) Then
                        tAngle = tLocal
                    Else
                        Dim d As Double = tLocal - tAngle
                        ' The difference is wrapped to (-π, π] before scaling. For example, with
                        ' the angle at 10°, a local normal of 350° and speed 0.5, d wraps to -20°
                        ' and the angle becomes 0°.
                        tAngle += tSpeed * Math.Atan2(Math.Sin(d), Math.Cos(d))
                    End If
                    ' The cut line runs tReach to either side of the station along the current
                    ' angle.
                    Dim gCut As Geometry = Factory.CreateLineString({New Coordinate(c.X - tReach * Math.Cos(tAngle), c.Y - tReach * Math.Sin(tAngle)), New Coordinate(c.X + tReach * Math.Cos(tAngle), c.Y + tReach * Math.Sin(tAngle))})
                    'only the part of the cut through the station, not other parts of the polygon
                    Dim pSt As Point = Factory.CreatePoint(c)
                    ' In a concave polygon the cut can cross it several times; the piece nearest
                    ' the station is chosen.
                    Dim tPart As LineString = KernelGeom.Lines(gCut.Intersection(gPoly)).OrderBy(Function(l) l.Distance(pSt)).FirstOrDefault
                    ' The piece is used only if it actually passes through the station.
                    If tPart IsNot Nothing AndAlso tPart.Distance(pSt) <= Tol Then tCutters.Add(tPart)
                Loop
            Next
            Dim tMain As New LengthIndexedLine(tLines(0))
            ' Pieces are ordered by where their interior point projects onto the longest centre
            ' line.
            For Each tPiece As Polygon In KernelGeom.SplitPolygon(gPoly, tCutters).OrderBy(Function(p) tMain.Project(p.InteriorPoint.Coordinate))
                RetArr.Add(KernelGeom.FromCoords(tPiece.ExteriorRing.Coordinates))
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' The polygon cut into parallel strips in direction Angle (radians), widths cycling through Dists.
        ''' Each element holds one strip outline whose TempStr is the index of its width in Dists.
        ''' </summary>
        Public Function GetAngleSegmentedPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Dists As TORTERIOArray, ByVal Angle As Double) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tPoly As OOCGeomBase = FindObjOrMsg(ThemeOrMsg(ThemeID), ExternalID)
            Dim gPoly As Geometry = KernelGeom.ToGeometry(tPoly)
            ' A missing object, a non-polygon or an empty distance list gives an empty result.
            If gPoly Is Nothing OrElse Not TypeOf tPoly Is OOCGeomPoly OrElse Dists Is Nothing OrElse Dists.Count = 0 Then Return RetArr
            'rotate so the strips run along X, cut, rotate back
            Dim tRot As NetTopologySuite.Geometries.Utilities.AffineTransformation = NetTopologySuite.Geometries.Utilities.AffineTransformation.RotationInstance(-Angle)
            Dim gR As Geometry = tRot.Transform(gPoly)
            Dim tEnv As Envelope = gR.EnvelopeInternal
            Dim tBack As NetTopologySuite.Geometries.Utilities.AffineTransformation = NetTopologySuite.Geometries.Utilities.AffineTransformation.RotationInstance(Angle)
            Dim y As Double = tEnv.MinY, k As Integer = 0
            ' Strips start at the lowest Y, and the loop stops once less than Tol is left.
            Do While y < tEnv.MaxY - Tol
                ' Widths cycle through Dists, each at least 10·Tol.
                Dim d As Double = Math.Max(CDbl(Dists(k Mod Dists.Count)), Tol * 10)
                ' The strip rectangle is one unit wider than the envelope on each side, so it
                ' covers the whole width before the intersection.
                Dim gStrip As Geometry = Factory.ToGeometry(New Envelope(tEnv.MinX - 1, tEnv.MaxX + 1, y, y + d)).Intersection(gR)
                ' In a concave shape one strip can give several polygons, and each becomes its own
                ' entry.
                For Each tP As Polygon In KernelGeom.Polygons(gStrip)
                    Dim tOutline As TORTERIOArray = KernelGeom.FromCoords(tBack.Transform(tP.ExteriorRing).Coordinates)
                    ' For example, with Dists {2,3} and Y from 0 to 7, the strips are 0..2 (index
                    ' 0), 2..5 (index 1) and 5..7 (index 0).
                    tOutline.TempStr = (k Mod Dists.Count).ToString
                    RetArr.Add(New TORTERIOArray From {tOutline})
                Next
                y += d : k += 1
            Loop
            Return RetArr
        End Function

        ''' <summary>
        ''' Approximate centre line of a closed outline from StartPnt to EndPnt: the two border chains between the
        ''' points nearest to them are sampled at equal fractions and their midpoints joined.
        ''' </summary>
        Public Function getCenterLine(ByVal MsgID As OOCKernelMessage, ByVal PolyVertizes As TORTERIOArray, ByVal StartPnt As OOCGeomBaseXYZR, ByVal EndPnt As OOCGeomBaseXYZR) As TORTERIOArray
            Dim gPoly As Geometry = KernelGeom.ToPolygon(PolyVertizes)
            If gPoly Is Nothing OrElse StartPnt Is Nothing OrElse EndPnt Is Nothing Then
                MessageAdd2("Kernel: Mittellinie nur für geschlossene Polygone", Nothing, MsgTypes.Kernel)
                Return Nothing
            End If
            ' Only the exterior ring of the first polygon is used.
            Dim gRing As LineString = KernelGeom.Polygons(gPoly)(0).ExteriorRing
            Dim tIdx As New LengthIndexedLine(gRing)
            Dim L As Double = gRing.Length
            ' Start and end are projected onto the ring as distances along it.
            Dim sA As Double = tIdx.Project(New Coordinate(StartPnt.X, StartPnt.Y)), sB As Double = tIdx.Project(New Coordinate(EndPnt.X, EndPnt.Y))
            ' The forward chain from A to B wraps past the ring's start. For example, with L=100,
            ' sA=80 and sB=20, len1 is 40 and len2 is 60.
            Dim len1 As Double = If(sB >= sA, sB - sA, L - sA + sB)
            If len1 <= Tol Then len1 = L / 2 'one point for both ends: the two halves of the outline from it
            Dim len2 As Double = L - len1
            ' The sample count is the longer chain divided by the larger of 100·Tol and L/400,
            ' clamped to 2..500. For example, with L=100, a chain of 60 and Tol 0.001, the step is
            ' 0.25 and there are 240 samples.
            Dim n As Integer = Math.Max(2, CInt(Math.Min(500, Math.Ceiling(Math.Max(len1, len2) / Math.Max(Tol * 100, L / 400)))))
            Dim RetArr As New TORTERIOArray
            For k As Integer = 0 To n
                Dim f As Double = k / n
                ' One chain is walked forward from the start point.
                Dim c1 As Coordinate = tIdx.ExtractPoint((sA + f * len1) Mod L)
                ' The other chain is walked backward from the start point. VB's Mod keeps the sign
                ' of the dividend, so L is added before the second Mod. For example, sA=80 with a
                ' step back of 90 gives 90.
                Dim c2 As Coordinate = tIdx.ExtractPoint(((sA - f * len2) Mod L + L) Mod L)
                ' Each point is the midpoint of the two samples with Z set to 0. At f=0 both
                ' samples are at the start point, and at f=1 both are at the end point.
                Dim tP As New OOCGeomBaseXYZR((c1.X + c2.X) / 2, (c1.Y + c2.Y) / 2, 0)
                ' Points within Tol of the previous one are dropped.
                If RetArr.Count = 0 OrElse tP.DistanceTo(RetArr(RetArr.Count - 1)) > Tol Then RetArr.Add(tP)
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' Points along a line at the distances (DivideType 0: each distance from the previous point, repeated
        ''' with the last distance to the end; 1: stations from the start). Rotation = direction of the line.
        ''' </summary>
        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Dim tObj As OOCGeomBase = FindObjOrMsg(Nothing, ExternalID)
            ' An unknown object gives Nothing, while the overload below gives an empty array for
            ' bad input.
            If tObj Is Nothing Then Return Nothing
            Return GetArcDividePositions(MsgID, tObj.Vertizes, Distances, DivideType)
        End Function

        Public Function GetArcDividePositions(ByVal MsgID As OOCKernelMessage, ByVal Vertizes As TORTERIOArray, ByVal Distances As TORTERIOArray, ByVal DivideType As Integer) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim gLine As LineString = KernelGeom.ToLine(Vertizes)
            If gLine Is Nothing OrElse Distances Is Nothing OrElse Distances.Count = 0 Then Return RetArr
            Dim tIdx As New LengthIndexedLine(gLine)
            Dim tStations As New List(Of Double)
            If DivideType = 1 Then
                ' With type 1, distances are absolute stations in the given order, and values
                ' outside the line are dropped.
                tStations.AddRange(Distances.Cast(Of Object).Select(Function(d) CDbl(d)).Where(Function(d) d >= 0 AndAlso d <= gLine.Length))
            Else
                Dim s As Double = 0, k As Integer = 0
                Do
                    ' After the list runs out, its last distance repeats. For example, {2,5} on a
                    ' line of length 20 gives 2, 7, 12 and 17, and 22 stops the loop.
                    Dim d As Double = CDbl(Distances(Math.Min(k, Distances.Count - 1)))
                    ' A zero or negative distance ends the loop, so it cannot run forever.
                    If d <= Tol Then Exit Do
                    s += d : k += 1
                    If s > gLine.Length + Tol Then Exit Do
                    ' A station that overshoots by at most Tol is placed exactly at the end.
                    tStations.Add(Math.Min(s, gLine.Length))
                Loop While tStations.Count < 100000
            End If
            For Each s As Double In tStations
                Dim c As Coordinate = tIdx.ExtractPoint(s)
                ' The rotation is the direction, in radians, of the chord from Tol before to Tol
                ' after the station.
                Dim c1 As Coordinate = tIdx.ExtractPoint(Math.Max(0, s - Tol)), c2 As Coordinate = tIdx.ExtractPoint(Math.Min(gLine.Length, s + Tol))
                ' A missing Z, which is NaN, becomes 0.
                RetArr.Add(New OOCGeomBaseXYZR(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z), Math.Atan2(c2.Y - c1.Y, c2.X - c1.X)))
            Next
            Return RetArr
        End Function
#End Region

    End Class

End Namespace

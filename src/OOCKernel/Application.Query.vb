Imports NetTopologySuite.Geometries
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel

    Partial Public Class Application

#Region "Queries"
        'is the point inside the polygon object and not inside one of its children (islands)?
        Private Function PolyContainsPoint(ByVal GeomObj As OOCGeomBase, ByVal P As Point) As Boolean
            Dim g As Geometry = KernelGeom.ToGeometry(GeomObj)
            ' A missing geometry or a point outside the outer outline ends the test at once,
            ' before any child is converted.
            If g Is Nothing OrElse Not g.Covers(P) Then Return False
            For Each tChild As OOCGeomBase In GeomObj.ChildObjects
                Dim gC As Geometry = KernelGeom.ToGeometry(tChild)
                ' Only the direct ChildObjects are checked, so a point in an island counts as
                ' outside even if a deeper child polygon lies there.
                If gC IsNot Nothing AndAlso gC.Contains(P) Then Return False
            Next
            Return True
        End Function

        'objects of a theme at a point: polygons containing it (smallest first; with WithParents also those whose island holds it),
        'lines/points within the pick distance (nearest first)
        Private Function ElementsAtPoint(ByVal Theme As cOOCTheme, ByVal Pnt As OOCGeomBaseXYZR, ByVal Result As TORTERIOArray, Optional ByVal WithParents As Boolean = False) As TORTERIOArray
            ' The point is converted once and reused for every object and distance test in the
            ' loop.
            Dim P As Point = KernelGeom.ToPoint(Pnt)
            ' Parent and child links are rebuilt first when flagged dirty, because both the island
            ' test and AreaNetto below read the object tree.
            If Theme.ParentsDirty Then CalcParents(Theme)
            Dim tHits As New List(Of KeyValuePair(Of Double, OOCGeomBase))
            For Each tObj As OOCGeomBase In Theme.GeomObjects
                If Theme.IsPoly Then
                    ' With WithParents, a plain Covers on the full outline also accepts polygons
                    ' whose island holds the point; a missing geometry gives Nothing through ?.
                    ' and counts as no hit. Hits are keyed by AreaNetto, so the smallest polygon
                    ' comes first.
                    If If(WithParents, KernelGeom.ToGeometry(tObj)?.Covers(P), PolyContainsPoint(tObj, P)) Then tHits.Add(New KeyValuePair(Of Double, OOCGeomBase)(tObj.AreaNetto, tObj))
                Else
                    Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                    ' For lines and points the sort key is the distance itself: a line passing 0.3
                    ' from the point with PickDist 0.5 is kept with key 0.3, and one at 0.6 is
                    ' dropped.
                    If g IsNot Nothing AndAlso g.Distance(P) <= PickDist Then tHits.Add(New KeyValuePair(Of Double, OOCGeomBase)(g.Distance(P), tObj))
                End If
            Next
            ' OrderBy is stable, so hits with equal keys keep the theme's object order; they are
            ' appended after anything Result already held.
            For Each tHit In tHits.OrderBy(Function(h) h.Key)
                Result.Add(tHit.Value)
            Next
            ' The same Result instance is returned, which lets the caller collect hits of several
            ' themes in one array.
            Return Result
        End Function

        ''' <summary>Objects of all themes at the point; WithParents: also the polygons around an island holding the point.</summary>
        Public Function GetElementsByPoint(ByVal Point As OOCGeomBaseXYZR, ByVal WithParents As Boolean) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            ' A missing point gives an empty array rather than Nothing.
            If Point Is Nothing Then Return RetArr
            For Each tTheme As cOOCTheme In pThemes
                ' Themes are visited in pThemes order, and each appends its own sorted hits, so
                ' the sorting holds within a theme only.
                ElementsAtPoint(tTheme, Point, RetArr, WithParents)
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' Queries a single theme and never includes parent polygons, since ElementsAtPoint's
        ''' WithParents defaults to False.
        ''' </summary>
        Public Function GetElementsByPoint(ByVal ThemeID As Integer, ByVal Point As OOCGeomBaseXYZR) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            ' An unknown theme or a missing point gives an empty array.
            If tTheme Is Nothing OrElse Point Is Nothing Then Return RetArr
            Return ElementsAtPoint(tTheme, Point, RetArr)
        End Function

        ''' <summary>Objects of all themes inside the closed outline (IncludeCrossing: also those crossing it).</summary>
        Public Function GetElementsByPoly(ByVal Vertizes As TORTERIOArray, ByVal IncludeCrossing As Boolean) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            For Each tTheme As cOOCTheme In pThemes
                ' Each theme's results are appended in pThemes order, and the search outline is
                ' rebuilt once per theme.
                RetArr.AddRange(GetElementsByPoly(Vertizes, tTheme, IncludeCrossing))
            Next
            Return RetArr
        End Function

        Public Function GetElementsByPoly(ByVal Vertizes As TORTERIOArray, ByVal Theme As cOOCTheme, ByVal IncludeCrossing As Boolean) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            ' The outline is checked before the theme, so an unusable outline is reported even
            ' when Theme is Nothing.
            Dim gPoly As Geometry = KernelGeom.ToPolygon(Vertizes)
            If gPoly Is Nothing Then
                MessageAdd2("Kernel: Suchpolygon ungültig oder nicht geschlossen", Nothing, MsgTypes.Kernel)
                Return RetArr
            End If
            If Theme Is Nothing Then Return RetArr
            ' The search area is widened by Tol, so objects that run along the outline, or poke
            ' out of it by no more than Tol, still count as inside.
            Dim gTest As Geometry = gPoly.Buffer(Tol)
            For Each tObj As OOCGeomBase In Theme.GeomObjects
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                If g Is Nothing Then Continue For
                ' Crossing is tested against the unwidened outline; objects that lie within Tol
                ' outside it without touching it are only taken through the widened Covers test.
                If gTest.Covers(g) OrElse (IncludeCrossing AndAlso gPoly.Intersects(g)) Then RetArr.Add(tObj)
            Next
            Return RetArr
        End Function

        ''' <summary>Lines of the theme crossing the polygon (CheckAllArcVertizes: lying completely inside).</summary>
        Public Function GetArcsInPolygon(ByVal Poly As OOCGeomPoly, ByVal ArcThemeID As Integer, ByVal CheckAllArcVertizes As Boolean) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tTheme As cOOCTheme = ThemeOrMsg(ArcThemeID)
            Dim gPoly As Geometry = KernelGeom.ToGeometry(Poly)
            If tTheme Is Nothing OrElse gPoly Is Nothing Then Return RetArr
            ' CheckAllArcVertizes uses the Tol-widened outline, so a line whose end lies on or
            ' just past the border still counts as lying inside.
            Dim gTest As Geometry = gPoly.Buffer(Tol)
            For Each tObj As OOCGeomBase In tTheme.GeomObjects
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                If g Is Nothing Then Continue For
                ' Without CheckAllArcVertizes, any contact with the polygon counts, including a
                ' line that merely touches its border.
                If If(CheckAllArcVertizes, gTest.Covers(g), gPoly.Intersects(g)) Then RetArr.Add(tObj)
            Next
            Return RetArr
        End Function

        ''' <summary>A point inside the closed outline (interior point, not on the border).</summary>
        Public Function GetPointInPolygon(ByVal Vertizes As TORTERIOArray) As OOCGeomBaseXYZR
            Dim g As Geometry = KernelGeom.ToPolygon(Vertizes)
            If g Is Nothing Then
                MessageAdd2("Kernel: Polygon ungültig oder nicht geschlossen", Nothing, MsgTypes.Kernel)
                Return Nothing
            End If
            ' InteriorPoint lies inside the polygon's area even for concave or holed shapes,
            ' unlike a centroid, which can fall outside.
            Dim ip As Point = g.InteriorPoint
            ' Z is always set to 0 because the two-dimensional geometry carries no height.
            Return New OOCGeomBaseXYZR(ip.X, ip.Y, 0)
        End Function

        Public Function GetObjectByExternalID(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As Object
            Return FindObj(Theme, ExternalID)
        End Function

        Public Function GetObjectByExternalID(ByVal ExternalID As Long) As Object
            Return FindObj(ExternalID)
        End Function

        Public Function GetAnnotations(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray
            Dim tObj As OOCGeomBase = FindObj(pThemes.Theme_GetByID(ThemeID), ExternalID)
            If tObj Is Nothing Then Return New TORTERIOArray
            ' An unknown object gives an empty array rather than Nothing.
            Return New TORTERIOArray(tObj.LabelObjects)
        End Function

        ''' <summary>Annotations of the theme lying inside the polygon ExternalID.</summary>
        Public Function GetAnnotationsInPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
            Dim tObj As OOCGeomBase = FindObj(tTheme, ExternalID)
            ' Only polygon objects are searched, and any other kind of object gives an empty
            ' array.
            If tObj Is Nothing OrElse Not TypeOf tObj Is OOCGeomPoly Then Return RetArr
            For Each tAnno As OOCGeomAnnotation In tTheme.AnnotationObjects
                ' Each annotation is placed by its first vertex only, and PolyContainsPoint
                ' rejects annotations whose anchor lies in one of the polygon's islands;
                ' annotations without vertices are skipped.
                If tAnno.Vertizes.Count > 0 AndAlso PolyContainsPoint(tObj, KernelGeom.ToPoint(tAnno.Vertizes(0))) Then RetArr.Add(tAnno)
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' Label points for the objects of the theme in the window that have no visible annotation
        ''' (annotations with TempStr "" are hidden in the active scales); ExcludeObjectsArr: attribute sets to leave out.
        ''' </summary>
        Public Function getMissingAnnotationsCoords(ByVal ThemeID As Integer, ByVal LowerLeft As Double(), ByVal UpperRight As Double(), ByVal ExcludeObjectsArr As TORTERIOArray) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
            If tTheme Is Nothing Then Return RetArr
            ' Envelope takes x1, x2, y1, y2, so index 0 of each corner is X and index 1 is Y.
            Dim tWin As New Envelope(LowerLeft(0), UpperRight(0), LowerLeft(1), UpperRight(1))
            For Each tObj As OOCGeomBase In tTheme.GeomObjects
                ' Objects whose attributes match any of the excluded sets are skipped before their
                ' labels are examined.
                If AttsMatchAny(tObj.Attributes, ExcludeObjectsArr) Then Continue For
                ' An object is skipped as soon as one label is visible, that is, has TempStr
                ' Nothing or a non-empty text. An object with no labels at all passes and receives
                ' a point.
                If tObj.LabelObjects.Cast(Of OOCGeomAnnotation).Any(Function(a) a.TempStr Is Nothing OrElse a.TempStr <> "") Then Continue For
                Dim tPos As OOCGeomBaseXYZR = LabelPoint(tObj)
                ' Envelope.Contains includes the edges, so for a window from (0,0) to (10,10) a
                ' label point at (10,5) is returned.
                If tPos IsNot Nothing AndAlso tWin.Contains(tPos.X, tPos.Y) Then RetArr.Add(tPos)
            Next
            Return RetArr
        End Function

        ''' <summary>Sum of the net areas of the polygons of the theme with the OOCObjectID matching the filter expression (e.g. "(NUTZ=1) &amp;&amp; (ART='W')").</summary>
        Public Function GetAreaBalance(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal OOCObjectID As Integer, ByVal FilterStr As String) As Double
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing Then Return 0
            ' Parent data is recalculated before AreaNetto is summed, so the island areas it
            ' depends on are up to date.
            If tTheme.ParentsDirty Then CalcParents(tTheme)
            Dim tSum As Double = 0
            For Each tObj As OOCGeomBase In tTheme.GeomObjects
                ' The comparison is done as text: an OOCObjectID of 7 matches an attribute value
                ' of "7" but not "07".
                If tObj.AttributeValue("OOCObjectID") <> OOCObjectID.ToString Then Continue For
                ' A Nothing or blank filter lets every object with the right OOCObjectID through.
                If FilterStr IsNot Nothing AndAlso FilterStr.Trim.Length > 0 AndAlso Not FilterMatch(FilterStr, tObj.Attributes) Then Continue For
                tSum += tObj.AreaNetto
            Next
            Return tSum
        End Function

        ''' <summary>Pairs of overlapping polygons of the theme: TORTERIOArray(polyA, polyB) each.</summary>
        Public Function FindDoublePolys(ByVal ThemeID As Integer) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing Then Return RetArr
            If tTheme.ParentsDirty Then CalcParents(tTheme)
            ' The objects and their geometries are converted once into parallel lists, so index i
            ' refers to the same object in both lists.
            Dim tObjs As List(Of OOCGeomBase) = tTheme.GeomObjects.Cast(Of OOCGeomBase).ToList
            Dim tGeoms As List(Of Geometry) = tObjs.Select(Function(o) KernelGeom.ToGeometry(o)).ToList
            For i As Integer = 0 To tObjs.Count - 1
                ' Starting j at i + 1 visits each unordered pair once, so a pair is reported as
                ' (A, B) and never again as (B, A).
                For j As Integer = i + 1 To tObjs.Count - 1
                    If tGeoms(i) Is Nothing OrElse tGeoms(j) Is Nothing Then Continue For
                    'islands (children) lie inside their parent on purpose
                    If IsAncestor(tObjs(i), tObjs(j)) OrElse IsAncestor(tObjs(j), tObjs(i)) Then Continue For
                    ' The cheap envelope test rules out distant pairs before the costly exact
                    ' intersection.
                    If Not tGeoms(i).EnvelopeInternal.Intersects(tGeoms(j).EnvelopeInternal) Then Continue For
                    ' Overlaps must exceed ten times Tol squared: with Tol 0.01 that is 0.001, so
                    ' polygons that only share a border, or overlap by a sliver, are not reported.
                    If tGeoms(i).Intersects(tGeoms(j)) AndAlso tGeoms(i).Intersection(tGeoms(j)).Area > Tol * Tol * 10 Then RetArr.Add(New TORTERIOArray From {tObjs(i), tObjs(j)})
                Next
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' Walks up the ParentObject chain from GeomObj, so it finds grandparents as well as direct
        ''' parents, and an object with no parent gives False at once.
        ''' </summary>
        Private Shared Function IsAncestor(ByVal Anc As OOCGeomBase, ByVal GeomObj As OOCGeomBase) As Boolean
            Dim tP As OOCGeomBase = GeomObj.ParentObject
            Do While tP IsNot Nothing
                If tP Is Anc Then Return True
                tP = tP.ParentObject
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Gaps in the polygon themes (holes of their union not covered by any polygon):
        ''' Item(0) start points, Item(1) end points of the gap border segments.
        ''' </summary>
        Public Function GetIslandPoints(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal WithOutOutlinePoints As Boolean) As TORTERIOArray
            Dim tStarts As New TORTERIOArray, tEnds As New TORTERIOArray
            Dim tGeoms As New List(Of Geometry)
            ' Each entry of ThemeIDs is converted with CInt, and unknown themes are skipped after
            ' ThemeOrMsg has handled them.
            For Each tID As Object In ThemeIDs
                Dim tTheme As cOOCTheme = ThemeOrMsg(CInt(tID))
                If tTheme Is Nothing Then Continue For
                For Each tObj As OOCGeomBase In tTheme.GeomObjects
                    tGeoms.Add(KernelGeom.ToGeometry(tObj))
                Next
            Next
            ' All polygons of all the listed themes are merged, so a gap counts only when it is
            ' enclosed by the union and covered by no polygon of any listed theme.
            Dim gAll As Geometry = KernelGeom.UnionAll(tGeoms)
            ' The interior rings of the merged polygons are exactly the enclosed, uncovered areas.
            For Each tPoly As Polygon In KernelGeom.Polygons(gAll)
                Dim tRings As New List(Of LineString)(tPoly.InteriorRings)
                For Each tRing As LineString In tRings
                    ' Rings enclosing no more than Tol squared of area are treated as rounding
                    ' noise and ignored.
                    If Factory.CreatePolygon(tRing.Coordinates).Area <= Tol * Tol Then Continue For
                    Dim c As Coordinate() = tRing.Coordinates
                    ' A ring's coordinate list repeats its first point at the end, so stopping at
                    ' Length - 2 yields one segment per edge: a square ring of 5 coordinates gives
                    ' 4 start/end pairs.
                    For k As Integer = 0 To c.Length - 2
                        tStarts.Add(New OOCGeomBaseXYZR(c(k).X, c(k).Y, 0))
                        tEnds.Add(New OOCGeomBaseXYZR(c(k + 1).X, c(k + 1).Y, 0))
                    Next
                Next
            Next
            ' Nothing, rather than an empty array, signals that no gap was found.
            If tStarts.Count = 0 Then Return Nothing
            Return New TORTERIOArray From {tStarts, tEnds}
        End Function
#End Region

#Region "Dissolved outlines"
        'connected polygons of the theme around Start (sharing borders), among Candidates
        Private Function ConnectedGroup(ByVal Start As OOCGeomBase, ByVal Candidates As List(Of OOCGeomBase)) As List(Of OOCGeomBase)
            ' The spatial index holds each candidate with its already converted geometry, so the
            ' flood search below converts every candidate only once.
            Dim tIndex As New NetTopologySuite.Index.Strtree.STRtree(Of KeyValuePair(Of OOCGeomBase, Geometry))
            For Each tCand As OOCGeomBase In Candidates
                Dim g As Geometry = KernelGeom.ToGeometry(tCand)
                ' Candidates without a geometry are never indexed and so can never join the group.
                If g IsNot Nothing Then tIndex.Insert(g.EnvelopeInternal, New KeyValuePair(Of OOCGeomBase, Geometry)(tCand, g))
            Next
            ' Start always belongs to the group, even when it is not among the candidates, and the
            ' HashSet prevents any polygon being added twice.
            Dim tGroup As New List(Of OOCGeomBase) From {Start}
            Dim tInGroup As New HashSet(Of OOCGeomBase) From {Start}
            Dim tQueue As New Queue(Of Geometry)
            tQueue.Enqueue(KernelGeom.ToGeometry(Start))
            ' This is a breadth-first search, so a chain A-B-C joins C to A's group even if A and
            ' C do not touch.
            Do While tQueue.Count > 0
                Dim gCur As Geometry = tQueue.Dequeue
                If gCur Is Nothing Then Continue Do
                ' Widening by Tol makes neighbours whose shared border is not exactly matched
                ' still count as touching.
                Dim gB As Geometry = gCur.Buffer(Tol)
                For Each tHit In tIndex.Query(gB.EnvelopeInternal)
                    If tInGroup.Contains(tHit.Key) Then Continue For
                    ' Requiring more than Tol squared of overlap separates edge contact from
                    ' corner contact: with Tol 0.01, a shared border 1 long gives about 0.02,
                    ' while a single touching corner gives about 0.785 times Tol squared and is
                    ' rejected.
                    If gB.Intersects(tHit.Value) AndAlso gB.Intersection(tHit.Value).Area > Tol * Tol Then
                        tGroup.Add(tHit.Key) : tInGroup.Add(tHit.Key)
                        tQueue.Enqueue(tHit.Value)
                    End If
                Next
            Loop
            Return tGroup
        End Function

        'outline of the group: Item(0) outer ring (TempStr = hex handles ";"), Item(1..) holes
        Private Function GroupOutline(ByVal Start As OOCGeomBase, ByVal Group As List(Of OOCGeomBase), ByVal IncludeIslands As Boolean) As TORTERIOArray
            'each member without its islands (children) that are not in the group
            Dim tKeep As New HashSet(Of OOCGeomBase)(Group)
            Dim tNetto As New Dictionary(Of OOCGeomBase, Geometry)
            For Each tObj As OOCGeomBase In Group
                ' NettoGeometry cuts away only the islands that are not themselves in the group,
                ' so an island belonging to the group stays filled in the merged outline.
                Dim g As Geometry = NettoGeometry(tObj, tKeep)
                ' Members that end up empty, or have no geometry, drop out, and only those that
                ' remain are reported in TempStr below.
                If g IsNot Nothing AndAlso Not g.IsEmpty Then tNetto(tObj) = g
            Next
            Dim gU As Geometry = KernelGeom.UnionAll(tNetto.Values)
            If gU Is Nothing Then Return Nothing
            Dim gStart As Geometry = KernelGeom.ToGeometry(Start)
            ' If the merged shape falls into several parts, the part that overlaps Start the most
            ' is kept. A Start without a geometry scores 0 everywhere, so the first part wins.
            Dim tPoly As Polygon = KernelGeom.Polygons(gU).OrderByDescending(Function(p) If(gStart IsNot Nothing AndAlso p.Intersects(gStart), p.Intersection(gStart).Area, 0)).FirstOrDefault
            If tPoly Is Nothing Then Return Nothing
            ' Preparing the chosen part speeds up the repeated Covers tests, one per member, on
            ' the next lines.
            Dim tPrepared = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(tPoly)
            Dim RetArr As New TORTERIOArray
            Dim tOuter As TORTERIOArray = KernelGeom.FromCoords(tPoly.ExteriorRing.Coordinates)
            ' Members are reported when their interior point lies in the chosen part, with their
            ' ExternalIDs written in hexadecimal: IDs 255 and 16 give "FF;10".
            tOuter.TempStr = String.Join(";", tNetto.Where(Function(kv) tPrepared.Covers(kv.Value.InteriorPoint)).Select(Function(kv) Hex(kv.Key.ExternalID)))
            RetArr.Add(tOuter)
            ' Holes are added after the outer ring only on request, so Item(0) is always the outer
            ' ring.
            If IncludeIslands Then
                For Each tRing As LineString In tPoly.InteriorRings
                    RetArr.Add(KernelGeom.FromCoords(tRing.Coordinates))
                Next
            End If
            Return RetArr
        End Function

        ''' <summary>
        ''' Only direct children are cut away, and any in Keep are left in place; the result may be
        ''' an empty geometry, which callers have to check.
        ''' </summary>
        Private Function NettoGeometry(ByVal GeomObj As OOCGeomBase, ByVal Keep As HashSet(Of OOCGeomBase)) As Geometry
            Dim g As Geometry = KernelGeom.ToGeometry(GeomObj)
            If g Is Nothing Then Return Nothing
            For Each tChild As OOCGeomBase In GeomObj.ChildObjects
                If Keep.Contains(tChild) Then Continue For
                Dim gC As Geometry = KernelGeom.ToGeometry(tChild)
                ' Each Difference works on the result of the one before, so overlapping children
                ' are subtracted without error.
                If gC IsNot Nothing Then g = g.Difference(gC)
            Next
            Return g
        End Function

        ''' <summary>Outline of the connected polygons of the theme with the same values of the given attributes as ExternalID.</summary>
        Public Function GetDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Collection,
                                           ByVal IncludeIslands As Boolean, ByVal DoDraw As Boolean, Optional ByVal ExactChildCheck As Boolean = False) As TORTERIOArray
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            Dim tStart As OOCGeomBase = FindObjOrMsg(tTheme, ExternalID)
            ' The start object itself is not checked against Attributes, so it always heads the
            ' group even if its own values differ.
            If tStart Is Nothing OrElse Not tTheme.IsPoly Then Return Nothing
            ' With ExactChildCheck, only polygons that share Start's parent are candidates, so a
            ' group never extends across island levels.
            Dim tCand As List(Of OOCGeomBase) = tTheme.GeomObjects.Cast(Of OOCGeomBase).Where(Function(o) AttsMatch(o.Attributes, Attributes) AndAlso (Not ExactChildCheck OrElse o.ParentObject Is tStart.ParentObject)).ToList
            Return GroupOutline(tStart, ConnectedGroup(tStart, tCand), IncludeIslands)
        End Function

        ''' <summary>As GetDisolvedOutline, the group being the polygons matching any of the attribute sets.</summary>
        Public Function GetDisolvedOutlineAttributeAr(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal AttributeCollArr As TORTERIOArray,
                                                      ByVal WithoutIslandOutlines As Boolean, ByVal DoDraw As Boolean, Optional ByVal ExactChildCheck As Boolean = False) As TORTERIOArray
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            Dim tStart As OOCGeomBase = FindObjOrMsg(tTheme, ExternalID)
            ' Unlike GetDisolvedOutline, this variant returns Nothing when the start object
            ' matches none of the attribute sets.
            If tStart Is Nothing OrElse Not tTheme.IsPoly OrElse Not AttsMatchAny(tStart.Attributes, AttributeCollArr) Then Return Nothing
            Dim tCand As List(Of OOCGeomBase) = tTheme.GeomObjects.Cast(Of OOCGeomBase).Where(Function(o) AttsMatchAny(o.Attributes, AttributeCollArr) AndAlso (Not ExactChildCheck OrElse o.ParentObject Is tStart.ParentObject)).ToList
            ' WithoutIslandOutlines is inverted into GroupOutline's IncludeIslands.
            Return GroupOutline(tStart, ConnectedGroup(tStart, tCand), Not WithoutIslandOutlines)
        End Function

        ''' <summary>Outlines of the children (islands) of a polygon, touching children dissolved (filtered by Attributes unless AllChildsDissolved).</summary>
        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal GeomPoly As OOCGeomPoly, ByVal Attributes As Collection, ByVal AllChildsDissolved As Boolean) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            If GeomPoly Is Nothing Then Return RetArr
            ' Parent data is refreshed so that ChildObjects is current before the islands are
            ' read.
            If GeomPoly.Theme IsNot Nothing AndAlso GeomPoly.Theme.ParentsDirty Then CalcParents(GeomPoly.Theme)
            ' When AllChildsDissolved is set, OrElse skips AttsMatch entirely, so Attributes is
            ' never consulted.
            Dim tChildren = GeomPoly.ChildObjects.Cast(Of OOCGeomBase).Where(Function(c) AllChildsDissolved OrElse AttsMatch(c.Attributes, Attributes))
            ' Children that touch or overlap are merged into one shape, while separate children
            ' stay separate parts.
            Dim gU As Geometry = KernelGeom.UnionAll(tChildren.Select(Function(c) KernelGeom.ToGeometry(c)))
            For Each tPoly As Polygon In KernelGeom.Polygons(gU)
                ' Only exterior rings are returned, so any holes inside the merged children are
                ' dropped.
                RetArr.Add(KernelGeom.FromCoords(tPoly.ExteriorRing.Coordinates))
            Next
            Return RetArr
        End Function

        Public Function GetChildDisolvedOutline(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Collection, ByVal AllChildsDissolved As Boolean) As TORTERIOArray
            ' This overload returns Nothing when the theme or object is unknown, or when the
            ' object is not a polygon, whereas the object overload returns an empty array when
            ' given Nothing.
            Dim tObj As OOCGeomPoly = TryCast(FindObjOrMsg(ThemeOrMsg(ThemeID), ExternalID), OOCGeomPoly)
            If tObj Is Nothing Then Return Nothing
            Return GetChildDisolvedOutline(MsgID, tObj, Attributes, AllChildsDissolved)
        End Function
#End Region

#Region "Neighbours"
        ''' <summary>
        ''' The outline (segmented) with each vertex's TempStr = ExternalID of the polygon of the theme
        ''' sharing the segment starting there ("" when none); ExcludeIDs: ";"-list of ExternalIDs to ignore.
        ''' </summary>
        Public Function getNeighboursIs2Poly(ByVal Theme As cOOCTheme, ByVal Vertizes As TORTERIOArray, ByVal ExcludeIDs As String) As TORTERIOArray
            ' The list is split on ";" and trimmed, so "12; 34" excludes the IDs 12 and 34, and a
            ' Nothing list becomes an empty string.
            Dim tExcl As New HashSet(Of String)((If(ExcludeIDs, "")).Split(";"c).Select(Function(s) s.Trim))
            Dim tNeighbours As New List(Of KeyValuePair(Of OOCGeomBase, Geometry))
            If Theme IsNot Nothing Then
                For Each tObj As OOCGeomBase In Theme.GeomObjects
                    If tExcl.Contains(tObj.ExternalID.ToString) Then Continue For
                    Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                    ' Boundaries are used rather than areas, so distances in TagSegments are
                    ' measured to a neighbour's outline and not to its interior.
                    If g IsNot Nothing Then tNeighbours.Add(New KeyValuePair(Of OOCGeomBase, Geometry)(tObj, g.Boundary))
                Next
            End If
            ' With no theme the neighbour list is empty, and every piece is left untagged.
            Return TagSegments(Vertizes, tNeighbours)
        End Function

        'splits the segments at the neighbours' vertices and tags each piece with the neighbour lying along it
        Private Function TagSegments(ByVal Vertizes As TORTERIOArray, ByVal Neighbours As List(Of KeyValuePair(Of OOCGeomBase, Geometry))) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim tSeg As TORTERIOArray = KernelGeom.SegmentedVerts(Vertizes)
            ' The result keeps the input outline's TempStr.
            RetArr.TempStr = If(Vertizes IsNot Nothing, Vertizes.TempStr, "")
            For i As Integer = 0 To tSeg.Count - 1
                Dim P1 As OOCGeomBaseXYZR = tSeg(i)
                ' The last point begins no segment, so it is copied untagged and ends the loop.
                If i = tSeg.Count - 1 Then
                    RetArr.Add(New OOCGeomBaseXYZR(P1.X, P1.Y, P1.Z))
                    Exit For
                End If
                Dim P2 As OOCGeomBaseXYZR = tSeg(i + 1)
                Dim tLine As New LineSegment(New Coordinate(P1.X, P1.Y), New Coordinate(P2.X, P2.Y))
                'break points: neighbour vertices lying on the segment
                Dim tFracs As New SortedSet(Of Double) From {0}
                For Each tN In Neighbours
                    ' The envelope check skips neighbours whose extent does not meet the segment's
                    ' box before their coordinates are scanned.
                    If Not tN.Value.EnvelopeInternal.Intersects(New Envelope(tLine.P0, tLine.P1)) Then Continue For
                    For Each c As Coordinate In tN.Value.Coordinates
                        If tLine.Distance(c) <= Tol Then
                            Dim f As Double = tLine.ProjectionFactor(c)
                            ' A split is made only when it lies more than Tol from both ends. For
                            ' a segment 10 long with Tol 0.01, a vertex at 4 gives f 0.4 and
                            ' splits it, but one 0.005 from the start does not. The SortedSet
                            ' discards duplicates.
                            If f > 0.000001 AndAlso f < 0.999999 AndAlso tLine.Length * Math.Min(f, 1 - f) > Tol Then tFracs.Add(f)
                        End If
                    Next
                Next
                Dim tFracList As List(Of Double) = tFracs.ToList
                ' Adding 1 closes the last piece, so n fractions give n pieces, from 0 to the
                ' first split and so on up to the segment's end.
                tFracList.Add(1)
                For k As Integer = 0 To tFracList.Count - 2
                    Dim cA As Coordinate = tLine.PointAlong(tFracList(k))
                    ' Testing each piece at its midpoint avoids counting a neighbour that only
                    ' touches at the piece's ends.
                    Dim cMid As Coordinate = tLine.PointAlong((tFracList(k) + tFracList(k + 1)) / 2)
                    ' Z is interpolated linearly along the segment: with P1.Z 0 and P2.Z 10, a
                    ' piece starting at fraction 0.4 gets Z 4.
                    Dim tVert As New OOCGeomBaseXYZR(cA.X, cA.Y, P1.Z + (P2.Z - P1.Z) * tFracList(k))
                    Dim pMid As Point = Factory.CreatePoint(cMid)
                    For Each tN In Neighbours
                        If tN.Value.Distance(pMid) <= Tol Then
                            tVert.TempStr = tN.Key.ExternalID.ToString
                            ' If several neighbours lie along a piece, the first in list order
                            ' names it.
                            Exit For
                        End If
                    Next
                    RetArr.Add(tVert)
                Next
            Next
            Return RetArr
        End Function

        ''' <summary>
        ''' The parts of the outline that do not run along a neighbour polygon of the themes SplitterThemeIDs
        ''' matching one of the attribute sets (ExternalID_StrList: ";"-list of IDs to ignore). Returns vertex arrays.
        ''' </summary>
        Public Function SplitPolyByNeighbourV02(ByVal PolyVertizes As TORTERIOArray, ByVal SplitterThemeIDs As TORTERIOArray, ByVal SplitterAttributes As TORTERIOArray, ByVal ExternalID_StrList As String) As TORTERIOArray
            Dim tExcl As New HashSet(Of String)((If(ExternalID_StrList, "")).Split(";"c).Select(Function(s) s.Trim))
            Dim tNeighbours As New List(Of KeyValuePair(Of OOCGeomBase, Geometry))
            For Each tTheme As cOOCTheme In pThemes
                If Not tTheme.IsPoly Then Continue For
                ' Theme filtering applies only when at least one listed ID belongs to an existing
                ' theme. If none does, every polygon theme supplies neighbours.
                If SplitterThemeIDs IsNot Nothing AndAlso SplitterThemeIDs.Count > 0 AndAlso pThemes.Cast(Of cOOCTheme).Any(Function(t) SplitterThemeIDs.Contains(t.ID)) AndAlso Not SplitterThemeIDs.Contains(tTheme.ID) Then Continue For
                For Each tObj As OOCGeomBase In tTheme.GeomObjects
                    ' A neighbour must not be excluded by ID and must match at least one attribute
                    ' set.
                    If tExcl.Contains(tObj.ExternalID.ToString) OrElse Not AttsMatchAny(tObj.Attributes, SplitterAttributes) Then Continue For
                    Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                    If g IsNot Nothing Then tNeighbours.Add(New KeyValuePair(Of OOCGeomBase, Geometry)(tObj, g.Boundary))
                Next
            Next
            Dim tTagged As TORTERIOArray = TagSegments(PolyVertizes, tNeighbours)
            Dim RetArr As New TORTERIOArray
            Dim tRun As TORTERIOArray = Nothing
            For i As Integer = 0 To tTagged.Count - 1
                Dim tV As OOCGeomBaseXYZR = tTagged(i)
                ' A piece is visible when no neighbour tagged it. The last vertex is never
                ' visible, so any open run is closed there.
                Dim tVisible As Boolean = i < tTagged.Count - 1 AndAlso tV.TempStr = ""
                If tVisible Then
                    If tRun Is Nothing Then tRun = New TORTERIOArray
                    tRun.Add(New OOCGeomBaseXYZR(tV.X, tV.Y, tV.Z))
                ElseIf tRun IsNot Nothing Then
                    ' The first non-visible vertex is added as the run's end point, since the
                    ' visible piece runs up to it. With tags "", "", "5", "" and then the final
                    ' vertex, the runs are v0 to v2 and v3 to the final vertex.
                    tRun.Add(New OOCGeomBaseXYZR(tV.X, tV.Y, tV.Z))
                    RetArr.Add(tRun)
                    tRun = Nothing
                End If
            Next
            'a run wrapping round the start of a closed outline is joined to the first run
            If RetArr.Count > 1 Then
                Dim tFirst As TORTERIOArray = RetArr(0), tLast As TORTERIOArray = RetArr(RetArr.Count - 1)
                Dim tStart As OOCGeomBaseXYZR = tFirst(0)
                ' On a closed outline the last run ends where the first begins, and the two are
                ' one stretch cut at the vertex list's start.
                If tStart.DistanceTo(tLast(tLast.Count - 1)) <= Tol Then
                    ' Dropping the duplicate end point and appending the first run gives one run,
                    ' for example v3, v0, v1, v2, which replaces the first run.
                    tLast.RemoveAt(tLast.Count - 1)
                    tLast.AddRange(tFirst)
                    RetArr(0) = tLast
                    RetArr.RemoveAt(RetArr.Count - 1)
                End If
            End If
            Return RetArr
        End Function
#End Region

    End Class

End Namespace

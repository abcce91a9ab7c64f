Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Polygonize
Imports NetTopologySuite.Operation.Union

Namespace OOCKernel

    ''' <summary>
    ''' Glue between the kernel's vertex arrays (with bulges) and NetTopologySuite geometries.
    ''' Bulge arcs are segmented by the tolerances of the active kernel.
    ''' </summary>
    Friend Module KernelGeom
        ''' <summary>
        ''' One shared factory builds every geometry here. The three Seg settings are module-wide,
        ''' so they apply to all later segmentation until changed. A MaxBulgeDist or
        ''' MinCircleSegments of 0 switches that rule off.
        ''' </summary>
        Friend Factory As New GeometryFactory()
        Friend SegTolerance As Double = 0.001
        Friend SegMaxBulgeDist As Double = 0
        Friend SegMinCircleSegments As Integer = 0

        ''' <summary>
        ''' Returns Nothing for items that are not vertices, so SegmentedVerts can skip them.
        ''' </summary>
        Private Function Pnt(ByVal Item As Object) As OOCGeom.OOCGeomBaseXYZR
            Return TryCast(Item, OOCGeom.OOCGeomBaseXYZR)
        End Function

        'arc of a bulge: center, radius, start angle, signed sweep
        Friend Function ArcOf(ByVal P1 As OOCGeom.OOCGeomBaseXYZR, ByVal P2 As OOCGeom.OOCGeomBaseXYZR, ByRef Cx As Double, ByRef Cy As Double, ByRef R As Double, ByRef A1 As Double) As Double
            ' The bulge is tan(sweep/4), so the sweep is 4·atan(b). For example, P1 (0,0), P2
            ' (2,0) and b=1 give c=2, h=0, centre (1,0), R=1, A1=π and sweep π, a semicircle
            ' through (1,-1).
            Dim b As Double = P1.Buldge
            Dim c As Double = P1.DistanceTo(P2)
            ' For a near-zero bulge or coincident points it returns 0 and leaves the ByRef outputs
            ' untouched. Callers only use them when the sweep is non-zero.
            If Math.Abs(b) < 0.000000001 OrElse c < 0.000000001 Then Return 0
            Dim ux As Double = (P2.X - P1.X) / c, uy As Double = (P2.Y - P1.Y) / c
            ' h is the signed offset of the centre from the chord midpoint along the left normal
            ' (-uy, ux). With c=2 and b=0.5, h=0.75.
            Dim h As Double = c / 2 * (1 - b * b) / (2 * b)
            Cx = (P1.X + P2.X) / 2 - uy * h
            Cy = (P1.Y + P2.Y) / 2 + ux * h
            R = Math.Sqrt((P1.X - Cx) ^ 2 + (P1.Y - Cy) ^ 2)
            A1 = Math.Atan2(P1.Y - Cy, P1.X - Cx)
            Return 4 * Math.Atan(b)
        End Function

        Friend Function ArcSegmentCount(ByVal R As Double, ByVal Sweep As Double) As Integer
            ' The default is π/32 per piece, which is 64 per full circle. When the tolerance is
            ' below R, that default is replaced by the sagitta rule. For R=1 and tol=0.001, each
            ' piece spans 2·acos(0.999)≈0.0894 rad, so a semicircle needs 36 pieces.
            Dim n As Integer = CInt(Math.Ceiling(Math.Abs(Sweep) / (Math.PI / 32)))
            If SegTolerance > 0 AndAlso SegTolerance < R Then
                n = CInt(Math.Ceiling(Math.Abs(Sweep) / (2 * Math.Acos(1 - SegTolerance / R))))
            End If
            ' The arc-length limit and the per-circle minimum can only raise n. The result is then
            ' clamped to 2–2000.
            If SegMaxBulgeDist > 0 Then n = Math.Max(n, CInt(Math.Ceiling(R * Math.Abs(Sweep) / SegMaxBulgeDist)))
            If SegMinCircleSegments > 0 Then n = Math.Max(n, CInt(Math.Ceiling(SegMinCircleSegments * Math.Abs(Sweep) / (2 * Math.PI))))
            Return Math.Max(2, Math.Min(n, 2000))
        End Function

        'vertices with bulges segmented into straight vertices (bulge 0); TempStr of a vertex is kept on its first piece
        Friend Function SegmentedVerts(ByVal Verts As TORTERIOArray) As TORTERIOArray
            ' Every output vertex has bulge 0, because the constructor leaves Buldge at its
            ' default. An arc cut into n pieces adds n−1 interior points, and its endpoint comes
            ' from the next vertex. The last vertex has no following vertex, so its bulge is not
            ' expanded here.
            Dim RetArr As New TORTERIOArray
            If Verts Is Nothing Then Return RetArr
            For i As Integer = 0 To Verts.Count - 1
                Dim P1 As OOCGeom.OOCGeomBaseXYZR = Pnt(Verts(i))
                If P1 Is Nothing Then Continue For
                RetArr.Add(New OOCGeom.OOCGeomBaseXYZR(P1.X, P1.Y, P1.Z, P1.Rotation) With {.TempStr = P1.TempStr})
                If i < Verts.Count - 1 AndAlso P1.Buldge <> 0 Then
                    Dim P2 As OOCGeom.OOCGeomBaseXYZR = Pnt(Verts(i + 1))
                    Dim Cx, Cy, R, A1 As Double
                    Dim Sweep As Double = ArcOf(P1, P2, Cx, Cy, R, A1)
                    If Sweep <> 0 Then
                        Dim n As Integer = ArcSegmentCount(R, Sweep)
                        For k As Integer = 1 To n - 1
                            ' The angle and Z are both interpolated linearly, so Z runs evenly
                            ' from P1.Z to P2.Z along the arc.
                            Dim a As Double = A1 + Sweep * k / n
                            RetArr.Add(New OOCGeom.OOCGeomBaseXYZR(Cx + R * Math.Cos(a), Cy + R * Math.Sin(a), P1.Z + (P2.Z - P1.Z) * k / n) With {.TempStr = P1.TempStr})
                        Next
                    End If
                End If
            Next
            Return RetArr
        End Function

        Friend Function Coords(ByVal Verts As TORTERIOArray, Optional ByVal CloseRing As Boolean = False) As Coordinate()
            Dim tList As New List(Of Coordinate)
            For Each tP As OOCGeom.OOCGeomBaseXYZR In SegmentedVerts(Verts)
                Dim c As New CoordinateZ(tP.X, tP.Y, tP.Z)
                ' Only consecutive points that are equal in 2D are dropped, and Z is ignored in
                ' the comparison. CloseRing then appends a copy of the first point if the ring is
                ' still open.
                If tList.Count = 0 OrElse Not tList(tList.Count - 1).Equals2D(c) Then tList.Add(c)
            Next
            If CloseRing AndAlso tList.Count > 0 AndAlso Not tList(0).Equals2D(tList(tList.Count - 1)) Then tList.Add(tList(0).Copy)
            Return tList.ToArray
        End Function

        'closed outline as valid polygon (Nothing when not enough points)
        Friend Function ToPolygon(ByVal Verts As TORTERIOArray) As Geometry
            Dim c As Coordinate() = Coords(Verts, True)
            ' A ring needs at least 4 coordinates, a triangle plus the repeated first point, for
            ' NetTopologySuite to build a polygon.
            If c.Length < 4 Then Return Nothing
            Dim tPoly As Geometry = Factory.CreatePolygon(c)
            ' Buffer(0) rebuilds a self-intersecting outline. The result may be a MultiPolygon or
            ' empty, and an empty result is turned into Nothing.
            If Not tPoly.IsValid Then tPoly = tPoly.Buffer(0)
            If tPoly.IsEmpty Then Return Nothing
            Return tPoly
        End Function

        Friend Function ToLine(ByVal Verts As TORTERIOArray) As LineString
            Dim c As Coordinate() = Coords(Verts, False)
            If c.Length < 2 Then Return Nothing
            Return Factory.CreateLineString(c)
        End Function

        Friend Function ToPoint(ByVal P As OOCGeom.OOCGeomBaseXYZR) As Point
            ' Only X and Y are used, so points lose their Z.
            Return Factory.CreatePoint(New Coordinate(P.X, P.Y))
        End Function

        'geometry of an object according to its theme type
        Friend Function ToGeometry(ByVal GeomObj As OOCGeom.OOCGeomBase) As Geometry
            ' OOCGeomPoly becomes a polygon and OOCGeomArc a line. Everything else, such as nodes,
            ' annotations and the base class, becomes the point of its first vertex.
            If GeomObj Is Nothing OrElse GeomObj.Vertizes Is Nothing OrElse GeomObj.Vertizes.Count = 0 Then Return Nothing
            If TypeOf GeomObj Is OOCGeom.OOCGeomPoly Then Return ToPolygon(GeomObj.Vertizes)
            If TypeOf GeomObj Is OOCGeom.OOCGeomArc Then Return ToLine(GeomObj.Vertizes)
            Return ToPoint(GeomObj.Vertizes(0))
        End Function

        Friend Function FromCoords(ByVal c As Coordinate()) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            For Each tC As Coordinate In c
                ' Coordinates that come back from 2D operations have a NaN Z, which is stored as
                ' 0.
                RetArr.Add(New OOCGeom.OOCGeomBaseXYZR(tC.X, tC.Y, If(Double.IsNaN(tC.Z), 0, tC.Z)))
            Next
            Return RetArr
        End Function

        Friend Function Polygons(ByVal Geom As Geometry) As List(Of Polygon)
            Dim RetList As New List(Of Polygon)
            If Geom Is Nothing Then Return RetList
            For i As Integer = 0 To Geom.NumGeometries - 1
                Dim g As Geometry = Geom.GetGeometryN(i)
                ' A single Polygon returns itself from GetGeometryN(0). Nested collections are
                ' flattened recursively, and the identity check stops recursion into the same
                ' geometry.
                If TypeOf g Is Polygon AndAlso Not g.IsEmpty Then
                    RetList.Add(DirectCast(g, Polygon))
                ElseIf TypeOf g Is GeometryCollection AndAlso Not g Is Geom Then
                    RetList.AddRange(Polygons(g))
                End If
            Next
            Return RetList
        End Function

        Friend Function Lines(ByVal Geom As Geometry) As List(Of LineString)
            Dim RetList As New List(Of LineString)
            If Geom Is Nothing Then Return RetList
            For i As Integer = 0 To Geom.NumGeometries - 1
                Dim g As Geometry = Geom.GetGeometryN(i)
                ' Only top-level parts are taken, without recursion. LinearRing is a LineString
                ' subclass, so rings pass too.
                If TypeOf g Is LineString AndAlso Not g.IsEmpty Then RetList.Add(DirectCast(g, LineString))
            Next
            Return RetList
        End Function

        Friend Function UnionAll(ByVal Geoms As IEnumerable(Of Geometry)) As Geometry
            ' Nothing entries are filtered out. An empty input returns Nothing instead of calling
            ' the union.
            Dim tList As New List(Of Geometry)(Geoms.Where(Function(g) g IsNot Nothing))
            If tList.Count = 0 Then Return Nothing
            Return UnaryUnionOp.Union(tList)
        End Function

        'polygon split by lines: noded boundary + lines polygonized, pieces lying inside the polygon
        Friend Function SplitPolygon(ByVal Poly As Geometry, ByVal Cutters As IEnumerable(Of Geometry)) As List(Of Polygon)
            ' Unioning the rings with the cutters nodes all lines at their crossings, which
            ' Polygonizer needs to form faces. Cutter ends that stick out of the polygon remain
            ' dangles and form no face.
            Dim tNoded As Geometry = Poly.Boundary
            For Each tCut As Geometry In Cutters
                tNoded = tNoded.Union(tCut)
            Next
            Dim tPolygonizer As New Polygonizer()
            tPolygonizer.Add(tNoded)
            Dim RetList As New List(Of Polygon)
            For Each tPiece As Geometry In tPolygonizer.GetPolygons()
                ' Faces are kept only when their interior point lies inside Poly. This drops faces
                ' that fill holes or lie outside, where cutters close loops of their own.
                If Poly.Contains(tPiece.InteriorPoint) Then RetList.Add(DirectCast(tPiece, Polygon))
            Next
            Return RetList
        End Function

        'exact area of an outline with bulges (0 for points/lines)
        Friend Function Area(ByVal Verts As TORTERIOArray, ByVal Theme As cOOCTheme) As Double
            ' The shoelace sum is corrected by a circular-segment area of R²/2·(θ−sinθ) for each
            ' arc. For example, a semicircle with R=1 adds π/2. The sign follows the sweep, so an
            ' outward bulge enlarges |Sum| whatever the ring orientation. A Theme of Nothing is
            ' treated as a polygon.
            If Verts Is Nothing OrElse Verts.Count < 3 OrElse (Theme IsNot Nothing AndAlso Not Theme.IsPoly) Then Return 0
            Dim Sum As Double = 0
            Dim n As Integer = Verts.Count
            For i As Integer = 0 To n - 1
                Dim P1 As OOCGeom.OOCGeomBaseXYZR = Verts(i)
                Dim P2 As OOCGeom.OOCGeomBaseXYZR = Verts((i + 1) Mod n)
                Sum += (P1.X * P2.Y - P2.X * P1.Y) / 2
                ' The wrap-around segment from the last to the first vertex counts unless those
                ' two points coincide. A repeated closing point therefore adds no extra arc.
                If i < n - 1 OrElse P1.DistanceTo(Verts(0)) > 0 Then
                    Dim Cx, Cy, R, A1 As Double
                    Dim Sweep As Double = ArcOf(P1, P2, Cx, Cy, R, A1)
                    If Sweep <> 0 Then Sum += Math.Sign(Sweep) * R * R / 2 * (Math.Abs(Sweep) - Math.Sin(Math.Abs(Sweep)))
                End If
            Next
            Return Math.Abs(Sum)
        End Function

        'exact XY length of a vertex chain with bulges; polygons are measured around (closed)
        Friend Function Length2D(ByVal Verts As TORTERIOArray, ByVal Theme As cOOCTheme) As Double
            If Verts Is Nothing OrElse Verts.Count < 2 Then Return 0
            Dim Sum As Double = 0
            Dim Last As Integer = Verts.Count - 1
            ' The closing segment is measured only for polygon themes whose last vertex differs
            ' from the first. Arcs count as R·|sweep|, so the semicircle above gives π rather than
            ' the chord 2.
            Dim Closing As Boolean = Theme IsNot Nothing AndAlso Theme.IsPoly AndAlso Pnt(Verts(0)).DistanceTo(Verts(Last)) > 0
            For i As Integer = 0 To If(Closing, Last, Last - 1)
                Dim P1 As OOCGeom.OOCGeomBaseXYZR = Verts(i)
                Dim P2 As OOCGeom.OOCGeomBaseXYZR = Verts((i + 1) Mod Verts.Count)
                Dim Cx, Cy, R, A1 As Double
                Dim Sweep As Double = ArcOf(P1, P2, Cx, Cy, R, A1)
                Sum += If(Sweep <> 0, R * Math.Abs(Sweep), P1.DistanceTo(P2))
            Next
            Return Sum
        End Function

        Friend Function IsClosed(ByVal Verts As TORTERIOArray, ByVal Tol As Double) As Boolean
            If Verts Is Nothing OrElse Verts.Count < 3 Then Return False
            ' The tolerance is floored at 1e-9, so a zero or negative Tol still accepts exactly
            ' coincident end points.
            Return Pnt(Verts(0)).DistanceTo(Verts(Verts.Count - 1)) <= Math.Max(Tol, 0.000000001)
        End Function
    End Module

End Namespace

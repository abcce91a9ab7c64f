' Stand-in for the maker's GIS/FDO/Map libraries: shared helpers (drawing entities <-> NetTopologySuite geometries, shapefile read/write, layers, XData). Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports NTS = NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Namespace TORTERIO

    ''' <summary>One attribute field of a shapefile / object data table.</summary>
    Friend Class ShpField
        Friend Name As String
        Friend DataType As Type
        Friend Length As Integer
        Friend Decimals As Integer
        Friend Sub New(ByVal FieldName As String, ByVal FieldType As Type, ByVal FieldLength As Integer, ByVal FieldDecimals As Integer)
            Name = FieldName : DataType = FieldType : Length = FieldLength : Decimals = FieldDecimals
        End Sub
    End Class

    ''' <summary>Content of a shapefile: fields, and per record its geometry and values (in field order).</summary>
    Friend Class ShpContent
        Friend Path As String
        Friend ShapeType As ShapeType
        Friend Fields As New List(Of ShpField)
        Friend Geometries As New List(Of NTS.Geometry)
        Friend Values As New List(Of Object())

        ''' <summary>Attributes of one record as a case-insensitive dictionary.</summary>
        Friend Function Attributes(ByVal Index As Integer) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To Fields.Count - 1
                d(Fields(i).Name) = Values(Index)(i)
            Next
            Return d
        End Function

        ''' <summary>Indices of the records that pass FilterStr (see ToRowFilter). Empty filter: all.</summary>
        Friend Function FilterRecords(ByVal FilterStr As String) As List(Of Integer)
            Dim ret As New List(Of Integer)
            If String.IsNullOrEmpty(FilterStr) OrElse FilterStr.Trim.Length = 0 Then
                For i As Integer = 0 To Geometries.Count - 1 : ret.Add(i) : Next
                Return ret
            End If
            Dim dt As New DataTable
            For Each f As ShpField In Fields
                dt.Columns.Add(f.Name, f.DataType)
            Next
            dt.Columns.Add("__IDX", GetType(Integer))
            For i As Integer = 0 To Values.Count - 1
                Dim vals(Fields.Count) As Object
                For j As Integer = 0 To Fields.Count - 1
                    vals(j) = If(Values(i)(j), DBNull.Value)
                Next
                vals(Fields.Count) = i
                dt.Rows.Add(vals)
            Next
            For Each r As DataRow In dt.Select(ToRowFilter(FilterStr))
                ret.Add(CInt(r("__IDX")))
            Next
            Return ret
        End Function

        ''' <summary>
        ''' A filter of the configuration's formula form ("[WIDMUNG]" == "W", &lt;&lt;NR&gt;&gt; &gt; 10 &amp;&amp; ...) as
        ''' DataTable expression ([WIDMUNG] = 'W', [NR] &gt; 10 AND ...).
        ''' </summary>
        Private Shared Function ToRowFilter(ByVal Filter As String) As String
            Dim f As String = Text.RegularExpressions.Regex.Replace(Filter, "<<([^>]+)>>", "[$1]")
            f = Text.RegularExpressions.Regex.Replace(f, "[""'](\[[^\]]+\])[""']", "$1")
            f = Text.RegularExpressions.Regex.Replace(f, """([^""]*)""", "'$1'")
            f = f.Replace("==", "=").Replace("!=", "<>").Replace("&&", " AND ").Replace("||", " OR ").Replace("&", " AND ")
            Return f
        End Function
    End Class

    Friend Module GisShared

        Friend ReadOnly GeomFactory As New NTS.GeometryFactory()

        ''' <summary>Arcs (bulges, arcs, circles) are written as chords of at most this angle.</summary>
        Private Const ArcStep As Double = Math.PI / 36.0

        Friend Const FdoLinkApp As String = "TORTERIOFdoLink"
        Friend Const MapODApp As String = "TORTERIOMapOD"
        Friend Const MapODDictName As String = "TORTERIO_MAPOD_TABLES"

        Friend Function ActiveDocument() As Document
            Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        End Function

        Friend Sub Report(ByVal Doc As Document, ByVal Text As String)
            If Doc IsNot Nothing AndAlso Doc.Editor IsNot Nothing Then Doc.Editor.WriteMessage(vbLf & Text)
        End Sub

#Region "Drawing database"

        Friend Function GetModelSpace(ByVal Trans As Transaction, ByVal Db As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = CType(Trans.GetObject(Db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(Trans.GetObject(bt(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        ''' <summary>Layer names may not hold &lt;&gt;/\":;?*|=' : those become "_".</summary>
        Friend Function SafeLayerName(ByVal Name As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In Name
                sb.Append(If("<>/\"":;?*|='".IndexOf(c) >= 0, "_"c, c))
            Next
            Return sb.ToString
        End Function

        Friend Function EnsureLayer(ByVal Trans As Transaction, ByVal Db As Database, ByVal Name As String) As ObjectId
            Dim lt As LayerTable = CType(Trans.GetObject(Db.LayerTableId, OpenMode.ForRead), LayerTable)
            If lt.Has(Name) Then Return lt(Name)
            lt.UpgradeOpen()
            Dim ltr As New LayerTableRecord
            ltr.Name = Name
            Dim id As ObjectId = lt.Add(ltr)
            Trans.AddNewlyCreatedDBObject(ltr, True)
            Return id
        End Function

        Friend Sub EnsureRegApp(ByVal Trans As Transaction, ByVal Db As Database, ByVal AppName As String)
            Dim rat As RegAppTable = CType(Trans.GetObject(Db.RegAppTableId, OpenMode.ForRead), RegAppTable)
            If rat.Has(AppName) Then Exit Sub
            rat.UpgradeOpen()
            Dim ratr As New RegAppTableRecord
            ratr.Name = AppName
            rat.Add(ratr)
            Trans.AddNewlyCreatedDBObject(ratr, True)
        End Sub

        ''' <summary>Appends Ent to model space on Layer (created when missing).</summary>
        Friend Function AddToModelSpace(ByVal Trans As Transaction, ByVal Db As Database, ByVal Ent As Entity, ByVal Layer As String) As ObjectId
            Dim ms As BlockTableRecord = GetModelSpace(Trans, Db, OpenMode.ForWrite)
            If Not String.IsNullOrEmpty(Layer) Then Ent.LayerId = EnsureLayer(Trans, Db, Layer)
            Dim id As ObjectId = ms.AppendEntity(Ent)
            Trans.AddNewlyCreatedDBObject(Ent, True)
            Return id
        End Function

        ''' <summary>Model space entities on Layer (case-insensitive), opened for read.</summary>
        Friend Function EntitiesOnLayer(ByVal Trans As Transaction, ByVal Db As Database, ByVal Layer As String) As List(Of Entity)
            Dim ret As New List(Of Entity)
            Dim ms As BlockTableRecord = GetModelSpace(Trans, Db, OpenMode.ForRead)
            For Each id As ObjectId In ms
                Dim ent As Entity = TryCast(Trans.GetObject(id, OpenMode.ForRead), Entity)
                If ent IsNot Nothing AndAlso Not ent.IsErased AndAlso String.Equals(ent.Layer, Layer, StringComparison.OrdinalIgnoreCase) Then ret.Add(ent)
            Next
            Return ret
        End Function

        Friend Function GetXDataValues(ByVal Ent As DBObject, ByVal AppName As String) As TypedValue()
            Dim rb As ResultBuffer = Ent.GetXDataForApplication(AppName)
            If rb Is Nothing Then Return Nothing
            Dim arr As TypedValue() = rb.AsArray()
            ' The first value is the application name.
            If arr.Length > 0 AndAlso arr(0).TypeCode = CShort(DxfCode.ExtendedDataRegAppName) Then
                Dim rest(arr.Length - 2) As TypedValue
                Array.Copy(arr, 1, rest, 0, arr.Length - 1)
                Return rest
            End If
            Return arr
        End Function

        Friend Sub SetXDataValues(ByVal Trans As Transaction, ByVal Ent As DBObject, ByVal AppName As String, ByVal Values As List(Of TypedValue))
            EnsureRegApp(Trans, Ent.Database, AppName)
            Dim all As New List(Of TypedValue)
            all.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), AppName))
            all.AddRange(Values)
            Ent.XData = New ResultBuffer(all.ToArray())
        End Sub

        ''' <summary>Links an entity to record Index of shapefile ShpPath (a feature of a loaded FDO shape).</summary>
        Friend Sub SetFdoLink(ByVal Trans As Transaction, ByVal Ent As Entity, ByVal ShpPath As String, ByVal Index As Integer)
            SetXDataValues(Trans, Ent, FdoLinkApp, New List(Of TypedValue) From {
                New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), ShpPath),
                New TypedValue(CInt(DxfCode.ExtendedDataInteger32), Index)})
        End Sub

        Friend Function GetFdoLink(ByVal Ent As Entity, ByRef ShpPath As String, ByRef Index As Integer) As Boolean
            Dim vals As TypedValue() = GetXDataValues(Ent, FdoLinkApp)
            If vals Is Nothing OrElse vals.Length < 2 Then Return False
            ShpPath = CStr(vals(0).Value)
            Index = CInt(vals(1).Value)
            Return True
        End Function

#End Region

#Region "Geometry conversion"

        ''' <summary>Adds the points of segment P1-P2 with bulge (P1 excluded, P2 included).</summary>
        Friend Sub AddBulgeSegment(ByVal Coords As List(Of NTS.Coordinate), ByVal P1 As Point2d, ByVal P2 As Point2d, ByVal Bulge As Double)
            Dim c As Double = P1.GetDistanceTo(P2)
            If Bulge = 0.0 OrElse c = 0.0 Then
                Coords.Add(New NTS.Coordinate(P2.X, P2.Y))
                Exit Sub
            End If
            Dim theta As Double = 4.0 * Math.Atan(Bulge)
            Dim mx As Double = (P1.X + P2.X) / 2.0, my As Double = (P1.Y + P2.Y) / 2.0
            Dim nx As Double = -(P2.Y - P1.Y) / c, ny As Double = (P2.X - P1.X) / c
            Dim d As Double = c / 2.0 * (1.0 - Bulge * Bulge) / (2.0 * Bulge)
            Dim cx As Double = mx + nx * d, cy As Double = my + ny * d
            Dim r As Double = Math.Sqrt((P1.X - cx) ^ 2 + (P1.Y - cy) ^ 2)
            Dim a1 As Double = Math.Atan2(P1.Y - cy, P1.X - cx)
            Dim n As Integer = Math.Max(1, CInt(Math.Ceiling(Math.Abs(theta) / ArcStep)))
            For k As Integer = 1 To n - 1
                Dim a As Double = a1 + theta * k / n
                Coords.Add(New NTS.Coordinate(cx + r * Math.Cos(a), cy + r * Math.Sin(a)))
            Next
            Coords.Add(New NTS.Coordinate(P2.X, P2.Y))
        End Sub

        ''' <summary>Coordinates of a lightweight polyline, arcs as chords; a closed one ends on its start.</summary>
        Friend Function PolylineCoords(ByVal Pl As Polyline) As List(Of NTS.Coordinate)
            Dim coords As New List(Of NTS.Coordinate)
            Dim n As Integer = Pl.NumberOfVertices
            If n = 0 Then Return coords
            coords.Add(New NTS.Coordinate(Pl.GetPoint2dAt(0).X, Pl.GetPoint2dAt(0).Y))
            Dim segs As Integer = If(Pl.Closed, n, n - 1)
            For i As Integer = 0 To segs - 1
                AddBulgeSegment(coords, Pl.GetPoint2dAt(i), Pl.GetPoint2dAt((i + 1) Mod n), Pl.GetBulgeAt(i))
            Next
            Return coords
        End Function

        Private Function ArcCoords(ByVal Center As Point3d, ByVal Radius As Double, ByVal StartAngle As Double, ByVal Sweep As Double) As List(Of NTS.Coordinate)
            Dim coords As New List(Of NTS.Coordinate)
            Dim n As Integer = Math.Max(2, CInt(Math.Ceiling(Math.Abs(Sweep) / ArcStep)))
            For k As Integer = 0 To n
                Dim a As Double = StartAngle + Sweep * k / n
                coords.Add(New NTS.Coordinate(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a)))
            Next
            Return coords
        End Function

        ''' <summary>Removes consecutive coordinates closer than Tolerance (the last one is kept).</summary>
        Friend Function Thin(ByVal Coords As List(Of NTS.Coordinate), ByVal Tolerance As Double) As List(Of NTS.Coordinate)
            Dim ret As New List(Of NTS.Coordinate)
            For i As Integer = 0 To Coords.Count - 1
                If ret.Count > 0 AndAlso ret(ret.Count - 1).Distance(Coords(i)) <= Tolerance Then
                    If i = Coords.Count - 1 AndAlso ret.Count > 1 Then ret(ret.Count - 1) = Coords(i)
                Else
                    ret.Add(Coords(i))
                End If
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Points of any other curve (e.g. 2D polylines) after its parameter: per parameter unit
        ''' 8 sub-steps, kept only where the curve leaves the straight chord (arcs).
        ''' </summary>
        Private Function CurveCoords(ByVal Cv As Curve) As List(Of NTS.Coordinate)
            Dim coords As New List(Of NTS.Coordinate)
            Dim p0 As Point3d = Cv.GetPointAtParameter(Cv.StartParam)
            coords.Add(New NTS.Coordinate(p0.X, p0.Y))
            Dim t As Double = Cv.StartParam
            While t < Cv.EndParam - 0.000000001
                Dim t1 As Double = Math.Min(Math.Floor(t + 1.0), Cv.EndParam)
                Dim a As Point3d = Cv.GetPointAtParameter(t), b As Point3d = Cv.GetPointAtParameter(t1)
                Dim inner As New List(Of Point3d)
                Dim straight As Boolean = True
                For j As Integer = 1 To 7
                    Dim q As Point3d = Cv.GetPointAtParameter(t + (t1 - t) * j / 8.0)
                    inner.Add(q)
                    Dim seg As New NTS.LineSegment(a.X, a.Y, b.X, b.Y)
                    If seg.Distance(New NTS.Coordinate(q.X, q.Y)) > 0.000000001 Then straight = False
                Next
                If Not straight Then
                    For Each q As Point3d In inner : coords.Add(New NTS.Coordinate(q.X, q.Y)) : Next
                End If
                coords.Add(New NTS.Coordinate(b.X, b.Y))
                t = t1
            End While
            Return coords
        End Function

        ''' <summary>
        ''' The geometry of a drawing entity: curves as LineString (closed ones end on their start),
        ''' points, inserts and texts as Point. Other entities give Nothing.
        ''' </summary>
        Friend Function EntityToNts(ByVal Ent As Entity, ByVal Trans As Transaction) As NTS.Geometry
            Dim coords As List(Of NTS.Coordinate) = Nothing
            If TypeOf Ent Is Polyline Then
                coords = PolylineCoords(CType(Ent, Polyline))
            ElseIf TypeOf Ent Is Line Then
                Dim ln As Line = CType(Ent, Line)
                coords = New List(Of NTS.Coordinate) From {New NTS.Coordinate(ln.StartPoint.X, ln.StartPoint.Y), New NTS.Coordinate(ln.EndPoint.X, ln.EndPoint.Y)}
            ElseIf TypeOf Ent Is Arc Then
                Dim a As Arc = CType(Ent, Arc)
                Dim sweep As Double = a.EndAngle - a.StartAngle
                If sweep <= 0 Then sweep += 2 * Math.PI
                coords = ArcCoords(a.Center, a.Radius, a.StartAngle, sweep)
            ElseIf TypeOf Ent Is Circle Then
                Dim ci As Circle = CType(Ent, Circle)
                coords = ArcCoords(ci.Center, ci.Radius, 0.0, 2 * Math.PI)
                coords(coords.Count - 1) = coords(0)
            ElseIf TypeOf Ent Is DBPoint Then
                Dim p As Point3d = CType(Ent, DBPoint).Position
                Return GeomFactory.CreatePoint(New NTS.CoordinateZ(p.X, p.Y, p.Z))
            ElseIf TypeOf Ent Is BlockReference Then
                Dim p As Point3d = CType(Ent, BlockReference).Position
                Return GeomFactory.CreatePoint(New NTS.CoordinateZ(p.X, p.Y, p.Z))
            ElseIf TypeOf Ent Is DBText Then
                Dim p As Point3d = CType(Ent, DBText).Position
                Return GeomFactory.CreatePoint(New NTS.CoordinateZ(p.X, p.Y, p.Z))
            ElseIf TypeOf Ent Is Curve Then
                coords = CurveCoords(CType(Ent, Curve))
            End If
            If coords Is Nothing Then Return Nothing
            coords = Thin(coords, 0.0)
            If coords.Count < 2 Then Return Nothing
            Return GeomFactory.CreateLineString(coords.ToArray())
        End Function

        ''' <summary>A closed LineString with at least 4 coordinates as Polygon, else Nothing.</summary>
        Friend Function LineToPolygon(ByVal G As NTS.Geometry) As NTS.Polygon
            Dim ls As NTS.LineString = TryCast(G, NTS.LineString)
            If ls Is Nothing OrElse ls.NumPoints < 4 OrElse Not ls.IsClosed Then Return Nothing
            Return GeomFactory.CreatePolygon(GeomFactory.CreateLinearRing(ls.Coordinates))
        End Function

        ''' <summary>A lightweight polyline from coordinates; a ring (first = last) becomes a closed polyline.</summary>
        Friend Function CoordsToPolyline(ByVal Coords As IList(Of NTS.Coordinate), ByVal Tolerance As Double) As Polyline
            Dim pts As List(Of NTS.Coordinate) = Thin(New List(Of NTS.Coordinate)(Coords), Tolerance)
            If pts.Count < 2 Then Return Nothing
            Dim closed As Boolean = pts.Count > 3 AndAlso pts(0).Distance(pts(pts.Count - 1)) <= Math.Max(Tolerance, 0.0)
            If closed Then pts.RemoveAt(pts.Count - 1)
            Dim pl As New Polyline
            For i As Integer = 0 To pts.Count - 1
                pl.AddVertexAt(i, New Point2d(pts(i).X, pts(i).Y), 0.0, 0.0, 0.0)
            Next
            If Not Double.IsNaN(pts(0).Z) Then pl.Elevation = pts(0).Z
            pl.Closed = closed
            Return pl
        End Function

        ''' <summary>All LineStrings (polygon rings included) of a geometry.</summary>
        Friend Function LinesOf(ByVal G As NTS.Geometry) As List(Of NTS.LineString)
            Dim ret As New List(Of NTS.LineString)
            If G Is Nothing Then Return ret
            For i As Integer = 0 To G.NumGeometries - 1
                Dim part As NTS.Geometry = G.GetGeometryN(i)
                If TypeOf part Is NTS.Polygon Then
                    Dim pg As NTS.Polygon = CType(part, NTS.Polygon)
                    ret.Add(pg.ExteriorRing)
                    ret.AddRange(pg.InteriorRings)
                ElseIf TypeOf part Is NTS.LineString Then
                    ret.Add(CType(part, NTS.LineString))
                End If
            Next
            Return ret
        End Function

        Friend Function PolygonsOf(ByVal G As NTS.Geometry) As List(Of NTS.Polygon)
            Dim ret As New List(Of NTS.Polygon)
            If G Is Nothing Then Return ret
            For i As Integer = 0 To G.NumGeometries - 1
                If TypeOf G.GetGeometryN(i) Is NTS.Polygon Then ret.Add(CType(G.GetGeometryN(i), NTS.Polygon))
            Next
            Return ret
        End Function

        ''' <summary>Drawing entities (not yet in the database) for a shapefile geometry.</summary>
        Friend Function NtsToEntities(ByVal G As NTS.Geometry, ByVal WithIslands As Boolean, ByVal Tolerance As Double) As List(Of Entity)
            Dim ret As New List(Of Entity)
            If G Is Nothing Then Return ret
            For i As Integer = 0 To G.NumGeometries - 1
                Dim part As NTS.Geometry = G.GetGeometryN(i)
                If TypeOf part Is NTS.Point Then
                    Dim c As NTS.Coordinate = part.Coordinate
                    ret.Add(New DBPoint(New Point3d(c.X, c.Y, If(Double.IsNaN(c.Z), 0.0, c.Z))))
                Else
                    Dim lines As List(Of NTS.LineString) = LinesOf(part)
                    If TypeOf part Is NTS.Polygon AndAlso Not WithIslands Then lines = New List(Of NTS.LineString) From {CType(part, NTS.Polygon).ExteriorRing}
                    For Each ls As NTS.LineString In lines
                        Dim pl As Polyline = CoordsToPolyline(ls.Coordinates, Tolerance)
                        If pl IsNot Nothing Then ret.Add(pl)
                    Next
                End If
            Next
            Return ret
        End Function

#End Region

#Region "Shapefiles"

        ''' <summary>The path as this system opens it: on Unix "\" separates folders too.</summary>
        Friend Function LocalPath(ByVal Path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then Return Path.Replace("\"c, "/"c)
            Return Path
        End Function

        ''' <summary>
        ''' The name a loaded shape is known by: the path with "\" separators, as the callers cut
        ''' the file name after the last "\" (on Windows the path itself).
        ''' </summary>
        Friend Function ShapeKey(ByVal Path As String) As String
            Return WithShpExtension(Path).Replace("/"c, "\"c)
        End Function

        ''' <summary>Deletes the files of a shapefile (.shp .shx .dbf .prj .cpg).</summary>
        Friend Sub DeleteShapeFiles(ByVal Path As String)
            For Each ext As String In {".shp", ".shx", ".dbf", ".prj", ".cpg"}
                Dim f As String = IO.Path.ChangeExtension(LocalPath(Path), ext)
                If IO.File.Exists(f) Then IO.File.Delete(f)
            Next
        End Sub

        Friend Function WithShpExtension(ByVal Path As String) As String
            If Path.EndsWith(".shp", StringComparison.OrdinalIgnoreCase) Then Return Path
            Return Path & ".shp"
        End Function

        ''' <summary>File name without folder and extension; both "\" and "/" separate folders.</summary>
        Friend Function ShpBaseName(ByVal Path As String) As String
            Dim n As String = Path.Substring(Math.Max(Path.LastIndexOf("\"c), Path.LastIndexOf("/"c)) + 1)
            If n.EndsWith(".shp", StringComparison.OrdinalIgnoreCase) Then n = n.Substring(0, n.Length - 4)
            Return n
        End Function

        Private Function FieldTypeOf(ByVal F As DbfField) As Type
            If TypeOf F Is DbfCharacterField Then Return GetType(String)
            If TypeOf F Is DbfNumericInt32Field Then Return GetType(Integer)
            If TypeOf F Is DbfNumericInt64Field Then Return GetType(Long)
            If TypeOf F Is DbfLogicalField Then Return GetType(Boolean)
            If TypeOf F Is DbfDateField Then Return GetType(DateTime)
            If TypeOf F Is DbfNumericDoubleField OrElse TypeOf F Is DbfFloatField OrElse TypeOf F Is DbfNumericDecimalField Then Return GetType(Double)
            Return GetType(String)
        End Function

        Friend Function ShpRead(ByVal Path As String) As ShpContent
            Dim ret As New ShpContent
            ret.Path = WithShpExtension(Path)
            Dim file As String = LocalPath(ret.Path)
            If Not IO.File.Exists(file) AndAlso IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(file))) Then
                ' file names differ in case only (e.g. NAME.SHP for name.shp on a case-sensitive system)
                Dim same As String = IO.Directory.GetFiles(IO.Path.GetDirectoryName(IO.Path.GetFullPath(file))).FirstOrDefault(Function(f) String.Equals(f, IO.Path.GetFullPath(file), StringComparison.OrdinalIgnoreCase))
                If same IsNot Nothing Then file = same
            End If
            Using r = Shapefile.OpenRead(file)
                ret.ShapeType = r.ShapeType
                For Each f As DbfField In r.Fields
                    ret.Fields.Add(New ShpField(f.Name, FieldTypeOf(f), f.Length, f.NumericScale))
                Next
                While r.Read()
                    ret.Geometries.Add(r.Geometry)
                    Dim vals(ret.Fields.Count - 1) As Object
                    For i As Integer = 0 To ret.Fields.Count - 1
                        Dim v As Object = r.Fields(i).Value
                        If v IsNot Nothing AndAlso ret.Fields(i).DataType Is GetType(Double) AndAlso Not TypeOf v Is Double Then v = Convert.ToDouble(v)
                        vals(i) = v
                    Next
                    ret.Values.Add(vals)
                End While
            End Using
            Return ret
        End Function

        ''' <summary>
        ''' Field names cut to MaxLength and made unique (NAME_1, NAME_2 ...). Truncate False: a name
        ''' longer than MaxLength raises an error.
        ''' </summary>
        Friend Function ShortFieldNames(ByVal Names As IList(Of String), ByVal MaxLength As Integer, ByVal Truncate As Boolean) As List(Of String)
            Dim ret As New List(Of String)
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If MaxLength <= 0 Then MaxLength = 10
            For Each n As String In Names
                If n.Length > MaxLength AndAlso Not Truncate Then Throw New ArgumentException("Feldname '" & n & "' ist länger als " & MaxLength & " Zeichen")
                Dim s As String = If(n.Length > MaxLength, n.Substring(0, MaxLength), n)
                Dim k As Integer = 1
                While used.Contains(s)
                    Dim suffix As String = "_" & k.ToString
                    s = n.Substring(0, Math.Min(n.Length, MaxLength - suffix.Length)) & suffix
                    k += 1
                End While
                used.Add(s)
                ret.Add(s)
            Next
            Return ret
        End Function

        Private Function MakeDbfField(ByVal F As ShpField) As DbfField
            Dim t As Type = F.DataType
            If t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(Byte) OrElse t Is GetType(UShort) Then Return New DbfNumericInt32Field(F.Name)
            If t Is GetType(Long) OrElse t Is GetType(UInteger) Then Return New DbfNumericInt64Field(F.Name)
            If t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then
                Dim len As Integer = If(F.Length > 0, Math.Min(F.Length, 30), 19)
                Dim dec As Integer = If(F.Decimals >= 0, F.Decimals, Math.Min(8, Math.Max(0, len - 3)))
                Return New DbfNumericDoubleField(F.Name, len, Math.Min(dec, Math.Max(0, len - 2)))
            End If
            If t Is GetType(Boolean) Then Return New DbfLogicalField(F.Name)
            If t Is GetType(DateTime) Then Return New DbfDateField(F.Name)
            Return New DbfCharacterField(F.Name, If(F.Length > 0, Math.Min(F.Length, 254), 254))
        End Function

        ''' <summary>Value V converted to what field F holds; DBNull/Nothing stays Nothing.</summary>
        Private Function DbfValue(ByVal F As DbfField, ByVal V As Object, ByVal ClipStrings As Boolean) As Object
            If V Is Nothing OrElse TypeOf V Is DBNull Then Return Nothing
            If TypeOf F Is DbfCharacterField Then
                Dim s As String = V.ToString
                If s.Length > F.Length Then
                    If Not ClipStrings Then Throw New ArgumentException("Wert für Feld '" & F.Name & "' länger als " & F.Length & " Zeichen")
                    s = s.Substring(0, F.Length)
                End If
                Return s
            End If
            If TypeOf V Is String AndAlso CStr(V).Trim.Length = 0 Then Return Nothing
            If TypeOf F Is DbfNumericInt32Field Then Return Convert.ToInt32(V, Globalization.CultureInfo.InvariantCulture)
            If TypeOf F Is DbfNumericInt64Field Then Return Convert.ToInt64(V, Globalization.CultureInfo.InvariantCulture)
            If TypeOf F Is DbfNumericDoubleField Then Return Convert.ToDouble(V, Globalization.CultureInfo.InvariantCulture)
            If TypeOf F Is DbfLogicalField Then Return Convert.ToBoolean(V, Globalization.CultureInfo.InvariantCulture)
            If TypeOf F Is DbfDateField Then Return Convert.ToDateTime(V, Globalization.CultureInfo.InvariantCulture)
            Return V
        End Function

        ''' <summary>The geometry in the form a shapefile of ShapeType stores, or Nothing when it does not fit.</summary>
        Private Function FitGeometry(ByVal G As NTS.Geometry, ByVal Kind As ShapeType) As NTS.Geometry
            If G Is Nothing OrElse G.IsEmpty Then Return Nothing
            Select Case Kind
                Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM
                    If TypeOf G Is NTS.Point Then Return G
                    Return Nothing
                Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM
                    Dim lines As List(Of NTS.LineString) = LinesOf(G)
                    If lines.Count = 0 Then Return Nothing
                    Return GeomFactory.CreateMultiLineString(lines.ToArray())
                Case ShapeType.Polygon, ShapeType.PolygonM, ShapeType.PolygonZM
                    Dim polys As List(Of NTS.Polygon) = PolygonsOf(G)
                    If polys.Count = 0 Then
                        For Each ls As NTS.LineString In LinesOf(G)
                            Dim pg As NTS.Polygon = LineToPolygon(ls)
                            If pg IsNot Nothing Then polys.Add(pg)
                        Next
                    End If
                    If polys.Count = 0 Then Return Nothing
                    Return GeomFactory.CreateMultiPolygon(polys.ToArray())
            End Select
            Return G
        End Function

        ''' <summary>
        ''' Writes a shapefile (.shp/.shx/.dbf, .prj when Projection is given). Records whose geometry
        ''' does not fit ShapeType are left out. Returns the number of records written.
        ''' </summary>
        Friend Function ShpWrite(ByVal Path As String, ByVal Kind As ShapeType, ByVal Fields As List(Of ShpField),
                                 ByVal Geoms As List(Of NTS.Geometry), ByVal Values As List(Of Object()),
                                 ByVal Projection As String, ByVal ClipStrings As Boolean) As Integer
            Path = WithShpExtension(Path)
            Dim dbfFields As New List(Of DbfField)
            For Each f As ShpField In Fields
                dbfFields.Add(MakeDbfField(f))
            Next
            Dim opts As New ShapefileWriterOptions(Kind, dbfFields.ToArray())
            If Not String.IsNullOrEmpty(Projection) Then opts.Projection = Projection
            Dim count As Integer = 0
            Dim nullCells As New List(Of KeyValuePair(Of Integer, Integer))
            Using w = Shapefile.OpenWrite(LocalPath(Path), opts)
                For i As Integer = 0 To Geoms.Count - 1
                    Dim g As NTS.Geometry = FitGeometry(Geoms(i), Kind)
                    If g Is Nothing Then Continue For
                    w.Geometry = g
                    For j As Integer = 0 To dbfFields.Count - 1
                        dbfFields(j).Value = DbfValue(dbfFields(j), If(Values(i) IsNot Nothing AndAlso j < Values(i).Length, Values(i)(j), Nothing), ClipStrings)
                        If dbfFields(j).Value Is Nothing Then nullCells.Add(New KeyValuePair(Of Integer, Integer)(count, j))
                    Next
                    w.Write()
                    count += 1
                Next
            End Using
            BlankNullCells(IO.Path.ChangeExtension(LocalPath(Path), ".dbf"), dbfFields, nullCells)
            Return count
        End Function

        ''' <summary>
        ''' Empty values are stored as blanks, which every dBASE reader takes as "no value" (the
        ''' shapefile package leaves other bytes there under Mono).
        ''' </summary>
        Private Sub BlankNullCells(ByVal DbfPath As String, ByVal Fields As List(Of DbfField), ByVal Cells As List(Of KeyValuePair(Of Integer, Integer)))
            If Cells.Count = 0 Then Exit Sub
            Using fs As New IO.FileStream(DbfPath, IO.FileMode.Open, IO.FileAccess.ReadWrite)
                Dim head(11) As Byte
                fs.Read(head, 0, 12)
                Dim headerLength As Integer = BitConverter.ToUInt16(head, 8), recordLength As Integer = BitConverter.ToUInt16(head, 10)
                For Each cell In Cells
                    Dim offset As Integer = 1 + Fields.Take(cell.Value).Sum(Function(f) f.Length)
                    fs.Seek(CLng(headerLength) + CLng(cell.Key) * recordLength + offset, IO.SeekOrigin.Begin)
                    Dim blanks(Fields(cell.Value).Length - 1) As Byte
                    For k As Integer = 0 To blanks.Length - 1 : blanks(k) = 32 : Next
                    fs.Write(blanks, 0, blanks.Length)
                Next
            End Using
        End Sub

        ''' <summary>Shape type for a geometry kind (1 point, 2 line, 3 and more polygon) and Z.</summary>
        Friend Function ShapeTypeFor(ByVal Kind As Integer, ByVal WithZ As Boolean) As ShapeType
            Select Case Kind
                Case 1 : Return If(WithZ, ShapeType.PointZM, ShapeType.Point)
                Case 2 : Return If(WithZ, ShapeType.PolyLineZM, ShapeType.PolyLine)
                Case Else : Return If(WithZ, ShapeType.PolygonZM, ShapeType.Polygon)
            End Select
        End Function

        ''' <summary>Geometry kind of an NTS geometry: 1 point, 2 line, 3 polygon.</summary>
        Friend Function KindOf(ByVal G As NTS.Geometry) As Integer
            If G Is Nothing Then Return 0
            If G.Dimension = NTS.Dimension.Point Then Return 1
            If G.Dimension = NTS.Dimension.Curve Then Return 2
            Return 3
        End Function

#End Region

    End Module

End Namespace

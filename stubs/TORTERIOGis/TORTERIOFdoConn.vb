' Stand-in for the maker's FDO connection TORTERIO.TORTERIOFdoConn (Map 3D FDO feature sources). Map 3D/FDO is not available: "loaded shapes" are shapefiles registered by TORTERIOMapConn.importShape, their features are the drawn entities linked to the records. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports NTS = NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

Namespace TORTERIO

    ''' <summary>One feature of a loaded shape.</summary>
    Friend Class FdoFeature
        Friend ShpPath As String
        Friend Index As Integer
        Friend Geometry As NTS.Geometry
        Friend Attributes As Dictionary(Of String, Object)
    End Class

    ''' <summary>Features picked by getFdoSelection.</summary>
    Friend Class FdoSelection
        Friend Features As New List(Of FdoFeature)
    End Class

    Public NotInheritable Class TORTERIOFdoConn

        ''' <summary>Display style of the features of a loaded shape that pass FilterStr.</summary>
        Public Class TORTERIOFdoDispRep
            Public Property AreaForeGroundColor As Integer
            Public Property AreaHatchType As String
            Public Property DescrStr As String
            Public Property FilterStr As String
            Public Property LineColor As Integer
            Public Property LineType As String
            Public Property LineWeight As Double
            Public Property Units As String
        End Class

        ''' <summary>FDO API level the stand-in offers (feature selection: 3.3).</summary>
        Private Shared ReadOnly pApiLevel As New Version(3, 3)

        Private Shared ReadOnly pLoaded As New List(Of String)
        Private Shared ReadOnly pCache As New Dictionary(Of String, KeyValuePair(Of DateTime, ShpContent))(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly pThematics As New Dictionary(Of String, List(Of TORTERIOFdoDispRep))(StringComparer.OrdinalIgnoreCase)

#Region "Loaded shapes"

        ''' <summary>True when shapefiles can be read (the shapefile library is present).</summary>
        Public Shared ReadOnly Property FdoIsActive As Boolean
            Get
                Return GetType(Shapefile).Assembly IsNot Nothing
            End Get
        End Property

        ''' <summary>FDO version as "MMM.mmm" (compared as string by the callers).</summary>
        Public Shared ReadOnly Property FdoConnVersion As String
            Get
                Return pApiLevel.Major.ToString("000") & "." & pApiLevel.Minor.ToString("000")
            End Get
        End Property

        Friend Shared Sub RegisterShape(ByVal ShpPath As String)
            If Not pLoaded.Contains(ShpPath, StringComparer.OrdinalIgnoreCase) Then pLoaded.Add(ShpPath)
        End Sub

        ''' <summary>Paths of the loaded shapes (key: upper-cased path).</summary>
        Public Shared Function getLoadedShapes() As Collection
            Dim col As New Collection
            For Each p As String In pLoaded
                col.Add(p, p.ToUpperInvariant)
            Next
            Return col
        End Function

        ''' <summary>Shapefile content, read again when the file changed.</summary>
        Friend Shared Function ReadShape(ByVal ShpPath As String) As ShpContent
            ShpPath = WithShpExtension(ShpPath)
            Dim stamp As DateTime = IO.File.GetLastWriteTimeUtc(LocalPath(ShpPath))
            Dim hit As KeyValuePair(Of DateTime, ShpContent) = Nothing
            If pCache.TryGetValue(ShapeKey(ShpPath), hit) AndAlso hit.Key = stamp AndAlso IO.File.Exists(LocalPath(ShpPath)) Then Return hit.Value
            Dim content As ShpContent = ShpRead(ShpPath)
            pCache(ShapeKey(ShpPath)) = New KeyValuePair(Of DateTime, ShpContent)(stamp, content)
            Return content
        End Function

        Private Shared Function FeatureOf(ByVal Ent As Entity) As FdoFeature
            Dim path As String = Nothing, idx As Integer
            If Not GetFdoLink(Ent, path, idx) Then Return Nothing
            If Not pLoaded.Contains(path, StringComparer.OrdinalIgnoreCase) OrElse Not IO.File.Exists(LocalPath(path)) Then Return Nothing
            Dim content As ShpContent = ReadShape(path)
            If idx < 0 OrElse idx >= content.Geometries.Count Then Return Nothing
            Return New FdoFeature With {.ShpPath = path, .Index = idx, .Geometry = content.Geometries(idx), .Attributes = content.Attributes(idx)}
        End Function

#End Region

#Region "Selection and feature data"

        ''' <summary>
        ''' Lets the user pick features of loaded shapes (their drawn entities); SingleEntOnly: one
        ''' pick. Returns the selection (Nothing when no feature was picked).
        ''' </summary>
        Public Shared Function getFdoSelection(ByVal Ed As Editor, ByVal Msg As String, ByVal SingleEntOnly As Boolean) As Object
            Dim ids As New List(Of ObjectId)
            If SingleEntOnly Then
                Dim per As PromptEntityResult = Ed.GetEntity(New PromptEntityOptions(Msg))
                If per.Status = PromptStatus.OK Then ids.Add(per.ObjectId)
            Else
                Dim pso As New PromptSelectionOptions
                pso.MessageForAdding = Msg
                Dim psr As PromptSelectionResult = Ed.GetSelection(pso)
                If psr.Status = PromptStatus.OK AndAlso psr.Value IsNot Nothing Then ids.AddRange(psr.Value.GetObjectIds())
            End If
            If ids.Count = 0 Then Return Nothing
            Dim sel As New FdoSelection
            Using tr As Transaction = ids(0).Database.TransactionManager.StartTransaction()
                For Each id As ObjectId In ids
                    Dim f As FdoFeature = FeatureOf(CType(tr.GetObject(id, OpenMode.ForRead), Entity))
                    If f IsNot Nothing AndAlso Not sel.Features.Any(Function(x) x.Index = f.Index AndAlso String.Equals(x.ShpPath, f.ShpPath, StringComparison.OrdinalIgnoreCase)) Then sel.Features.Add(f)
                Next
                tr.Commit()
            End Using
            If sel.Features.Count = 0 Then
                Ed.WriteMessage(vbLf & "Keine Elemente geladener Shapes gewählt")
                Return Nothing
            End If
            Return sel
        End Function

        ''' <summary>
        ''' Attributes of one picked feature (field name -> value, case-insensitive). An entity that
        ''' is no feature gives its object data instead (empty when it has none); no pick: Nothing.
        ''' </summary>
        Public Shared Function getFdoFeatureData(ByVal Doc As Document, ByVal Msg As String) As Dictionary(Of String, Object)
            Dim per As PromptEntityResult = Doc.Editor.GetEntity(New PromptEntityOptions(Msg))
            If per.Status <> PromptStatus.OK Then Return Nothing
            Dim ret As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
                Dim ent As Entity = CType(tr.GetObject(per.ObjectId, OpenMode.ForRead), Entity)
                Dim f As FdoFeature = FeatureOf(ent)
                If f IsNot Nothing Then
                    ret = f.Attributes
                Else
                    Dim vals As TypedValue() = GetXDataValues(ent, MapODApp)
                    Dim i As Integer = 0
                    While vals IsNot Nothing AndAlso i + 1 < vals.Length
                        Dim n As Integer = CInt(vals(i + 1).Value)
                        Dim def As ODTableDef = TORTERIOMapConn.ReadODTable(tr, Doc.Database, CStr(vals(i).Value))
                        If def IsNot Nothing Then
                            Dim rec As Object() = TORTERIOMapConn.GetODRecord(ent, def)
                            For k As Integer = 0 To If(rec Is Nothing, -1, def.Fields.Count - 1)
                                ret(def.SourceNames(k)) = rec(k)
                            Next
                        End If
                        i += 2 + n
                    End While
                End If
                tr.Commit()
            End Using
            Return ret
        End Function

        ''' <summary>
        ''' Attribute structure of a loaded shape as empty table (name: file name upper case, column
        ''' per field). AddOOCFields adds the export columns DBEnt, DBIslandEnts, OOCExternalID,
        ''' OOCDrawFuncID, AnnoPosX, AnnoPosY, AnnoRotRad. A relative path is taken from the
        ''' drawing's folder.
        ''' </summary>
        Public Shared Function getFdoStructure(ByVal Doc As Document, ByVal ShpPath As String, ByVal AddOOCFields As Boolean) As DataTable
            If Not IO.Path.IsPathRooted(LocalPath(ShpPath)) AndAlso Doc IsNot Nothing AndAlso Not String.IsNullOrEmpty(Doc.Database.Filename) Then
                ShpPath = IO.Path.Combine(IO.Path.GetDirectoryName(Doc.Database.Filename), ShpPath)
            End If
            Dim content As ShpContent = ReadShape(ShpPath)
            Dim dt As New DataTable(ShpBaseName(ShpPath).ToUpperInvariant)
            dt.ExtendedProperties("ShpPath") = content.Path
            For Each f As ShpField In content.Fields
                Dim col As DataColumn = dt.Columns.Add(f.Name, f.DataType)
                If f.DataType Is GetType(String) AndAlso f.Length > 0 Then col.MaxLength = f.Length
            Next
            If AddOOCFields Then
                dt.Columns.Add("DBEnt", GetType(Entity))
                dt.Columns.Add("DBIslandEnts", GetType(Object))
                dt.Columns.Add("OOCExternalID", GetType(Long))
                dt.Columns.Add("OOCDrawFuncID", GetType(Integer))
                dt.Columns.Add("AnnoPosX", GetType(Double))
                dt.Columns.Add("AnnoPosY", GetType(Double))
                dt.Columns.Add("AnnoRotRad", GetType(Double))
            End If
            Return dt
        End Function

#End Region

#Region "Conversion to drawing entities"

        ''' <summary>
        ''' New entities (not in the database) of the picked features: GeomType 1 points (other
        ''' features: their interior point), 2 polylines of all lines and rings, 3 closed polylines
        ''' of the outer rings. Vertices closer than Tolerance are merged.
        ''' </summary>
        Public Shared Function convertFdoGeomToAcadGeom(ByVal FdoSelSet As Object, ByVal GeomType As Integer, ByVal Tolerance As Double) As DBObjectCollection
            Dim sel As FdoSelection = TryCast(FdoSelSet, FdoSelection)
            If sel Is Nothing Then Return Nothing
            Dim ret As New DBObjectCollection
            For Each f As FdoFeature In sel.Features
                Dim g As NTS.Geometry = f.Geometry
                If g Is Nothing OrElse g.IsEmpty Then Continue For
                Select Case GeomType
                    Case 1
                        If KindOf(g) = 1 Then
                            For Each e As Entity In NtsToEntities(g, False, Tolerance) : ret.Add(e) : Next
                        Else
                            Dim c As NTS.Coordinate = g.InteriorPoint.Coordinate
                            ret.Add(New DBPoint(New Point3d(c.X, c.Y, 0.0)))
                        End If
                    Case 2
                        If KindOf(g) > 1 Then
                            For Each e As Entity In NtsToEntities(g, True, Tolerance) : ret.Add(e) : Next
                        End If
                    Case Else
                        For Each pg As NTS.Polygon In PolygonsOf(g)
                            Dim pl As Polyline = CoordsToPolyline(pg.ExteriorRing.Coordinates, Tolerance)
                            If pl IsNot Nothing Then ret.Add(pl)
                        Next
                End Select
            Next
            Return ret
        End Function

        ''' <summary>
        ''' The picked polygon features as closed polylines (not in the database): item 1 the outer
        ''' rings, item 2 the islands (each a DBObjectCollection). Nothing without a selection.
        ''' </summary>
        Public Shared Function convertFdoPolygonToAcadPolylines(ByVal FdoSelSet As Object, ByVal Tolerance As Double) As Collection
            Dim sel As FdoSelection = TryCast(FdoSelSet, FdoSelection)
            If sel Is Nothing Then Return Nothing
            Dim outer As New DBObjectCollection, islands As New DBObjectCollection
            For Each f As FdoFeature In sel.Features
                For Each pg As NTS.Polygon In PolygonsOf(f.Geometry)
                    Dim pl As Polyline = CoordsToPolyline(pg.ExteriorRing.Coordinates, Tolerance)
                    If pl IsNot Nothing Then outer.Add(pl)
                    For Each hole As NTS.LineString In pg.InteriorRings
                        Dim ih As Polyline = CoordsToPolyline(hole.Coordinates, Tolerance)
                        If ih IsNot Nothing Then islands.Add(ih)
                    Next
                Next
            Next
            Dim ret As New Collection
            ret.Add(outer)
            ret.Add(islands)
            Return ret
        End Function

        ''' <summary>
        ''' Draws the features of a loaded shape into model space on Layer as EntityType (Polyline2d
        ''' or Polyline; points as points). WithIslands: polygon holes too; FilterStr: only records
        ''' passing the filter; Window (not empty): only features whose extents touch it;
        ''' AttachObjectData: each entity gets the record (object data table = file name) and the link
        ''' to its feature; SelectResult: the new entities become the pick-first selection.
        ''' </summary>
        Public Shared Function getShapeGeoms(ByVal ShpPath As String, ByVal Layer As String, ByVal AttachObjectData As Boolean, ByVal WithIslands As Boolean,
                                             ByVal FilterStr As String, ByVal SelectResult As Boolean, ByVal EntityType As Type, ByVal Window As Extents3d) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim doc As Document = ActiveDocument()
            Try
                Dim content As ShpContent = ReadShape(ShpPath)
                Dim useWindow As Boolean = Window.MinPoint.DistanceTo(Window.MaxPoint) > 0
                Dim env As New NTS.Envelope(Window.MinPoint.X, Window.MaxPoint.X, Window.MinPoint.Y, Window.MaxPoint.Y)
                Dim tableName As String = ShpBaseName(content.Path)
                Using lock As DocumentLock = doc.LockDocument()
                    Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                        If AttachObjectData Then
                            Dim def As New ODTableDef With {.Name = tableName}
                            For Each f As ShpField In content.Fields : def.Fields.Add(f) : def.SourceNames.Add(f.Name) : Next
                            TORTERIOMapConn.WriteODTable(tr, doc.Database, def)
                        End If
                        For Each i As Integer In content.FilterRecords(FilterStr)
                            Dim g As NTS.Geometry = content.Geometries(i)
                            If g Is Nothing OrElse (useWindow AndAlso Not g.EnvelopeInternal.Intersects(env)) Then Continue For
                            For Each ent As Entity In NtsToEntities(g, WithIslands, 0.0)
                                If EntityType Is GetType(Polyline2d) AndAlso TypeOf ent Is Polyline Then ent = ToPolyline2d(CType(ent, Polyline))
                                ids.Add(AddToModelSpace(tr, doc.Database, ent, SafeLayerName(Layer)))
                                If AttachObjectData Then
                                    TORTERIOMapConn.SetODRecord(tr, ent, tableName, content.Values(i))
                                    SetFdoLink(tr, ent, ShapeKey(content.Path), i)
                                End If
                            Next
                        Next
                        tr.Commit()
                    End Using
                End Using
                If SelectResult AndAlso ids.Count > 0 Then doc.Editor.SetImpliedSelection(ids.Cast(Of ObjectId).ToArray())
                Report(doc, "Shape '" & content.Path & "': " & ids.Count & " Elemente auf Layer '" & SafeLayerName(Layer) & "'")
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Geometrien von '" & ShpPath & "' konnten nicht übernommen werden", ex)
            End Try
            Return ids
        End Function

        Private Shared Function ToPolyline2d(ByVal Pl As Polyline) As Polyline2d
            Dim pts As New Point3dCollection
            Dim bulges As New DoubleCollection
            For i As Integer = 0 To Pl.NumberOfVertices - 1
                pts.Add(New Point3d(Pl.GetPoint2dAt(i).X, Pl.GetPoint2dAt(i).Y, 0.0))
                bulges.Add(Pl.GetBulgeAt(i))
            Next
            Return New Polyline2d(Poly2dType.SimplePoly, pts, Pl.Elevation, Pl.Closed, 0.0, 0.0, bulges)
        End Function

#End Region

#Region "Compare, styles, write"

        ''' <summary>
        ''' Compares loaded shapes: shapes of the same file name in different folders pairwise (else
        ''' the first two loaded). Features match by equal geometry (within TORTERIOGisGlobals.Tolerance);
        ''' reported: equal, attributes changed, only in the first, only in the second. The
        ''' differing features are drawn on layers FDODIFF_name_A (only first), _B (only second),
        ''' _ATT (attributes changed). False when fewer than two shapes are loaded or one cannot be read.
        ''' </summary>
        Public Shared Function getShapeCompareDiff() As Boolean
            If pLoaded.Count < 2 Then Return False
            Dim pairs As New List(Of KeyValuePair(Of String, String))
            For Each grp In pLoaded.GroupBy(Function(p) ShpBaseName(p).ToUpperInvariant).Where(Function(g) g.Count > 1)
                For Each other As String In grp.Skip(1)
                    pairs.Add(New KeyValuePair(Of String, String)(grp.First, other))
                Next
            Next
            If pairs.Count = 0 Then pairs.Add(New KeyValuePair(Of String, String)(pLoaded(0), pLoaded(1)))
            Dim doc As Document = ActiveDocument()
            Dim ok As Boolean = True
            For Each pair In pairs
                Try
                    CompareShapes(doc, pair.Key, pair.Value)
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Vergleich '" & pair.Key & "' / '" & pair.Value & "' fehlgeschlagen", ex)
                    ok = False
                End Try
            Next
            Return ok
        End Function

        Private Shared Sub CompareShapes(ByVal Doc As Document, ByVal PathA As String, ByVal PathB As String)
            Dim a As ShpContent = ReadShape(PathA), b As ShpContent = ReadShape(PathB)
            Dim tol As Double = TORTERIOGisGlobals.Tolerance
            Dim normB As List(Of NTS.Geometry) = b.Geometries.Select(Function(g) If(g Is Nothing, Nothing, g.Normalized())).ToList()
            Dim usedB(b.Geometries.Count - 1) As Boolean
            Dim onlyA As New List(Of NTS.Geometry), changed As New List(Of NTS.Geometry)
            Dim equalCount As Integer = 0
            For i As Integer = 0 To a.Geometries.Count - 1
                Dim ga As NTS.Geometry = a.Geometries(i)
                If ga Is Nothing Then Continue For
                Dim na As NTS.Geometry = ga.Normalized()
                Dim match As Integer = -1
                For j As Integer = 0 To normB.Count - 1
                    If Not usedB(j) AndAlso normB(j) IsNot Nothing AndAlso normB(j).EnvelopeInternal.Distance(na.EnvelopeInternal) <= tol AndAlso na.EqualsExact(normB(j), tol) Then
                        match = j : Exit For
                    End If
                Next
                If match < 0 Then
                    onlyA.Add(ga)
                    Continue For
                End If
                usedB(match) = True
                Dim attA As Dictionary(Of String, Object) = a.Attributes(i), attB As Dictionary(Of String, Object) = b.Attributes(match)
                Dim differs As Boolean = attA.Keys.Where(Function(k) attB.ContainsKey(k)).Any(Function(k) Not Object.Equals(attA(k), attB(k)))
                If differs Then changed.Add(b.Geometries(match)) Else equalCount += 1
            Next
            Dim onlyB As List(Of NTS.Geometry) = b.Geometries.Where(Function(g, j) Not usedB(j) AndAlso g IsNot Nothing).ToList()
            Dim baseName As String = ShpBaseName(PathB)
            Using lock As DocumentLock = Doc.LockDocument()
                Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
                    For Each grp In {New KeyValuePair(Of String, List(Of NTS.Geometry))("_A", onlyA), New KeyValuePair(Of String, List(Of NTS.Geometry))("_B", onlyB), New KeyValuePair(Of String, List(Of NTS.Geometry))("_ATT", changed)}
                        For Each g As NTS.Geometry In grp.Value
                            For Each ent As Entity In NtsToEntities(g, True, 0.0)
                                AddToModelSpace(tr, Doc.Database, ent, SafeLayerName("FDODIFF_" & baseName & grp.Key))
                            Next
                        Next
                    Next
                    tr.Commit()
                End Using
            End Using
            Report(Doc, "Vergleich '" & PathA & "' / '" & PathB & "': gleich " & equalCount & ", Attribute geändert " & changed.Count &
                        ", nur in erster " & onlyA.Count & ", nur in zweiter " & onlyB.Count)
        End Sub

        ''' <summary>
        ''' Stores the styles of a loaded shape and applies them: the drawn features passing a
        ''' style's FilterStr get its colour (area colour for polygons, else line colour). Reports the
        ''' number of features per style; a filter that cannot be read is reported and skipped.
        ''' </summary>
        Public Shared Function setShapeThematics(ByVal ShpPath As String, ByVal Styles As Collection) As Boolean
            Dim list As New List(Of TORTERIOFdoDispRep)
            For Each s As TORTERIOFdoDispRep In Styles : list.Add(s) : Next
            pThematics(ShpPath) = list
            Dim doc As Document = ActiveDocument()
            Try
                Dim content As ShpContent = ReadShape(ShpPath)
                Dim colourOf As New Dictionary(Of Integer, Integer)
                For Each s As TORTERIOFdoDispRep In list
                    Dim hits As List(Of Integer)
                    Try
                        hits = content.FilterRecords(s.FilterStr)
                    Catch ex As Exception When TypeOf ex Is EvaluateException OrElse TypeOf ex Is SyntaxErrorException
                        Report(doc, s.DescrStr & ": Filter nicht auswertbar (" & ex.Message & ")")
                        Continue For
                    End Try
                    Dim argb As Integer = If(KindOf(content.Geometries.FirstOrDefault(Function(g) g IsNot Nothing)) = 3 AndAlso s.AreaForeGroundColor <> 0, s.AreaForeGroundColor, s.LineColor)
                    For Each i As Integer In hits : colourOf(i) = argb : Next
                    Report(doc, s.DescrStr & ": " & hits.Count & " Objekte" & If(String.IsNullOrEmpty(s.LineType), "", ", Linientyp " & s.LineType) & If(s.LineWeight > 0, ", Linienstärke " & s.LineWeight.ToString & " " & s.Units, "") & If(String.IsNullOrEmpty(s.AreaHatchType), "", ", Schraffur " & s.AreaHatchType))
                Next
                Using lock As DocumentLock = doc.LockDocument()
                    Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                        For Each id As ObjectId In GetModelSpace(tr, doc.Database, OpenMode.ForRead)
                            Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                            Dim path As String = Nothing, idx As Integer
                            If ent Is Nothing OrElse Not GetFdoLink(ent, path, idx) OrElse Not String.Equals(path, ShapeKey(content.Path), StringComparison.OrdinalIgnoreCase) Then Continue For
                            If Not colourOf.ContainsKey(idx) Then Continue For
                            Dim c As Integer = colourOf(idx)
                            ent.UpgradeOpen()
                            ent.Color = Color.FromRgb(CByte((c >> 16) And &HFF), CByte((c >> 8) And &HFF), CByte(c And &HFF))
                        Next
                        tr.Commit()
                    End Using
                End Using
                Return True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Darstellung für '" & ShpPath & "' nicht gesetzt", ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends the rows of Table (from getFdoStructure, filled) as features to their shapefile:
        ''' geometry from DBEnt (closed polylines with DBIslandEnts as holes for polygon shapes),
        ''' attributes from the columns named like the fields. False when a row's geometry does not
        ''' fit the shape type or the file cannot be written.
        ''' </summary>
        Public Shared Function writeEntsToFDO(ByVal Table As DataTable) As Boolean
            Dim path As String = TryCast(Table.ExtendedProperties("ShpPath"), String)
            If path Is Nothing Then path = pLoaded.FirstOrDefault(Function(p) String.Equals(ShpBaseName(p), Table.TableName, StringComparison.OrdinalIgnoreCase))
            If path Is Nothing Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein geladenes Shape für '" & Table.TableName & "'", Nothing)
                Return False
            End If
            Try
                Dim content As ShpContent = ShpRead(path)
                Dim kind As Integer = If(content.Geometries.Count > 0, KindOf(content.Geometries.FirstOrDefault(Function(g) g IsNot Nothing)), 0)
                Select Case content.ShapeType
                    Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM : kind = 1
                    Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM : kind = 2
                    Case ShapeType.Polygon, ShapeType.PolygonM, ShapeType.PolygonZM : kind = 3
                End Select
                Dim added As Integer = 0, failed As Integer = 0
                For Each row As DataRow In Table.Rows
                    Dim ent As Entity = If(Table.Columns.Contains("DBEnt"), TryCast(row("DBEnt"), Entity), Nothing)
                    Dim g As NTS.Geometry = If(ent Is Nothing, Nothing, EntityToNts(ent, Nothing))
                    If kind = 3 AndAlso g IsNot Nothing Then
                        Dim shell As NTS.Polygon = LineToPolygon(g)
                        Dim holes As New List(Of NTS.LinearRing)
                        If shell IsNot Nothing AndAlso Table.Columns.Contains("DBIslandEnts") AndAlso TypeOf row("DBIslandEnts") Is IEnumerable Then
                            For Each isl As Object In CType(row("DBIslandEnts"), IEnumerable)
                                Dim hp As NTS.Polygon = If(TypeOf isl Is Entity, LineToPolygon(EntityToNts(CType(isl, Entity), Nothing)), Nothing)
                                If hp IsNot Nothing Then holes.Add(CType(hp.ExteriorRing, NTS.LinearRing))
                            Next
                        End If
                        g = If(shell Is Nothing, Nothing, GeomFactory.CreatePolygon(CType(shell.ExteriorRing, NTS.LinearRing), holes.ToArray()))
                    End If
                    If g Is Nothing OrElse (kind > 0 AndAlso KindOf(g) <> kind) Then
                        failed += 1
                        Continue For
                    End If
                    Dim vals(content.Fields.Count - 1) As Object
                    For k As Integer = 0 To content.Fields.Count - 1
                        If Table.Columns.Contains(content.Fields(k).Name) AndAlso Not IsDBNull(row(content.Fields(k).Name)) Then vals(k) = row(content.Fields(k).Name)
                    Next
                    content.Geometries.Add(g)
                    content.Values.Add(vals)
                    added += 1
                Next
                Dim prjFile As String = IO.Path.ChangeExtension(LocalPath(content.Path), ".prj")
                Dim prj As String = If(IO.File.Exists(prjFile), IO.File.ReadAllText(prjFile), Nothing)
                DeleteShapeFiles(content.Path)
                ShpWrite(content.Path, content.ShapeType, content.Fields, content.Geometries, content.Values, prj, True)
                Report(ActiveDocument(), "Shape '" & content.Path & "': " & added & " Objekte geschrieben" & If(failed > 0, ", " & failed & " ohne passende Geometrie", ""))
                Return failed = 0
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Schreiben in '" & path & "'", ex)
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace

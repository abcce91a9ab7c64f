' Stand-in for the maker's GIS library: TORTERIO.TORTERIOGisGeom (GIS geometries of a dataset record and their drawing). Not the real product.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports NTS = NetTopologySuite.Geometries
Imports TORTERIO.TORTERIOGisDisplay

Namespace TORTERIO.TORTERIOGisGeom

    ''' <summary>Base of the GIS geometries a dataset record carries.</summary>
    Public MustInherit Class GisGeomBase

        ''' <summary>The geometry as NetTopologySuite geometry (for shapefiles).</summary>
        Friend MustOverride Function ToNts(ByVal WithZ As Boolean) As NTS.Geometry

        ''' <summary>Drawing entities of the geometry, not yet in the database.</summary>
        Friend MustOverride Sub CreateEntities(ByVal Item As GisDisplayPropertyItem, ByVal Outlines As List(Of Entity), ByVal Fills As List(Of Entity))

        ''' <summary>
        ''' Draws the geometry into BlockTableRecord after every item of DisplayProps: points and
        ''' lines on LayerName, polygon outlines/islands (FillOutlineUse/FillIslandlineUse) on
        ''' LayerName, and the area as hatch (FillHatchUse) or MPolygon (FillMPolygonUse) on
        ''' FillLayerName. AttachRecord: the record's values go to the entities as XData
        ''' (application = table name). Returns the ids of the new entities.
        ''' </summary>
        Public Function drawGeom(ByVal Trans As Transaction, ByVal BlockTableRecord As BlockTableRecord, ByVal DisplayProps As GisDisplayProperties,
                                 ByVal Record As DataRow, ByVal AttachRecord As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim db As Database = BlockTableRecord.Database
            For Each item As GisDisplayPropertyItem In DisplayProps.DisplayPropertyItems
                Dim outlines As New List(Of Entity), fills As New List(Of Entity)
                CreateEntities(item, outlines, fills)
                For Each ent As Entity In outlines
                    If Not String.IsNullOrEmpty(item.LayerName) Then ent.LayerId = EnsureLayer(Trans, db, item.LayerName)
                    ids.Add(BlockTableRecord.AppendEntity(ent))
                    Trans.AddNewlyCreatedDBObject(ent, True)
                Next
                For Each ent As Entity In fills
                    If Not String.IsNullOrEmpty(item.FillLayerName) Then ent.LayerId = EnsureLayer(Trans, db, item.FillLayerName)
                    ids.Add(BlockTableRecord.AppendEntity(ent))
                    Trans.AddNewlyCreatedDBObject(ent, True)
                    If TypeOf ent Is Hatch Then CType(ent, Hatch).EvaluateHatch(True)
                Next
            Next
            If AttachRecord AndAlso Record IsNot Nothing Then
                Dim app As String = SafeLayerName(Record.Table.TableName)
                Dim vals As New List(Of TypedValue)
                For Each col As DataColumn In Record.Table.Columns
                    vals.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), col.ColumnName))
                    vals.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), If(IsDBNull(Record(col)), "", Record(col).ToString)))
                Next
                For Each id As ObjectId In ids
                    SetXDataValues(Trans, Trans.GetObject(id, OpenMode.ForWrite), app, vals)
                Next
            End If
            Return ids
        End Function

        ''' <summary>Appends a new entity to BlockTableRecord (current layer).</summary>
        Friend Shared Sub Append(ByVal Trans As Transaction, ByVal BlockTableRecord As BlockTableRecord, ByVal Ent As Entity)
            BlockTableRecord.AppendEntity(Ent)
            Trans.AddNewlyCreatedDBObject(Ent, True)
        End Sub

        ''' <summary>GIS geometry from a NetTopologySuite geometry (shapefile record).</summary>
        Friend Shared Function FromNts(ByVal G As NTS.Geometry) As GisGeomBase
            If G Is Nothing OrElse G.IsEmpty Then Return Nothing
            Select Case KindOf(G)
                Case 1
                    Dim c As NTS.Coordinate = G.GetGeometryN(0).Coordinate
                    Return New GisPoint(c.X, c.Y, If(Double.IsNaN(c.Z), 0.0, c.Z))
                Case 2
                    Dim items As New List(Of GisPolylineItem)
                    For Each ls As NTS.LineString In LinesOf(G)
                        items.Add(New GisPolylineItem(ls.Coordinates))
                    Next
                    Return New GisPolyline(items)
                Case Else
                    Dim outer As New List(Of GisPolylineItem), islands As New List(Of GisPolylineItem)
                    For Each pg As NTS.Polygon In PolygonsOf(G)
                        outer.Add(New GisPolylineItem(pg.ExteriorRing.Coordinates))
                        For Each hole As NTS.LineString In pg.InteriorRings
                            islands.Add(New GisPolylineItem(hole.Coordinates))
                        Next
                    Next
                    Return New GisPolygon(outer, islands)
            End Select
        End Function

    End Class

    Public Class GisPoint
        Inherits GisGeomBase

        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            Me.X = X : Me.Y = Y : Me.Z = Z
        End Sub

        ''' <summary>A new DBPoint at the point, appended to BlockTableRecord.</summary>
        Public Function getAsDBPoint(ByVal Trans As Transaction, ByVal BlockTableRecord As BlockTableRecord) As DBPoint
            Dim p As New DBPoint(New Point3d(X, Y, Z))
            Append(Trans, BlockTableRecord, p)
            Return p
        End Function

        Friend Overrides Function ToNts(ByVal WithZ As Boolean) As NTS.Geometry
            If WithZ Then Return GeomFactory.CreatePoint(New NTS.CoordinateZ(X, Y, Z))
            Return GeomFactory.CreatePoint(New NTS.Coordinate(X, Y))
        End Function

        Friend Overrides Sub CreateEntities(ByVal Item As GisDisplayPropertyItem, ByVal Outlines As List(Of Entity), ByVal Fills As List(Of Entity))
            If Item.PointUse Then Outlines.Add(New DBPoint(New Point3d(X, Y, Z)))
        End Sub
    End Class

    ''' <summary>One polyline (vertices with bulges); part of a GisPolyline or a ring of a GisPolygon.</summary>
    Public Class GisPolylineItem

        Friend Vertices As New List(Of Point2d)
        Friend Bulges As New List(Of Double)
        Friend Closed As Boolean
        Friend Elevation As Double

        ''' <summary>Takes the vertices, bulges, closed flag and elevation of a drawing polyline (Nothing: an empty item).</summary>
        Public Sub New(ByVal Pline As Polyline)
            If Pline Is Nothing Then Exit Sub
            For i As Integer = 0 To Pline.NumberOfVertices - 1
                Vertices.Add(Pline.GetPoint2dAt(i))
                Bulges.Add(Pline.GetBulgeAt(i))
            Next
            Closed = Pline.Closed
            Elevation = Pline.Elevation
        End Sub

        ''' <summary>From shapefile coordinates; a ring (first = last) becomes a closed item.</summary>
        Friend Sub New(ByVal Coords As NTS.Coordinate())
            Dim n As Integer = Coords.Length
            If n > 3 AndAlso Coords(0).Equals2D(Coords(n - 1)) Then
                Closed = True
                n -= 1
            End If
            For i As Integer = 0 To n - 1
                Vertices.Add(New Point2d(Coords(i).X, Coords(i).Y))
                Bulges.Add(0.0)
            Next
            If n > 0 AndAlso Not Double.IsNaN(Coords(0).Z) Then Elevation = Coords(0).Z
        End Sub

        ''' <summary>A new lightweight polyline of the item (not in the database).</summary>
        Friend Function CreatePolyline() As Polyline
            Dim pl As New Polyline
            For i As Integer = 0 To Vertices.Count - 1
                pl.AddVertexAt(i, Vertices(i), Bulges(i), 0.0, 0.0)
            Next
            pl.Closed = Closed
            pl.Elevation = Elevation
            Return pl
        End Function

        ''' <summary>A new 2D polyline of the item, appended to BlockTableRecord.</summary>
        Public Function getAsPolyline2D(ByVal Trans As Transaction, ByVal BlockTableRecord As BlockTableRecord) As Polyline
            Dim pl As Polyline = CreatePolyline()
            GisGeomBase.Append(Trans, BlockTableRecord, pl)
            Return pl
        End Function

        ''' <summary>Coordinates with arcs as chords; closed items end on their start.</summary>
        Friend Function Coordinates(ByVal WithZ As Boolean) As NTS.Coordinate()
            Dim coords As New List(Of NTS.Coordinate)
            If Vertices.Count = 0 Then Return coords.ToArray()
            coords.Add(New NTS.Coordinate(Vertices(0).X, Vertices(0).Y))
            Dim segs As Integer = If(Closed, Vertices.Count, Vertices.Count - 1)
            For i As Integer = 0 To segs - 1
                AddBulgeSegment(coords, Vertices(i), Vertices((i + 1) Mod Vertices.Count), Bulges(i))
            Next
            If Closed AndAlso Not coords(0).Equals2D(coords(coords.Count - 1)) Then coords.Add(coords(0).Copy())
            If Not WithZ Then Return coords.ToArray()
            Return coords.Select(Function(c) CType(New NTS.CoordinateZ(c.X, c.Y, Elevation), NTS.Coordinate)).ToArray()
        End Function
    End Class

    Public Class GisPolyline
        Inherits GisGeomBase

        Public Property PolylineItems As List(Of GisPolylineItem)

        Public Sub New(ByVal Pline As Polyline)
            PolylineItems = New List(Of GisPolylineItem) From {New GisPolylineItem(Pline)}
        End Sub

        Friend Sub New(ByVal Items As List(Of GisPolylineItem))
            PolylineItems = Items
        End Sub

        Friend Overrides Function ToNts(ByVal WithZ As Boolean) As NTS.Geometry
            Dim lines As New List(Of NTS.LineString)
            For Each it As GisPolylineItem In PolylineItems
                Dim c As NTS.Coordinate() = it.Coordinates(WithZ)
                If c.Length >= 2 Then lines.Add(GeomFactory.CreateLineString(c))
            Next
            Return GeomFactory.CreateMultiLineString(lines.ToArray())
        End Function

        Friend Overrides Sub CreateEntities(ByVal Item As GisDisplayPropertyItem, ByVal Outlines As List(Of Entity), ByVal Fills As List(Of Entity))
            For Each it As GisPolylineItem In PolylineItems
                Outlines.Add(it.CreatePolyline())
            Next
        End Sub
    End Class

    Public Class GisPolygon
        Inherits GisGeomBase

        Public Property PolygonOutLines As List(Of GisPolylineItem)
        Public Property PolygonIslands As List(Of GisPolylineItem)

        ''' <summary>One outer ring and its islands (Nothing: none).</summary>
        Public Sub New(ByVal OutLine As GisPolylineItem, ByVal Islands As List(Of GisPolylineItem))
            PolygonOutLines = New List(Of GisPolylineItem) From {OutLine}
            PolygonIslands = Islands
        End Sub

        Friend Sub New(ByVal OutLines As List(Of GisPolylineItem), ByVal Islands As List(Of GisPolylineItem))
            PolygonOutLines = OutLines
            PolygonIslands = Islands
        End Sub

        ''' <summary>Each outer ring as polygon with the islands that lie inside it.</summary>
        Friend Overrides Function ToNts(ByVal WithZ As Boolean) As NTS.Geometry
            Dim shells As New List(Of NTS.LinearRing)
            For Each it As GisPolylineItem In PolygonOutLines
                Dim c As NTS.Coordinate() = it.Coordinates(WithZ)
                If c.Length >= 4 Then shells.Add(GeomFactory.CreateLinearRing(c))
            Next
            Dim holes As New List(Of List(Of NTS.LinearRing))
            For Each s As NTS.LinearRing In shells : holes.Add(New List(Of NTS.LinearRing)) : Next
            If PolygonIslands IsNot Nothing Then
                For Each it As GisPolylineItem In PolygonIslands
                    Dim c As NTS.Coordinate() = it.Coordinates(WithZ)
                    If c.Length < 4 Then Continue For
                    Dim ring As NTS.LinearRing = GeomFactory.CreateLinearRing(c)
                    For i As Integer = 0 To shells.Count - 1
                        If GeomFactory.CreatePolygon(shells(i)).Contains(GeomFactory.CreatePolygon(ring).InteriorPoint) Then
                            holes(i).Add(ring)
                            Exit For
                        End If
                    Next
                Next
            End If
            Dim polys As New List(Of NTS.Polygon)
            For i As Integer = 0 To shells.Count - 1
                polys.Add(GeomFactory.CreatePolygon(shells(i), holes(i).ToArray()))
            Next
            Return GeomFactory.CreateMultiPolygon(polys.ToArray())
        End Function

        Friend Overrides Sub CreateEntities(ByVal Item As GisDisplayPropertyItem, ByVal Outlines As List(Of Entity), ByVal Fills As List(Of Entity))
            Dim islands As List(Of GisPolylineItem) = If(PolygonIslands, New List(Of GisPolylineItem))
            If Item.FillOutlineUse Then
                For Each it As GisPolylineItem In PolygonOutLines : Outlines.Add(it.CreatePolyline()) : Next
            End If
            If Item.FillIslandlineUse Then
                For Each it As GisPolylineItem In islands : Outlines.Add(it.CreatePolyline()) : Next
            End If
            If Item.FillHatchUse Then
                Dim h As New Hatch
                h.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                For Each it As GisPolylineItem In PolygonOutLines
                    h.AppendLoop(HatchLoopTypes.Outermost Or HatchLoopTypes.Polyline, LoopVertices(it), LoopBulges(it))
                Next
                For Each it As GisPolylineItem In islands
                    h.AppendLoop(HatchLoopTypes.Polyline, LoopVertices(it), LoopBulges(it))
                Next
                Fills.Add(h)
            End If
            If Item.FillMPolygonUse Then
                Dim mp As New MPolygon
                For Each it As GisPolylineItem In PolygonOutLines.Concat(islands)
                    mp.AppendLoopFromBoundary(it.CreatePolyline(), True, 0.0)
                Next
                Fills.Add(mp)
            End If
        End Sub

        Private Shared Function LoopVertices(ByVal It As GisPolylineItem) As Point2dCollection
            Dim pts As New Point2dCollection
            For Each p As Point2d In It.Vertices : pts.Add(p) : Next
            If pts.Count > 0 Then pts.Add(It.Vertices(0))
            Return pts
        End Function

        Private Shared Function LoopBulges(ByVal It As GisPolylineItem) As DoubleCollection
            Dim b As New DoubleCollection
            For Each v As Double In It.Bulges : b.Add(v) : Next
            b.Add(0.0)
            Return b
        End Function
    End Class

End Namespace

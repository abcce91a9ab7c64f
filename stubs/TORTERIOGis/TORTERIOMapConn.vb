' Stand-in for the maker's Map 3D connection TORTERIO.TORTERIOMapConn (drawing cleanup, polygon topology, object data tables, shapefile import/export). Map 3D is not available: this computes from its input with NetTopologySuite. Not the real product.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports NTS = NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Polygonize

Namespace TORTERIO

    ''' <summary>Definition of an object data table (stored in the drawing's named objects dictionary).</summary>
    Friend Class ODTableDef
        Friend Name As String
        Friend Fields As New List(Of ShpField)          ' short names (shapefile field names)
        Friend SourceNames As New List(Of String)       ' names of the source columns
    End Class

    Public NotInheritable Class TORTERIOMapConn

#Region "Object data"

        Private Shared Function TypeCode(ByVal T As Type) As Integer
            If T Is GetType(Integer) OrElse T Is GetType(Short) OrElse T Is GetType(Byte) Then Return 1
            If T Is GetType(Double) OrElse T Is GetType(Single) OrElse T Is GetType(Decimal) Then Return 2
            If T Is GetType(Long) OrElse T Is GetType(UInteger) Then Return 4
            If T Is GetType(Boolean) Then Return 5
            If T Is GetType(DateTime) Then Return 6
            Return 3
        End Function

        Private Shared Function TypeOfCode(ByVal Code As Integer) As Type
            Select Case Code
                Case 1 : Return GetType(Integer)
                Case 2 : Return GetType(Double)
                Case 4 : Return GetType(Long)
                Case 5 : Return GetType(Boolean)
                Case 6 : Return GetType(DateTime)
                Case Else : Return GetType(String)
            End Select
        End Function

        ''' <summary>A field type as the export structure tables give it (Type, type name or Map data type 1/2/3).</summary>
        Private Shared Function ParseFieldType(ByVal V As Object) As Type
            If TypeOf V Is Type Then Return CType(V, Type)
            Dim s As String = If(V Is Nothing OrElse IsDBNull(V), "", V.ToString.Trim)
            Dim n As Integer
            If Integer.TryParse(s, n) Then Return TypeOfCode(If(n = 1, 1, If(n = 2, 2, 3)))
            Select Case s.ToUpperInvariant.Replace("SYSTEM.", "")
                Case "INTEGER", "INT", "INT32", "INT16", "SHORT", "BYTE", "NUMERIC" : Return GetType(Integer)
                Case "LONG", "INT64" : Return GetType(Long)
                Case "DOUBLE", "REAL", "SINGLE", "FLOAT", "DECIMAL" : Return GetType(Double)
                Case "BOOLEAN", "BOOL", "LOGICAL" : Return GetType(Boolean)
                Case "DATE", "DATETIME" : Return GetType(DateTime)
                Case Else : Return GetType(String)
            End Select
        End Function

        Friend Shared Function ReadODTable(ByVal Trans As Transaction, ByVal Db As Database, ByVal Name As String) As ODTableDef
            Dim nod As DBDictionary = CType(Trans.GetObject(Db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            If Not nod.Contains(MapODDictName) Then Return Nothing
            Dim dict As DBDictionary = CType(Trans.GetObject(nod.GetAt(MapODDictName), OpenMode.ForRead), DBDictionary)
            If Not dict.Contains(Name) Then Return Nothing
            Dim xr As Xrecord = CType(Trans.GetObject(dict.GetAt(Name), OpenMode.ForRead), Xrecord)
            Dim def As New ODTableDef With {.Name = Name}
            Dim vals As TypedValue() = xr.Data.AsArray()
            For i As Integer = 0 To vals.Length - 4 Step 4
                def.Fields.Add(New ShpField(CStr(vals(i).Value), TypeOfCode(CInt(vals(i + 2).Value)), CInt(vals(i + 3).Value), -1))
                def.SourceNames.Add(CStr(vals(i + 1).Value))
            Next
            Return def
        End Function

        Friend Shared Sub WriteODTable(ByVal Trans As Transaction, ByVal Db As Database, ByVal Def As ODTableDef)
            Dim nod As DBDictionary = CType(Trans.GetObject(Db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            Dim dict As DBDictionary
            If nod.Contains(MapODDictName) Then
                dict = CType(Trans.GetObject(nod.GetAt(MapODDictName), OpenMode.ForWrite), DBDictionary)
            Else
                nod.UpgradeOpen()
                dict = New DBDictionary
                nod.SetAt(MapODDictName, dict)
                Trans.AddNewlyCreatedDBObject(dict, True)
            End If
            Dim vals As New List(Of TypedValue)
            For i As Integer = 0 To Def.Fields.Count - 1
                vals.Add(New TypedValue(CInt(DxfCode.Text), Def.Fields(i).Name))
                vals.Add(New TypedValue(3, Def.SourceNames(i)))
                vals.Add(New TypedValue(90, TypeCode(Def.Fields(i).DataType)))
                vals.Add(New TypedValue(91, Def.Fields(i).Length))
            Next
            If dict.Contains(Def.Name) Then
                Dim xr As Xrecord = CType(Trans.GetObject(dict.GetAt(Def.Name), OpenMode.ForWrite), Xrecord)
                xr.Data = New ResultBuffer(vals.ToArray())
            Else
                Dim xr As New Xrecord
                xr.Data = New ResultBuffer(vals.ToArray())
                dict.SetAt(Def.Name, xr)
                Trans.AddNewlyCreatedDBObject(xr, True)
            End If
        End Sub

        Private Shared Function DefFromColumns(ByVal Name As String, ByVal Names As List(Of String), ByVal Types As List(Of Type), ByVal Lengths As List(Of Integer), ByVal MaxFieldNameLength As Integer) As ODTableDef
            Dim def As New ODTableDef With {.Name = Name}
            Dim shortNames As List(Of String) = ShortFieldNames(Names, MaxFieldNameLength, True)
            For i As Integer = 0 To Names.Count - 1
                def.Fields.Add(New ShpField(shortNames(i), Types(i), Lengths(i), -1))
                def.SourceNames.Add(Names(i))
            Next
            Return def
        End Function

        Private Shared Function EncodeValue(ByVal V As Object) As TypedValue
            If V Is Nothing OrElse IsDBNull(V) Then Return New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), "")
            If TypeOf V Is Integer OrElse TypeOf V Is Short OrElse TypeOf V Is Byte Then Return New TypedValue(CInt(DxfCode.ExtendedDataInteger32), CInt(V))
            If TypeOf V Is Boolean Then Return New TypedValue(CInt(DxfCode.ExtendedDataInteger16), CShort(If(CBool(V), 1, 0)))
            If TypeOf V Is Long OrElse TypeOf V Is Double OrElse TypeOf V Is Single OrElse TypeOf V Is Decimal OrElse TypeOf V Is UInteger Then Return New TypedValue(CInt(DxfCode.ExtendedDataReal), Convert.ToDouble(V))
            If TypeOf V Is DateTime Then Return New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), CDate(V).ToString("o"))
            Return New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), V.ToString)
        End Function

        Private Shared Function DecodeValue(ByVal V As Object, ByVal T As Type) As Object
            If V Is Nothing Then Return Nothing
            If T Is GetType(String) Then Return V.ToString
            If TypeOf V Is String AndAlso CStr(V).Length = 0 Then Return Nothing
            Try
                If T Is GetType(Integer) Then Return Convert.ToInt32(V, Globalization.CultureInfo.InvariantCulture)
                If T Is GetType(Long) Then Return Convert.ToInt64(Convert.ToDouble(V, Globalization.CultureInfo.InvariantCulture))
                If T Is GetType(Double) Then Return Convert.ToDouble(V, Globalization.CultureInfo.InvariantCulture)
                If T Is GetType(Boolean) Then Return Convert.ToInt32(V) <> 0
                If T Is GetType(DateTime) Then Return DateTime.Parse(V.ToString, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
            Catch ex As FormatException
                Return V.ToString
            End Try
            Return V
        End Function

        ''' <summary>
        ''' Object data of the entity: XData of application TORTERIOMapOD holding, per table, the
        ''' table name, the value count and the values in field order. A record of the same table is replaced.
        ''' </summary>
        Friend Shared Sub SetODRecord(ByVal Trans As Transaction, ByVal Ent As Entity, ByVal TableName As String, ByVal Values As Object())
            Dim keep As New List(Of TypedValue)
            Dim old As TypedValue() = GetXDataValues(Ent, MapODApp)
            Dim i As Integer = 0
            While old IsNot Nothing AndAlso i + 1 < old.Length
                Dim n As Integer = CInt(old(i + 1).Value)
                If Not String.Equals(CStr(old(i).Value), TableName, StringComparison.OrdinalIgnoreCase) Then
                    For k As Integer = i To Math.Min(old.Length - 1, i + 1 + n) : keep.Add(old(k)) : Next
                End If
                i += 2 + n
            End While
            keep.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), TableName))
            keep.Add(New TypedValue(CInt(DxfCode.ExtendedDataInteger32), Values.Length))
            For Each v As Object In Values : keep.Add(EncodeValue(v)) : Next
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            SetXDataValues(Trans, Ent, MapODApp, keep)
        End Sub

        ''' <summary>The entity's record of table Def (values in field order), Nothing when it has none.</summary>
        Friend Shared Function GetODRecord(ByVal Ent As Entity, ByVal Def As ODTableDef) As Object()
            Dim old As TypedValue() = GetXDataValues(Ent, MapODApp)
            Dim i As Integer = 0
            While old IsNot Nothing AndAlso i + 1 < old.Length
                Dim n As Integer = CInt(old(i + 1).Value)
                If String.Equals(CStr(old(i).Value), Def.Name, StringComparison.OrdinalIgnoreCase) Then
                    Dim vals(Def.Fields.Count - 1) As Object
                    For k As Integer = 0 To Math.Min(n, Def.Fields.Count) - 1
                        If i + 2 + k < old.Length Then vals(k) = DecodeValue(old(i + 2 + k).Value, Def.Fields(k).DataType)
                    Next
                    Return vals
                End If
                i += 2 + n
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Object data table after the columns of Table (name = table name). Field names are cut to
        ''' MaxFieldNameLength (unique). Returns the table name, "" on failure.
        ''' </summary>
        Public Shared Function createMapODTable(ByVal Table As DataTable, ByVal MaxFieldNameLength As Integer) As String
            Dim names As New List(Of String), types As New List(Of Type), lengths As New List(Of Integer)
            For Each col As DataColumn In Table.Columns
                names.Add(col.ColumnName)
                types.Add(col.DataType)
                lengths.Add(If(col.DataType Is GetType(String), If(col.MaxLength > 0, Math.Min(col.MaxLength, 254), 254), 0))
            Next
            Return StoreODTable(DefFromColumns(Table.TableName, names, types, lengths, MaxFieldNameLength))
        End Function

        ''' <summary>
        ''' Object data table from a structure table: each row describes one field; FieldAttribs
        ''' names the columns holding field name, type, length and order (rows sorted by order).
        ''' Returns the table name, "" on failure.
        ''' </summary>
        Public Shared Function createMapODTable2(ByVal StructureTable As DataTable, ByVal MaxFieldNameLength As Integer, ByVal FieldAttribs As String()) As String
            Dim names As New List(Of String), types As New List(Of Type), lengths As New List(Of Integer)
            Dim dv As New DataView(StructureTable)
            dv.Sort = FieldAttribs(3)
            For Each rv As DataRowView In dv
                names.Add(rv(FieldAttribs(0)).ToString)
                types.Add(ParseFieldType(rv(FieldAttribs(1))))
                Dim len As Integer = 0
                If Not IsDBNull(rv(FieldAttribs(2))) Then Integer.TryParse(rv(FieldAttribs(2)).ToString, len)
                lengths.Add(len)
            Next
            Return StoreODTable(DefFromColumns(StructureTable.TableName, names, types, lengths, MaxFieldNameLength))
        End Function

        Private Shared Function StoreODTable(ByVal Def As ODTableDef) As String
            Dim doc As Document = ActiveDocument()
            Try
                Using lock As DocumentLock = doc.LockDocument()
                    Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                        WriteODTable(tr, doc.Database, Def)
                        tr.Commit()
                    End Using
                End Using
                Return Def.Name
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objektdatentabelle '" & Def.Name & "' konnte nicht angelegt werden", ex)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Attaches each row of Table as object data record (table = Table.TableName) to the entity
        ''' whose handle value is in column KeyColumn. A missing table definition is created first.
        ''' False when a row's entity cannot be found.
        ''' </summary>
        Public Shared Function setMapODRecords(ByVal Trans As Transaction, ByVal Db As Database, ByVal Table As DataTable, ByVal KeyColumn As String, ByVal MaxFieldNameLength As Integer) As Boolean
            Dim def As ODTableDef = ReadODTable(Trans, Db, Table.TableName)
            If def Is Nothing Then
                If createMapODTable(Table, MaxFieldNameLength).Length = 0 Then Return False
                def = ReadODTable(Trans, Db, Table.TableName)
            End If
            Dim ok As Boolean = True
            For Each row As DataRow In Table.Rows
                Try
                    Dim id As ObjectId = Db.GetObjectId(False, New Handle(Convert.ToInt64(row(KeyColumn))), 0)
                    Dim ent As Entity = CType(Trans.GetObject(id, OpenMode.ForWrite), Entity)
                    Dim vals(def.Fields.Count - 1) As Object
                    For k As Integer = 0 To def.Fields.Count - 1
                        If Table.Columns.Contains(def.SourceNames(k)) Then vals(k) = row(def.SourceNames(k))
                    Next
                    SetODRecord(Trans, ent, def.Name, vals)
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objektdaten für Element '" & row(KeyColumn).ToString & "' nicht zugewiesen", ex)
                    ok = False
                End Try
            Next
            Return ok
        End Function

        ''' <summary>Attaches Values (in field order of table TableName) to Ent. False when the table is unknown or too many values are given.</summary>
        Public Shared Function setMapODRecords2(ByVal Trans As Transaction, ByVal Db As Database, ByVal Ent As Entity, ByVal TableName As String, ByVal Values As Object()) As Boolean
            Dim def As ODTableDef = ReadODTable(Trans, Db, TableName)
            If def Is Nothing OrElse Values Is Nothing OrElse Values.Length > def.Fields.Count Then Return False
            Dim vals(def.Fields.Count - 1) As Object
            Array.Copy(Values, vals, Values.Length)
            SetODRecord(Trans, Ent, def.Name, vals)
            Return True
        End Function

#End Region

#Region "Shapefiles"

        ''' <summary>
        ''' Writes the model space entities of Layer to a shapefile: GeomType 1 points (points,
        ''' inserts, texts), 2 lines (curves), 3 and more polygons (closed curves), other values after
        ''' the first entity. Attributes are the entities' object data of table TableName.
        ''' ClipValues: strings longer than their field are cut (else such a record is an error).
        ''' Returns the number of records written.
        ''' </summary>
        Public Shared Function createShape(ByVal ShpPath As String, ByVal Layer As String, ByVal GeomType As Integer, ByVal TableName As String,
                                           ByVal MaxFieldNameLength As Integer, ByVal ClipValues As Boolean) As Integer
            Dim doc As Document = ActiveDocument()
            Try
                Dim geoms As New List(Of NTS.Geometry), values As New List(Of Object())
                Dim def As ODTableDef
                Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                    def = ReadODTable(tr, doc.Database, TableName)
                    If def Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objektdatentabelle '" & TableName & "' nicht vorhanden", Nothing)
                        Return 0
                    End If
                    For Each ent As Entity In EntitiesOnLayer(tr, doc.Database, Layer)
                        Dim g As NTS.Geometry = EntityToNts(ent, tr)
                        If g Is Nothing Then Continue For
                        If GeomType < 1 Then GeomType = If(LineToPolygon(g) IsNot Nothing, 3, KindOf(g))
                        If GeomType >= 3 Then g = LineToPolygon(g)
                        If g Is Nothing OrElse KindOf(g) <> Math.Min(GeomType, 3) Then Continue For
                        geoms.Add(g)
                        values.Add(If(GetODRecord(ent, def), New Object(def.Fields.Count - 1) {}))
                    Next
                    tr.Commit()
                End Using
                If geoms.Count = 0 Then Return 0
                Dim fields As New List(Of ShpField)
                Dim shortNames As List(Of String) = ShortFieldNames(def.Fields.Select(Function(f) f.Name).ToList(), MaxFieldNameLength, True)
                For i As Integer = 0 To def.Fields.Count - 1
                    fields.Add(New ShpField(shortNames(i), def.Fields(i).DataType, def.Fields(i).Length, -1))
                Next
                ShpPath = WithShpExtension(ShpPath)
                DeleteShapeFiles(ShpPath)
                Return ShpWrite(ShpPath, ShapeTypeFor(GeomType, False), fields, geoms, values, Nothing, ClipValues)
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Schreiben der Shape-Datei '" & ShpPath & "'", ex)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Reads a shapefile and draws its geometry on Layer (points as points, lines and polygon
        ''' rings as polylines); each entity gets its record as object data of table TableName
        ''' (defined after the shapefile's fields) and is linked to its feature. The shapefile is
        ''' then a loaded FDO shape. Returns the number of entities drawn.
        ''' </summary>
        Public Shared Function importShape(ByVal ShpPath As String, ByVal Layer As String, ByVal TableName As String) As Integer
            Dim doc As Document = ActiveDocument()
            Try
                Dim content As ShpContent = TORTERIOFdoConn.ReadShape(ShpPath)
                Dim def As New ODTableDef With {.Name = TableName}
                For Each f As ShpField In content.Fields
                    def.Fields.Add(f)
                    def.SourceNames.Add(f.Name)
                Next
                Dim count As Integer = 0
                Dim key As String = ShapeKey(content.Path)
                Using lock As DocumentLock = doc.LockDocument()
                    Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                        WriteODTable(tr, doc.Database, def)
                        For i As Integer = 0 To content.Geometries.Count - 1
                            For Each ent As Entity In NtsToEntities(content.Geometries(i), True, 0.0)
                                AddToModelSpace(tr, doc.Database, ent, SafeLayerName(Layer))
                                SetODRecord(tr, ent, TableName, content.Values(i))
                                SetFdoLink(tr, ent, key, i)
                                count += 1
                            Next
                        Next
                        tr.Commit()
                    End Using
                End Using
                TORTERIOFdoConn.RegisterShape(key)
                Report(doc, "Shape '" & content.Path & "': " & content.Geometries.Count & " Datensätze, " & count & " Elemente auf Layer '" & SafeLayerName(Layer) & "'")
                Return count
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Shape-Datei '" & ShpPath & "' konnte nicht importiert werden", ex)
                Return 0
            End Try
        End Function

#End Region

#Region "Cleanup and topology"

        ''' <summary>
        ''' Cleans the lines of the selected curves and writes the result as polylines to Layer
        ''' (the originals stay): per pass, end points closer than Tolerance are joined, end points
        ''' near another line are snapped onto it, the network is noded at intersections (duplicates
        ''' dissolve) and pieces shorter than Tolerance are dropped; passes repeat until nothing
        ''' changes or MaxPassCount is reached.
        ''' </summary>
        Public Shared Function MapClean(ByVal Doc As Document, ByVal SelSet As SelectionSet, ByVal Layer As String, ByVal Tolerance As Double, ByVal MaxPassCount As Integer) As Boolean
            If Doc Is Nothing OrElse SelSet Is Nothing Then Return False
            Dim tol As Double = If(Tolerance > 0, Tolerance, TORTERIOGisGlobals.Tolerance)
            Try
                Using lock As DocumentLock = Doc.LockDocument()
                    Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
                        Dim lines As New List(Of NTS.LineString)
                        For Each id As ObjectId In SelSet.GetObjectIds()
                            Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
                            If ent Is Nothing Then Continue For
                            Dim ls As NTS.LineString = TryCast(EntityToNts(ent, tr), NTS.LineString)
                            If ls IsNot Nothing Then lines.Add(ls)
                        Next
                        Dim inCount As Integer = lines.Count
                        Dim pass As Integer = 0
                        Do
                            pass += 1
                            Dim snapped As Boolean = SnapEndPoints(lines, tol)
                            Dim noded As List(Of NTS.LineString) = NodeLines(lines, tol)
                            Dim changed As Boolean = snapped OrElse Not SameLines(lines, noded)
                            lines = noded
                            If Not changed Then Exit Do
                        Loop While pass < Math.Max(1, MaxPassCount)
                        For Each ls As NTS.LineString In lines
                            Dim pl As Polyline = CoordsToPolyline(ls.Coordinates, 0.0)
                            If pl IsNot Nothing Then AddToModelSpace(tr, Doc.Database, pl, Layer)
                        Next
                        tr.Commit()
                        Report(Doc, "Bereinigung: " & inCount & " Linien -> " & lines.Count & " Linien auf Layer '" & Layer & "' (" & pass & " Durchläufe, Toleranz " & tol.ToString & ")")
                    End Using
                End Using
                Return True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Bereinigung", ex)
                Return False
            End Try
        End Function

        ''' <summary>Joins end points closer than Tol and snaps free end points onto nearby lines. True when something moved.</summary>
        Private Shared Function SnapEndPoints(ByVal Lines As List(Of NTS.LineString), ByVal Tol As Double) As Boolean
            Dim changed As Boolean = False
            Dim nodes As New List(Of NTS.Coordinate)
            Dim coordsList As New List(Of NTS.Coordinate())
            For Each ls As NTS.LineString In Lines : coordsList.Add(ls.Coordinates.Select(Function(c) c.Copy()).ToArray()) : Next
            ' 1. end points to common nodes
            For Each cs As NTS.Coordinate() In coordsList
                For Each idx As Integer In {0, cs.Length - 1}
                    Dim best As NTS.Coordinate = Nothing
                    For Each n As NTS.Coordinate In nodes
                        If n.Distance(cs(idx)) <= Tol AndAlso (best Is Nothing OrElse n.Distance(cs(idx)) < best.Distance(cs(idx))) Then best = n
                    Next
                    If best Is Nothing Then
                        nodes.Add(cs(idx).Copy())
                    ElseIf Not best.Equals2D(cs(idx)) Then
                        cs(idx) = best.Copy()
                        changed = True
                    End If
                Next
            Next
            ' 2. a free end point near another line goes onto that line (which gets the point as vertex)
            For li As Integer = 0 To coordsList.Count - 1
                For Each idx As Integer In {0, coordsList(li).Length - 1}
                    Dim p As NTS.Coordinate = coordsList(li)(idx)
                    If coordsList.Where(Function(c, k) k <> li AndAlso (c(0).Equals2D(p) OrElse c(c.Length - 1).Equals2D(p))).Any() Then Continue For
                    For lj As Integer = 0 To coordsList.Count - 1
                        If lj = li Then Continue For
                        Dim other As NTS.Coordinate() = coordsList(lj)
                        Dim bestSeg As Integer = -1, bestPt As NTS.Coordinate = Nothing
                        For s As Integer = 0 To other.Length - 2
                            Dim seg As New NTS.LineSegment(other(s), other(s + 1))
                            Dim q As NTS.Coordinate = seg.ClosestPoint(p)
                            If q.Distance(p) <= Tol AndAlso (bestPt Is Nothing OrElse q.Distance(p) < bestPt.Distance(p)) Then
                                bestSeg = s : bestPt = q
                            End If
                        Next
                        If bestPt IsNot Nothing AndAlso bestPt.Distance(p) > 0 Then
                            coordsList(li)(idx) = bestPt.Copy()
                            If Not bestPt.Equals2D(other(bestSeg)) AndAlso Not bestPt.Equals2D(other(bestSeg + 1)) Then
                                Dim l As List(Of NTS.Coordinate) = other.ToList()
                                l.Insert(bestSeg + 1, bestPt.Copy())
                                coordsList(lj) = l.ToArray()
                            End If
                            changed = True
                            Exit For
                        End If
                    Next
                Next
            Next
            Lines.Clear()
            For Each cs As NTS.Coordinate() In coordsList
                Dim thin As List(Of NTS.Coordinate) = GisShared.Thin(cs.ToList(), 0.0)
                If thin.Count >= 2 Then Lines.Add(GeomFactory.CreateLineString(thin.ToArray()))
            Next
            Return changed
        End Function

        ''' <summary>Nodes the lines at all intersections and dissolves duplicates; drops pieces shorter than Tol.</summary>
        Private Shared Function NodeLines(ByVal Lines As List(Of NTS.LineString), ByVal Tol As Double) As List(Of NTS.LineString)
            Dim ret As New List(Of NTS.LineString)
            If Lines.Count = 0 Then Return ret
            Dim u As NTS.Geometry = GeomFactory.CreateMultiLineString(Lines.ToArray()).Union()
            For Each ls As NTS.LineString In LinesOf(u)
                If ls.Length >= Tol Then ret.Add(ls)
            Next
            Return ret
        End Function

        Private Shared Function SameLines(ByVal A As List(Of NTS.LineString), ByVal B As List(Of NTS.LineString)) As Boolean
            If A.Count <> B.Count Then Return False
            Dim ga As NTS.Geometry = GeomFactory.CreateMultiLineString(A.ToArray()).Copy()
            Dim gb As NTS.Geometry = GeomFactory.CreateMultiLineString(B.ToArray()).Copy()
            ga.Normalize() : gb.Normalize()
            Return ga.EqualsExact(gb)
        End Function

        ''' <summary>
        ''' Polygon topology of the line network on SourceLayer: every closed area becomes a closed
        ''' polyline on DestLayer, its centroid a point on TempLayer; with TopoName, each polyline
        ''' gets object data (table TopoName: ID, AREA, PERIMETER). Lines that close no area
        ''' (dangles, cut edges, open rings) are drawn on TempLayer; unless IgnoreIncompleteAreas
        ''' they stop the command (False, no polylines).
        ''' </summary>
        Public Shared Function createClosedPoly(ByVal Doc As Document, ByVal SourceLayer As String, ByVal TempLayer As String, ByVal TopoName As String,
                                                ByVal DestLayer As String, ByVal IgnoreIncompleteAreas As Boolean) As Boolean
            If Doc Is Nothing Then Return False
            Try
                Using lock As DocumentLock = Doc.LockDocument()
                    Using tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
                        Dim lines As New List(Of NTS.LineString)
                        For Each ent As Entity In EntitiesOnLayer(tr, Doc.Database, SourceLayer)
                            Dim ls As NTS.LineString = TryCast(EntityToNts(ent, tr), NTS.LineString)
                            If ls IsNot Nothing Then lines.Add(ls)
                        Next
                        Dim pz As New Polygonizer()
                        pz.Add(GeomFactory.CreateMultiLineString(NodeLines(lines, 0.0).ToArray()))
                        Dim polys As List(Of NTS.Polygon) = pz.GetPolygons().Cast(Of NTS.Polygon).ToList()
                        Dim incomplete As New List(Of NTS.LineString)
                        incomplete.AddRange(pz.GetDangles().Cast(Of NTS.LineString))
                        incomplete.AddRange(pz.GetCutEdges().Cast(Of NTS.LineString))
                        incomplete.AddRange(pz.GetInvalidRingLines().Cast(Of NTS.Geometry).SelectMany(Function(g) LinesOf(g)))
                        For Each ls As NTS.LineString In incomplete
                            Dim pl As Polyline = CoordsToPolyline(ls.Coordinates, 0.0)
                            If pl IsNot Nothing Then AddToModelSpace(tr, Doc.Database, pl, TempLayer)
                        Next
                        If incomplete.Count > 0 AndAlso Not IgnoreIncompleteAreas Then
                            tr.Commit()
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2(incomplete.Count & " Linien schließen keine Fläche (Layer '" & TempLayer & "'); keine Polylinien erzeugt", Nothing)
                            Return False
                        End If
                        Dim def As ODTableDef = Nothing
                        If Not String.IsNullOrEmpty(TopoName) Then
                            def = New ODTableDef With {.Name = TopoName}
                            For Each f As ShpField In {New ShpField("ID", GetType(Integer), 0, -1), New ShpField("AREA", GetType(Double), 0, -1), New ShpField("PERIMETER", GetType(Double), 0, -1)}
                                def.Fields.Add(f) : def.SourceNames.Add(f.Name)
                            Next
                            WriteODTable(tr, Doc.Database, def)
                        End If
                        For i As Integer = 0 To polys.Count - 1
                            Dim pl As Polyline = CoordsToPolyline(polys(i).ExteriorRing.Coordinates, 0.0)
                            If pl Is Nothing Then Continue For
                            AddToModelSpace(tr, Doc.Database, pl, DestLayer)
                            If def IsNot Nothing Then SetODRecord(tr, pl, def.Name, New Object() {i + 1, polys(i).Area, polys(i).Length})
                            Dim c As NTS.Coordinate = polys(i).InteriorPoint.Coordinate
                            AddToModelSpace(tr, Doc.Database, New DBPoint(New Autodesk.AutoCAD.Geometry.Point3d(c.X, c.Y, 0.0)), TempLayer)
                        Next
                        tr.Commit()
                        Report(Doc, polys.Count & " geschlossene Polylinien auf Layer '" & DestLayer & "'" & If(incomplete.Count > 0, ", " & incomplete.Count & " unvollständige Linien ignoriert", ""))
                    End Using
                End Using
                Return True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Erzeugen geschlossener Polylinien", ex)
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace

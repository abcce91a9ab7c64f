' Stand-in for the maker's GIS library: TORTERIO.TORTERIOGisDataset (attribute table plus GIS geometry per record, read from and written to shapefiles). Not the real product.
Imports NTS = NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports TORTERIO.TORTERIOGisGeom

Namespace TORTERIO

    Public Class TORTERIOGisDataset

        Public Enum GisType
            Point
            Line
            Polygon
            Other
        End Enum

        Public Enum GisSubType
            Undefined
        End Enum

        Private ReadOnly pTable As DataTable
        Private ReadOnly pGeoms As New Dictionary(Of DataRow, GisGeomBase)
        Private ReadOnly pClassType As GisType
        Private ReadOnly pSubType As GisSubType

        Public Sub New(ByVal Name As String, ByVal ClassType As GisType, ByVal SubType As GisSubType)
            pTable = New DataTable(Name)
            pClassType = ClassType
            pSubType = SubType
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return pTable.TableName
            End Get
        End Property

        Public ReadOnly Property Rows As DataRowCollection
            Get
                Return pTable.Rows
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return pTable.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds an attribute field. Length/Decimals are the shapefile field width and decimal places
        ''' (Decimals -1: chosen from the width). DefaultValue fills new records; Unique forbids
        ''' equal values in two records. Returns False when the field exists already.
        ''' </summary>
        Public Function addField(ByVal FieldName As String, ByVal FieldType As Type, ByVal Length As Integer, ByVal Decimals As Integer,
                                 ByVal DefaultValue As Object, ByVal Unique As Boolean) As Boolean
            If pTable.Columns.Contains(FieldName) Then Return False
            Dim col As DataColumn = pTable.Columns.Add(FieldName, FieldType)
            col.ExtendedProperties("Length") = Length
            col.ExtendedProperties("Decimals") = Decimals
            If DefaultValue IsNot Nothing Then col.DefaultValue = DefaultValue
            col.Unique = Unique
            Return True
        End Function

        Public Function containsField(ByVal FieldName As String) As Boolean
            Return pTable.Columns.Contains(FieldName)
        End Function

        ''' <summary>A new record carrying Geom; returns its attribute row.</summary>
        Public Function addRecord(ByVal Geom As GisGeomBase) As DataRow
            Dim row As DataRow = pTable.NewRow()
            pTable.Rows.Add(row)
            pGeoms(row) = Geom
            Return row
        End Function

        ''' <summary>The value of a field of the record; empty values give Nothing.</summary>
        Public Function getFieldVal(ByVal Record As DataRow, ByVal FieldName As String) As Object
            If Not pTable.Columns.Contains(FieldName) Then Return Nothing
            Dim v As Object = Record(FieldName)
            Return If(IsDBNull(v), Nothing, v)
        End Function

        ''' <summary>
        ''' Sets a field of the record. A missing field is added (string, 254) when AddMissingField is
        ''' set. A value the field type cannot hold leaves the field empty; returns False then.
        ''' </summary>
        Public Function setFieldVal(ByVal Record As DataRow, ByVal FieldName As String, ByVal Value As Object, ByVal AddMissingField As Boolean) As Boolean
            If Not pTable.Columns.Contains(FieldName) Then
                If Not AddMissingField Then Return False
                addField(FieldName, If(Value Is Nothing, GetType(String), Value.GetType), 254, -1, Nothing, False)
            End If
            Try
                Record(FieldName) = If(Value, DBNull.Value)
                Return True
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Record(FieldName) = DBNull.Value
                Return False
            End Try
        End Function

        ''' <summary>The GIS geometry of a record (Nothing for rows of other datasets).</summary>
        Public Function getGeom(ByVal Record As DataRow) As GisGeomBase
            Dim g As GisGeomBase = Nothing
            If Record IsNot Nothing Then pGeoms.TryGetValue(Record, g)
            Return g
        End Function

        ''' <summary>
        ''' Reads a shapefile (.shp/.shx/.dbf) into a dataset named after the file. Errors: a message
        ''' and Nothing, or the exception when ThrowOnError is set.
        ''' </summary>
        Public Shared Function getDatasetFromSHP(ByVal ShpPath As String, ByVal ThrowOnError As Boolean) As TORTERIOGisDataset
            Try
                Dim content As ShpContent = ShpRead(ShpPath)
                Dim kind As GisType = GisType.Other
                Select Case content.ShapeType
                    Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM, ShapeType.MultiPoint, ShapeType.MultiPointM, ShapeType.MultiPointZM
                        kind = GisType.Point
                    Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM
                        kind = GisType.Line
                    Case ShapeType.Polygon, ShapeType.PolygonM, ShapeType.PolygonZM
                        kind = GisType.Polygon
                End Select
                Dim ds As New TORTERIOGisDataset(ShpBaseName(ShpPath), kind, GisSubType.Undefined)
                For Each f As ShpField In content.Fields
                    ds.addField(f.Name, f.DataType, f.Length, f.Decimals, Nothing, False)
                Next
                For i As Integer = 0 To content.Geometries.Count - 1
                    Dim row As DataRow = ds.addRecord(GisGeomBase.FromNts(content.Geometries(i)))
                    For j As Integer = 0 To content.Fields.Count - 1
                        row(j) = If(content.Values(i)(j), DBNull.Value)
                    Next
                Next
                Return ds
            Catch ex As Exception
                If ThrowOnError Then Throw
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Shape-Datei '" & ShpPath & "' konnte nicht gelesen werden", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Writes the dataset as shapefile (.shp/.shx/.dbf, .prj when Projection is given).
        ''' Overwrite: existing files are replaced (else False when they exist); CreateFolder: a
        ''' missing folder is created; WithZ: 3D shape types; TruncateFieldNames: names longer than 10
        ''' characters are cut (made unique), else they are an error. Records without geometry are
        ''' left out.
        ''' </summary>
        Public Function saveDatasetToSHP(ByVal ShpPath As String, ByVal Overwrite As Boolean, ByVal CreateFolder As Boolean, ByVal WithZ As Boolean,
                                         ByVal TruncateFieldNames As Boolean, ByVal Projection As String) As Boolean
            Try
                ShpPath = LocalPath(WithShpExtension(ShpPath))
                If IO.File.Exists(ShpPath) AndAlso Not Overwrite Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Shape-Datei '" & ShpPath & "' existiert bereits", Nothing)
                    Return False
                End If
                Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(ShpPath))
                If Not IO.Directory.Exists(folder) Then
                    If Not CreateFolder Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Verzeichnis '" & folder & "' existiert nicht", Nothing)
                        Return False
                    End If
                    IO.Directory.CreateDirectory(folder)
                End If
                Dim kind As Integer
                Select Case pClassType
                    Case GisType.Point : kind = 1
                    Case GisType.Line : kind = 2
                    Case GisType.Polygon : kind = 3
                    Case Else
                        kind = pGeoms.Values.Where(Function(g) g IsNot Nothing).Select(Function(g) KindOf(g.ToNts(False))).FirstOrDefault()
                End Select
                If kind = 0 Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Datensatz '" & Name & "' enthält keine Geometrien", Nothing)
                    Return False
                End If
                Dim colNames As New List(Of String)
                For Each col As DataColumn In pTable.Columns : colNames.Add(col.ColumnName) : Next
                Dim shortNames As List(Of String) = ShortFieldNames(colNames, 10, TruncateFieldNames)
                Dim fields As New List(Of ShpField)
                For i As Integer = 0 To pTable.Columns.Count - 1
                    Dim col As DataColumn = pTable.Columns(i)
                    fields.Add(New ShpField(shortNames(i), col.DataType, CInt(If(col.ExtendedProperties("Length"), 0)), CInt(If(col.ExtendedProperties("Decimals"), -1))))
                Next
                Dim geoms As New List(Of NTS.Geometry), values As New List(Of Object())
                For Each row As DataRow In pTable.Rows
                    Dim g As GisGeomBase = getGeom(row)
                    If g Is Nothing Then Continue For
                    geoms.Add(g.ToNts(WithZ))
                    values.Add(row.ItemArray)
                Next
                DeleteShapeFiles(ShpPath)
                ShpWrite(ShpPath, ShapeTypeFor(kind, WithZ), fields, geoms, values, Projection, True)
                Return True
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Schreiben der Shape-Datei '" & ShpPath & "'", ex)
                Return False
            End Try
        End Function

    End Class

End Namespace

Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports NTS = NetTopologySuite.Geometries

''' <summary>Exchange jobs (shape import/export, DWG export, FDO commands, attributes, bend points) and their forms.</summary>
Public Class ExchangeTests

    ''' <summary>
    ''' One shared factory builds every geometry these tests write into shapefiles.
    ''' </summary>
    Private Shared ReadOnly Gf As New NTS.GeometryFactory()

    Private Shared Function Square(x As Double, y As Double, size As Double) As NTS.Polygon
        ' The ring starts at (x, y), runs through the other three corners and repeats the first
        ' point to close. Square(0, 0, 10) therefore has area 100, the value the export check
        ' expects.
        Return Gf.CreatePolygon({New NTS.Coordinate(x, y), New NTS.Coordinate(x, y + size), New NTS.Coordinate(x + size, y + size), New NTS.Coordinate(x + size, y), New NTS.Coordinate(x, y)})
    End Function

    ''' <summary>Writes a shapefile with the shapefile package: character fields, one row of values per geometry.</summary>
    Private Shared Sub WriteShape(shpPath As String, kind As ShapeType, fieldNames As String(), geoms As NTS.Geometry(), ParamArray rows As String()())
        ' Every field is a 20-character text field, so numbers such as Z_INDEX are written as
        ' text. rows must hold one array per geometry, each with one value per field name.
        Dim fields = fieldNames.Select(Function(n) CType(New DbfCharacterField(n, 20), Dbf.Fields.DbfField)).ToArray()
        ' Each Write takes the geometry and field values set just before it as one record. Leaving
        ' the Using block finishes and closes the files.
        Using w = Shapefile.OpenWrite(shpPath, New ShapefileWriterOptions(kind, fields))
            For i = 0 To geoms.Length - 1
                w.Geometry = geoms(i)
                For j = 0 To fields.Length - 1
                    fields(j).Value = rows(i)(j)
                Next
                w.Write()
            Next
        End Using
    End Sub

    Private Shared Function NewDir(name As String) As String
        ' An existing folder is deleted with its contents and created again, so a rerun starts
        ' from an empty folder of the same name.
        Dim d = Path.Combine(OOCSession.AppsPath, name)
        If Directory.Exists(d) Then Directory.Delete(d, True)
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared ReadOnly Property Kernel As Application
        Get
            ' The kernel is taken from the active document on every call, so after NewDrawing it
            ' refers to the new drawing.
            Return OOC_UiMain.KernelConnApp.KernelConnDocActive.OOCKernel
        End Get
    End Property

    ''' <summary>The kernel objects of the theme at the point.</summary>
    Private Shared Function At(themeID As Integer, x As Double, y As Double) As List(Of OOCGeomBase)
        ' The point gets z = 0. Callers use Single to require exactly one object of the theme at
        ' the point, and Assert.Empty to require none.
        Return Kernel.GetElementsByPoint(themeID, New OOCGeomBaseXYZR(x, y, 0)).Cast(Of OOCGeomBase)().ToList()
    End Function

    Private Shared Function Att(g As OOCGeomBase, name As String) As String
        ' Attribute keys carry the "TORTERIOKey_" prefix. The value is turned into a string, so
        ' numbers are compared as text, for example "7".
        Return CType(g.Attributes("TORTERIOKey_" & name), TORTERIOAttribute).Value.ToString()
    End Function

    ''' <summary>The layer names of the model-space entities of the current drawing.</summary>
    Private Shared Function Layers() As List(Of String)
        ' Model space is opened read-only inside a transaction. Every entity's layer is added,
        ' duplicates included, so callers can count entities per layer.
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Dim res As New List(Of String)
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                res.Add(CType(tr.GetObject(id, OpenMode.ForRead), Entity).Layer)
            Next
            tr.Commit()
        End Using
        Return res
    End Function

    ''' <summary>Clicks a palette button and returns what the command line showed meanwhile (a dialog left unanswered is cancelled after 4 s, so a failing test cannot hang the run).</summary>
    Private Shared Function Click(b As Button) As String
        ' the user shows the button's palette tab first (a hidden button takes no click); the tab shown before comes back
        Dim page As Control = b
        ' The loop walks up the parents to the nearest TabPage. Without one, tabs stays Nothing,
        ' the button is clicked as it is and no tab is restored.
        While page IsNot Nothing AndAlso Not TypeOf page Is TabPage
            page = page.Parent
        End While
        Dim tabs = If(page Is Nothing, Nothing, CType(page.Parent, TabControl))
        Dim shown = If(tabs Is Nothing, Nothing, tabs.SelectedTab)
        If tabs IsNot Nothing Then tabs.SelectedTab = CType(page, TabPage)
        ' The Finally restores the previously shown tab even when ClickShown throws.
        Try
            Return ClickShown(b)
        Finally
            If tabs IsNot Nothing Then tabs.SelectedTab = shown
        End Try
    End Function

    Private Shared Function ClickShown(b As Button) As String
        ' Output is the accumulated command-line text. Its length before the click marks where
        ' this click's text begins.
        Dim o = OOCSession.Start().Output
        Dim start = o.Length
        ' A WinForms timer still ticks while a modal dialog runs its message loop. After 4000 ms
        ' it sets Cancel on every open modal form, which closes it and lets PerformClick return.
        Dim wd As New Timer With {.Interval = 4000}
        AddHandler wd.Tick, Sub()
                                For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
                                    Console.WriteLine("ExchangeTests: unanswered dialog '" & f.Text & "' cancelled")
                                    f.DialogResult = DialogResult.Cancel
                                Next
                            End Sub
        wd.Start()
        b.PerformClick()
        ' The watchdog stops once the click returns. DoEvents then handles queued window messages
        ' before the output is read.
        wd.Stop()
        System.Windows.Forms.Application.DoEvents()
        ' ToString(start, length) returns only the text written since the click began.
        Return o.ToString(start, o.Length - start)
    End Function

    <Fact>
    Public Sub ShapeImport_BothTypes_BringWidmungenIntoTheKernel_AndUnknownOnesToTheErrorLayer()
        Dim ui = OOC_UiMain.OOCMainUI
        ' The ExportType setting persists between tests, so it is saved here and restored in the
        ' Finally.
        Dim saved = TORTERIO.OOC.My.Settings.OOCExchange_ExportType
        Try
            ' The three squares lie at x = 0, 20 and 40 with side 10. The points (5,5), (25,5) and
            ' (45,5) therefore fall inside W, GL and XX respectively.
            ImportWidmungen()   ' type 2 (F_Exchange_ShapeTORTERIO answered with the folder)
            Assert.True(ui.CMD_Exchange_ShapeImport.Enabled)   ' the exchange representation "Shape-Austausch" exists
            Dim w = At(100, 5, 5).Single()
            Assert.Equal("1001", Att(w, "OOCObjectID"))
            Assert.Equal("7", Att(w, "Z_INDEX"))
            Assert.Equal("W7", Att(w, "Z_TEXT"))
            ' The shape's ART field reaches the GL object as the attribute Widmungsart.
            Dim gl = At(100, 25, 5).Single()
            Assert.Equal("1002", Att(gl, "OOCObjectID"))
            Assert.Equal("Erholung", Att(gl, "Widmungsart"))
            ' XX matches no configured Widmung, so no kernel object exists at (45,5). Its square
            ' lands on an error layer instead.
            Assert.Empty(At(100, 45, 5))
            Assert.Contains("SHPInErr_FLWI_Widmung", Layers())

            ' type 1: the same shapes through ExChangeMain.ShpImport into a second drawing
            OOCSession.NewDrawing()
            ' Type 1 reads the same "shpin" folder that ImportWidmungen wrote. Its error layer is
            ' named "SHPIn_FLWI_Widmung_Err", not "SHPInErr_FLWI_Widmung".
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = 1
            ' AnswerDialog prepares the answer before the click opens the dialog: it sets the
            ' source folder and confirms with OK.
            OOCSession.AnswerDialog(Of F_Exchange_ShapeTORTERIO)(Sub(f)
                                                                     f.SourceDir = Path.Combine(OOCSession.AppsPath, "shpin")
                                                                     f.DialogResult = DialogResult.OK
                                                                 End Sub)
            Click(ui.CMD_Exchange_ShapeImport)
            Assert.Equal("7", Att(At(100, 5, 5).Single(), "Z_INDEX"))
            Assert.Equal("Erholung", Att(At(100, 25, 5).Single(), "Widmungsart"))
            Assert.Empty(At(100, 45, 5))
            Assert.Contains("SHPIn_FLWI_Widmung_Err", Layers())

            ' a W record with an empty Z_TEXT comes in, and the record after it keeps its own attributes (both types)
            For Each exportType In {2, 1}
                OOCSession.NewDrawing()
                ' NewDir empties the folder on each pass, so each type reads a freshly written
                ' shape.
                Dim dir = NewDir("shpinEmptyText")
                WriteShape(Path.Combine(dir, "FLWI_Widmung.shp"), ShapeType.Polygon, {"WIDMUNG", "Z_INDEX", "Z_TEXT", "ART"},
                           {Square(0, 0, 12), Square(20, 0, 10)},
                           {"W", "5", "", ""}, {"W", "8", "W8", ""})
                TORTERIO.OOC.My.Settings.OOCExchange_ExportType = exportType
                OOCSession.AnswerDialog(Of F_Exchange_ShapeTORTERIO)(Sub(f)
                                                                         f.SourceDir = dir
                                                                         f.DialogResult = DialogResult.OK
                                                                     End Sub)
                Click(ui.CMD_Exchange_ShapeImport)
                Assert.Equal("5", Att(At(100, 5, 5).Single(), "Z_INDEX"))
                Dim w8 = At(100, 25, 5).Single()
                Assert.Equal("8", Att(w8, "Z_INDEX"))
                Assert.Equal("W8", Att(w8, "Z_TEXT"))
            Next
        Finally
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = saved
        End Try
    End Sub

    ''' <summary>ImportWidmungen, then the ExportType setting as it was before.</summary>
    Private Shared Sub ImportWidmungenKeepingExportType()
        ' ImportWidmungen sets ExportType to 2 and leaves it there. This wrapper puts the earlier
        ' value back.
        Dim saved = TORTERIO.OOC.My.Settings.OOCExchange_ExportType
        Try
            ImportWidmungen()
        Finally
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = saved
        End Try
    End Sub

    ''' <summary>Makes the Widmung shape (W, GL and one unknown WIDMUNG "XX") and imports it through the palette with ExportType 2 into a new drawing.</summary>
    Private Shared Function ImportWidmungen() As String
        OOCSession.NewDrawing()
        Dim dir = NewDir("shpin")
        WriteShape(Path.Combine(dir, "FLWI_Widmung.shp"), ShapeType.Polygon, {"WIDMUNG", "Z_INDEX", "Z_TEXT", "ART"},
                   {Square(0, 0, 10), Square(20, 0, 10), Square(40, 0, 10)},
                   {"W", "7", "W7", ""}, {"GL", "3", "", "Erholung"}, {"XX", "1", "", ""})
        ' ExportType 2 selects the palette path that takes its folder from
        ' F_Exchange_ShapeTORTERIO.
        TORTERIO.OOC.My.Settings.OOCExchange_ExportType = 2
        OOCSession.AnswerDialog(Of F_Exchange_ShapeTORTERIO)(Sub(f)
                                                                 f.SourceDir = dir
                                                                 f.DialogResult = DialogResult.OK
                                                             End Sub)
        ' The returned text is the command-line output of the import click.
        Return Click(OOC_UiMain.OOCMainUI.CMD_Exchange_ShapeImport)
    End Function

    ''' <summary>The records of a shapefile as field name -> value (read with the shapefile package).</summary>
    Private Shared Function ReadShape(shpPath As String) As List(Of Dictionary(Of String, Object))
        Dim res As New List(Of Dictionary(Of String, Object))
        Using r = Shapefile.OpenRead(shpPath)
            While r.Read()
                ' Keys ignore case, so "Z_INDEX" finds the field however the writer cased its
                ' name.
                Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each f In r.Fields
                    d(f.Name) = f.Value
                Next
                ' The geometry's area is stored under "#AREA", next to the field values.
                d("#AREA") = r.Geometry.Area
                res.Add(d)
            End While
        End Using
        Return res
    End Function

    <Fact>
    Public Sub ShapeExport_BothTypes_WriteTheExchangeFields()
        Dim saved = TORTERIO.OOC.My.Settings.OOCExchange_ExportType
        Try
            ' ImportWidmungen leaves ExportType at 2, so the first export below takes the type 2
            ' path.
            ImportWidmungen()
            ' type 2: into a folder, one shape per ShpExchange_ShapeFileName
            Dim out2 = NewDir("shpout2")
            OOCSession.AnswerDialog(Of F_Exchange_ShapeTORTERIO)(Sub(f)
                                                                     f.SourceDir = out2
                                                                     f.DialogResult = DialogResult.OK
                                                                 End Sub)
            Dim outp = Click(OOC_UiMain.OOCMainUI.CMD_Exchange_ShapeExport)
            ' Only W and GL were imported, hence 2 objects. The message names the file with
            ' ".SHP", while ReadShape opens ".shp".
            Assert.Contains("2 Objekt(e) nach '" & Path.Combine(out2, "FLWI_Widmung.SHP") & "' exportiert", outp)
            Dim recs = ReadShape(Path.Combine(out2, "FLWI_Widmung.shp"))
            Assert.Equal(2, recs.Count)
            Dim w = recs.Single(Function(r) CStr(r("WIDMUNG")) = "W")
            ' The values are trimmed before comparing, since text fields can come back padded.
            Assert.Equal("7", CStr(w("Z_INDEX")).Trim())
            Assert.Equal("W7", CStr(w("Z_TEXT")).Trim())
            ' The geometry area and the FLAECHE field must both be 100 to six decimals. Val reads
            ' the field text with "." as the decimal separator.
            Assert.Equal(100.0, CDbl(w("#AREA")), 6)
            Assert.Equal(100.0, Val(CStr(w("FLAECHE"))), 6)
            Dim gl = recs.Single(Function(r) CStr(r("WIDMUNG")) = "GL")
            Assert.Equal("Erholung", CStr(gl("ART")).Trim())

            ' type 1: into a loaded (FDO) shape, a copy of that export
            Dim fdo = NewDir("shpfdo")
            ' The type 2 output is copied and loaded as an FDO shape, so the type 1 export writes
            ' into a file that already holds two records.
            For Each f In Directory.GetFiles(out2, "FLWI_Widmung.*")
                File.Copy(f, Path.Combine(fdo, Path.GetFileName(f)))
            Next
            TORTERIO.TORTERIOMapConn.importShape(Path.Combine(fdo, "FLWI_Widmung.shp"), "FDO_FLWI", "FDO_FLWI")
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = 1
            OOCSession.AnswerDialog(Of F_Exchange_ShapeTORTERIO)(Sub(f)
                                                                     f.ShpNames = New List(Of String) From {Path.Combine(fdo, "FLWI_Widmung.shp").Replace("/", "\")}   ' loaded shapes are known by their path with "\"
                                                                     f.DialogResult = DialogResult.OK
                                                                 End Sub)
            outp = Click(OOC_UiMain.OOCMainUI.CMD_Exchange_ShapeExport)
            Assert.Contains("2 Objekte geschrieben", outp)
            recs = ReadShape(Path.Combine(fdo, "FLWI_Widmung.shp"))
            ' Two existing records plus two written ones give 4, so type 1 appended. The last GL
            ' record still carries ART "Erholung".
            Assert.Equal(4, recs.Count)
            Assert.Equal(2, recs.Where(Function(r) CStr(r("WIDMUNG")) = "W").Count())
            Assert.Equal("Erholung", CStr(recs.Last(Function(r) CStr(r("WIDMUNG")) = "GL")("ART")).Trim())
        Finally
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = saved
        End Try
    End Sub

    ''' <summary>A closed square polyline drawn with the host's PLINE; returns its handle.</summary>
    Private Shared Function PlineSquare(x As Integer, y As Integer, size As Integer) As String
        ' PLINE takes the four corners and "C" to close. Single fails unless Created yields
        ' exactly one handle from the run.
        Return Created(OOCSession.Run("PLINE", x & "," & y, (x + size) & "," & y, (x + size) & "," & (y + size), x & "," & (y + size), "C")).Single()
    End Function

    ''' <summary>Assigns the drawn entity to the OOC object as a user does: drop of its tree node with "Zuweisen CAD", pick, attributes OK.</summary>
    Private Shared Function Assign(objectId As Integer, handle As String) As String
        Dim ui = OOC_UiMain.OOCMainUI
        ' ObjectTreeNode locates the object's node in the structure tree, and its Tag is the
        ' configuration object. If no node is found, ?. yields Nothing.
        Dim obj = CType(ObjectTreeNode(ui.TREE_OOCObjectStructure.Nodes, objectId)?.Tag, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        ' The action "Zuweisen CAD" and the answer to the attribute form are both set up before
        ' the drop that needs them.
        ui.COMB_DrawEdit_ActionType.SelectedItem = "Zuweisen CAD"
        OOCSession.AnswerDialog(Of F_OOCAttributes)(Sub(f) f.UC_OOCAttributes.CMD_OK.PerformClick())
        Dim o = OOCSession.Start().Output
        Dim start = o.Length
        ' pQueue is a private field of HostSession, read by reflection. The handle added to it is
        ' the input the pick during assignment receives.
        Dim q = CType(GetType(AcadHost.HostSession).GetField("pQueue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(OOCSession.Start()), LinkedList(Of String))
        q.AddLast(handle)
        Dim data As New DataObject()
        ' The data is keyed by the OOCObject type, the form a drag of a tree node supplies. OnDrop
        ' is then called directly with a Copy effect.
        data.SetData(GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject), obj)
        Call New OOCDropTarget().OnDrop(New DragEventArgs(data, 0, 10, 10, DragDropEffects.Copy, DragDropEffects.Copy))
        ' Run without a command lets the session process the queued input. The function then
        ' returns only the output written since start.
        OOCSession.Run()
        Return o.ToString(start, o.Length - start)
    End Function

    <Fact>
    Public Sub FdoCommands_ColorizeCompareAndGeomImport_WorkOnTheLoadedShapes()
        OOCSession.NewDrawing()
        ' In folder c, W and GL are the shape to colorize. Folders a and b hold two versions of
        ' Vergleich. A is equal in both, the square at 20 holds B in a and C in b, and D exists
        ' only in b.
        Dim a = NewDir("fdoA"), b = NewDir("fdoB"), c = NewDir("fdoC")
        WriteShape(Path.Combine(c, "FLWI_Widmung.shp"), ShapeType.Polygon, {"WIDMUNG"}, {Square(0, 0, 10), Square(20, 0, 10)}, {"W"}, {"GL"})
        WriteShape(Path.Combine(a, "Vergleich.shp"), ShapeType.Polygon, {"NAME"}, {Square(0, 0, 10), Square(20, 0, 10)}, {"A"}, {"B"})
        WriteShape(Path.Combine(b, "Vergleich.shp"), ShapeType.Polygon, {"NAME"}, {Square(0, 0, 10), Square(20, 0, 10), Square(40, 0, 10)}, {"A"}, {"C"}, {"D"})
        ' the user loads the shapes (Map 3D data connect)
        TORTERIO.TORTERIOMapConn.importShape(Path.Combine(c, "FLWI_Widmung.shp"), "FDOC_FLWI", "FDOC_FLWI")
        TORTERIO.TORTERIOMapConn.importShape(Path.Combine(a, "Vergleich.shp"), "FDOA", "FDOA")
        TORTERIO.TORTERIOMapConn.importShape(Path.Combine(b, "Vergleich.shp"), "FDOB", "FDOB")

        ' The representation "Standard" is switched on before colorizing.
        DispRepStandardOn()
        Dim outp = OOCSession.Run("OOCFdoColorize")
        Assert.Contains("Bauland Wohngebiet (W)", outp)

        outp = OOCSession.Run("OOCFdoCompare")
        ' Tracing the squares gives one equal, one with changed attributes, none only in the first
        ' and one only in the second.
        Assert.Contains("gleich 1, Attribute geändert 1, nur in erster 0, nur in zweiter 1", outp)
        ' Exactly one entity lies on each of the two difference layers.
        Assert.Equal(1, Layers().Where(Function(l) l = "FDODIFF_Vergleich_B").Count())
        Assert.Equal(1, Layers().Where(Function(l) l = "FDODIFF_Vergleich_ATT").Count())

        outp = OOCSession.Run("OOCFdoGeomImport")
        Assert.Contains("Shape '" & Path.Combine(b, "Vergleich.shp"), outp)
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ents = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId)().Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).ToList()
            ' The geometry import brings the three polygons of the second Vergleich shape in as
            ' Polyline2d entities. Their layer name ends with "fdoB_Vergleich.shp__".
            Assert.Equal(3, ents.OfType(Of Polyline2d)().Where(Function(e) e.Layer.EndsWith("fdoB_Vergleich.shp__")).Count())
            ' the colorized features got the true colour of their style: W the configured colour 30, GL 3
            Dim flwi = ents.Where(Function(e) e.Layer = "FDOC_FLWI").ToList()
            ' The values are written as Short literals (30S, 3S) because ColorIndex is a Short. W
            ' gets 30 and GL gets 3, in the order the entities are listed.
            Assert.Equal({30S, 3S}, flwi.Select(Function(e) e.Color.ColorIndex).ToArray())
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub FdoAdresse_WritesStreetAndNumbersIntoThePickedAddressAreas()
        OOCSession.NewDrawing()
        ' Both squares go to object 9910201. At then finds a kernel object of theme 9910200 at
        ' (5,5).
        Dim a1 = PlineSquare(0, 0, 10), a2 = PlineSquare(20, 0, 10)
        Assign(9910201, a1)
        Assign(9910201, a2)
        Assert.Single(At(9910200, 5, 5))
        ' the address points carry Map object data (STRASSENAME is longer than a shapefile field name allows)
        Dim p1 = Created(OOCSession.Run("POINT", "100,100")).Single(), p2 = Created(OOCSession.Run("POINT", "200,100")).Single()
        Dim bare = Created(OOCSession.Run("POINT", "300,100")).Single()
        ' The table is named ADRESSEN. The EntHandle column holds each point's hexadecimal handle
        ' converted to Long and is the key column named in setMapODRecords.
        Dim od As New DataTable("ADRESSEN")
        od.Columns.Add("EntHandle", GetType(Long))
        For Each n In {"STRASSENAME", "NR_1", "NR_1Z", "NR_2", "NR_2Z"}
            od.Columns.Add(n, GetType(String))
        Next
        ' "Hauptstraße " carries a trailing space, and the expected street comes back without it.
        ' The numbers 12, "a" and 14 combine to "12a-14". The second point has only number 3 and
        ' no suffix.
        od.Rows.Add(Convert.ToInt64(p1, 16), "Hauptstraße ", "12", "a", "14", "")
        od.Rows.Add(Convert.ToInt64(p2, 16), "Gasse", "3", "", "", "")
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            Assert.True(TORTERIO.TORTERIOMapConn.setMapODRecords(tr, db, od, "EntHandle", 31))
            tr.Commit()
        End Using
        ' The answers are the address point, the areas at (5,5) and (25,5), and an empty input to
        ' end the picking.
        Dim outp = OOCSession.Run("OOCFdoAdresse", p1, "5,5", "25,5", "")
        Assert.Equal("Hauptstraße", Att(At(9910200, 5, 5).Single(), "AdrStrasse"))
        Assert.Equal("12a-14", Att(At(9910200, 25, 5).Single(), "AdrHausnummer"))
        ' The second run picks only the area at (25,5), and its street and number replace the ones
        ' written before.
        outp = OOCSession.Run("OOCFdoAdresse", p2, "25,5", "")
        Assert.Equal("3", Att(At(9910200, 25, 5).Single(), "AdrHausnummer"))
        Assert.Equal("Gasse", Att(At(9910200, 25, 5).Single(), "AdrStrasse"))
        ' a point without address data
        outp = OOCSession.Run("OOCFdoAdresse", bare)
        Assert.Contains("enthält keine Adressinformationen", outp)
    End Sub

    <Fact>
    Public Sub AttributesFromTextsAndFromFile_ReachTheKernelObjects()
        ImportWidmungenKeepingExportType()
        ' texts on one layer, one of them outside every Widmung
        OOCSession.Run("LAYER", "TXT")
        Dim t1 = Created(OOCSession.Run("TEXT", "5,5", "1", "Neu W")).Single()
        OOCSession.Run("TEXT", "25,5", "1", "Neu GL")
        OOCSession.Run("TEXT", "100,100", "1", "Draussen")
        OOCSession.Run("LAYER", "0")
        ' The answers are the picked text, theme 100 and the attribute Z_TEXT. The GL object also
        ' gets "Neu GL", although only t1 was picked.
        Dim outp = OOCSession.Run("OOCAttFromText", t1, "100", "Z_TEXT")
        Assert.Equal("Neu W", Att(At(100, 5, 5).Single(), "Z_TEXT"))
        Assert.Equal("Neu GL", Att(At(100, 25, 5).Single(), "Z_TEXT"))

        ' Z_INDEX identifies the objects; the file is chosen in the file dialog; it ends with a line break, and one object has no Z_INDEX
        Assign(1001, PlineSquare(60, 0, 10))
        Dim f = Path.Combine(NewDir("attfile"), "att.txt")
        ' The file is semicolon-separated with a header line. Row 7 has an empty Widmungsart, and
        ' 99 matches no object.
        File.WriteAllText(f, "Z_INDEX;Z_TEXT;Widmungsart" & vbCrLf & "7;Aus Datei 7;" & vbCrLf & "3;Aus Datei 3;Grünzug" & vbCrLf & "99;Niemand;" & vbCrLf)
        ' The file answer is set up before the command that opens the dialog. The timer inside
        ' AnswerFileDialog waits for that dialog to appear.
        AnswerFileDialog(f)
        outp = OOCSession.Run("OOCAttFromFile", "100", "-1")
        Assert.DoesNotContain("Exception", outp)
        Assert.Equal("Aus Datei 7", Att(At(100, 5, 5).Single(), "Z_TEXT"))
        Assert.Equal("Aus Datei 3", Att(At(100, 25, 5).Single(), "Z_TEXT"))
        Assert.Equal("Grünzug", Att(At(100, 25, 5).Single(), "Widmungsart"))
    End Sub

    ''' <summary>Answers the next WinForms file dialog: types the file name into its name box and presses Open.</summary>
    Private Shared Sub AnswerFileDialog(fileName As String)
        ' Every 50 ms the timer looks for a visible modal form. When one appears, it stops itself,
        ' collects all controls recursively, types the name into the first editable (DropDown)
        ' combo box and clicks the button whose text without "&" is "Open".
        Dim tm As New Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso x.Modal)
                                If dlg Is Nothing Then Return
                                tm.Stop()
                                Dim all As New List(Of Control)
                                Dim walk As Action(Of Control) = Sub(c)
                                                                     all.Add(c)
                                                                     For Each ch As Control In c.Controls : walk(ch) : Next
                                                                 End Sub
                                walk(dlg)
                                all.OfType(Of ComboBox)().First(Function(x) x.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                                all.OfType(Of Button)().First(Function(x) x.Text.Replace("&", "") = "Open").PerformClick()
                            End Sub
        tm.Start()
    End Sub

    <Fact>
    Public Sub KnickpunkteExport_WritesTheInnerVerticesOfTheHaltungen()
        OOCSession.NewDrawing()
        Dim dir = NewDir("knick")
        ' SAVEAS gives the drawing a folder. After the export, knickpunkte.txt is read from that
        ' same folder.
        OOCSession.Run("SAVEAS", Path.Combine(dir, "Kanal.dwg"))
        ' Before any import there are no Haltungen, so the export only reports that.
        Assert.Contains("Keine Haltungen erkannt", OOCSession.Run("OOCStmkLtgKnickpunkteExport"))
        Dim shp = NewDir("knickshp")
        ' H1 runs (0,0), (10,0), (10,10), with one inner vertex at (10,0). H2 has four points,
        ' with inner vertices at (110,0) and (110,5.5). End points are not written.
        WriteShape(Path.Combine(shp, "KA_Haltungen.shp"), ShapeType.PolyLine, {"ART", "NR", "DN"},
                   {Gf.CreateLineString({New NTS.Coordinate(0, 0), New NTS.Coordinate(10, 0), New NTS.Coordinate(10, 10)}),
                    Gf.CreateLineString({New NTS.Coordinate(100, 0), New NTS.Coordinate(110, 0), New NTS.Coordinate(110, 5.5), New NTS.Coordinate(120, 5.5)})},
                   {"MW", "H1", "300"}, {"MW", "H2", "400"})
        Dim saved = TORTERIO.OOC.My.Settings.OOCExchange_ExportType
        Try
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = 2
            OOCSession.AnswerDialog(Of F_Exchange_ShapeTORTERIO)(Sub(f)
                                                                     f.SourceDir = shp
                                                                     f.DialogResult = DialogResult.OK
                                                                 End Sub)
            Click(OOC_UiMain.OOCMainUI.CMD_Exchange_ShapeImport)
        Finally
            TORTERIO.OOC.My.Settings.OOCExchange_ExportType = saved
        End Try
        OOCSession.Run("OOCStmkLtgKnickpunkteExport")
        Dim lines = File.ReadAllLines(Path.Combine(dir, "knickpunkte.txt")).OrderBy(Function(l) l).ToArray()
        ' Each line holds the name, the vertex number counted from 1 and x, y with three decimals.
        ' The lines are sorted before comparing, so their file order does not matter.
        Assert.Equal({"H1,1,10.000,0.000", "H2,1,110.000,0.000", "H2,2,110.000,5.500"}, lines)
    End Sub

    <Fact>
    Public Sub DwgExport_WritesOneClippedDrawingPerBoundary()
        ImportWidmungenKeepingExportType()
        Dim dir = NewDir("dwgexp")
        OOCSession.Run("SAVEAS", Path.Combine(dir, "Plan.dwg"))
        ' The cut area spans x from -1 to 25. W (0 to 10) lies wholly inside with area 100, and GL
        ' (20 to 30) is clipped at x = 25 to 5 × 10 = 50.
        Dim cut = Created(OOCSession.Run("PLINE", "-1,-1", "25,-1", "25,15", "-1,15", "C")).Single()    ' W whole, GL half
        Dim empty = PlineSquare(100, 100, 10)                                                           ' nothing inside
        ' The copy dialog takes destination index 0 with polygon trimming on.
        OOCSession.AnswerDialog(Of F_OOCCopyPaste)(Sub(f)
                                                       f.COMB_PasteDestination.SelectedIndex = 0
                                                       f.CHK_GeomTrim_Polygon.Checked = True
                                                       f.CMD_OK.PerformClick()
                                                       f.DialogResult = DialogResult.OK
                                                   End Sub)
        Dim q = CType(GetType(AcadHost.HostSession).GetField("pQueue", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(OOCSession.Start()), LinkedList(Of String))
        ' Both handles go in one input line separated by a space. The empty line after them ends
        ' the selection.
        q.AddLast(cut & " " & empty)
        q.AddLast("")
        Dim outp = Click(OOC_UiMain.OOCMainUI.CMD_Exchange_DwgExport)
        Assert.Contains("Keine Elemente fuer Bereichsgrenze gefunden (Polylinie Handle: '" & empty & "')", outp)
        ' No file is written for an empty boundary. The exported drawings are named after the
        ' saved drawing plus "_" and the boundary's handle.
        Assert.False(File.Exists(Path.Combine(dir, "Plan_" & empty & ".dwg")))
        Dim exported = Path.Combine(dir, "Plan_" & cut & ".dwg")
        Assert.True(File.Exists(exported), outp)
        Dim areas As New List(Of Double)
        ' The drawing is opened without a document and its file is read. Closed polylines' areas
        ' are rounded to six decimals so the exact values 100 and 50 can be found.
        Using db As New Database(False, True)
            db.ReadDwgFile(exported, FileShare.Read, True, "")
            Using tr = db.TransactionManager.StartTransaction()
                Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                    Dim pl = TryCast(tr.GetObject(id, OpenMode.ForRead), Polyline)
                    If pl IsNot Nothing AndAlso pl.Closed Then areas.Add(Math.Round(pl.Area, 6))
                Next
                tr.Commit()
            End Using
        End Using
        Assert.Contains(100.0, areas)   ' W inside
        Assert.Contains(50.0, areas)    ' GL clipped at x = 25
    End Sub

    ''' <summary>Turns the display representation "Standard" on in the drawing-settings palette (aktiv + SICHERN).</summary>
    Private Shared Sub DispRepStandardOn()
        For Each r As DataGridViewRow In OOC_UiMain.OOCDrawingProperties.DGV_DrawingDispRep.Rows
            ' The row whose first cell reads "Standard" gets 1 in its active column. Nothing
            ' changes until the save button is clicked.
            If CStr(r.Cells(0).Value) = "Standard" Then r.Cells("DGV_DrawingDispRep_Active").Value = 1
        Next
        OOC_UiMain.OOCDrawingProperties.CMD_DrawingDispRep_Save.PerformClick()
    End Sub

    <Fact>
    Public Sub MultiStoreyOptionsForm_ShowsTheLastConfirmedValues_AndCancelKeepsThem()
        OOCSession.NewDrawing()
        Assign(5001, PlineSquare(0, 0, 10))   ' a multi-storey Widmung (GeschossNr), so the layouts-per-storey command opens the options form
        Dim f9 = OOC_UiMain.OOCDevEnvUI.CMD_MehrgeschossigLayoutsCreate
        ' OK with the prefix left empty: the values are kept, the job stops (harmless mistake)
        OOCSession.AnswerDialog(Of F_OOCExportMehrgeschossWidmungen)(Sub(f)
                                                                         f.TXT_TemplateFile.Text = "C:\Vorlagen\MG.dwg"
                                                                         f.TXT_TemplateLayout.Text = "Anhang 4"
                                                                         f.TXT_TemplateBlockName_GeschossBlatt.Text = "SK_GeschossBlatt"
                                                                         f.TXT_DestDirName.Text = "C:\Export"
                                                                         f.TXT_FileNamePrefix.Text = ""
                                                                         f.CMD_OK.PerformClick()
                                                                     End Sub)
        Assert.Contains("fehlende Angaben in Abfragedialog", Click(f9))
        ' opened again: the confirmed values; a change is cancelled
        Dim seen As String = ""
        ' The second opening records what the form shows, then changes the destination folder and
        ' cancels.
        OOCSession.AnswerDialog(Of F_OOCExportMehrgeschossWidmungen)(Sub(f)
                                                                         seen = f.TXT_TemplateFile.Text & "|" & f.TXT_TemplateLayout.Text & "|" & f.TXT_TemplateBlockName_GeschossBlatt.Text & "|" & f.TXT_DestDirName.Text & "|" & f.TXT_FileNamePrefix.Text
                                                                         f.TXT_DestDirName.Text = "D:\Anderswo"
                                                                         f.DialogResult = DialogResult.Cancel
                                                                     End Sub)
        Dim outp = Click(f9)
        ' The form shows the values confirmed before, including the empty prefix. Cancel produces
        ' no missing-input message.
        Assert.Equal("C:\Vorlagen\MG.dwg|Anhang 4|SK_GeschossBlatt|C:\Export|", seen)
        Assert.DoesNotContain("fehlende Angaben", outp)
        OOCSession.AnswerDialog(Of F_OOCExportMehrgeschossWidmungen)(Sub(f)
                                                                         seen = f.TXT_DestDirName.Text
                                                                         f.DialogResult = DialogResult.Cancel
                                                                     End Sub)
        Click(f9)
        ' The third opening still shows the earlier destination folder, so the cancelled change
        ' was not kept.
        Assert.Equal("C:\Export", seen)
    End Sub

End Class

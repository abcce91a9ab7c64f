Imports System.IO
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.OOC.OOCAcad

''' <summary>Typed stand-alone commands and the developer palette UC_OOCDevEnv.</summary>
Public Class CommandsDevTests

    <Fact>
    Public Sub FindEqualVertices_MarksNearVertices_AndRefusesAZeroDistance()
        ' The counts asserted below assume the drawing holds no other lines, so the only Line
        ' entities that can appear are marks made by the command.
        OOCSession.NewDrawing()
        Dim a = Pline("0,0", "10,0", "10,10")
        Dim b = Pline("10.03,0.02", "20,0")
        Dim c = Pline("20,0", "30,5")
        ' The distance answer "0" is refused with the message asserted next, and the refused run
        ' must draw no mark line at all.
        Dim bad = OOCSession.Run("OOCFindEqualVertices", a & " " & b & " " & c, "0")
        Assert.Contains("Distanzwert muss > 0.0 sein", bad)
        Assert.Empty(ModelSpace(Of Line)())
        ' (10,0) and (10.03,0.02) are about 0.036 apart (the square root of 0.03² + 0.02²), within
        ' 0.05, so they give the one expected mark from the first vertex to the second. The shared
        ' point (20,0) of b and c gives no mark, because exactly one line is expected.
        OOCSession.Run("OOCFindEqualVertices", a & " " & b & " " & c, "0.05")
        Dim marks = ModelSpace(Of Line)()
        Assert.Single(marks)
        Assert.Equal(New Point3d(10, 0, 0), marks(0).StartPoint)
        Assert.Equal(New Point3d(10.03, 0.02, 0), marks(0).EndPoint)
    End Sub

    <Fact>
    Public Sub SnapToPoly_MovesWorkVerticesOntoTheTarget_AndLeavesPoints()
        OOCSession.NewDrawing()
        Dim target = Pline("0,0", "10.1,0", "20,0")
        Dim work1 = Pline("10,0.3", "10,10")
        Dim work2 = Pline("15,-0.2", "15,-10")
        ' The answers are the target, both work polylines, then 0.5 and 0.2. (10,0.3) is 0.3 from
        ' the target's first segment but about 0.316 from its vertex (10.1,0), beyond 0.2, so it
        ' lands on the foot (10,0). (15,-0.2) lands on (15,0), which gives 2 corrected vertices.
        Dim outp = OOCSession.Run("OOCSnapToPoly", target, work1 & " " & work2, "0.5", "0.2")
        Assert.Contains("2 Polylinien bereinigt (Vertizes korrigiert: 2)", outp)
        Dim pls = ModelSpace(Of Polyline)()
        Assert.Equal(New Point2d(10, 0), pls.Single(Function(p) p.Handle.ToString() = work1).GetPoint2dAt(0))
        Assert.Equal(New Point2d(15, 0), pls.Single(Function(p) p.Handle.ToString() = work2).GetPoint2dAt(0))
        ' DBPoints are expected at the old vertex places, so the command leaves a point where each
        ' vertex stood before it moved.
        Dim marks = ModelSpace(Of DBPoint)().Select(Function(p) p.Position).ToList()
        Assert.Contains(New Point3d(10, 0.3, 0), marks)
        Assert.Contains(New Point3d(15, -0.2, 0), marks)
        ' a tolerance of 0.4 reaches the target vertex (10.1,0); a zero distance ends the command
        Dim work3 = Pline("10,0.3", "10,20")
        ' With 0.4, the vertex (10.1,0), about 0.316 away, is within reach, so it wins over the
        ' perpendicular foot (10,0) that the 0.2 run chose.
        OOCSession.Run("OOCSnapToPoly", target, work3, "0.5", "0.4")
        Assert.Equal(New Point2d(10.1, 0), ModelSpace(Of Polyline)().Single(Function(p) p.Handle.ToString() = work3).GetPoint2dAt(0))
        ' Only "0" is typed. The refusal message must end the command before any further prompt
        ' needs an answer.
        Assert.Contains("Abstand muß > 0.0 sein", OOCSession.Run("OOCSnapToPoly", target, work3, "0"))
    End Sub

    <Fact>
    Public Sub SnapToPoly2_SnapsToNgVertices_AndDrawsHelperLines()
        OOCSession.NewDrawing()
        ' ng is drawn on layer NG and the next polylines on layer 0. The snaps asserted below all
        ' go to ng's vertices.
        OOCSession.Run("LAYER", "NG")
        Dim ng = Pline("0,0", "10,0", "10,10")
        OOCSession.Run("LAYER", "0")
        Dim near = Pline("0.15,0", "0,-10")
        Dim far = Pline("10.6,10", "20,10")
        ' The answers are all three polylines, then 1.0 and 0.2. near's start (0.15,0) is 0.15
        ' from ng's vertex (0,0), within 0.2, so it is moved. far's start (10.6,10) is 0.6 from
        ' (10,10), beyond 0.2 but within 1.0, so it stays and gets one helper line instead:
        ' "Linien erzeugt: 1/Verizes korrigiert: 1".
        Dim outp = OOCSession.Run("OOCSnapToPoly2", ng & " " & near & " " & far, "1.0", "0.2")
        Assert.Contains("SnapTypeA: 3 Polylinien geprueft (Linien erzeugt: 1/Verizes korrigiert: 1)", outp)
        Assert.Equal(New Point2d(0, 0), ModelSpace(Of Polyline)().Single(Function(p) p.Handle.ToString() = near).GetPoint2dAt(0))
        Dim helpers = ModelSpace(Of Line)()
        ' The single SnapTypeA line runs from ng's vertex (10,10) to far's untouched vertex
        ' (10.6,10), which marks the gap that was too wide to correct.
        Dim a = helpers.Single(Function(l) l.Layer = "SnapTypeA")
        Assert.Equal(New Point3d(10, 10, 0), a.StartPoint)
        Assert.Equal(New Point3d(10.6, 10, 0), a.EndPoint)
        Assert.Contains("SnapTypeB: 3 Polylinien geprueft", outp)
        ' With ng selected, the answers 1 and 2 are refused with the range message for the
        ' distances.
        Assert.Contains("Abstand muß > 0 und kleiner 1 sein", OOCSession.Run("OOCSnapToPoly2", ng, "1", "2"))
        ' a cancelled distance ends the command without creating the helper layers
        OOCSession.NewDrawing()
        ng = Pline("0,0", "10,0")
        ' ESC at the first distance prompt must end the command before either helper layer is
        ' created in the new drawing.
        OOCSession.Run("OOCSnapToPoly2", ng, "ESC")
        Assert.DoesNotContain("SnapTypeA", LayerNames())
        Assert.DoesNotContain("SnapTypeB", LayerNames())
    End Sub

    ''' <summary>The names of the layers of the current drawing.</summary>
    Private Shared Function LayerNames() As List(Of String)
        ' Reads the layer table of the active document in a transaction of its own. Commit ends it
        ' with nothing changed, and the list is built before the Using block disposes the
        ' transaction.
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim lt = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            Dim res = lt.Cast(Of ObjectId)().Select(Function(i) CType(tr.GetObject(i, OpenMode.ForRead), LayerTableRecord).Name).ToList()
            tr.Commit()
            Return res
        End Using
    End Function

    <Fact>
    Public Sub BPoly_AppendsTheOutlineAroundThePickedPoint()
        OOCSession.NewDrawing()
        ' These seven lines form two 10 by 10 squares that share the edge x=10.
        OOCSession.Run("LINE", "0,0", "10,0")
        OOCSession.Run("LINE", "10,0", "10,10")
        OOCSession.Run("LINE", "10,10", "0,10")
        OOCSession.Run("LINE", "0,10", "0,0")
        OOCSession.Run("LINE", "10,0", "20,0")
        OOCSession.Run("LINE", "20,0", "20,10")
        OOCSession.Run("LINE", "20,10", "10,10")
        ' (15,5) lies inside the right square. The one non-Line curve afterwards must enclose 100
        ' square units within extents (10,0)-(20,10), so the left square takes no part in the
        ' outline.
        OOCSession.Run("OOCBPoly", "15,5")
        Dim outline = Assert.IsAssignableFrom(Of Curve)(ModelSpace(Of Curve)().Single(Function(c) Not TypeOf c Is Line))
        Assert.Equal(100.0, outline.Area, 6)
        Dim ext = outline.GeometricExtents
        Assert.Equal(New Point3d(10, 0, 0), ext.MinPoint)
        Assert.Equal(New Point3d(20, 10, 0), ext.MaxPoint)
    End Sub

    ''' <summary>A closed polyline made an OOC area object of the config object (as an assignment does); its handle.</summary>
    Private Shared Function OOCArea(objectID As Integer, ParamArray pts() As String) As String
        ' The ParamArray is copied into a list so that "C" can be appended as the last answer,
        ' which closes the polyline.
        Dim lst As New List(Of String)(pts)
        lst.Add("C")
        Return OOCObj(objectID, Pline(lst.ToArray()))
    End Function

    ''' <summary>The entity made an OOC object of the config object (as an assignment does): the kernel draws it anew
    ''' on the theme layer and the source is erased; the handle of the new entity.</summary>
    Private Shared Function OOCObj(objectID As Integer, handle As String, Optional atts As String = "") As String
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        ' The hex handle text is parsed base 16 into a Handle. With False, GetObjectId creates no
        ' id for a handle the drawing does not know.
        Dim id = db.GetObjectId(False, New Handle(Convert.ToInt64(handle, 16)), 0)
        ' The config object is looked up with the decimal text of its object ID as the key.
        Dim obj = CType(OOC_UiMain.OOCConfigData.OOCObjectColl(objectID.ToString()), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
        OOC_UiMain.OOCMainUI.OOCKernelConnDoc.OOCGeomToKernel_SingleGeomObject(id, True, obj, True, atts)
        ' The new entity is taken as the one with the largest handle on the theme layer, formatted
        ' as upper-case hex like Handle.ToString. This holds only while the newest entity on that
        ' layer is the one just made from the source.
        Return ModelSpace(Of Entity)().Where(Function(p) p.Layer = obj.OOCTheme.OOCLayerName).Max(Function(p) p.Handle.Value).ToString("X")
    End Function

    ''' <summary>The OOC attributes the drawing keeps for the entity ("name:value").</summary>
    Private Shared Function XAtts(handle As String) As List(Of String)
        ' Exactly one model-space entity may carry that handle, or Single throws.
        Dim e = ModelSpace(Of Entity)().Single(Function(x) x.Handle.ToString() = handle)
        Using rb = e.GetXDataForApplication("ISHXOOC_Attributes")
            ' Skip(1) drops the first XData value, the registered application name. Each value
            ' after it gives one "name:value" string.
            Return rb.AsArray().Skip(1).Select(Function(v) v.Value.ToString()).ToList()
        End Using
    End Function

    <Fact>
    Public Sub DwgQuery_CopiesTheObjectsOfTheChosenDrawing()
        OOCSession.NewDrawing()
        OOCSession.Run("LINE", "0,0", "5,5")
        OOCSession.Run("CIRCLE", "3,3", "1")
        ' The saved source holds one line and one circle. Its path is what the chooser dialog's
        ' list receives below.
        Dim src = OOCSession.SaveAndStartNew("DwgQuerySource.dwg")
        Dim asked As String = Nothing
        ' The chooser's answer adds the file and registers the answer for the question that
        ' follows, then clicks OK. The registration must come before the click, because the click
        ' opens the question form while this answer is still running.
        OOCSession.AnswerDialog(Of Form)(Sub(f)
                                             f.Controls.OfType(Of ListBox)().Single().Items.Add(src)
                                             OOCSession.AnswerDialog(Of Form)(Sub(m)
                                                                                  asked = m.Text
                                                                                  m.DialogResult = DialogResult.OK
                                                                              End Sub)
                                             f.AcceptButton.PerformClick()
                                         End Sub)
        Dim outp = OOCSession.Run("TORTERIODwgQuery")
        Assert.Contains("2 Objekte abgefragt", outp)
        ' The question's title was recorded by the nested answer, so its caption can be checked
        ' after the command returns.
        Assert.Equal("TORTERIODwgQuery - OoC", asked)
        Assert.Single(ModelSpace(Of Line)())
        Assert.Single(ModelSpace(Of Circle)())
        ' cancelled: nothing is queried and no question follows
        OOCSession.AnswerDialog(Of Form)(Sub(f) f.CancelButton.PerformClick())
        Assert.Contains("0 Objekte abgefragt", OOCSession.Run("TORTERIODwgQuery"))
        Assert.Single(ModelSpace(Of Circle)())
    End Sub

    <Fact>
    Public Sub ExplodeAllBlocks_ReplacesEachInsertByItsEntities()
        OOCSession.NewDrawing()
        OOCSession.Run("LINE", "0,0", "1,0")
        OOCSession.Run("CIRCLE", "0,0", "0.5")
        ' The saved drawing becomes a block definition named after its file: a line from the
        ' origin and a circle of radius 0.5 at the origin.
        Dim blk = OOCSession.SaveAndStartNew("ExplodeBlk.dwg")
        OOCSession.Run("INSERT", blk, "10,10", "1", "0")
        ' This insert uses the block name already defined. Scale 2 at (20,10) gives a circle of
        ' radius 1 centred there, which the check on circles below expects.
        OOCSession.Run("INSERT", "ExplodeBlk", "20,10", "2", "0")
        Assert.Equal(2, ModelSpace(Of BlockReference)().Count)
        ' After AN_Test01 the expected counts are 2 circles and 2 lines, one of each per insert,
        ' taken from the two references.
        OOCSession.Run("AN_Test01")
        Dim circles = ModelSpace(Of Circle)()
        Assert.Equal(2, circles.Count)
        Assert.Contains(circles, Function(c) c.Center = New Point3d(20, 10, 0) AndAlso Math.Abs(c.Radius - 1.0) < 0.000001)
        Assert.Equal(2, ModelSpace(Of Line)().Count)
    End Sub

    <Fact>
    Public Sub CycleHandling_DescribesSelectedObjects_UntilStopped()
        OOCSession.NewDrawing()
        Dim area = OOCArea(1001, "0,0", "10,0", "10,10", "0,10")
        OOCSession.Run("LAYER", "Sonst")
        ' Drawn on layer Sonst, so that the description of a non-OOC object can be checked for
        ' that layer name.
        Dim other = Created(OOCSession.Run("LINE", "20,0", "30,0")).Single()
        ' CycleHandlingAnfang starts the describing. Each SELECT answer picks one object: first
        ' the OOC area, then the plain line.
        Dim outp = OOCSession.Run("CycleHandlingAnfang", "SELECT", area, "SELECT", other)
        Assert.Contains("OoC-Objekt: Wohngebiet", outp)
        Assert.Contains("OoC-Theme: GV_OOE_FLWI_Widmung", outp)
        Assert.Contains("Kein OoC-Objekt" & vbCrLf & "Objekttyp: Line" & vbCrLf & "Layer: Sonst", outp)
        ' After CycleHandlingEnde, selecting the same area must no longer print any OOC
        ' description.
        outp = OOCSession.Run("CycleHandlingEnde", "SELECT", area)
        Assert.DoesNotContain("OoC-Objekt", outp)
        ' transparent start inside a running command
        outp = OOCSession.Run("LINE", "'CHA", "0,0", "1,1", "SELECT", other)
        Assert.Contains("Kein OoC-Objekt", outp)
        OOCSession.Run("CycleHandlingEnde")
    End Sub

    <Fact>
    Public Sub CreateAnnoFromGeoms_TurnsPointsInAreasIntoAnnotations()
        OOCSession.NewDrawing()
        Dim a1 = OOCArea(1001, "0,0", "10,0", "10,10", "0,10")
        Dim a2 = OOCArea(1002, "10,0", "20,0", "20,10", "10,10")
        Dim p1 = Created(OOCSession.Run("POINT", "5,5")).Single()
        Dim t2 = Created(OOCSession.Run("TEXT", "15,5", "1", "GL")).Single()
        Dim p3 = Created(OOCSession.Run("POINT", "50,50")).Single()
        Dim b4 = Created(OOCSession.Run("INSERT", "OOC_Laubbaum", "5,8", "", "", "")).Single()
        ' "abc" is no valid theme answer, so the command stops with the message asserted before it
        ' creates anything.
        Assert.Contains("Kein (gültiges) Thema ausgewählt", OOCSession.Run("OOCCreateAnnoFromGeoms", p1, "abc"))
        ' Theme 100 gets four sources. The point (5,5) and the insert at (5,8) lie in the first
        ' area, the text at (15,5) lies in the second, and the point (50,50) lies in neither,
        ' which gives 3 annotations.
        Dim outp = OOCSession.Run("OOCCreateAnnoFromGeoms", p1 & " " & t2 & " " & p3 & " " & b4, "100")
        Assert.Contains("3 Annotations uebernommen", outp)
        ' Afterwards every point and text is gone, including the point that lies outside both
        ' areas.
        Assert.Empty(ModelSpace(Of DBPoint)())
        Assert.Empty(ModelSpace(Of DBText)())
        ' One block per annotation, each the one the kernel knows.
        Dim annos = ModelSpace(Of BlockReference)().Where(Function(b) b.Name = "OOCAnnotation").ToList()
        ' Ordering by X*100+Y gives the keys 505, 508 and 1505, so the expected order is (5,5),
        ' (5,8), (15,5).
        Assert.Equal({New Point3d(5, 5, 0), New Point3d(5, 8, 0), New Point3d(15, 5, 0)}, annos.Select(Function(b) b.Position).OrderBy(Function(p) p.X * 100 + p.Y))
        Dim kc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc
        ' For each area, the kernel's theme-100 annotations are read by the area's handle as a
        ' number. Their ExternalID values must equal the annotation blocks' handles one to one.
        Dim known = {a1, a2}.SelectMany(Function(h) kc.Kernel_GetAnnotations(100, Convert.ToInt64(h, 16)).Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomAnnotation)).Select(Function(a) a.ExternalID)
        Assert.Equal(annos.Select(Function(b) b.Handle.Value).OrderBy(Function(h) h), known.OrderBy(Function(h) h))
    End Sub

    ''' <summary>Running formula testers (under Mono their process carries the runtime's name; the command line names the exe).</summary>
    Private Shared Function FormulaTesters() As List(Of Process)
        ' Each process's /proc/<id>/cmdline is read. A process that ends meanwhile, or whose file
        ' cannot be read, throws and is skipped by the empty Catch.
        Dim res As New List(Of Process)
        For Each p In Process.GetProcesses()
            Try
                If File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("FormulaTestEval.exe") Then res.Add(p)
            Catch ex As Exception
            End Try
        Next
        Return res
    End Function

    <Fact>
    Public Sub FormulaEval_StartsTheFormulaTesterFromThePluginFolder()
        ' The ids of testers already running are noted, so that only one started by this command
        ' is counted and later killed.
        Dim before = FormulaTesters().Select(Function(p) p.Id).ToList()
        Dim started As New List(Of Process)
        Try
            Dim outp = OOCSession.Run("OOCVBX_FormulaEval")
            Assert.DoesNotContain("Fehler starting EXE", outp)
            Dim sw = Stopwatch.StartNew()
            ' Polls every 100 ms for at most 10 s, because the new process may not be listed right
            ' after the command returns.
            While started.Count = 0 AndAlso sw.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(100)
                started = FormulaTesters().Where(Function(p) Not before.Contains(p.Id)).ToList()
            End While
            Assert.Single(started)
            ' The expected exe path is the folder of the plugin assembly plus the file name. The
            ' command line of the started process must contain it.
            Dim exe = Path.Combine(Path.GetDirectoryName(GetType(OOC_UiMain).Assembly.Location), "FormulaTestEval.exe")
            Assert.Contains(exe, File.ReadAllText("/proc/" & started(0).Id & "/cmdline"))
        Finally
            ' Runs even when an assertion fails: every tester that was not running before is
            ' killed, with up to 5 s of waiting for each to exit.
            For Each p In FormulaTesters().Where(Function(x) Not before.Contains(x.Id))
                p.Kill()
                p.WaitForExit(5000)
            Next
        End Try
    End Sub

    ''' <summary>Clicks a palette control after typing ahead the answers of its prompts; returns the command-line output.</summary>
    Private Shared Function Click(btn As Control, ParamArray answers() As String) As String
        ' Act receives the click as an action together with the answers typed ahead for the
        ' prompts it raises.
        Return Act(Sub()
                       ' the user shows the button's palette tab first (a hidden button takes no click); the tab shown before comes back
                       Dim page As Control = btn
                       ' Walks up the parent chain to the TabPage that holds the button. A button
                       ' on no TabPage would reach Nothing and throw.
                       While Not TypeOf page Is TabPage
                           page = page.Parent
                       End While
                       Dim tabs = CType(page.Parent, TabControl)
                       Dim shown = tabs.SelectedTab
                       ' Selecting the button's own tab makes it reachable before PerformClick.
                       tabs.SelectedTab = CType(page, TabPage)
                       Try
                           CType(btn, IButtonControl).PerformClick()
                       Finally
                           ' Restoring the earlier tab in Finally leaves the palette as it was,
                           ' even when the click throws.
                           tabs.SelectedTab = shown
                       End Try
                   End Sub, answers)
    End Function

    Private Shared ReadOnly Property DevEnv As UC_OOCDevEnv
        Get
            ' Every access calls OOCSession.Start before handing out the palette, so a fact that
            ' uses DevEnv needs no start of its own.
            OOCSession.Start()
            Return OOC_UiMain.OOCDevEnvUI
        End Get
    End Property

    Private Shared Function Atts(br As BlockReference) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        Using tr = br.Database.TransactionManager.StartTransaction()
            ' Each attribute is stored under its tag. A repeated tag keeps the last value read.
            For Each id As ObjectId In br.AttributeCollection
                Dim ar = CType(tr.GetObject(id, OpenMode.ForRead), AttributeReference)
                res(ar.Tag) = ar.TextString
            Next
            tr.Commit()
        End Using
        Return res
    End Function

    <Fact>
    Public Sub BilanzBloecke_ListTheAreaThemesAndTheirObjects()
        OOCSession.NewDrawing()
        ' ESC at the filter prompt gives the message, and no block may be inserted.
        Assert.Contains("Kein Filter definiert.", OOCSession.Run("OOCBilanzBloeckeCreate", "100,100", "ESC"))
        Assert.Empty(ModelSpace(Of BlockReference)())
        ' From the insertion point (100,100), rows are expected 3.75 apart: 92.5, 88.75, 85.0,
        ' 81.25. The header (OOCReportSumLine02, scale 1.5) comes first, followed by one row per
        ' object.
        OOCSession.Run("OOCBilanzBloeckeCreate", "100,100", "*_OOE_FLWI_*")
        Dim rows = ModelSpace(Of BlockReference)().OrderByDescending(Function(b) b.Position.Y).ToList()
        Assert.Equal(4, rows.Count)
        Assert.Equal({"OOCReportSumLine02", "OOCReportSumLine01", "OOCReportSumLine01", "OOCReportSumLine01"}, rows.Select(Function(b) b.Name))
        Assert.Equal({92.5, 88.75, 85.0, 81.25}, rows.Select(Function(b) b.Position.Y))
        Assert.All(rows, Sub(b) Assert.Equal("X_RA_FW_BILZ_B_LP$_____$Flaechenbilanz", b.Layer))
        Assert.Equal(1.5, rows(0).ScaleFactors.X)
        Dim head = Atts(rows(0))
        Assert.Equal("GV_OOE_FLWI_Widmung", head("TEXT"))
        ' Each object ID in the header is preceded by a ";", hence the leading semicolon.
        Assert.Equal(";1001;1002;1003", head("OOCOBJIDS"))
        Assert.Equal({"Wohngebiet", "Grünland", "Mischgebiet (zusammengesetzt)"}, rows.Skip(1).Select(Function(b) Atts(b)("TEXT")))
        Assert.Equal("1002", Atts(rows(2))("OOCOBJIDS"))
        ' a wider filter also takes the Nutzung theme
        OOCSession.NewDrawing()
        ' The lower-case filter must still take the upper-case theme names: 2 headers and 5 object
        ' rows in all.
        OOCSession.Run("OOCBilanzBloeckeCreate", "0,0", "*_ooe_*")
        Assert.Equal(2, ModelSpace(Of BlockReference)().Where(Function(b) b.Name = "OOCReportSumLine02").Count)
        Assert.Equal(5, ModelSpace(Of BlockReference)().Where(Function(b) b.Name = "OOCReportSumLine01").Count)
    End Sub

    <Fact>
    Public Sub CreateAnnoByWindow_FromThePalette_AndRepeatedByOOCCommand()
        OOCSession.NewDrawing()
        OOCArea(1001, "0,0", "10,0", "10,10", "0,10")
        OOCArea(1002, "10,0", "20,0", "20,10", "10,10")
        OOCArea(1001, "100,0", "110,0", "110,10", "100,10")
        ' The blocks already present are counted, so that only those made by the command are
        ' compared.
        Dim before = ModelSpace(Of BlockReference)().Count
        ' the Grünland object is left out; the third area lies outside the window
        Dim outp = Click(DevEnv.CMD_CreateAnnoWin, "-1,-1", "50,50", "1002", "")
        Assert.Contains("1 Annotations erzeugt", outp)
        Dim annos = ModelSpace(Of BlockReference)()
        Assert.Equal(before + 1, annos.Count)
        ' typed by hand, OOCCommand repeats the last palette function
        outp = OOCSession.Run("OOCCommand", "-1,-1", "50,50", "1001", "")
        Assert.Contains("Fenster für Annotation-Erzeugen zeigen", outp)
        Assert.Contains("1 Annotations erzeugt", outp)
        annos = ModelSpace(Of BlockReference)()
        Assert.Equal(before + 2, annos.Count)
        Assert.Contains(New Point3d(15, 5, 0), annos.Select(Function(b) b.Position))
        ' ESC at the window prompt gives the message. The main UI must be enabled again
        ' afterwards.
        Assert.Contains("ungültige Fensterposition", OOCSession.Run("OOCCommand", "ESC"))
        Assert.True(OOC_UiMain.OOCMainUI.Enabled)
    End Sub

    <Fact>
    Public Sub DevPalette_ShowsAppNameAndVersion()
        Dim ver = GetType(OOC_UiMain).Assembly.GetName().Version
        Assert.Equal("TORTERIOOOC", DevEnv.TXT_DevEnv_AppName.Text)
        ' MinorRevision is the low 16 bits of the assembly's revision number, which the palette
        ' shows as its third part.
        Assert.Equal(ver.Major & "." & ver.Minor & "." & ver.MinorRevision, DevEnv.TXT_DevEnv_AppVersion.Text)
        Assert.Equal(TORTERIO.OOC.My.Settings.OOCExportPrimitiv_ScaleFilter.ToString(), DevEnv.TXT_ExportScaleFilter.Text)
    End Sub

    <Fact>
    Public Sub KernelForm_ListsTheThemesAndObjectsOfTheDrawing()
        OOCSession.NewDrawing()
        OOCArea(1001, "0,0", "10,0", "10,10", "0,10")
        OOCArea(1002, "10,0", "20,0", "20,10", "10,10")
        Click(DevEnv.CMD_Kernel_OpenForm)
        ' The kernel form is found among the open forms by its caption.
        Dim f = Application.OpenForms.Cast(Of Form)().Single(Function(x) x.Text = "OOC-Kernel")
        Try
            Dim tree = f.Controls.OfType(Of SplitContainer)().Single().Panel1.Controls.OfType(Of TreeView)().Single()
            Dim theme = tree.Nodes.Cast(Of TreeNode)().Single(Function(n) n.Text.StartsWith("100 GV_OOE_FLWI_Widmung"))
            Assert.Contains("2 Objekte", theme.Text)
            ' Selecting the theme's first child node fills the text box in the second panel with
            ' that object's data.
            tree.SelectedNode = theme.Nodes(0)
            Dim info = f.Controls.OfType(Of SplitContainer)().Single().Panel2.Controls.OfType(Of TextBox)().Single().Text
            Assert.Contains("Fläche netto 100", info)
            Assert.Contains("OOCObjectID", info)
        Finally
            ' Closing in Finally keeps the form from staying open after a failed assertion.
            f.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KernelDebugDrawing_DrawsOutlinesWhileSwitchedOn()
        OOCSession.NewDrawing()
        Dim chk = DevEnv.CHK_Kernel_DebugDrawEnable
        Try
            ' Checking the box must switch the kernel's debug drawing on, as the next assertion
            ' reads.
            chk.Checked = True
            Assert.True(OOC_UiMain.OOCMainUI.OOCKernelConnDoc.OOCKernel.DebugDrawEnable)
            OOCArea(1001, "0,0", "10,0", "10,10", "0,10")
            ' Colour index 1 is red. With debug drawing on, the new area's outline appears once as
            ' a red polyline of area 100.
            Dim red = ModelSpace(Of Polyline)().Where(Function(p) p.ColorIndex = 1).ToList()
            Assert.Single(red)
            Assert.Equal(100.0, red(0).Area, 6)
        Finally
            ' Unchecking runs even after a failure, so later facts start with debug drawing off.
            chk.Checked = False
        End Try
        Assert.False(OOC_UiMain.OOCMainUI.OOCKernelConnDoc.OOCKernel.DebugDrawEnable)
        OOCArea(1002, "10,0", "20,0", "20,10", "10,10")
        ' Made after switching off, the second area adds no red polyline, so the count stays at
        ' one.
        Assert.Single(ModelSpace(Of Polyline)().Where(Function(p) p.ColorIndex = 1))
    End Sub

    <Fact>
    Public Sub ExportPrimitiv_WritesOneShapefilePerTheme_FromButtonAndCommand()
        OOCSession.NewDrawing()
        Dim dir = Path.Combine(OOCSession.AppsPath, "ExportPrim")
        Directory.CreateDirectory(dir)
        ' Saving as Plan.dwg in this folder makes the exports "Plan_<theme>.SHP" beside the
        ' drawing.
        OOCSession.Run("SAVEAS", Path.Combine(dir, "Plan.dwg"))
        OOCArea(1001, "0,0", "10,0", "10,10", "0,10")
        OOCArea(1002, "10,0", "20,0", "20,10", "10,10")
        OOCObj(3001, Created(OOCSession.Run("POINT", "5,20")).Single())
        ' letters in the scale filter count as 0: no filter
        DevEnv.TXT_ExportScaleFilter.Text = "x"
        Try
            Click(DevEnv.CMD_ExportPrim)
        Finally
            DevEnv.TXT_ExportScaleFilter.Text = TORTERIO.OOC.My.Settings.OOCExportPrimitiv_ScaleFilter.ToString()
        End Try
        Dim areas = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(dir, "Plan_GV_OOE_FLWI_Widmung.SHP"))
        Assert.Equal(2, areas.Length)
        Dim wohn = areas.Single(Function(f) f.Attributes("OOCObjName").ToString() = "Wohngebiet")
        Assert.Equal(100.0, wohn.Geometry.Area, 6)
        Assert.Equal(100.0, CDbl(wohn.Attributes("OOCEntArea")), 6)
        ' Only the first three characters are compared, so the stored number may carry any further
        ' digits.
        Assert.Equal("0.4", wohn.Attributes("Bebauungsd").ToString().Substring(0, 3))
        Dim trees = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(dir, "Plan_GV_ALLG_Baeume.SHP"))
        Assert.Equal(5.0, CDbl(Assert.Single(trees).Attributes("OOCEntX")))
        ' No object of the KA_Haltungen theme was made, so no file may be written for it.
        Assert.False(File.Exists(Path.Combine(dir, "Plan_KA_Haltungen.SHP")))
        ' the typed command writes the files anew
        OOCArea(1002, "20,0", "30,0", "30,10", "20,10")
        OOCSession.Run("OOCShpExportPrimitiv")
        Assert.Equal(3, NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(dir, "Plan_GV_OOE_FLWI_Widmung.SHP")).Length)
    End Sub

    <Fact>
    Public Sub ImportPrimitiv_HiddenButton_LeavesTheDrawingAlone_WithoutItsFolder()
        OOCSession.NewDrawing()
        Assert.False(DevEnv.CMD_ImportPrim.Visible)
        ' hidden: a click does not reach it; its handler on a machine without the hard-coded folder imports nothing
        Click(DevEnv.CMD_ImportPrim)
        ' The private handler is found by reflection and invoked directly, which runs it despite
        ' the hidden button.
        Dim handler = GetType(UC_OOCDevEnv).GetMethod("CMD_ImportPrim_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        handler.Invoke(DevEnv, {DevEnv.CMD_ImportPrim, EventArgs.Empty})
        Assert.Empty(ModelSpace(Of Entity)())
        ' Run with no answers returns the pending command-line output, which must contain no error
        ' text.
        Assert.DoesNotContain("Fehler", OOCSession.Run())
    End Sub

    ''' <summary>A symbol drawing: its entities in the given order (as the block definition made from it).</summary>
    Private Shared Sub SymbolDrawing(file As String, ParamArray ents() As Entity)
        ' Database(True, True) builds a drawing with default tables and without a document, so it
        ' can be filled and saved without being opened.
        Using db As New Database(True, True)
            Using tr = db.TransactionManager.StartTransaction()
                Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite), BlockTableRecord)
                For Each e In ents
                    ' Appending in argument order fixes the entities' order in the saved drawing,
                    ' and with it their order in the block definition once inserted.
                    ms.AppendEntity(e)
                    tr.AddNewlyCreatedDBObject(e, True)
                Next
                tr.Commit()
            End Using
            db.SaveAs(file, DwgVersion.Current)
        End Using
    End Sub

    Private Shared Function BlockContent(name As String) As List(Of Entity)
        Dim db = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
        Dim res As New List(Of Entity)
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            ' bt(name) requires the block to exist. Erased entries are skipped, so only live
            ' entities are listed, in definition order.
            For Each id As ObjectId In CType(tr.GetObject(bt(name), OpenMode.ForRead), BlockTableRecord)
                If Not id.IsErased Then res.Add(CType(tr.GetObject(id, OpenMode.ForRead), Entity))
            Next
            tr.Commit()
        End Using
        Return res
    End Function

    <Fact>
    Public Sub BlockDrawOrder_PutsSolidHatchesBelowTheOtherGeometry()
        OOCSession.NewDrawing()
        Dim dir = Path.Combine(OOCSession.AppsPath, "BlockOrder")
        Directory.CreateDirectory(dir)
        Dim square As New Point2dCollection From {New Point2d(0, 0), New Point2d(2, 0), New Point2d(2, 2), New Point2d(0, 2)}
        Dim hatch As New Hatch()
        hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
        ' Four zero bulges make every edge of the square loop straight.
        hatch.AppendLoop(HatchLoopTypes.Polyline, square, New DoubleCollection From {0, 0, 0, 0})
        ' SymSolid holds a line, a circle and a solid hatch in that order, so the hatch starts
        ' last.
        SymbolDrawing(Path.Combine(dir, "SymSolid.dwg"), New Line(New Point3d(0, 0, 0), New Point3d(2, 2, 0)), New Circle(New Point3d(1, 1, 0), Vector3d.ZAxis, 1), hatch)
        SymbolDrawing(Path.Combine(dir, "SymPlain.dwg"), New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)), New Circle(New Point3d(1, 1, 0), Vector3d.ZAxis, 1))
        OOCSession.Run("INSERT", Path.Combine(dir, "SymSolid.dwg"), "0,0", "1", "0")
        OOCSession.Run("INSERT", Path.Combine(dir, "SymPlain.dwg"), "5,0", "1", "0")
        ' SymPlain's handles are noted before the click, to prove the click leaves a block without
        ' a solid hatch untouched.
        Dim plainBefore = BlockContent("SymPlain").Select(Function(e) e.Handle).ToList()
        Assert.IsType(Of Hatch)(BlockContent("SymSolid").Last())
        Click(DevEnv.CMD_BlockVisibility)
        Dim solid = BlockContent("SymSolid")
        ' After the click the hatch comes first, and the line and circle keep their earlier order
        ' behind it.
        Assert.Equal({GetType(Hatch), GetType(Line), GetType(Circle)}, solid.Select(Function(e) e.GetType()))
        Assert.Equal("SOLID", CType(solid(0), Hatch).PatternName)
        Assert.Equal(plainBefore, BlockContent("SymPlain").Select(Function(e) e.Handle))
    End Sub

    <Fact>
    Public Sub CopyAttBetweenThemes_TakesTheValueOfTheAreaBelow()
        OOCSession.NewDrawing()
        Dim src1 = OOCObj(4001, Pline("0,0", "10,0", "10,10", "0,10", "C"), "Nutzungsart:Wohnen")
        Dim src2 = OOCObj(4002, Pline("10,0", "20,0", "20,10", "10,10", "C"), "Nutzungsart:Landwirtschaft")
        Dim dst1 = OOCArea(1001, "1,1", "9,1", "9,9", "1,9")
        Dim dst2 = OOCArea(1002, "11,1", "19,1", "19,9", "11,9")
        Dim dst3 = OOCArea(1002, "30,0", "40,0", "40,10", "30,10")
        ' Theme 300 is refused as not an area theme.
        Assert.Contains("Thema ist kein Flächenthema", Click(DevEnv.CMD_CopyAttBetweenThemes, "300"))
        ' The answers are source theme 400, its attribute Nutzungsart, destination theme 100 and
        ' destination attribute Z_TEXT. dst1 lies inside src1, dst2 inside src2, and dst3 over
        ' neither.
        Click(DevEnv.CMD_CopyAttBetweenThemes, "400", "Nutzungsart", "100", "Z_TEXT")
        Assert.Contains("Z_TEXT:Wohnen", XAtts(dst1))
        Assert.Contains("Z_TEXT:Landwirtschaft", XAtts(dst2))
        ' dst3 lies under no source area and still gets Z_TEXT, with an empty value.
        Assert.Contains("Z_TEXT:", XAtts(dst3))
        Assert.Contains("Nutzungsart:Wohnen", XAtts(src1))
    End Sub

    <Fact>
    Public Sub CopyAttBetweenThemes2_MarksWidmungenOverAUsedArea()
        OOCSession.NewDrawing()
        OOCObj(4001, Pline("0,0", "10,0", "10,10", "0,10", "C"))
        OOCObj(4009, Pline("10,0", "20,0", "20,10", "10,10", "C"))
        Dim dst1 = OOCArea(1001, "1,1", "9,1", "9,9", "1,9")
        Dim dst2 = OOCObj(1002, Pline("11,1", "19,1", "19,9", "11,9", "C"), "NutzungsUeberschreibung:Ja")
        Assert.Contains("NutzungsUeberschreibung:Ja", XAtts(dst2))
        Assert.Contains("Kein Thema mit dieser ID vorhanden", Click(DevEnv.CMD_CopyAttBetweenThemes_NutzungZalsaVex, "999"))
        ' Source theme 400, destination 100. dst1, over the 4001 area, gets Ja. dst2 lies over the
        ' 4009 area and carried Ja before, and it ends with an empty value.
        Click(DevEnv.CMD_CopyAttBetweenThemes_NutzungZalsaVex, "400", "100")
        Assert.Contains("NutzungsUeberschreibung:Ja", XAtts(dst1))
        Assert.Contains("NutzungsUeberschreibung:", XAtts(dst2))
    End Sub

    <Fact>
    Public Sub MultiStoreyObjectsToZ_LiftsEachAreaToItsStorey()
        OOCSession.NewDrawing()
        ' With no such objects yet, the command reports that none were found.
        Assert.Contains("keine Mehrgeschoßwidmungen gefunden", Click(DevEnv.CMD_MehrgeschossigObjectsToZ))
        Dim og2 = OOCObj(5001, Pline("0,0", "10,0", "10,10", "0,10", "C"), "GeschossNr:2")
        Dim og3 = OOCObj(5002, Pline("0,0", "10,0", "10,10", "0,10", "C"), "GeschossNr:3")
        Dim eg = OOCObj(5001, Pline("20,0", "30,0", "30,10", "20,10", "C"))
        Dim other = OOCArea(1001, "40,0", "50,0", "50,10", "40,10")
        ' Each area with GeschossNr n gets elevation n, here 2 and 3. eg, which has no GeschossNr,
        ' and the area of another theme stay at 0.
        Click(DevEnv.CMD_MehrgeschossigObjectsToZ)
        Dim pls = ModelSpace(Of Polyline)()
        Assert.Equal(2.0, pls.Single(Function(p) p.Handle.ToString() = og2).Elevation)
        Assert.Equal(3.0, pls.Single(Function(p) p.Handle.ToString() = og3).Elevation)
        Assert.Equal(0.0, pls.Single(Function(p) p.Handle.ToString() = eg).Elevation)
        Assert.Equal(0.0, pls.Single(Function(p) p.Handle.ToString() = other).Elevation)
    End Sub

    <Fact>
    Public Sub LegendBlock_NamesEachSelectedObject_AndRemembersTheOffsets()
        OOCSession.NewDrawing()
        ' ALL in an empty drawing finds no OOC objects, and the command stops with the message.
        Assert.Contains("Keine OoC-GIS-Objekte gewählt, Abbruch!", Click(DevEnv.CMD_CreateLegendTextBesideAnnotation, "ALL"))
        Dim a = OOCObj(5001, Pline("0,0", "10,0", "10,20", "0,20", "C"))
        Dim b = OOCObj(5002, Pline("20,0", "40,0", "40,10", "20,10", "C"))
        ' With the answers 5, -2 and 2, each legend sits at its object's centre moved by (5,-2),
        ' at scale 2. a's centre (5,10) gives (10,8), and b's centre (30,5) gives (35,3).
        Click(DevEnv.CMD_CreateLegendTextBesideAnnotation, a & " " & b, "5", "-2", "2")
        Dim legends = ModelSpace(Of BlockReference)().Where(Function(r) r.Name = "OOCLegendList").OrderBy(Function(r) r.Position.X).ToList()
        Assert.Equal(2, legends.Count)
        Assert.Equal(New Point3d(10, 8, 0), legends(0).Position)
        Assert.Equal(New Point3d(35, 3, 0), legends(1).Position)
        Assert.Equal(2.0, legends(0).ScaleFactors.X)
        Dim att = Atts(legends(1))
        Assert.Equal("Geschäft im Geschoss", att("OOC_OBJNAME"))
        Assert.Equal("Geschosswidmung Geschäftsnutzung", att("OOC_OBJDESC"))
        Assert.Equal("5002", att("OOC_OBJID"))
        ' Enter keeps the offsets of the last run
        Click(DevEnv.CMD_CreateLegendTextBesideAnnotation, a, "", "", "")
        Assert.Contains(New Point3d(10, 8, 0), ModelSpace(Of BlockReference)().Where(Function(r) r.Name = "OOCLegendList").Skip(2).Select(Function(r) r.Position))
    End Sub

    <Fact>
    Public Sub IndexList_WritesMergedCountedRows_ToTheChosenCsv()
        OOCSession.NewDrawing()
        ' Several attributes are passed in one string, separated by "|||".
        Dim a = OOCObj(5001, Pline("0,0", "10,0", "10,10", "0,10", "C"), "Z_INDEX:W1|||Z_TEXT:Wohnen|||Z_TEXT_LEGENDE:Wohnen im 1. OG")
        Dim b = OOCObj(5001, Pline("20,0", "30,0", "30,10", "20,10", "C"), "Z_INDEX:W1|||Z_TEXT:Wohnen|||Z_TEXT_LEGENDE:Wohnen im 1. OG")
        Dim c = OOCObj(5002, Pline("40,0", "50,0", "50,10", "40,10", "C"), "Z_INDEX:G2")
        Dim d = OOCObj(5002, Pline("60,0", "70,0", "70,10", "60,10", "C"))
        Dim csv = Path.Combine(OOCSession.AppsPath, "IndexListe.csv")
        OOCSession.AnswerDialog(Of Form)(Sub(f)
                                             ' The dialog's editable combo box takes the CSV path
                                             ' before OK.
                                             f.Controls.OfType(Of ComboBox)().Single(Function(x) x.DropDownStyle = ComboBoxStyle.DropDown).Text = csv
                                             f.AcceptButton.PerformClick()
                                         End Sub)
        ' Answers ALL, then Ja and Nein. a and b share every value and merge into one row with
        ' ANZAHL 2. c gets a row of its own. d has no Z_INDEX and is left out, so the file holds a
        ' header and 2 rows.
        Click(DevEnv.CMD_CreateIndexList, "ALL", "Ja", "Nein")
        Dim lines = File.ReadAllLines(csv, Text.Encoding.UTF8)
        Assert.Equal("OOCObjectTheme;OOCObjectName;Z_INDEX;Z_TEXT;Z_TEXT_LEGENDE;OOCObjectID;OOCObjectGroup;ANZAHL", lines(0))
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("Mehrgeschossige Widmung (Flächenthema);Geschäft im Geschoss;G2;;;000000005002;", lines(1))
        Assert.StartsWith("Mehrgeschossige Widmung (Flächenthema);Wohnen im Geschoss;W1;Wohnen;Wohnen im 1. OG;000000005001;", lines(2))
        Assert.EndsWith(";2", lines(2))
        ' a mistyped keyword is asked again; with handles every object gets its own row, also the one without index
        csv = Path.Combine(OOCSession.AppsPath, "IndexListeHandles.csv")
        OOCSession.AnswerDialog(Of Form)(Sub(f)
                                             f.Controls.OfType(Of ComboBox)().Single(Function(x) x.DropDownStyle = ComboBoxStyle.DropDown).Text = csv
                                             f.AcceptButton.PerformClick()
                                         End Sub)
        ' "Vielleicht" is no keyword and is asked again. N and J then add a HANDLE column: a
        ' header plus one row per object, 5 lines, with d's row ending in its handle and count 1.
        Dim outp = Click(DevEnv.CMD_CreateIndexList, "ALL", "Vielleicht", "N", "J")
        lines = File.ReadAllLines(csv, Text.Encoding.UTF8)
        Assert.EndsWith(";HANDLE;ANZAHL", lines(0))
        Assert.Equal(5, lines.Length)
        Assert.Contains(lines, Function(l) l.Contains(";" & d & ";1"))
    End Sub

    Private Shared Sub AnswerMultiStoreyForm(template As String, layout As String, block As String, dest As String, prefix As String)
        ' Registers the answer for the next export form: it fills template, layout, block,
        ' destination and prefix, then clicks OK.
        OOCSession.AnswerDialog(Of F_OOCExportMehrgeschossWidmungen)(Sub(f)
                                                                         f.TXT_TemplateFile.Text = template
                                                                         f.TXT_TemplateLayout.Text = layout
                                                                         f.TXT_TemplateBlockName_GeschossBlatt.Text = block
                                                                         f.TXT_DestDirName.Text = dest
                                                                         f.TXT_FileNamePrefix.Text = prefix
                                                                         f.CMD_OK.PerformClick()
                                                                     End Sub)
    End Sub

    <Fact>
    Public Sub MultiStoreyLayouts_OneDrawingPerIndex_OneSheetPerStorey()
        Dim master = OOCSession.NewDrawing()
        Dim dir = Path.Combine(OOCSession.AppsPath, "Mehrgeschoss")
        Dim dest = Path.Combine(dir, "Layouts")
        Directory.CreateDirectory(dir)
        OOCSession.Run("SAVEAS", Path.Combine(dir, "Master.dwg"))
        OOCObj(5001, Pline("0,0", "10,0", "10,10", "0,10", "C"), "GeschossNr:1|||GechossName:1. OG|||Z_INDEX:A1")
        OOCObj(5002, Pline("0,0", "10,0", "10,10", "0,10", "C"), "GeschossNr:2|||GechossName:2. OG|||Z_INDEX:A1")
        OOCObj(5001, Pline("50,0", "60,0", "60,10", "50,10", "C"), "GeschossNr:1|||GechossName:EG|||Z_INDEX:B7")
        Dim template = Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "AcadSupport", "OOCMehrgeschossVorlage.dwg")
        AnswerMultiStoreyForm(template, "Anhang 4", "SK_GeschossBlatt", dest, "")
        ' With an empty prefix the command refuses, reporting missing entries.
        Assert.Contains("fehlende Angaben in Abfragedialog", Click(DevEnv.CMD_MehrgeschossigLayoutsCreate))
        AnswerMultiStoreyForm(template, "Anhang 4", "SK_GeschossBlatt", dest, "FWP_")
        ' With prefix FWP_ it writes one drawing per Z_INDEX: A1 with two storeys and B7 with one.
        Click(DevEnv.CMD_MehrgeschossigLayoutsCreate)
        ' While the drawings are written, the master must stay the active document.
        Assert.Same(master, Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument)
        Assert.Equal({"FWP_A1.dwg", "FWP_B7.dwg"}, Directory.GetFiles(dest).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Using db As New Database(False, True)
            ' Database(False, True) reads the file without opening a document, so its layout can
            ' be inspected directly.
            db.ReadDwgFile(Path.Combine(dest, "FWP_A1.dwg"), FileShare.Read, True, "")
            Using tr = db.TransactionManager.StartTransaction()
                Dim layouts = CType(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                Dim sheetSpace = CType(tr.GetObject(CType(tr.GetObject(layouts.GetAt("Anhang 4"), OpenMode.ForRead), Layout).BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                Dim ents = sheetSpace.Cast(Of ObjectId)().Select(Function(i) tr.GetObject(i, OpenMode.ForRead)).ToList()
                Dim sheets = ents.OfType(Of BlockReference)().OrderBy(Function(b) b.Position.X).ToList()
                Assert.Equal(2, sheets.Count)
                ' Ordered by X, the sheets for storeys 1 and 2 lie 180 apart, at x 37 and x 217.
                Assert.Equal(New Point3d(37, 15, 0), sheets(0).Position)
                Assert.Equal(New Point3d(217, 15, 0), sheets(1).Position)
                Dim texts = sheets.Select(Function(s) CType(tr.GetObject(s.AttributeCollection(0), OpenMode.ForRead), AttributeReference).TextString).ToList()
                ' Each sheet's first attribute reads "<GechossName> (Geschoss <n>) ", trailing
                ' space included.
                Assert.Equal({"1. OG (Geschoss 1) ", "2. OG (Geschoss 2) "}, texts)
                Assert.Equal(2, ents.OfType(Of Viewport)().Count())
                Assert.Single(ents.OfType(Of Line)())
                Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                ' FWP_A1's model space holds both storey areas as polylines on this layer.
                Assert.Equal(2, ms.Cast(Of ObjectId)().Select(Function(i) tr.GetObject(i, OpenMode.ForRead)).OfType(Of Polyline)().Count(Function(p) p.Layer = "P_RA_FW_FWG2___LP"))
                tr.Commit()
            End Using
        End Using
    End Sub

End Class

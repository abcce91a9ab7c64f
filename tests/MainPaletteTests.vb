Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

''' <summary>Jobs of the main palette: tree and search, drag and drop with every action type, highlight,
''' grip, dissolve, display representations, area checks, messages, repair, annotations, island, de-dedication,
''' area balance, draw order, attribute move.</summary>
Public Class MainPaletteTests

    Private Shared ReadOnly Property UI As UC_OOCMainUI
        Get
            OOCSession.Start()
            Dim mainUi = OOC_UiMain.OOCMainUI
            ' Another palette tab may be in front (left there by another job): the user clicks the main tab.
            Dim page = TryCast(mainUi.Parent, TabPage)
            If page IsNot Nothing AndAlso TypeOf page.Parent Is TabControl Then CType(page.Parent, TabControl).SelectedTab = page
            Return mainUi
        End Get
    End Property

    ''' <summary>Clicks the palette button after typing ahead the answers of its prompts; returns the command-line output.</summary>
    Private Shared Function Click(btn As Button, ParamArray answers() As String) As String
        Return Act(Sub() btn.PerformClick(), answers)
    End Function

    Private Shared Function Menu(item As ToolStripMenuItem, ParamArray answers() As String) As String
        Return Act(Sub() item.PerformClick(), answers)
    End Function

    Private Shared Function TreeNode(id As Integer) As TreeNode
        Return ObjectTreeNode(UI.TREE_OOCObjectStructure.Nodes, id)
    End Function

    ''' <summary>A mouse event on the object tree, as the control gets it from the window.</summary>
    Private Shared Sub TreeMouse(eventName As String, node As TreeNode, button As MouseButtons)
        node.EnsureVisible()
        Dim pt = New Drawing.Point(node.Bounds.X + 2, node.Bounds.Y + node.Bounds.Height \ 2)
        GetType(Control).GetMethod("On" & eventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(UI.TREE_OOCObjectStructure, {New MouseEventArgs(button, 1, pt.X, pt.Y, 0)})
    End Sub

    ''' <summary>Drags the tree node of the object into the drawing with the action type (drop point = the host's last
    ''' point); the prompts take the answers.</summary>
    Private Shared Function Drop(objectId As Integer, actionType As String, ParamArray answers() As String) As String
        UI.COMB_DrawEdit_ActionType.SelectedItem = actionType
        Assert.Equal(actionType, UI.COMB_DrawEdit_ActionType.Text)
        Dim node = TreeNode(objectId)
        Return Act(Sub()
                       TreeMouse("MouseDown", node, MouseButtons.Left)
                       TreeMouse("MouseMove", node, MouseButtons.Left)
                       TreeMouse("MouseUp", node, MouseButtons.Left)
                   End Sub, answers)
    End Function

    ''' <summary>Right-click on the node of the object (stores its theme/object for the menu), then the menu item.</summary>
    Private Shared Function TreeMenu(objectId As Integer, item As ToolStripMenuItem, ParamArray answers() As String) As String
        TreeMouse("MouseUp", TreeNode(objectId), MouseButtons.Right)
        UI.MenPop_OOCObjectTree.Close()
        Return Menu(item, answers)
    End Function

    Private Shared Sub OkAttributes(Optional fill As Action(Of F_OOCAttributes) = Nothing)
        OOCSession.AnswerDialog(Of F_OOCAttributes)(Sub(f)
                                                        If fill IsNot Nothing Then fill(f)
                                                        f.UC_OOCAttributes.CMD_OK.PerformClick()
                                                    End Sub)
    End Sub

    ''' <summary>Turns the display representation "Standard" on in the drawing-settings palette (aktiv + SICHERN).</summary>
    Private Shared Sub DispRepStandardOn()
        Dim dgv = OOC_UiMain.OOCDrawingProperties.DGV_DrawingDispRep
        For Each r As DataGridViewRow In dgv.Rows
            If CStr(r.Cells(0).Value) = "Standard" Then r.Cells("DGV_DrawingDispRep_Active").Value = 1
        Next
        OOC_UiMain.OOCDrawingProperties.CMD_DrawingDispRep_Save.PerformClick()
    End Sub

    Private Shared Function Doc() As Autodesk.AutoCAD.ApplicationServices.Document
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
    End Function

    ''' <summary>The OOC object ID an entity carries in its XData (ISHXOOC_OOCInfo), -1 without.</summary>
    Private Shared Function OOCObjectOf(e As Entity) As Integer
        If e.XData Is Nothing Then Return -1
        Dim tv = e.XData.AsArray()
        For i = 0 To tv.Length - 2
            If tv(i).TypeCode = 1001 AndAlso CStr(tv(i).Value) = "ISHXOOC_OOCInfo" Then Return CInt(tv(i + 1).Value)
        Next
        Return -1
    End Function

    Private Shared Function HasApp(e As Entity, app As String) As Boolean
        Return e.XData IsNot Nothing AndAlso e.XData.AsArray().Any(Function(t) t.TypeCode = 1001 AndAlso CStr(t.Value) = app)
    End Function

    ''' <summary>GIS geometry of the object (what the kernel drew as its record): areas (or lengths), sorted.</summary>
    Private Shared Function Gis(objectId As Integer, Optional lengths As Boolean = False) As Double()
        Return ModelSpace(Of Polyline)().Where(Function(e) HasApp(e, "ISHXOOC_GISGeom") AndAlso OOCObjectOf(e) = objectId) _
            .Select(Function(e) Math.Round(If(lengths, e.Length, e.Area), 1)).OrderBy(Function(x) x).ToArray()
    End Function

    Private Shared Function GisHandles(objectId As Integer) As String()
        Return ModelSpace(Of Polyline)().Where(Function(e) HasApp(e, "ISHXOOC_GISGeom") AndAlso OOCObjectOf(e) = objectId).Select(Function(e) e.Handle.ToString()).ToArray()
    End Function

    Private Shared Function DispRep(Optional objectId As Integer = -1) As List(Of Entity)
        Return ModelSpace(Of Entity)().Where(Function(e) HasApp(e, "ISHXOOC_DispRep") AndAlso (objectId = -1 OrElse OOCObjectOf(e) = objectId)).ToList()
    End Function

    Private Shared Function Sorted(ParamArray parts()() As String) As String()
        Return parts.SelectMany(Function(x) x).OrderBy(Function(x) x).ToArray()
    End Function

    Private Shared Function Implied() As String()
        Dim r = Doc().Editor.SelectImplied()
        If r.Value Is Nothing Then Return New String() {}
        Return Sorted(r.Value.GetObjectIds().Select(Function(x) x.Handle.ToString()).ToArray())
    End Function

    Private Shared Sub ClearImplied()
        Doc().Editor.SetImpliedSelection(New ObjectId() {})
    End Sub

    ''' <summary>Entities the host shows highlighted.</summary>
    Private Shared Function Highlighted() As String()
        Dim pi = GetType(Entity).GetProperty("IsHighlighted", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return Sorted(ModelSpace(Of Entity)().Where(Function(e) CBool(pi.GetValue(e))).Select(Function(e) e.Handle.ToString()).ToArray())
    End Function

    Private Shared Sub UnhighlightAll()
        For Each e In ModelSpace(Of Entity)()
            e.Unhighlight()
        Next
    End Sub

    Private Shared Sub LastPoint(x As Double, y As Double)
        Autodesk.AutoCAD.ApplicationServices.Application.SetSystemVariable("LASTPOINT", New Point3d(x, y, 0))
    End Sub

    ''' <summary>New drawing, display representation "Standard" on, and per object the rectangles ("x1 y1 x2 y2|...")
    ''' drawn and assigned by one drop "Zuweisen CAD mehrfach - Zeigen" (attribute form answered with OK).</summary>
    Private Shared Sub AreasDrawing(ParamArray objAndRects() As Object)
        OOCSession.NewDrawing()
        DispRepStandardOn()
        For i = 0 To objAndRects.Length - 1 Step 2
            Dim hs As New List(Of String)
            For Each rect As String In CStr(objAndRects(i + 1)).Split("|"c)
                Dim c = rect.Split(" "c)
                hs.Add(Pline(c(0) & "," & c(1), c(2) & "," & c(1), c(2) & "," & c(3), c(0) & "," & c(3), "C"))
            Next
            OkAttributes()
            Drop(CInt(objAndRects(i)), "Zuweisen CAD mehrfach - Zeigen", String.Join(" ", hs), "")
        Next
    End Sub

    Private Shared Function Att(b As BlockReference, tag As String) As String
        Using tr = Doc().Database.TransactionManager.StartTransaction()
            For Each id As ObjectId In b.AttributeCollection
                Dim a = CType(tr.GetObject(id, OpenMode.ForRead), AttributeReference)
                If a.Tag = tag Then Return a.TextString
            Next
            tr.Commit()
        End Using
        Return Nothing
    End Function


    <Fact>
    Public Sub TreeSearch_ColoursTheMatchingNodes()
        Dim tree = UI.TREE_OOCObjectStructure
        Dim search = Sub(text As String)
                         GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(UI.L_Search, {New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)})
                         Assert.True(UI.PAN_Search.Visible)
                         UI.TXT_SearchStr.Text = text
                         GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(UI.TXT_SearchStr, {New KeyEventArgs(Keys.Enter)})
                         Assert.False(UI.PAN_Search.Visible)
                     End Sub
        Dim coloured = Function() As String()
                           Dim res As New List(Of String)
                           Dim walk As Action(Of TreeNodeCollection) = Nothing
                           walk = Sub(nodes)
                                      For Each n As TreeNode In nodes
                                          If n.BackColor = Drawing.Color.SkyBlue Then res.Add(n.Text)
                                          walk(n.Nodes)
                                      Next
                                  End Sub
                           walk(tree.Nodes)
                           Return res.OrderBy(Function(x) x).ToArray()
                       End Function
        UI.CHK_SearchInNodeDescription.Checked = False
        ' No wildcard: the pattern must be the whole node text, so a part of a name finds nothing.
        search("Wohn")
        Assert.Empty(coloured())
        search("*gebiet*")
        Assert.Equal({"Mischgebiet (zusammengesetzt)", "Wohngebiet"}, coloured())
        Assert.Equal(Drawing.Color.White, TreeNode(1002).BackColor)
        ' With the description box ticked, the tooltip (object description) is searched too.
        UI.CHK_SearchInNodeDescription.Checked = True
        search("*holz*")
        Assert.Equal({"Laubbaum", "Nadelbaum"}, coloured())
        UI.CHK_SearchInNodeDescription.Checked = False
        ' A click into the tree clears the search colours.
        TreeMouse("MouseDown", TreeNode(1002), MouseButtons.Left)
        TreeMouse("MouseUp", TreeNode(1002), MouseButtons.Left)
        Assert.Empty(coloured())
    End Sub

    <Fact>
    Public Sub DragAndDrop_AssignSplitJoin_WithEveryActionType()
        OOCSession.NewDrawing()
        DispRepStandardOn()
        Dim p0 = Pline("0,0", "100,0", "100,50", "0,50", "C")
        OOCSession.Run("LAYER", "WOHN")
        Dim p1 = Pline("0,100", "100,100", "100,150", "0,150", "C")
        Pline("0,200", "100,200", "100,250", "0,250", "C")
        OOCSession.Run("LAYER", "0")
        Dim p3 = Pline("200,0", "300,0", "300,50", "200,50", "C")
        Dim p4 = Pline("300,0", "400,0", "400,50", "300,50", "C")
        ' Zuweisen CAD: the picked polyline becomes a GIS area with its display (fill on P_RA_FW_FLWI_F).
        OkAttributes()
        Assert.Contains("1 Element(e) an Kernel übergeben", Drop(1001, "Zuweisen CAD", p0, ""))
        Assert.Equal({5000.0}, Gis(1001))
        Assert.Contains(DispRep(1001), Function(e) TypeOf e Is Hatch AndAlso e.Layer = "P_RA_FW_FLWI_F")
        ' mehrfach - Layer: every polyline on the layer of the picked one.
        OkAttributes()
        Assert.Contains("2 Element(e) an Kernel übergeben", Drop(1001, "Zuweisen CAD mehrfach - Layer", p1, ""))
        Assert.Equal({5000.0, 5000.0, 5000.0}, Gis(1001))
        ' mehrfach - Zeigen: the selected polylines.
        OkAttributes()
        Drop(1002, "Zuweisen CAD mehrfach - Zeigen", p3 & " " & p4, "")
        Assert.Equal({5000.0, 5000.0}, Gis(1002))
        ' Vereinigen: the area under the drop point is joined with the picked one.
        LastPoint(250, 25)
        Drop(1002, "Vereinigen", "350,25", "", "")
        Assert.Equal({10000.0}, Gis(1002))
        ' Teilen: the picked areas are cut along the polyline at x = 50.
        Dim cut = Pline("50,-10", "50,160")
        OkAttributes()
        Drop(1001, "Teilen", cut, "25,25", "25,125", "")
        Assert.Equal({2500.0, 2500.0, 2500.0, 2500.0, 5000.0}, Gis(1001))
        ' Teilen mehrfach - Layer / - Zeigen: cut by closed polylines (of the picked one's layer / selected).
        OOCSession.Run("LAYER", "SCHNITT")
        Dim c1 = Pline("240,-10", "260,-10", "260,60", "240,60", "C")
        OOCSession.Run("LAYER", "0")
        Drop(1002, "Teilen mehrfach - Layer", c1, "")
        Assert.Equal({1000.0, 2000.0, 7000.0}, Gis(1002))
        Dim c2 = Pline("340,-10", "360,-10", "360,60", "340,60", "C")
        Drop(1002, "Teilen mehrfach - Zeigen", c2, "")
        Assert.Equal({1000.0, 1000.0, 2000.0, 2000.0, 4000.0}, Gis(1002))
        ' Zuweisen OOC: the GIS area under the drop point gets the dragged object.
        LastPoint(25, 225)
        OkAttributes()
        Drop(1002, "Zuweisen OOC", "")
        Assert.Equal({2500.0, 2500.0, 2500.0, 2500.0}, Gis(1001))
        Assert.Equal(6, Gis(1002).Length)
        ' It carries the attributes of Grünland only (none of Wohngebiet's), in its XData and in the kernel.
        Dim gl = ModelSpace(Of Polyline)().Single(Function(e) HasApp(e, "ISHXOOC_GISGeom") AndAlso OOCObjectOf(e) = 1002 AndAlso e.GeometricExtents.MinPoint.Y > 199)
        Assert.DoesNotContain(gl.XData.AsArray(), Function(t) TypeOf t.Value Is String AndAlso (CStr(t.Value).StartsWith("Bebauungsdichte:") OrElse CStr(t.Value).StartsWith("Kategorie:")))
        Dim glAtts = KernelGeoms(100).Single(Function(g) Hex(g.ExternalID) = gl.Handle.ToString()).Attributes
        Assert.True(glAtts.Contains("TORTERIOKey_Widmungsart") AndAlso Not glAtts.Contains("TORTERIOKey_Bebauungsdichte") AndAlso Not glAtts.Contains("TORTERIOKey_Kategorie"))
        ' Zuweisen OOC aus ConfigInfo: a text on layer BEZ gives the area around it object 1002 and the text as value.
        OOCSession.Run("LAYER", "BEZ")
        OOCSession.Run("TEXT", "75,125", "2", "Erholung")
        OOCSession.Run("LAYER", "0")
        Dim cfg = IO.Path.Combine(OOCSession.AppsPath, "zuweisung.cfg")
        IO.File.WriteAllText(cfg, "# Zuweisung aus Texten" & vbCrLf & "1002(Widmungsart:=<<TEXTSTRING>>);LayerName:=BEZ;ObjectName:=DBText" & vbCrLf)
        Autodesk.AutoCAD.ApplicationServices.Application.SetSystemVariable("FILEDIA", CShort(0))
        Try
            Drop(1002, "Zuweisen OOC aus ConfigInfo", cfg)
        Finally
            Autodesk.AutoCAD.ApplicationServices.Application.SetSystemVariable("FILEDIA", CShort(1))
        End Try
        Assert.Equal({2500.0, 2500.0, 2500.0}, Gis(1001))
        Assert.Equal(7, Gis(1002).Length)
        Dim byText = ModelSpace(Of Polyline)().Single(Function(e) HasApp(e, "ISHXOOC_GISGeom") AndAlso e.GeometricExtents.MinPoint.X > 49 AndAlso e.GeometricExtents.MinPoint.Y > 99 AndAlso e.GeometricExtents.MaxPoint.Y < 151)
        Assert.Equal(1002, OOCObjectOf(byText))
        Assert.Contains(byText.XData.AsArray(), Function(t) TypeOf t.Value Is String AndAlso CStr(t.Value) = "Widmungsart:Erholung")
        ' Lines: assign two, join them, cut a piece out.
        Dim k1 = Pline("0,300", "100,300")
        Dim k2 = Pline("100,300", "200,300")
        OkAttributes()
        Drop(2002, "Zuweisen CAD mehrfach - Zeigen", k1 & " " & k2, "")
        Assert.Equal({100.0, 100.0}, Gis(2002, True))
        Drop(2002, "Vereinigen", "50,300", "150,300", "")
        Assert.Equal({200.0}, Gis(2002, True))
        OkAttributes()
        Drop(2002, "Teilen", "50,300", "80,300", "120,300", "")
        Assert.Equal({80.0, 80.0}, Gis(2002, True))
        ' mehrfach - Zeigen with one line already assigned and one new: both are passed to the kernel.
        Dim k3 = Pline("0,350", "100,350")
        OkAttributes()
        Assert.Contains("2 Element(e) an Kernel übergeben", Drop(2002, "Zuweisen CAD mehrfach - Zeigen", GisHandles(2002)(0) & " " & k3, ""))
        ' Zuweisen FDO mehrfach - Zeigen: picked features of a shape loaded through Map 3D (FDO) become GIS lines.
        Dim shp = IO.Path.Combine(OOCSession.AppsPath, "haltungen.shp")
        Dim ds As New TORTERIO.TORTERIOGisDataset("haltungen", TORTERIO.TORTERIOGisDataset.GisType.Line, TORTERIO.TORTERIOGisDataset.GisSubType.Undefined)
        ds.addField("NR", GetType(String), 10, 0, "", False)
        For Each y In {400, 450}
            Dim pl As New Polyline()
            pl.AddVertexAt(0, New Point2d(0, y), 0, 0, 0)
            pl.AddVertexAt(1, New Point2d(150, y), 0, 0, 0)
            ds.setFieldVal(ds.addRecord(New TORTERIO.TORTERIOGisGeom.GisPolyline(pl)), "NR", "H" & y, False)
        Next
        Assert.True(ds.saveDatasetToSHP(shp, True, True, False, False, ""))
        TORTERIO.TORTERIOMapConn.importShape(shp, "FDO_HALTUNG", "HALTUNGEN")
        OkAttributes()
        Drop(2001, "Zuweisen FDO mehrfach - Zeigen", String.Join(" ", OnLayer("FDO_HALTUNG")), "")
        Assert.Equal({150.0, 150.0}, Gis(2001, True))
        ' A harmless mistake the code checks: points cannot be joined.
        Assert.Contains("Punktelemente können nicht vereinigt werden", Drop(3001, "Vereinigen"))
    End Sub

    <Fact>
    Public Sub HighlightGripAndDissolve_ByTypeThemeAll()
        AreasDrawing(1001, "0 0 100 50|100 0 200 50", 1002, "200 0 400 50", 4001, "0 100 100 150")
        Dim w = Sorted(GisHandles(1001))
        Dim g = GisHandles(1002)
        Dim n = GisHandles(4001)
        ' Highlight by type (the right-clicked object), by theme (its theme) and all.
        UnhighlightAll()
        TreeMenu(1001, UI.MenPop_HighLightOOCBasisGeom_byType)
        Assert.Equal(w, Highlighted())
        TreeMenu(1001, UI.MenPop_HighLightOOCBasisGeom_ByTheme)
        Assert.Equal(Sorted(w, g), Highlighted())
        TreeMenu(1001, UI.MenPop_HighLightOOCBasisGeom_All)
        Assert.Equal(Sorted(w, g, n), Highlighted())
        UnhighlightAll()
        ' Grip by type, by theme, by theme and area (area items enabled for area themes only), filtered, all.
        ClearImplied()
        TreeMenu(1001, UI.MenPop_GeomGrip_byType)
        Assert.Equal(w, Implied())
        ClearImplied()
        TreeMenu(1001, UI.MenPop_GeomGrip_byTheme)
        Assert.Equal(Sorted(w, g), Implied())
        ClearImplied()
        Dim areaItemsEnabled = Function(objectId As Integer) As Boolean
                                   TreeMouse("MouseUp", TreeNode(objectId), MouseButtons.Right)
                                   UI.MenPop_GeomGrip.ShowDropDown()
                                   Dim en = UI.MenPop_GeomGrip_byThemeAndArea.Enabled AndAlso UI.MenPop_GeomGrip_byTypeAndArea.Enabled
                                   UI.MenPop_GeomGrip.HideDropDown()
                                   UI.MenPop_OOCObjectTree.Close()
                                   Return en
                               End Function
        Assert.False(areaItemsEnabled(2002))
        Assert.True(areaItemsEnabled(1001))
        ' A filter without "<" or ">" is refused and asked again.
        Dim outp = Menu(UI.MenPop_GeomGrip_byThemeAndArea, "6000", ">6000")
        Assert.Contains("Flächenfilter muss mit '<' oder '>' beginnen", outp)
        Assert.Equal(g, Implied())
        ClearImplied()
        ' Extended filter (filter form): storey number 1 matches none, 0 (the default) both areas of the type.
        Dim filtered = Sub(value As String)
                           OOCSession.AnswerDialog(Of F_OOCAttributesFilter)(Sub(f)
                                                                                 For Each r As DataGridViewRow In f.DGV_Properties.Rows
                                                                                     If CStr(r.Cells("PropName").Value) = "GeschossNr" Then
                                                                                         r.Cells("PropEval").Value = True
                                                                                         r.Cells("PropValStart").Value = value
                                                                                     End If
                                                                                 Next
                                                                                 f.CMD_OK.PerformClick()
                                                                             End Sub)
                           TreeMenu(1001, UI.MenPop_GeomGrip_byTypeFiltered)
                       End Sub
        filtered("1")
        Assert.Empty(Implied())
        filtered("0")
        Assert.Equal(w, Implied())
        ClearImplied()
        ' A negative storey number, entered in the attribute pane for one area, is matched too (then put back).
        Dim storey = Sub(value As String)
                         OOCSession.Run("SELECT", w(0), "")
                         OOCSession.SetGridValue(UI.UC_OOCAttributes.PG_Attributes, "GeschossNr", value)
                         ClearImplied()
                     End Sub
        storey("-1")
        filtered("-1")
        Assert.Equal({w(0)}, Implied())
        ClearImplied()
        storey("0")
        TreeMenu(1002, UI.MenPop_GeomGrip_All)
        Assert.Equal(Sorted(w, g, n), Implied())
        ClearImplied()
        ' Dissolve by theme: touching areas with equal attributes become one; the other object stays.
        TreeMenu(1001, UI.MenPop_Dissolve_byTheme)
        Assert.Equal({10000.0}, Gis(1001))
        Assert.Equal({10000.0}, Gis(1002))
        ' Alle: every object of every theme is drawn again, also where nothing merges (a group of one).
        TreeMenu(1001, UI.MenPop_Dissolve_All)
        Assert.NotEmpty(DispRep(1001))
        Assert.NotEmpty(DispRep(1002))
        Assert.NotEmpty(DispRep(4001))
    End Sub

    <Fact>
    Public Sub DisplayRepresentations_RegenerateAndDelete()
        AreasDrawing(1001, "0 0 100 50", 1002, "100 0 200 50")
        Assert.NotEmpty(DispRep(1001))
        Assert.NotEmpty(DispRep(1002))
        ' Delete button: all display entities go, the GIS geometry stays.
        Click(UI.CMD_DrawingDispRep_Delete)
        Assert.Empty(DispRep())
        Assert.Equal({5000.0}, Gis(1001))
        ' Regenerate button: all come back.
        Assert.Contains("OOC-Darstellung generieren", Click(UI.CMD_DrawingDispRep_Create))
        Assert.NotEmpty(DispRep(1001))
        Assert.NotEmpty(DispRep(1002))
        ' Menu by type: only the right-clicked object's; the typed command regenerates the object stored by that click.
        TreeMenu(1001, UI.MenPop_DispRepErase_byType)
        Assert.Empty(DispRep(1001))
        Assert.NotEmpty(DispRep(1002))
        Assert.Contains("OOC-Darstellung generieren", OOCSession.Run("OOCDispRepRegen"))
        Assert.NotEmpty(DispRep(1001))
        ' By theme, then all.
        TreeMenu(1001, UI.MenPop_DispRepErase_byTheme)
        Assert.Empty(DispRep())
        TreeMenu(1001, UI.MenPop_DispRepRegen_byTheme)
        Assert.NotEmpty(DispRep(1001))
        Assert.NotEmpty(DispRep(1002))
        TreeMenu(1002, UI.MenPop_DispRepErase_all)
        Assert.Empty(DispRep())
        TreeMenu(1002, UI.MenPop_DispRepRegen_all)
        Assert.NotEmpty(DispRep(1001))
        Assert.Equal(DispRep(1001).Count, DispRep(1002).Count)
        ' With EntExplode switched on for the SOLID fill, the fill is still drawn as a hatch (a solid is not exploded).
        Dim fillFunc = CType(CType(TreeNode(1001).Tag, OOCObject).OOCDrawFuncColl()("1"), OOCObjectDrawFunc)
        Dim fill = fillFunc.OOCDrawFuncPropsA
        fill.EntExplode = True
        Try
            TreeMenu(1001, UI.MenPop_DispRepErase_byType)
            TreeMenu(1001, UI.MenPop_DispRepRegen_byType)
            Assert.Contains(DispRep(1001), Function(e) TypeOf e Is Hatch AndAlso Not e.IsErased AndAlso e.Layer = "P_RA_FW_FLWI_F")
        Finally
            fill.EntExplode = False
        End Try
        ' Switched to a fill with blocks at a configured rotation: every block is placed with that rotation.
        fillFunc.DefDrawFuncName = "FillSingleBlocks"
        fill.BlockName = "OOC_Laubbaum"
        fill.BlockDistStr = "20"
        fill.BlockDistIsAbsolute = True
        fill.RotationRad = 0.5
        Try
            TreeMenu(1001, UI.MenPop_DispRepErase_byType)
            TreeMenu(1001, UI.MenPop_DispRepRegen_byType)
            Dim blocks = DispRep(1001).OfType(Of BlockReference)().ToList()
            Assert.NotEmpty(blocks)
            Assert.All(blocks, Sub(b) Assert.Equal(0.5, b.Rotation, 9))
        Finally
            fillFunc.DefDrawFuncName = "FillSingle"
            fill.BlockName = ""
            fill.BlockDistStr = ""
            fill.BlockDistIsAbsolute = False
            fill.RotationRad = 0
        End Try
        ' Symbols at the area's vertices, the end side fixed outward: each symbol's upper side faces out of the area.
        fillFunc.DefDrawFuncName = "SymbAtLineVertex"
        fill.SymbVertexEnd_BlockName = "OOC_Schacht"
        fill.SymbVertexEnd_DistFromEnd = 10
        fill.SymbVertexEnd_SymbAlignment = SymbAlignment.ALIGN_OUTER_FIX
        Try
            TreeMenu(1001, UI.MenPop_DispRepErase_byType)
            TreeMenu(1001, UI.MenPop_DispRepRegen_byType)
            Dim symbols = DispRep(1001).OfType(Of BlockReference)().ToList()
            Assert.Equal(4, symbols.Count)
            Assert.All(symbols, Sub(b)
                                    Dim up = b.Position + New Vector3d(-Math.Sin(b.Rotation), Math.Cos(b.Rotation), 0)
                                    Assert.False(up.X > 0 AndAlso up.X < 100 AndAlso up.Y > 0 AndAlso up.Y < 50, b.Position.ToString() & " " & b.Rotation)
                                End Sub)
        Finally
            fillFunc.DefDrawFuncName = "FillSingle"
            fill.SymbVertexEnd_BlockName = ""
            fill.SymbVertexEnd_DistFromEnd = 0
            fill.SymbVertexEnd_SymbAlignment = SymbAlignment.ALIGN_ALWAYS
        End Try
    End Sub

    <Fact>
    Public Sub CheckAreas_HolesAndOverlaps_InTheMessageList()
        ' A frame of four areas around a hole, and two overlapping areas.
        AreasDrawing(1001, "0 0 100 20|0 80 100 100|0 20 20 80|80 20 100 80", 1002, "200 0 300 50|250 0 350 50")
        TreeMouse("MouseUp", TreeNode(2002), MouseButtons.Right)
        UI.MenPop_OOCObjectTree.Close()
        Assert.False(UI.MenPop_ShowIslands.Enabled)
        Dim outp = TreeMenu(1001, UI.MenPop_ShowIslands)
        Assert.True(UI.MenPop_ShowIslands.Enabled)
        Assert.Contains("Topologie-Löcher gefunden", outp)
        Assert.Contains("Topologie-Überlagerungsflächen gefunden", outp)
        Assert.NotEmpty(ModelSpace(Of Entity)().Where(Function(e) e.Layer = TORTERIO.OOC.My.Settings.GeomAudit_LayerName))
        ' The message list shows them again.
        Dim msgs = Click(UI.CMD_Drawing_ShowErrMsg)
        Assert.Contains("Topologie-Löcher gefunden", msgs)
        Dim shown = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Meldungen").ToList()
        Assert.NotEmpty(shown)
        For Each f In shown
            f.Close()
        Next
    End Sub

    <Fact>
    Public Sub Repair_ResendsAllGeometryToTheKernel()
        AreasDrawing(1001, "0 0 100 50", 1002, "100 0 200 50")
        Dim autoAnno = TORTERIO.OOC.My.Settings.GeomAdd_AutoSetAnno
        Dim outp = Click(UI.CMD_Drawing_CAD2KernelRepair)
        Assert.Contains("OOC-Objects transmitted to Kernel (finished): 2", outp)
        Assert.Contains("Korrektur/Optimierung abgeschlossen", outp)
        Assert.Equal(autoAnno, TORTERIO.OOC.My.Settings.GeomAdd_AutoSetAnno)
        Assert.Empty(DispRep())
        Assert.Equal({5000.0}, Gis(1001))
        Assert.Equal({5000.0}, Gis(1002))
        ' The kernel holds both again: regenerating draws them.
        Click(UI.CMD_DrawingDispRep_Create)
        Assert.NotEmpty(DispRep(1001))
        Assert.NotEmpty(DispRep(1002))
    End Sub

    <Fact>
    Public Sub Annotations_PlaceAndSelectByScale()
        AreasDrawing(1001, "0 0 100 50", 1002, "100 0 200 50")
        UI.TXT_AnnotationCreate_ScalesToShow.Text = "1000"
        Assert.Equal("1000", TORTERIO.OOC.My.Settings.OOCScalesToShowDefault)
        Assert.Contains("1 Annotation(s) an Kernel übergeben", Click(UI.CMD_DrawEdit_Annotate, "50,25"))
        Dim annos = ModelSpace(Of BlockReference)().Where(Function(b) HasApp(b, "ISHXOOC_GISAnno")).ToList()
        Assert.Single(annos)
        Assert.Equal(New Point3d(50, 25, 0), annos(0).Position)
        Assert.Contains(DispRep(1001), Function(e) TypeOf e Is DBText AndAlso CType(e, DBText).TextString = "W")
        ' A point outside every area annotates nothing.
        Assert.Contains("Kein Objekt zum Beschriften", Click(UI.CMD_DrawEdit_Annotate, "500,500"))
        ClearImplied()
        Click(UI.CMD_DrawEdit_AnnotationsSelect, "Keine")
        Assert.Contains(annos(0).Handle.ToString(), Implied())
        ' By scale: shown at 1:1000 (the scales given), not at 1:5000.
        ClearImplied()
        Click(UI.CMD_DrawEdit_AnnotationsSelect, "Numerisch", "1000")
        Assert.Contains(annos(0).Handle.ToString(), Implied())
        ClearImplied()
        Click(UI.CMD_DrawEdit_AnnotationsSelect, "Numerisch", "5000")
        Assert.DoesNotContain(annos(0).Handle.ToString(), Implied())
        ClearImplied()
    End Sub

    <Fact>
    Public Sub IslandAndDeDedication()
        AreasDrawing(1001, "0 0 100 50", 1002, "100 0 200 50")
        Dim hole = Pline("20,10", "40,10", "40,30", "20,30", "C")
        Dim outp = Click(UI.CMD_DrawEdit_Island, "30,20", hole, "")
        Assert.Equal({400.0}, Gis(1009))
        ' A point outside every area: the code says so and asks again.
        outp &= Click(UI.CMD_DrawEdit_Entwidmen, "500,500", "150,25", "")
        Assert.Contains("Kein Objekt für 'Insel/entwidmen'", outp)
        Assert.Equal({400.0, 5000.0}, Gis(1009))
        ' Both outlines drawn DASHED (from the host's acad.lin), without a message.
        Assert.DoesNotContain("GeomDraw", outp)
        Assert.Equal({"DASHED", "DASHED"}, DispRep(1009).OfType(Of Polyline).Select(Function(p) p.Linetype))
        Assert.Empty(Gis(1002))
    End Sub

    <Fact>
    Public Sub AreaBalanceBlocks_AreUpdated()
        AreasDrawing(1001, "0 0 100 50|0 100 100 120", 1002, "100 0 200 50")
        OOCSession.Run("OOCBilanzBloeckeCreate", "0,300", "*FLWI*")
        Dim blocks = ModelSpace(Of BlockReference)().Where(Function(b) b.Layer = "X_RA_FW_BILZ_B_LP$_____$Flaechenbilanz").ToList()
        Assert.Equal(4, blocks.Count)
        Click(UI.CMD_DrawEdit_AreaReport, String.Join(" ", blocks.Select(Function(b) b.Handle.ToString())), "")
        Dim summe = Function(ids As String) As String
                        Return Att(ModelSpace(Of BlockReference)().First(Function(x) Att(x, "OOCOBJIDS") = ids), "SUMME")
                    End Function
        Assert.Equal("7000,00m²", summe("1001"))
        Assert.Equal("5000,00m²", summe("1002"))
        Assert.Equal("0,00m²", summe("1003"))
        Assert.Equal("12000,00m²", summe(";1001;1002;1003"))
        ' A report line inserted by hand, its IDs typed with a blank after the semicolon: both still counted.
        Dim outp = OOCSession.Run("INSERT", "OOCReportSumLine01", "0,200", "", "", "1001; 1002", "", "", "")
        Click(UI.CMD_DrawEdit_AreaReport, Created(outp).Last(), "")
        Assert.Equal("12000,00m²", summe("1001; 1002"))
    End Sub

    <Fact>
    Public Sub DrawOrder_SortsDisplayByLevel()
        AreasDrawing(1001, "0 0 100 50", 1002, "100 0 200 50")
        Dim withTable = Function(mode As OpenMode, act As Func(Of Transaction, DrawOrderTable, List(Of Entity))) As List(Of Entity)
                            Using tr = Doc().Database.TransactionManager.StartTransaction()
                                Dim bt = CType(tr.GetObject(Doc().Database.BlockTableId, OpenMode.ForRead), BlockTable)
                                Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                                Dim res = act(tr, CType(tr.GetObject(ms.DrawOrderTableId, mode), DrawOrderTable))
                                tr.Commit()
                                Return res
                            End Using
                        End Function
        Dim ordered = Function() withTable(OpenMode.ForRead, Function(tr, dot) dot.GetFullDrawOrder(0).Cast(Of ObjectId)().Select(Function(i) CType(tr.GetObject(i, OpenMode.ForRead), Entity)).Where(Function(e) HasApp(e, "ISHXOOC_DispRep")).ToList())
        ' Fills brought on top by hand; the palette puts them back below the outlines (level 10 before 60).
        Dim fills = New ObjectIdCollection(DispRep().OfType(Of Hatch)().Select(Function(h) h.ObjectId).ToArray())
        withTable(OpenMode.ForWrite, Function(tr, dot)
                                         dot.MoveToTop(fills)
                                         Return Nothing
                                     End Function)
        Assert.IsType(Of Hatch)(ordered().Last())
        Click(UI.CMD_DrawEdit_DrawOrderRegen)
        Dim after = ordered()
        Assert.True(after.FindLastIndex(Function(e) TypeOf e Is Hatch) < after.FindIndex(Function(e) TypeOf e Is Polyline), String.Join(",", after.Select(Function(e) e.GetType().Name)))
    End Sub

    <Fact>
    Public Sub AttributeMove_OfAPointSymbol()
        OOCSession.NewDrawing()
        DispRepStandardOn()
        OkAttributes()
        Drop(3001, "Zuweisen CAD", "50,50", "")
        Dim sym = ModelSpace(Of BlockReference)().Single(Function(b) HasApp(b, "ISHXOOC_DispRep"))
        Dim attId As ObjectId
        For Each id As ObjectId In sym.AttributeCollection
            attId = id
            Exit For
        Next
        Dim start As Point3d
        Using tr = Doc().Database.TransactionManager.StartTransaction()
            start = CType(tr.GetObject(attId, OpenMode.ForRead), AttributeReference).Position
            tr.Commit()
        End Using
        Dim inv = Globalization.CultureInfo.InvariantCulture
        ' A pick on the symbol's line is no attribute: asked again; then the attribute, then its new position.
        Dim outp = Click(UI.CMD_DrawEdit_AttMove, "50,50", start.X.ToString(inv) & "," & start.Y.ToString(inv), (start.X + 5).ToString(inv) & "," & (start.Y + 3).ToString(inv))
        Assert.Contains("nicht zulässig", outp)
        Dim gis = ModelSpace(Of BlockReference)().Single(Function(b) HasApp(b, "ISHXOOC_GISGeom"))
        Dim gv = gis.XData.AsArray()
        Dim k = Array.FindIndex(gv, Function(t) t.TypeCode = 1001 AndAlso CStr(t.Value) = "ISHXOOC_GISGeom")
        Assert.Equal("5|3", CDbl(gv(k + 5).Value).ToString(inv) & "|" & CDbl(gv(k + 6).Value).ToString(inv))
    End Sub
End Class

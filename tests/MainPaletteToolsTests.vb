Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

''' <summary>Jobs of the main palette's tools (helper layer, helper geometry, line editing, info/selection at a point, attribute pane,
''' selection mode, panes) and the forms they open.</summary>
Public Class MainPaletteToolsTests

    ''' <summary>
    ''' Every access calls OOCSession.Start and shows the main tab before it returns the palette, so
    ''' any test can use UI first, without setting anything up.
    ''' </summary>
    Private Shared ReadOnly Property UI As UC_OOCMainUI
        Get
            OOCSession.Start()
            OOCSession.ShowTab(OOC_UiMain.OOCMainUI)
            Return OOC_UiMain.OOCMainUI
        End Get
    End Property

    ''' <summary>Clicks a palette button after typing ahead the answers of its prompts; returns the command-line output.</summary>
    Private Shared Function Click(btn As Button, ParamArray answers() As String) As String
        Return Act(Sub()
                       ' The three states are put into the failure message. A failed precondition
                       ' then shows which of palette, button or editor was not ready, instead of
                       ' the click going nowhere.
                       Assert.True(UI.Enabled AndAlso btn.Enabled AndAlso Doc().Editor.IsQuiescent, "palette enabled/button enabled/editor quiescent: " & UI.Enabled & "/" & btn.Enabled & "/" & Doc().Editor.IsQuiescent)
                       btn.PerformClick()
                   End Sub, answers)
    End Function

    Private Shared Function ByHandle(Of T As Entity)(h As String) As T
        ' Handles are compared as their hex strings, the same form the handles returned by the
        ' drawing helpers take. If no entity of type T has the handle, the result is Nothing.
        Return ModelSpace(Of T)().FirstOrDefault(Function(e) e.Handle.ToString() = h)
    End Function

    Private Shared Function TreeObject(id As Integer) As OOCObject
        ' The null-conditional gives Nothing when no tree node carries the id, so a wrong id fails
        ' later at the use of the object rather than here.
        Return CType(ObjectTreeNode(UI.TREE_OOCObjectStructure.Nodes, id)?.Tag, OOCObject)
    End Function

    ''' <summary>Drops the tree node of the object on the drawing with action "Zuweisen CAD" and picks the entity;
    ''' the attribute form is answered with OK after the action ran on it.</summary>
    Private Shared Function Assign(objectId As Integer, handle As String, Optional attAction As Action(Of F_OOCAttributes) = Nothing) As String
        ' The answer is registered before the drop because the attribute form opens during the
        ' drop. The optional action fills the grid first, and then OK confirms it.
        OOCSession.AnswerDialog(Of F_OOCAttributes)(Sub(f)
                                                        If attAction IsNot Nothing Then attAction(f)
                                                        f.UC_OOCAttributes.CMD_OK.PerformClick()
                                                    End Sub)
        Return Drop(objectId, handle)
    End Function

    ''' <summary>Drops the tree node of the object on the drawing with action "Zuweisen CAD" and picks the entity.</summary>
    Private Shared Function Drop(objectId As Integer, handle As String) As String
        Return DropTyping(objectId, handle)
    End Function

    ''' <summary>Drops the tree node of the object with action "Zuweisen CAD"; the answers are typed ahead for the prompts.</summary>
    Private Shared Function DropTyping(objectId As Integer, ParamArray answers() As String) As String
        ' The drop target reads the action from this combo box, so it must be set before OnDrop
        ' runs.
        UI.COMB_DrawEdit_ActionType.SelectedItem = "Zuweisen CAD"
        Return Act(Sub()
                       Dim data As New DataObject()
                       ' The payload is keyed by the OOCObject type, carrying the tree node's
                       ' object. The drop is sent straight to a new OOCDropTarget at client point
                       ' 10,10 with Copy effect, with no real drag involved.
                       data.SetData(GetType(OOCObject), TreeObject(objectId))
                       Call New OOCDropTarget().OnDrop(New DragEventArgs(data, 0, 10, 10, DragDropEffects.Copy, DragDropEffects.Copy))
                   End Sub, answers)
    End Function

    ''' <summary>Answers the next message box with the button of the result.</summary>
    Private Shared Sub AnswerMsgBox(result As DialogResult)
        OOCSession.AnswerDialog(Of Form)(Sub(f)
                                             ' The button whose DialogResult matches is clicked.
                                             ' If the box has no such button, the result is set on
                                             ' the form directly, which also closes it.
                                             Dim b = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.DialogResult = result)
                                             If b IsNot Nothing Then b.PerformClick() Else f.DialogResult = result
                                         End Sub)
    End Sub

    Private Shared Function Doc() As Autodesk.AutoCAD.ApplicationServices.Document
        Return Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
    End Function

    Private Shared Function Highlighted(e As Entity) As Boolean
        ' IsHighlighted is not public on Entity, so it is read through reflection.
        Return CBool(GetType(Entity).GetProperty("IsHighlighted", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(e))
    End Function

    Private Shared Function Verts(p As Polyline) As Point2d()
        ' The vertices come back in polyline order, so assertions on this array check direction as
        ' well as position.
        Return Enumerable.Range(0, p.NumberOfVertices).Select(Function(k) p.GetPoint2dAt(k)).ToArray()
    End Function

    <Fact>
    Public Sub HelperLayer_SetAndMoveObjectsTo_KeepsOOCObjects()
        OOCSession.NewDrawing()
        ' These two polylines are drawn before the helper layer is set, so they start on the layer
        ' that was current.
        Dim a = Pline("0,0", "10,0")
        Dim b = Pline("0,5", "10,5", "10,20")
        Assign(1001, Pline("20,0", "40,0", "40,20", "C"))
        ' Assign puts the GIS geometry of object 1001 on this layer. It must be the only entity
        ' there, so Single fails otherwise.
        Dim g = OnLayer("X_RA_FW_FLWI_G").Single()
        Click(UI.CMD_LayerTemp_Set)
        Assert.Equal("P_XX_XX_HELP", CStr(Autodesk.AutoCAD.ApplicationServices.Application.GetSystemVariable("CLAYER")))
        ' All three handles are picked in one answer. Only g carries OOC data, so the count of
        ' elements not moved is 1 and g stays on its layer.
        Dim out = Click(UI.CMD_LayerTemp_MoveObjectsTo, a & " " & b & " " & g)
        Assert.Contains("Elemente mit OOC-Informationen nicht verschoben: 1", out)
        Assert.Equal({a, b}, OnLayer("P_XX_XX_HELP"))
        Assert.Equal({g}, OnLayer("X_RA_FW_FLWI_G"))
    End Sub

    <Fact>
    Public Sub HelperLayer_HighlightAndErase_TouchOnlyTheHelperLayer()
        OOCSession.NewDrawing()
        ' a is drawn before CMD_LayerTemp_Set changes CLAYER, so it is the one entity outside the
        ' helper layer. c1 and c2 are created on the helper layer.
        Dim a = Pline("0,0", "10,0")
        Click(UI.CMD_LayerTemp_Set)
        Dim c1 = Pline("0,5", "10,5")
        Dim c2 = Pline("0,8", "10,8", "10,9")
        Click(UI.CMD_LayerTemp_ObjectsHighlight)
        Assert.True(Highlighted(ByHandle(Of Polyline)(c1)))
        Assert.True(Highlighted(ByHandle(Of Polyline)(c2)))
        Assert.False(Highlighted(ByHandle(Of Polyline)(a)))
        Click(UI.CMD_LayerTemp_ObjectsErase)
        ' After the erase, a is the only entity left in model space. This shows the erase did not
        ' reach beyond the helper layer.
        Assert.Equal({a}, ModelSpace(Of Entity)().Select(Function(e) e.Handle.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub Boundary_DrawsTheOutlineAroundTheInnerPointOnTheHelperLayer()
        OOCSession.NewDrawing()
        Pline("0,0", "100,0", "100,50", "0,50", "C")
        Pline("50,0", "50,50")
        ' The line at x=50 splits the 100×50 rectangle. The first point, 25,25, finds the left
        ' half. The second, 300,300, lies outside everything and gives the message. The empty
        ' answer ends the command.
        Dim out = Click(UI.CMD_GeomTemp_GPoly, "25,25", "300,300", "")
        Assert.Contains("Keine geschlossene Umgrenzung gefunden", out)
        Dim made = ModelSpace(Of Polyline)().Where(Function(p) p.Layer = "P_XX_XX_HELP").Single()
        Assert.True(made.Closed)
        ' The left half is 50×50 = 2500, and its extents reach up to 50,50, not to the rectangle's
        ' 100,50.
        Assert.Equal(2500, made.Area, 6)
        Assert.Equal(New Point3d(50, 50, 0), made.GeometricExtents.MaxPoint)
    End Sub

    <Fact>
    Public Sub TopologyClean_AnsweredYes_GivesClosedPolylinesOfTheFaces()
        OOCSession.NewDrawing()
        Dim a = Pline("0,0", "100,0", "100,50", "0,50", "C")
        ' The open polyline runs below the rectangle and closes against its bottom edge. That
        ' makes two faces: the rectangle itself, 100×50 = 5000, and the strip beneath, 100×40 =
        ' 4000.
        Dim b = Pline("0,0", "0,-40", "100,-40", "100,0")
        ' The message box is answered with Yes before the click, because the command asks during
        ' its run.
        AnswerMsgBox(DialogResult.Yes)
        Dim out = Click(UI.CMD_GeomTemp_TopoClean, a & " " & b)
        Assert.Contains("2 geschlossene Polylinien", out)
        Dim faces = ModelSpace(Of Polyline)().Where(Function(p) p.Layer = "P_XX_XX_CLN3").ToList()
        ' The areas are rounded and sorted, so the order in which faces were made does not matter.
        Assert.Equal({4000.0, 5000.0}, faces.Select(Function(p) Math.Round(p.Area, 6)).OrderBy(Function(x) x).ToArray())
        Assert.True(faces.All(Function(p) p.Closed))
        ' Only the CLN3 layer keeps results. The two intermediate layers must be empty afterwards.
        Assert.Empty(OnLayer("P_XX_XX_CLN1"))
        Assert.Empty(OnLayer("P_XX_XX_CLN2"))
    End Sub

    <Fact>
    Public Sub FollowLine_ChainsTheJoinedPieces_AndRefusesACircle()
        OOCSession.NewDrawing()
        ' Created turns the command's result into the new entity. The two LINE segments and the
        ' polyline meet end to end at 10,0 and 10,10.
        Dim first = Created(OOCSession.Run("LINE", "0,0", "10,0", "")).Single()
        OOCSession.Run("LINE", "10,0", "10,10", "")
        Pline("10,10", "0,10", "0,5")
        Dim circle = Created(OOCSession.Run("CIRCLE", "50,50", "3")).Single()
        ' The circle is offered first and refused with the message. The following pick of the
        ' first line starts the chain.
        Dim out = Click(UI.CMD_GeomTemp_FollowLine, circle, first)
        Assert.Contains("Nur Linien, Bögen und Polylinien", out)
        ' The chain joins 0,0→10,0, 10,0→10,10 and 10,10→0,10→0,5 into one open polyline. Shared
        ' points count once, giving 5 vertices.
        Dim chain = ModelSpace(Of Polyline)().Single(Function(p) p.NumberOfVertices = 5)
        Assert.False(chain.Closed)
        Assert.Equal({New Point2d(0, 0), New Point2d(10, 0), New Point2d(10, 10), New Point2d(0, 10), New Point2d(0, 5)}, Verts(chain))
    End Sub

    <Fact>
    Public Sub CenterLine_OfARectangle_RunsThroughItsMiddle_AndRefusesAnOpenLine()
        OOCSession.NewDrawing()
        Dim rect = Pline("0,0", "100,0", "100,50", "0,50", "C")
        Dim two = Pline("0,100", "50,100")
        ' An open two-point polyline is refused, so nothing may appear on the helper layer.
        Click(UI.CMD_GeomTemp_CenterLine, two)
        Assert.Empty(OnLayer("P_XX_XX_HELP"))
        ' The rectangle is 100 long and 50 high. With the start point 0,25, the centre line runs
        ' at y=25 from x=0 to x=100.
        Click(UI.CMD_GeomTemp_CenterLine, rect, "0,25")
        Dim cl = ByHandle(Of Polyline)(OnLayer("P_XX_XX_HELP").Single())
        Dim v = Verts(cl)
        Assert.False(cl.Closed)
        Assert.Equal(New Point2d(0, 25), v.First())
        Assert.Equal(New Point2d(100, 25), v.Last())
        Assert.True(v.All(Function(p) Math.Abs(p.Y - 25) < 0.000001))
    End Sub

    <Fact>
    Public Sub Buffer_AroundAPolyline_IsDrawnOnTheHelperLayer()
        OOCSession.NewDrawing()
        Dim line = Pline("200,0", "300,0", "300,100")
        Dim circle = Created(OOCSession.Run("CIRCLE", "0,0", "3")).Single()
        ' The circle is refused with "nicht zulässig". The polyline is then buffered with distance
        ' 5.
        Dim out = Click(UI.CMD_GeomTemp_BufferCreate, circle, line, "5")
        Assert.Contains("nicht zulässig", out)
        Dim buf = ByHandle(Of Polyline)(OnLayer("P_XX_XX_HELP").Single())
        Assert.True(buf.Closed)
        ' Two strips of 100 length and 10 width give 2000, less the 25 counted twice at the inner
        ' corner. The range leaves room for how the ends and the outer corner are rounded.
        Assert.InRange(buf.Area, 2060.0, 2078.6)
        Dim ext = buf.GeometricExtents
        ' The buffer reaches 5 beyond every end and side of the 200..300 by 0..100 path.
        Assert.Equal(195, ext.MinPoint.X, 3)
        Assert.Equal(-5, ext.MinPoint.Y, 3)
        Assert.Equal(305, ext.MaxPoint.X, 3)
        Assert.Equal(105, ext.MaxPoint.Y, 3)
        ' Enter takes the shown default: the distance given before
        Assert.Contains("Pufferabstand <5>", Click(UI.CMD_GeomTemp_BufferCreate, line, ""))
        Dim bufs = OnLayer("P_XX_XX_HELP")
        Assert.Equal(2, bufs.Length)
        ' The second buffer, made with the default distance, must match the first in area.
        Assert.Equal(buf.Area, ByHandle(Of Polyline)(bufs(1)).Area, 6)
    End Sub

    ''' <summary>An OOC line ("Mischwasserkanal") made from a new polyline; returns the handle of its GIS geometry.</summary>
    Private Shared Function OOCLine(ParamArray pts() As String) As String
        Assign(2001, Pline(pts))
        ' Last is used because earlier OOC lines of the same object also sit on X_KA_HALT_G.
        Return OnLayer("X_KA_HALT_G").Last()
    End Function

    <Fact>
    Public Sub VertexAdd_PutsThePointsIntoTheOOCLine_AndRefusesAPlainPolyline()
        OOCSession.NewDrawing()
        Dim plain = Pline("0,100", "50,100")
        Dim g = OOCLine("200,0", "300,0", "300,100")
        ' A polyline without OOC data is refused with the message.
        Dim out = Click(UI.CMD_GeomEdit_PLineVertexAdd, plain)
        Assert.Contains("Keine OOC-Linie/-Fläche gewählt", out)
        ' The point 250,1 falls on the first segment and 300,60 on the second. Each is inserted
        ' between its segment's ends, giving 5 vertices in path order.
        Click(UI.CMD_GeomEdit_PLineVertexAdd, g, "250,1", "300,60", "")
        Dim expected = {New Point2d(200, 0), New Point2d(250, 1), New Point2d(300, 0), New Point2d(300, 60), New Point2d(300, 100)}
        Assert.Equal(expected, Verts(ByHandle(Of Polyline)(OnLayer("X_KA_HALT_G").Single())))
        ' The kernel geometry of theme 800000001 must get the same 5 vertices as the drawing.
        Assert.Equal(5, KernelGeoms(800000001).Single().Vertizes.Count)
        ' An area of 4 vertices gets exactly one more.
        Assign(1001, Pline("0,200", "100,200", "100,250", "0,250", "C"))
        Dim a = OnLayer("X_RA_FW_FLWI_G").Last()
        ' A single point near the bottom edge of the 4-vertex closed area turns it into 5
        ' vertices.
        Click(UI.CMD_GeomEdit_PLineVertexAdd, a, "50,199", "")
        Assert.Equal(5, ByHandle(Of Polyline)(a).NumberOfVertices)
    End Sub

    <Fact>
    Public Sub Reverse_TurnsTheOOCLineAround()
        OOCSession.NewDrawing()
        Dim g = OOCLine("200,0", "300,0", "300,100")
        ' Reversing the line must change both the drawing and the kernel. The kernel's first
        ' vertex becomes the former end 300,100.
        Click(UI.CMD_GeomEdit_PLineReorder, g)
        Assert.Equal({New Point2d(300, 100), New Point2d(300, 0), New Point2d(200, 0)}, Verts(ByHandle(Of Polyline)(OnLayer("X_KA_HALT_G").Single())))
        Dim first = CType(KernelGeoms(800000001).Single().Vertizes(0), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)
        Assert.Equal(300.0, first.X)
        Assert.Equal(100.0, first.Y)
        ' A triangle area keeps its 3 vertices.
        Assign(1001, Pline("0,200", "100,200", "100,250", "C"))
        Dim a = OnLayer("X_RA_FW_FLWI_G").Last()
        Click(UI.CMD_GeomEdit_PLineReorder, a)
        ' For the closed triangle, the first vertex 0,200 stays in place and the other two swap.
        ' This reverses the direction of travel around the shape.
        Assert.Equal({New Point2d(0, 200), New Point2d(100, 250), New Point2d(100, 200)}, Verts(ByHandle(Of Polyline)(a)))
    End Sub

    <Fact>
    Public Sub Break_RemovesThePieceBetweenTheTwoPoints()
        OOCSession.NewDrawing()
        Dim g = OOCLine("200,0", "300,0", "300,100")
        ' The piece from 260,0 round the corner 300,0 to 300,50 is removed, which leaves two
        ' pieces.
        Click(UI.CMD_GeomEdit_PLineBreak, g, "260,0", "300,50", "")
        ' The pieces are ordered by their highest Y. The piece on y=0 comes first, and the piece
        ' reaching y=100 second.
        Dim pieces = OnLayer("X_KA_HALT_G").Select(Function(h) Verts(ByHandle(Of Polyline)(h))).OrderBy(Function(v) v.Max(Function(p) p.Y)).ToList()
        Assert.Equal({New Point2d(200, 0), New Point2d(260, 0)}, pieces(0).OrderBy(Function(p) p.X).ToArray())
        Assert.Equal({New Point2d(300, 50), New Point2d(300, 100)}, pieces(1).OrderBy(Function(p) p.Y).ToArray())
        ' The kernel must also hold two geometries after the break.
        Assert.Equal(2, KernelGeoms(800000001).Count)
    End Sub

    ''' <summary>Two overlapping OOC areas of two themes (Wohngebiet 1001, Wohnnutzung 4001) and an OOC line elsewhere.</summary>
    Private Shared Sub TwoThemesAtOnePoint()
        OOCSession.NewDrawing()
        ' The point 50,25 lies inside both areas. The line at y=0 from 200 to 300 lies outside
        ' both.
        Assign(1001, Pline("0,0", "100,0", "100,50", "0,50", "C"))
        Assign(4001, Pline("20,10", "80,10", "80,40", "20,40", "C"))
        OOCLine("200,0", "300,0")
    End Sub

    Private Shared Function ListRows(button As Button, ParamArray answers() As String) As String()
        Dim rows As String() = Nothing
        OOCSession.AnswerDialog(Of F_OOCObjectsList)(Sub(f)
                                                         ' The rows are read while the form is open. The
                                                         ' first three columns are joined with "|", and then
                                                         ' the form is closed so the command can return.
                                                         rows = CType(f.DataSource, DataTable).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Take(3))).ToArray()
                                                         f.Close()
                                                     End Sub)
        Click(button, answers)
        Return rows
    End Function

    <Fact>
    Public Sub InfoAtPoint_ListsTheObjectsThere_OrAllWithEnter()
        TwoThemesAtOnePoint()
        ' 500,500 is outside every object, so only the message appears.
        Dim out = Click(UI.CMD_OOCGeomInfoAtPoint, "500,500")
        Assert.Contains("Kein OOC-Objekt an angegebener Position vorhanden", out)
        Assert.Equal({"100|Flächenwidmung (Flächenthema)|1001", "400|Nutzung (Flächenthema)|4001"}, ListRows(UI.CMD_OOCGeomInfoAtPoint, "50,25"))
        ' An empty answer lists every OOC object in the drawing: the two areas and the line.
        Assert.Equal(3, ListRows(UI.CMD_OOCGeomInfoAtPoint, "").Length)
    End Sub

    <Fact>
    Public Sub SelectAtPoint_ListsSeveral_AndTheRowClickSelectsThatObject()
        TwoThemesAtOnePoint()
        Dim nutz = OnLayer("X_RA_NU_NUTZ_G").Single()
        OOCSession.AnswerDialog(Of F_OOCObjectsList)(Sub(f)
                                                         ' The row is found by its OOCHandle cell, so the
                                                         ' order of the list does not matter.
                                                         Dim row = f.DG_OOCObjects.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("OOCHandle").Value) = nutz)
                                                         Dim rect = f.DG_OOCObjects.GetRowDisplayRectangle(row.Index, False)
                                                         ' OnMouseClick is protected, so it is invoked
                                                         ' through reflection at the middle of the row. This
                                                         ' runs the grid's click handling as a real left
                                                         ' click would.
                                                         GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.DG_OOCObjects, {New MouseEventArgs(MouseButtons.Left, 1, rect.X + rect.Width \ 2, rect.Y + rect.Height \ 2, 0)})
                                                         f.Close()
                                                     End Sub)
        Click(UI.CMD_OOCGeomSelectAtPoint, "50,25")
        ' After the row click, the implied selection must hold only the Nutzung area.
        Assert.Equal({nutz}, Doc().Editor.SelectImplied().Value.GetObjectIds().Select(Function(id) id.Handle.ToString()).ToArray())
        ' 5,5 lies inside the Wohngebiet area only, since the Nutzung area starts at 20,10. So the
        ' selection must hold just that area.
        Click(UI.CMD_OOCGeomSelectAtPoint, "5,5")
        Assert.Equal(OnLayer("X_RA_FW_FLWI_G"), Doc().Editor.SelectImplied().Value.GetObjectIds().Select(Function(id) id.Handle.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub SelectionMode_CheckboxAndCommandC_SwitchBetweenCADAndOOC()
        ' The state is set first so the test does not depend on what earlier tests left. The
        ' checkbox text follows the mode.
        UI.CHK_DrawEdit_SelectType.Checked = False
        Assert.Equal("CAD", UI.CHK_DrawEdit_SelectType.Text)
        ' Each run of the command C flips SelectAsGIS and the checkbox text together.
        OOCSession.Run("C")
        Assert.True(UI.SelectAsGIS)
        Assert.Equal("OOC", UI.CHK_DrawEdit_SelectType.Text)
        OOCSession.Run("C")
        Assert.False(UI.SelectAsGIS)
        Assert.Equal("CAD", UI.CHK_DrawEdit_SelectType.Text)
    End Sub

    <Fact>
    Public Sub Panes_PropertiesAndHistory_AreSwitchedOffAndOn()
        ' Each button is clicked twice in total, so the panes end up visible again for later
        ' tests.
        UI.TSMain_PanelOnOff_Properties.PerformClick()
        Assert.False(UI.PAN_SelectedObjects.Visible)
        UI.TSMain_PanelOnOff_History.PerformClick()
        Assert.False(UI.LST_History.Visible)
        UI.TSMain_PanelOnOff_Properties.PerformClick()
        UI.TSMain_PanelOnOff_History.PerformClick()
        Assert.True(UI.PAN_SelectedObjects.Visible)
        Assert.True(UI.LST_History.Visible)
        ' The history pane dragged to 45 % keeps its stored share when the palette grows; the properties pane keeps 30 %.
        UI.ActiveControl = UI.TREE_OOCObjectStructure
        Dim sp = UI.SPLIT_PropertiesAndHistory
        ' Dragging the splitter to 45 % of the parent's height must store the share in the Tag as
        ' "SplitPercent:n".
        sp.SplitPosition = CInt(sp.Parent.Height * 0.45)
        Assert.Matches("^SplitPercent:\d+$", CStr(sp.Tag))
        Dim pct = Val(CStr(sp.Tag).Split(":"c)(1))
        UI.FindForm().Height += 200
        ' After the palette grows by 200, the history pane must again take the stored share of the
        ' new height. The tolerance is one list item height.
        Assert.InRange(sp.Parent.Height * pct / 100 - UI.LST_History.Height, 0, UI.LST_History.ItemHeight)
        Assert.Equal(CInt(sp.Parent.Height * 0.3), UI.PAN_SelectedObjects.Height)
        ' The height is set back so the next test sees the palette as it was.
        UI.FindForm().Height -= 200
    End Sub

    ''' <summary>The XData attribute values of an OOC entity ("Name:Value" of app ISHXOOC_Attributes).</summary>
    Private Shared Function Attributes(handle As String) As String()
        Dim rb = ByHandle(Of Entity)(handle).GetXDataForApplication("ISHXOOC_Attributes")
        ' The first typed value of an application's XData is the registered application name, so
        ' it is skipped. The rest are the "Name:Value" strings.
        Return rb.AsArray().Skip(1).Select(Function(tv) CStr(tv.Value)).ToArray()
    End Function

    ''' <summary>Runs the body and puts the object's attribute defaults back afterwards (an entry in the attribute form
    ''' becomes the object's default for the rest of the session).</summary>
    Private Shared Sub KeepingDefaults(objectId As Integer, body As Action)
        ' The defaults are read before the body runs. Restoring them in Finally means that a
        ' failing assertion does not leave entered values as defaults for later tests.
        Dim atts = TreeObject(objectId).OOCAttributeColl(False).Cast(Of OOCObjectAttribute)().ToList()
        Dim saved = atts.Select(Function(a) a("ValDefault")).ToList()
        Try
            body()
        Finally
            For k = 0 To atts.Count - 1
                atts(k)("ValDefault") = saved(k)
            Next
        End Try
    End Sub

    ''' <summary>Assigns object 2001 (Haltung) to the entity with HaltungNr "H1" and the DN entered in the attribute form.</summary>
    Private Shared Sub AssignH1(handle As String, dn As String)
        Assign(2001, handle, Sub(f)
                                 OOCSession.SetGridValue(f.UC_OOCAttributes.PG_Attributes, "HaltungNr", "H1")
                                 OOCSession.SetGridValue(f.UC_OOCAttributes.PG_Attributes, "DN", dn)
                             End Sub)
    End Sub

    <Fact>
    Public Sub AttributeForm_ValuesEnteredGoToTheNewObject_AndCancelAssignsNothing()
        OOCSession.NewDrawing()
        Dim a = Pline("0,0", "100,0")
        Dim b = Pline("0,10", "100,10")
        KeepingDefaults(2001, Sub()
                                  AssignH1(a, "400")
                                  ' Cancel is registered for the second drop. Entity b must then
                                  ' get no OOC geometry.
                                  OOCSession.AnswerDialog(Of F_OOCAttributes)(Sub(f) f.UC_OOCAttributes.CMD_Cancel.PerformClick())
                                  DropTyping(2001, b)
                              End Sub)
        Dim g = OnLayer("X_KA_HALT_G").Single()
        ' Material comes from the object's default, since the form only set HaltungNr and DN.
        Assert.Equal({"OOCObjectID:2001", "HaltungNr:H1", "DN:400", "Material:Beton"}, Attributes(g))
        Dim katts = KernelGeoms(800000001).Single().Attributes
        ' The kernel stores the same value under the key TORTERIOKey_HaltungNr.
        Assert.Equal("H1", CStr(CType(katts("TORTERIOKey_HaltungNr"), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value))
    End Sub

    <Fact>
    Public Sub AttributeForm_SelObj_CopiesTheValuesOfTheObjectShown()
        OOCSession.NewDrawing()
        Dim a = Pline("0,0", "100,0")
        Dim b = Pline("0,10", "100,10")
        KeepingDefaults(2001, Sub()
                                  AssignH1(a, "500")
                                  OOCSession.AnswerDialog(Of F_OOCAttributes)(Sub(f)
                                                                                  ' DN is changed to 200 first. The copy button then
                                                                                  ' overwrites it with the values of the existing
                                                                                  ' object.
                                                                                  OOCSession.SetGridValue(f.UC_OOCAttributes.PG_Attributes, "DN", "200")
                                                                                  f.UC_OOCAttributes.CMD_getDataFromExistingObject.PerformClick()
                                                                                  f.UC_OOCAttributes.CMD_OK.PerformClick()
                                                                              End Sub)
                                  ' 50,0 answers the prompt of the copy button and picks a point
                                  ' on a. b is then the entity picked for the drop.
                                  DropTyping(2001, "50,0", b)
                              End Sub)
        Dim second = OnLayer("X_KA_HALT_G").Last()
        ' DN is 500, taken from a, not the 200 typed before the copy.
        Assert.Equal({"OOCObjectID:2001", "HaltungNr:H1", "DN:500", "Material:Beton"}, Attributes(second))
    End Sub

    <Fact>
    Public Sub MultipleObjects_ReorderedSubObjectsAreStoredWithTheObject()
        OOCSession.NewDrawing()
        Dim a = Pline("0,0", "100,0", "100,50", "0,50", "C")
        Dim before As String() = Nothing
        OOCSession.AnswerDialog(Of F_OOCMultipleObjects)(Sub(f)
                                                             before = f.LST_OOCSubObjects.Items.Cast(Of ListViewItem).Select(Function(x) x.Text).ToArray()
                                                             ' Moving the first entry down turns the order
                                                             ' Wohngebiet, Grünland into Grünland, Wohngebiet.
                                                             f.LST_OOCSubObjects.Items(0).Selected = True
                                                             f.CMD_SubObject_MoveDown.PerformClick()
                                                             f.CMD_OK.PerformClick()
                                                         End Sub)
        Drop(1003, a)
        Assert.Equal({"Wohngebiet", "Grünland"}, before)
        ' Only the plain sub-object entries are kept: those that start with OOCSubObj, end with
        ' ":" and split into exactly two parts at "||||".
        Dim subs = Attributes(OnLayer("X_RA_FW_FLWI_G").Single()).Where(Function(x) x.StartsWith("OOCSubObj") AndAlso x.EndsWith(":") AndAlso x.Split({"||||"}, StringSplitOptions.None).Length = 2).ToArray()
        ' The stored order follows the list: 1002 (Grünland) first, then 1001 (Wohngebiet).
        Assert.Equal({"OOCSubObj||||1002:", "OOCSubObj||||1001:"}, subs)
        ' Reading the composed entity leaves the configuration as read: the next drop offers the configured sub-objects.
        OOCSession.AnswerDialog(Of F_OOCMultipleObjects)(Sub(f)
                                                             before = f.LST_OOCSubObjects.Items.Cast(Of ListViewItem).Select(Function(x) x.Text).ToArray()
                                                             f.CMD_OK.PerformClick()
                                                         End Sub)
        Drop(1003, Pline("0,100", "100,100", "100,150", "0,150", "C"))
        ' The second dialog shows the configured order again, not the order saved on the first
        ' entity.
        Assert.Equal({"Wohngebiet", "Grünland"}, before)
    End Sub

    <Fact>
    Public Sub AttributePane_EditedValueGoesToTheSelectedObjectAndTheKernel()
        OOCSession.NewDrawing()
        OOCLine("0,0", "100,0")
        OOCLine("0,10", "100,10")
        Dim g = OnLayer("X_KA_HALT_G")
        ' Only the first line is selected, so the pane must show exactly one geometry.
        OOCSession.Run("SELECT", g(0), "")
        Assert.Equal(1, UI.UC_OOCAttributes.OOCGeomInfoColl.GetLength(0))
        OOCSession.SetGridValue(UI.UC_OOCAttributes.PG_Attributes, "HaltungNr", "H7")
        Assert.Contains("HaltungNr:H7", Attributes(g(0)))
        ' The unselected line keeps an empty HaltungNr.
        Assert.Contains("HaltungNr:", Attributes(g(1)))
        ' The kernel geometry is matched to the handle by writing its ExternalID in hex.
        Dim k = KernelGeoms(800000001).Single(Function(o) Hex(o.ExternalID) = g(0))
        Assert.Equal("H7", CStr(CType(k.Attributes("TORTERIOKey_HaltungNr"), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value))
    End Sub

    <Fact>
    Public Sub AttributesFilter_GripsOnlyTheObjectsWithTheValue()
        OOCSession.NewDrawing()
        Dim a = Pline("0,0", "100,0")
        Dim b = Pline("0,10", "100,10")
        Dim c = Pline("0,20", "100,20")
        KeepingDefaults(2001, Sub()
                                  Assign(2001, a, Sub(f) OOCSession.SetGridValue(f.UC_OOCAttributes.PG_Attributes, "DN", "400"))
                                  Assign(2001, b, Sub(f) OOCSession.SetGridValue(f.UC_OOCAttributes.PG_Attributes, "DN", "300"))
                                  Assign(2001, c, Sub(f) OOCSession.SetGridValue(f.UC_OOCAttributes.PG_Attributes, "DN", "400"))
                              End Sub)
        Dim g = OnLayer("X_KA_HALT_G")
        ' These shared fields name the theme and object that the filtered grip works on, so they
        ' are set before the menu item is clicked.
        OOCDocCommands.OOCGeom_Grip_OOCThemeID = 800000001
        OOCDocCommands.OOCGeom_Grip_OOCObjectID = 2001
        Dim names As String() = Nothing
        OOCSession.AnswerDialog(Of F_OOCAttributesFilter)(Sub(f)
                                                              names = f.DGV_Properties.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("PropName").Value)).ToArray()
                                                              ' The row's bound item is reached late-bound through
                                                              ' Object, so PropEval and PropValStart are set
                                                              ' without naming its type.
                                                              Dim dn As Object = f.DGV_Properties.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("PropName").Value) = "DN").DataBoundItem
                                                              dn.PropEval = True
                                                              dn.PropValStart = "400"
                                                              f.CMD_OK.PerformClick()
                                                          End Sub)
        UI.MenPop_GeomGrip_byTypeFiltered.PerformClick()
        Assert.True(UI.Enabled)
        Assert.Contains("DN", names)
        ' Only the entities with DN 400, a and c, are selected. The handles are sorted on both
        ' sides.
        Assert.Equal({g(0), g(2)}, Doc().Editor.SelectImplied().Value.GetObjectIds().Select(Function(id) id.Handle.ToString()).OrderBy(Function(h) h).ToArray())
        ' The option reading "ignorieren" finds "Beton" for "beton".
        OOCSession.AnswerDialog(Of F_OOCAttributesFilter)(Sub(f)
                                                              ' The radio button is found by its text, which holds
                                                              ' "ignorieren", in the case-sensitivity panel.
                                                              f.PAN_GrossKleinSchreibung.Controls.OfType(Of RadioButton).Single(Function(o) o.Text.Contains("ignorieren")).Checked = True
                                                              Dim mat As Object = f.DGV_Properties.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells("PropName").Value) = "Material").DataBoundItem
                                                              mat.PropEval = True
                                                              mat.PropValStart = "beton"
                                                              f.CMD_OK.PerformClick()
                                                          End Sub)
        UI.MenPop_GeomGrip_byTypeFiltered.PerformClick()
        ' All three lines carry the default Material "Beton". With case ignored, "beton" matches
        ' each of them.
        Assert.Equal(g.OrderBy(Function(h) h).ToArray(), Doc().Editor.SelectImplied().Value.GetObjectIds().Select(Function(id) id.Handle.ToString()).OrderBy(Function(h) h).ToArray())
    End Sub
    <Fact>
    Public Sub ThemePopup_ChoosesTheThemeForTheIsland()
        TwoThemesAtOnePoint()
        ' The hole spans 40..60 by 20..30, so it lies inside both areas, and its area is 20×10 =
        ' 200.
        Dim hole = Pline("40,20", "60,20", "60,30", "40,30", "C")
        Dim offered As String() = Nothing
        OOCSession.AnswerDialog(Of F_ThemePopup)(Sub(f)
                                                     offered = f.DGV_Themes.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
                                                     Dim row = f.DGV_Themes.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "GV_OOE_NUTZ_Nutzung")
                                                     ' OnCellClick is protected, so it is invoked through
                                                     ' reflection on the first cell of the Nutzung row.
                                                     GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.DGV_Themes, {New DataGridViewCellEventArgs(0, row.Index)})
                                                 End Sub)
        ' 50,25 picks the spot inside both themes, which makes the popup offer both. The hole is
        ' picked next, and the two empty answers end the prompts.
        Click(UI.CMD_DrawEdit_Island, "50,25", hole, "", "")
        Assert.Equal({"GV_OOE_FLWI_Widmung", "GV_OOE_NUTZ_Nutzung"}, offered.OrderBy(Function(x) x).ToArray())
        ' The island is the only polyline on the Nutzung layer with area 200.
        Dim island = OnLayer("X_RA_NU_NUTZ_G").Select(Function(h) ByHandle(Of Polyline)(h)).Single(Function(p) Math.Abs(p.Area - 200) < 0.000001)
        Assert.Contains("OOCObjectID:4009", Attributes(island.Handle.ToString()))
        Assert.True(UI.Enabled)
    End Sub
End Class

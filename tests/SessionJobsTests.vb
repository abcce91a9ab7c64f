Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Document = Autodesk.AutoCAD.ApplicationServices.Document
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.OOC.OOCAcad

''' <summary>
''' Start, load and session jobs, document events and the drawing-settings palette through the host's command line and
''' the real palettes, behind the licence check (OOCSession).
''' </summary>
Public Class SessionJobsTests
    Implements IDisposable

    ''' <summary>Leaves the shared session as found: the main tab in front, the hidden theme panel hidden again.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If OOC_UiMain.OOCMainUI IsNot Nothing AndAlso TypeOf OOC_UiMain.OOCMainUI.Parent Is TabPage Then ShowTab(OOC_UiMain.OOCMainUI)
        If OOC_UiMain.OOCDrawingProperties IsNot Nothing Then OOC_UiMain.OOCDrawingProperties.PAN_DrawingThemes.Visible = False
    End Sub

#Region "helpers"
    ''' <summary>The user clicks the palette tab holding the control.</summary>
    Private Shared Sub ShowTab(c As Control)
        Dim page = CType(c.Parent, TabPage)
        CType(page.Parent, TabControl).SelectedTab = page
        Application.DoEvents()
    End Sub

    Private Shared Function Kcd() As OOCKernelConnDoc
        Return OOC_UiMain.KernelConnApp.KernelConnDocActive
    End Function

    ''' <summary>Model-space entities: handle (hex), layer, XData application names.</summary>
    Private Class Ent
        Public Handle As String
        Public Layer As String
        Public Apps As New List(Of String)
        Public Obj As Entity
    End Class

    Private Shared Function Ents(doc As Document) As List(Of Ent)
        Dim res As New List(Of Ent)
        Dim db = doc.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            For Each id As ObjectId In ms
                Dim e = CType(tr.GetObject(id, OpenMode.ForRead), Entity)
                If e.IsErased Then Continue For
                Dim x As New Ent With {.Handle = id.Handle.ToString(), .Layer = e.Layer, .Obj = e}
                If e.XData IsNot Nothing Then
                    For Each tv As TypedValue In e.XData.AsArray()
                        If tv.TypeCode = 1001 Then x.Apps.Add(CStr(tv.Value))
                    Next
                End If
                res.Add(x)
            Next
            tr.Commit()
        End Using
        Return res
    End Function

    Private Shared Function GisHandles(doc As Document) As List(Of String)
        Return Ents(doc).Where(Function(e) e.Apps.Contains("ISHXOOC_GISGeom") AndAlso e.Layer = "X_RA_FW_FLWI_G").Select(Function(e) e.Handle).ToList()
    End Function

    ''' <summary>Sets the "Aktiviert" column of the named display representations in the drawing-settings grid and clicks SICHERN.</summary>
    Private Shared Sub DispRepsActivate(ParamArray names() As String)
        Dim dp = OOC_UiMain.OOCDrawingProperties
        ShowTab(dp)
        For Each r As DataGridViewRow In dp.DGV_DrawingDispRep.Rows
            Dim it = CType(r.DataBoundItem, LstItemDispRep)
            r.Cells("DGV_DrawingDispRep_Active").Value = If(names.Contains(it.Name), 1, 0)
        Next
        dp.CMD_DrawingDispRep_Save.PerformClick()
    End Sub

    ''' <summary>
    ''' A new drawing with two closed polylines on the layer of theme 100 (Flächenwidmung), made OOC objects through the
    ''' drawing-settings palette (select the theme row, "CAD → GIS", select the polylines).
    ''' </summary>
    Private Shared Function NewDrawingWithAreas(ParamArray dispReps() As String) As Document
        Dim doc = OOCSession.NewDrawing()
        DispRepsActivate(If(dispReps.Length > 0, dispReps, {"Standard"}))
        OOCSession.Run("LAYER", "X_RA_FW_FLWI_G", "PLINE", "0,0", "100,0", "100,100", "0,100", "C", "PLINE", "200,0", "300,0", "300,100", "C")
        Dim dp = OOC_UiMain.OOCDrawingProperties
        ShowTab(dp)
        dp.PAN_DrawingThemes.Visible = True
        Dim row = dp.DGV_DrawingThemes.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, LstItemTheme).ID = "100")
        ClickCell(dp.DGV_DrawingThemes, row)
        TypeAhead("ALL")
        dp.CMD_DrawingThemes_CADtoGIS.PerformClick()
        Return doc
    End Function

    ''' <summary>The user picks the entry from the cell's drop-down and leaves the cell (the grid ends the edit).</summary>
    Private Shared Sub PickInCombo(g As DataGridView, cell As DataGridViewCell, text As String)
        g.CurrentCell = cell
        g.BeginEdit(False)
        Dim cb = CType(g.EditingControl, ComboBox)
        cb.SelectedIndex = cb.FindStringExact(text)
        g.EndEdit()
    End Sub

    ''' <summary>The user clicks the first cell of the row.</summary>
    Private Shared Sub ClickCell(g As DataGridView, row As DataGridViewRow)
        g.CurrentCell = row.Cells(0)
        GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(g, {New DataGridViewCellEventArgs(0, row.Index)})
    End Sub

    ''' <summary>Sets a value in a PropertyGrid as the user does in its text box (the grid converts it and raises PropertyValueChanged).</summary>
    Private Shared Sub GridSet(pg As PropertyGrid, label As String, text As String)
        For i = 1 To 100
            If pg.SelectedGridItem IsNot Nothing Then Exit For
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
        Dim root As GridItem = pg.SelectedGridItem
        Do While root.Parent IsNot Nothing
            root = root.Parent
        Loop
        Dim item = FindItem(root, label)
        Dim err As String = Nothing
        Dim args() As Object = {text, err}
        item.GetType().GetMethod("SetValue", BindingFlags.Public Or BindingFlags.Instance).Invoke(item, args)
    End Sub

    Private Shared Function FindItem(gi As GridItem, label As String) As GridItem
        If gi.Label = label AndAlso gi.PropertyDescriptor IsNot Nothing Then Return gi
        For Each c As GridItem In gi.GridItems
            Dim f = FindItem(c, label)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>Answers the next message box with OK and keeps its text.</summary>
    Private Shared Function AnswerMsgBox() As Func(Of String)
        Dim text As String = Nothing
        OOCSession.AnswerDialog(Of Form)(Sub(f)
                                             Dim fi = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                             text = f.Text & ": " & If(fi IsNot Nothing, CStr(fi.GetValue(f)), String.Join(" ", AllTexts(f)))
                                             f.DialogResult = DialogResult.OK
                                             f.Close()
                                         End Sub)
        Return Function() text
    End Function

    Private Shared Iterator Function AllTexts(c As Control) As IEnumerable(Of String)
        Yield c.Text
        For Each ch As Control In c.Controls
            For Each t In AllTexts(ch)
                Yield t
            Next
        Next
    End Function

    ''' <summary>The steps Initialize runs after the licence check (as OOCSession.Start does), to bring the session back.</summary>
    Private Shared Sub InitializeAgain()
        Assert.True(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcConnect())
        OOCSession.InitializeValues()
    End Sub

    ''' <summary>The theme IDs of the OOC objects shown in the main palette's object tree.</summary>
    Private Shared Function TreeThemeIDs() As List(Of Integer)
        Dim res As New List(Of Integer)
        Dim walk As Action(Of TreeNodeCollection) = Nothing
        walk = Sub(nodes)
                   For Each n As TreeNode In nodes
                       Dim o = TryCast(n.Tag, TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
                       If o IsNot Nothing AndAlso o.OOCTheme IsNot Nothing Then res.Add(o.OOCTheme.ID)
                       walk(n.Nodes)
                   Next
               End Sub
        walk(OOC_UiMain.OOCMainUI.TREE_OOCObjectStructure.Nodes)
        Return res
    End Function

    Private Shared Function Palette() As Autodesk.AutoCAD.Windows.PaletteSet
        Return CType(GetType(OOC_UiMain).GetField("pOOCPalette", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Autodesk.AutoCAD.Windows.PaletteSet)
    End Function

    Private Shared Function SelectedTab(p As Autodesk.AutoCAD.Windows.PaletteSet) As String
        Return p.Controls.OfType(Of TabControl)().First().SelectedTab.Text
    End Function
#End Region

#Region "A start / load / session"
    ''' <summary>Support path added; the config DB picked from the profile name among two candidates; a profile matching none falls back with a message.</summary>
    <Fact>
    Public Sub Start_SupportPathAndConfigDbFromProfile()
        OOCSession.Start()
        Dim app = CType(Autodesk.AutoCAD.ApplicationServices.Core.Application.AcadApplication, Autodesk.AutoCAD.Interop.AcadApplication)
        Assert.Contains(Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "AcadSupport").ToUpper(), app.Preferences.Files.SupportPath.Replace("/", "\").ToUpper().Replace("\", Path.DirectorySeparatorChar))
        Dim dbDir = Path.Combine(OOCSession.AppsPath, "TORTERIOOoC", "ConfigDB")
        Dim second = Path.Combine(dbDir, "OOC_Config_NETZ.sqlite")
        File.Copy(Path.Combine(dbDir, "OOC_Config_RpOOE.sqlite"), second, True)
        Dim saved = TORTERIO.OOC.My.Settings.OOCConfigDatabaseName
        Dim fProfile = GetType(OOC_UiMain).GetField("pAcadProfileName", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim savedProfile = fProfile.GetValue(Nothing)
        Try
            fProfile.SetValue(Nothing, "PLAN_OOC_CONFIG_NETZ.SQLITE")
            OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
            Assert.Equal("OOC_Config_NETZ.sqlite", Path.GetFileName(TORTERIO.OOC.My.Settings.OOCConfigDatabaseName))
            fProfile.SetValue(Nothing, "PLAN_OOC_CONFIG_RPOOE")
            OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
            Assert.Equal("OOC_Config_RpOOE.sqlite", Path.GetFileName(TORTERIO.OOC.My.Settings.OOCConfigDatabaseName))
            ' a profile naming no database keeps the configured one
            fProfile.SetValue(Nothing, "WASSER")
            OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
            Assert.Equal("OOC_Config_RpOOE.sqlite", Path.GetFileName(TORTERIO.OOC.My.Settings.OOCConfigDatabaseName))
            Dim msg = AnswerMsgBox()
            ' a configured database that is gone from a folder holding no other: nothing to fall back to, the setting is kept
            Dim lone = Path.Combine(OOCSession.AppsPath, "OhneConfigDB", "OOC_Config_Alt.sqlite")
            Directory.CreateDirectory(Path.GetDirectoryName(lone))
            TORTERIO.OOC.My.Settings.OOCConfigDatabaseName = lone
            OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
            Assert.Equal(lone, TORTERIO.OOC.My.Settings.OOCConfigDatabaseName)
            ' a configured database that is gone: message, and the first config database of the folder is taken
            TORTERIO.OOC.My.Settings.OOCConfigDatabaseName = Path.Combine(dbDir, "OOC_Config_Alt.sqlite")
            OOC_UiMain.OOCInitialize.InitializeValues_getConfigNameFromProfile()
            Assert.Contains("Fehler bei Datenbankauswahl", msg())
            Assert.Contains("OOC_Config_Alt.sqlite", msg())
            Assert.True(File.Exists(TORTERIO.OOC.My.Settings.OOCConfigDatabaseName))
            Assert.DoesNotContain("Meta", Path.GetFileName(TORTERIO.OOC.My.Settings.OOCConfigDatabaseName))
        Finally
            fProfile.SetValue(Nothing, savedProfile)
            TORTERIO.OOC.My.Settings.OOCConfigDatabaseName = saved
            File.Delete(second)
        End Try
    End Sub

    ''' <summary>OOCLoad shows the closed palette again on its first tab and keeps the configuration (connections unchanged).</summary>
    <Fact>
    Public Sub OOCLoad_ShowsThePaletteAgain()
        OOCSession.Start()
        Dim pal = Palette()
        Dim config = OOC_UiMain.OOCConfigData
        ShowTab(OOC_UiMain.OOCDrawingProperties)
        pal.Visible = False
        OOCSession.Run("OOCLoad")
        Assert.True(pal.Visible)
        Assert.Equal(OOC_UiMain.PalName_OOCMainUI, SelectedTab(pal))
        Assert.Same(config, OOC_UiMain.OOCConfigData)
        Assert.Contains("Unknown command", OOCSession.Run("OOCLaod"))
    End Sub

    ''' <summary>OOCUnLoad releases palette, configuration and kernels; OOCLoad then only reports; starting again brings all back.</summary>
    <Fact>
    Public Sub OOCUnLoad_ReleasesAll_AndTheStartBringsItBack()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas()
        Dim oldKcd = Kcd()
        Assert.Equal(2, KernelGeoms(100, oldKcd).Count)
        Dim pal = Palette()
        OOCSession.Run("OOCUnLoad")
        Assert.Null(OOC_UiMain.OOCMainUI)
        Assert.Null(OOC_UiMain.OOCConfigData)
        Assert.Null(OOC_UiMain.KernelConnApp)
        Assert.True(pal.IsDisposed)
        Assert.Null(oldKcd.OOCKernel)
        Dim lastMsg = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        OOCSession.Run("OOCLoad")
        Dim outLen = AcadHost.HostSession.Current.Output.Length
        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(lastMsg, , , True)
        Assert.Contains("UserInterface not initialized", AcadHost.HostSession.Current.Output.ToString(outLen, AcadHost.HostSession.Current.Output.Length - outLen))
        ' a drawing opened meanwhile is no concern of the unloaded plug-in
        OOCSession.Run("NEW", "CLOSE")
        InitializeAgain()
        Assert.True(Palette().Visible)
        Assert.True(OOC_UiMain.OOCMainUI.TREE_OOCObjectStructure.Nodes.Count > 0)
        Assert.Equal(2, KernelGeoms(100, Kcd()).Count)
        Assert.Same(Kcd(), OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc)
        Dim count = OOC_UiMain.KernelConnApp.KernelConnDocColl.Count
        OOCSession.NewDrawing()
        Assert.Equal(count + 1, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
    End Sub

    ''' <summary>OOCUnDock makes a docked palette float.</summary>
    <Fact>
    Public Sub OOCUnDock_FloatsThePalette()
        OOCSession.Start()
        Dim pal = Palette()
        pal.Dock = Autodesk.AutoCAD.Windows.DockSides.Right
        Assert.Equal(Autodesk.AutoCAD.Windows.DockSides.Right, pal.Dock)
        OOCSession.Run("OOCUnDock")
        Assert.Equal(Autodesk.AutoCAD.Windows.DockSides.None, pal.Dock)
        OOCSession.Run("OOCUnDock")
        Assert.Equal(Autodesk.AutoCAD.Windows.DockSides.None, pal.Dock)
    End Sub

    ''' <summary>OOCConfigReinit_doNotUse reads the configuration again and rebuilds the kernel of every open drawing.</summary>
    <Fact>
    Public Sub ConfigReinit_RebuildsConfigAndKernels()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas()
        Dim config = OOC_UiMain.OOCConfigData
        Dim oldKcd = Kcd()
        Dim drawings = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Count
        OOCSession.Run("OOCConfigReinit_doNotUse")
        Assert.NotSame(config, OOC_UiMain.OOCConfigData)
        Assert.NotSame(oldKcd, Kcd())
        Assert.Equal(drawings, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        Assert.Equal(2, KernelGeoms(100, Kcd()).Count)
        Assert.True(OOC_UiMain.OOCMainUI.TREE_OOCObjectStructure.Nodes.Count > 0)
        ' after OOCUnLoad it ends in its own message
        OOCSession.Run("OOCUnLoad")
        Assert.Contains("Fehler bei Einlesen der DatenbankConfig.", OOCSession.Run("OOCConfigReinit_doNotUse"))
        InitializeAgain()
    End Sub
#End Region

#Region "H document / database / kernel events"
    ''' <summary>A saved drawing with OOC geometry, opened: its kernel holds the geometry and it is bound to the palette; closing it releases its kernel.</summary>
    <Fact>
    Public Sub OpenedDrawing_KernelHoldsItsGeometry_ClosingReleasesIt()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas()
        Dim file = Path.Combine(OOCSession.AppsPath, "h1_areas.dwg")
        OOCSession.Run("SAVEAS", file, "CLOSE")
        Dim before = OOC_UiMain.KernelConnApp.KernelConnDocColl.Count
        Dim outp = OOCSession.Run("OPEN", Path.Combine(OOCSession.AppsPath, "h1_missing.dwg"))
        Assert.Contains("eFileNotFound", outp)
        Assert.Equal(before, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        outp = OOCSession.Run("OPEN", file)
        Assert.Contains("Opened", outp)
        Dim opened = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Assert.Equal(before + 1, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        Dim k = Kcd()
        Assert.Equal(GisHandles(opened).OrderBy(Function(h) h), KernelGeoms(100, k).Select(Function(g) Hex(g.ExternalID)).OrderBy(Function(h) h))
        Assert.Equal(2, KernelGeoms(100, k).Count)
        Assert.Same(k, OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc)
        Assert.Same(k, OOC_UiMain.OOCMainUI.OOCKernelConnDoc)
        OOCSession.Run("CLOSE")
        Assert.Equal(before, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        Assert.Null(k.OOCKernel)
        Assert.NotSame(k, OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc)
        ' An edited copy whose first GIS polyline is no longer closed: that area is refused, the other loads.
        Dim lines = IO.File.ReadAllLines(file)
        Dim ix = Array.FindIndex(lines, Function(l) l.StartsWith("Polyline ") AndAlso l.Contains("ISHXOOC_GISGeom") AndAlso l.Contains("_layer=sX_RA_FW_FLWI_G "))
        lines(ix) = lines(ix).Replace("_closed=b1", "_closed=b0")
        Dim edited = Path.Combine(OOCSession.AppsPath, "h1_open_area.dwg")
        IO.File.WriteAllLines(edited, lines)
        Assert.Contains("Polygon nicht geschlossen", OOCSession.Run("OPEN", edited))
        Assert.Equal(before + 1, OOC_UiMain.KernelConnApp.KernelConnDocColl.Count)
        Assert.Single(KernelGeoms(100, Kcd()))
        Assert.Same(Kcd(), OOC_UiMain.OOCMainUI.OOCKernelConnDoc)
        OOCSession.Run("CLOSE")
    End Sub

    ''' <summary>Switching the current drawing binds the palettes to that drawing's kernel.</summary>
    <Fact>
    Public Sub ActivatedDrawing_BindsThePalettes()
        OOCSession.Start()
        Dim first = NewDrawingWithAreas()
        Dim k1 = Kcd()
        Dim second = OOCSession.NewDrawing()
        Dim k2 = Kcd()
        Assert.NotSame(k1, k2)
        Assert.Same(k2, OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = first
        Assert.Same(k1, Kcd())
        Assert.Same(k1, OOC_UiMain.OOCDrawingProperties.OOCKernelConnDoc)
        Assert.Same(k1, OOC_UiMain.OOCMainUI.OOCKernelConnDoc)
    End Sub

    ''' <summary>MOVE of an OOC area sends the moved geometry to the kernel when the command ends; a plain line moved alongside changes nothing.</summary>
    <Fact>
    Public Sub MovedArea_ReachesTheKernelAtCommandEnd()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas()
        Dim h = GisHandles(doc)(0)
        Dim k = Kcd()
        OOCSession.Run("LAYER", "0", "LINE", "500,500", "600,500")
        Dim lineH = Ents(doc).Last().Handle
        Assert.Contains("2 moved.", OOCSession.Run("MOVE", h & " " & lineH, "", "0,0", "10,5"))
        Dim g = KernelGeoms(100, k).First(Function(x) Hex(x.ExternalID) = h)
        Dim xs = g.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR).Select(Function(p) p.X).ToList()
        Dim ys = g.Vertizes.Cast(Of TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR).Select(Function(p) p.Y).ToList()
        Assert.Equal(10.0, xs.Min(), 6)
        Assert.Equal(5.0, ys.Min(), 6)
        Assert.Equal(2, KernelGeoms(100, k).Count)
        ' The rebuilt GIS polyline keeps its 4 vertices (no repeated closing vertex), also after a further move.
        Assert.Equal(4, CType(Ents(doc).First(Function(e) e.Handle = h).Obj, Polyline).NumberOfVertices)
        OOCSession.Run("MOVE", h, "", "0,0", "15,-7")
        Assert.Equal(4, CType(Ents(doc).First(Function(e) e.Handle = h).Obj, Polyline).NumberOfVertices)
    End Sub

    ''' <summary>COPY of an OOC area leaves a plain copy (OOC data removed); ERASE removes the area from the kernel.</summary>
    <Fact>
    Public Sub CopiedAreaLosesOOCData_ErasedAreaLeavesTheKernel()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas()
        Dim hs = GisHandles(doc)
        Dim k = Kcd()
        OOCSession.Run("COPY", hs(0), "", "0,0", "0,300")
        Dim copy = Ents(doc).Last()
        Assert.DoesNotContain(hs, Function(x) x = copy.Handle)
        Assert.False(copy.Apps.Any(Function(a) a.ToUpper().Contains("OOC")))
        Assert.Equal(2, KernelGeoms(100, k).Count)
        OOCSession.Run("ERASE", hs(1), "")
        Dim left = KernelGeoms(100, k)
        Assert.Single(left)
        Assert.Equal(hs(0), Hex(left(0).ExternalID))
        ' erasing the plain copy is no concern of the kernel
        OOCSession.Run("ERASE", copy.Handle, "")
        Assert.Single(KernelGeoms(100, k))
    End Sub

    ''' <summary>SELECT of an OOC area marks it and fills the attribute pane with its attributes; selecting nothing OOC leaves it.</summary>
    <Fact>
    Public Sub SelectedArea_FillsTheAttributePane()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas()
        Dim hs = GisHandles(doc)
        Dim ua = OOC_UiMain.OOCMainUI.UC_OOCAttributes
        ua.OOCGeomInfoColl = Nothing
        OOCSession.Run("SELECT", hs(0), "")
        Assert.NotNull(ua.OOCGeomInfoColl)
        Assert.Single(ua.OOCGeomInfoColl)
        Assert.Equal(hs(0), ua.OOCGeomInfoColl(0).GisGeomHandle.ToUpper())
        Dim shown = ua.PG_Attributes.SelectedObject
        Assert.NotNull(shown)
        Assert.NotNull(System.ComponentModel.TypeDescriptor.GetProperties(shown)("Z_INDEX"))
        ' a value with a colon, entered in the pane, is read back from the area unchanged
        GridSet(ua.PG_Attributes, "Z_TEXT", "12:30")
        Dim read = OOCGeomInfo.getOOCGeomInfo(Kcd(), Ents(doc).First(Function(e) e.Handle = hs(0)).Obj.ObjectId, Nothing)
        Assert.Equal("12:30", CStr(CType(read.OOCAttributes("TORTERIOKey_Z_TEXT"), TORTERIO.OOC.OOCKernel.TORTERIOAttribute).Value))
    End Sub

    ''' <summary>With display representation "Standard" on, the kernel's draw callback draws the areas' display (outline of the default object); erasing an area deletes its display.</summary>
    <Fact>
    Public Sub KernelDrawAndDeleteCallbacks_DrawTheDisplay()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas("Standard")
        Dim hs = GisHandles(doc)
        Dim disp = Ents(doc).Where(Function(e) e.Apps.Contains("ISHXOOC_DispRep")).ToList()
        Assert.True(disp.Count >= 2, "display entities: " & disp.Count)
        Assert.All(disp, Sub(e) Assert.Equal("P_RA_FW_FLWI_I", e.Layer))
        OOCSession.Run("ERASE", hs(1), "")
        Dim disp2 = Ents(doc).Where(Function(e) e.Apps.Contains("ISHXOOC_DispRep")).ToList()
        Assert.Equal(disp.Count \ 2, disp2.Count)
    End Sub
#End Region

#Region "D drawing-settings palette"
    ''' <summary>Drawing properties in the grid go to the drawing and the kernel; a wrong value is refused with a message.</summary>
    <Fact>
    Public Sub DrawingProperties_ValueToKernel_WrongValueRefused()
        OOCSession.Start()
        Dim doc = OOCSession.NewDrawing()
        Dim dp = OOC_UiMain.OOCDrawingProperties
        ShowTab(dp)
        Dim k = Kcd()
        Dim info = k.OOCDrawingInfo
        GridSet(dp.PG_DrawingProperties, "DocTolerance", "0.05")
        Assert.Equal(0.05, k.OOCKernel.GeomTolerance, 9)
        GridSet(dp.PG_DrawingProperties, "DocSegment_MinCircleSegments", "24")
        Assert.Equal(24, k.OOCKernel.MinCircleSegments)
        GridSet(dp.PG_DrawingProperties, "DocDescription", "Flächenwidmungsplan")
        GridSet(dp.PG_DrawingProperties, "DocSegmentedAngleSpeed", "0.35")
        Dim msg = AnswerMsgBox()
        GridSet(dp.PG_DrawingProperties, "DocSegment_MinCircleSegments", "2")
        Assert.Contains("Wert muss >= 4 sein", msg())
        Assert.Equal(24.0, CDbl(info("DocSegment_MinCircleSegments")))
        Assert.Equal(24, k.OOCKernel.MinCircleSegments)
        ' a version beyond the stored short integer is refused; the stored record keeps its later fields
        msg = AnswerMsgBox()
        GridSet(dp.PG_DrawingProperties, "DocVersionMjr", "40000")
        Assert.Contains("Wert muss >= ", msg())
        info.getProperties_FromDwg()
        Assert.Equal(1, CInt(info("DocVersionMjr")))
        Assert.Equal(0.05, CDbl(info("DocTolerance")), 9)
        ' kept in the drawing: a saved and opened copy reads the values back
        Dim file = Path.Combine(OOCSession.AppsPath, "d1_props.dwg")
        OOCSession.Run("SAVEAS", file, "CLOSE", "OPEN", file)
        Dim info2 = Kcd().OOCDrawingInfo
        Assert.Equal(0.05, CDbl(info2("DocTolerance")), 9)
        Assert.Equal("Flächenwidmungsplan", CStr(info2("DocDescription")))
        Assert.Equal(0.05, Kcd().OOCKernel.GeomTolerance, 9)
        Assert.Equal(0.35, Kcd().OOCKernel.SegmentPolyAngleSpeed, 9)
    End Sub

    ''' <summary>Display representations switched on/off with a scale override and SICHERN are kept in the drawing; the exchange one is hidden and enables the shape exchange.</summary>
    <Fact>
    Public Sub DisplayRepresentations_OnOffScale_Saved()
        OOCSession.Start()
        Dim doc = OOCSession.NewDrawing()
        Dim dp = OOC_UiMain.OOCDrawingProperties
        ShowTab(dp)
        Dim rows = dp.DGV_DrawingDispRep.Rows.Cast(Of DataGridViewRow).ToList()
        Assert.False(rows.First(Function(r) CType(r.DataBoundItem, LstItemDispRep).IsForExchange).Visible)
        Assert.True(OOC_UiMain.OOCMainUI.ShpExchangeEnabled)
        Dim rowUe = rows.First(Function(r) CType(r.DataBoundItem, LstItemDispRep).Name = "Übersicht")
        rowUe.Cells("DGV_DrawingDispRep_Active").Value = 1
        ' Abbruch drops the change
        dp.CMD_DrawingDispRep_Cancel.PerformClick()
        rowUe = dp.DGV_DrawingDispRep.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, LstItemDispRep).Name = "Übersicht")
        Assert.Equal(0, CInt(rowUe.Cells("DGV_DrawingDispRep_Active").Value))
        ' picked from the drop-downs: "aktiv" lands as 1, the scale "2000" as its ID 8
        rowUe = dp.DGV_DrawingDispRep.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, LstItemDispRep).Name = "Übersicht")
        PickInCombo(dp.DGV_DrawingDispRep, rowUe.Cells("DGV_DrawingDispRep_Active"), "aktiv")
        PickInCombo(dp.DGV_DrawingDispRep, rowUe.Cells("DGV_DrawingDispRep_ScaleOverwrite"), "2000")
        dp.CMD_DrawingDispRep_Save.PerformClick()
        ' the themes of the active representation are listed; the drawing keeps the setting
        Assert.True(dp.DGV_DrawingThemes.Rows.Count > 0)
        Dim file = Path.Combine(OOCSession.AppsPath, "d2_disp.dwg")
        OOCSession.Run("SAVEAS", file, "OPEN", file)
        Dim items = Kcd().OOCDrawingInfo.getLstItemsDispRep_FromDwg().Cast(Of LstItemDispRep).ToList()
        Assert.Equal(1, items.First(Function(d) d.Name = "Übersicht").Active)
        Assert.Equal(8, items.First(Function(d) d.Name = "Übersicht").M2)
        Assert.Equal(0, items.First(Function(d) d.Name = "Standard").Active)
    End Sub

    ''' <summary>A theme switched "aus" with SICHERN is kept in the drawing.</summary>
    <Fact>
    Public Sub ThemeStatus_Saved()
        OOCSession.Start()
        Dim doc = OOCSession.NewDrawing()
        DispRepsActivate("Standard")
        Dim dp = OOC_UiMain.OOCDrawingProperties
        dp.PAN_DrawingThemes.Visible = True
        Application.DoEvents()
        Dim row = dp.DGV_DrawingThemes.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, LstItemTheme).ID = "300")
        Assert.Contains(300, TreeThemeIDs())
        row.Cells("DGV_DrawingTheme_Status").Value = 2
        dp.CMD_DrawingThemes_Save.PerformClick()
        ' the object tree of the main palette keeps the active theme and drops the one switched off
        Assert.Contains(100, TreeThemeIDs())
        Assert.DoesNotContain(300, TreeThemeIDs())
        Dim file = Path.Combine(OOCSession.AppsPath, "d3_themes.dwg")
        OOCSession.Run("SAVEAS", file, "OPEN", file)
        Assert.Equal(2, Kcd().OOCDrawingInfo.getThemeInfo("300").Status)
        Assert.Equal(0, Kcd().OOCDrawingInfo.getThemeInfo("100").Status)
        Assert.Contains(100, TreeThemeIDs())
        Assert.DoesNotContain(300, TreeThemeIDs())
    End Sub

    ''' <summary>Plain polylines of the theme become OOC objects (default object) in the kernel; a theme without default object can't be chosen.</summary>
    <Fact>
    Public Sub CadGeometryToOOCObjects()
        OOCSession.Start()
        Dim doc = NewDrawingWithAreas("Standard")
        Dim k = Kcd()
        Assert.Equal(2, KernelGeoms(100, k).Count)
        Assert.Equal(2, GisHandles(doc).Count)
        Dim dp = OOC_UiMain.OOCDrawingProperties
        Dim row = dp.DGV_DrawingThemes.Rows.Cast(Of DataGridViewRow).First(Function(r) CType(r.DataBoundItem, LstItemTheme).ID = "800000001")
        ClickCell(dp.DGV_DrawingThemes, row)
        Assert.False(dp.CMD_DrawingThemes_CADtoGIS.Enabled)
    End Sub

    ''' <summary>The Oracle tab is in the palette and gets the kernel themes of the bound drawing.</summary>
    <Fact>
    Public Sub OracleTab_GetsTheKernelThemes()
        OOCSession.Start()
        Dim doc = OOCSession.NewDrawing()
        Dim pal = Palette()
        Assert.Contains(OOC_UiMain.PalName_OOCOracle, pal.Controls.OfType(Of TabControl)().First().TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        Assert.Same(Kcd().OOCKernel.Themes, OOC_UiMain.pOOCOracle.Themes)
        Dim shown = OOC_UiMain.pOOCOracle.Controls.OfType(Of ListBox)().First().Items.Cast(Of Object).Select(Function(o) o.ToString()).ToList()
        Assert.Equal(Kcd().OOCKernel.Themes.Count, shown.Count)
        Assert.Contains(shown, Function(t) t.Contains("GV_OOE_FLWI_Widmung"))
    End Sub
#End Region
End Class

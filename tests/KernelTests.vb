Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports KApp = TORTERIO.OOC.OOCKernel.Application

' The kernel's own rules, driven through the real classes with the handlers the connection installs.
Public Class KernelTests
    ''' <summary>
    ''' NextHandle starts at 100 and goes up by one for each object OnDraw renumbers, so the first
    ''' handle issued is 101; PolyT and LineT hold theme IDs looked up in the constructor.
    ''' </summary>
    Private K As KApp, NextHandle As Long = 100, PolyT As Integer, LineT As Integer
    ''' <summary>
    ''' Drawn and Deleted record the external IDs the two handlers receive, in call order; M is
    ''' passed to every kernel call.
    ''' </summary>
    Private ReadOnly Drawn As New List(Of Long), Deleted As New List(Of Long), M As New OOCKernelMessage

    ''' <summary>
    ''' xUnit builds a fresh instance for each test, so every test starts with a new kernel over the
    ''' extent 0..100 and empty handler lists; First throws if the configuration has no polygon or
    ''' line theme.
    ''' </summary>
    Public Sub New()
        OOCSession.Start()
        K = New KApp(OOC_UiMain.OOCConfigData, {0.0, 0.0, 100.0, 100.0})
        K.GeomDrawHandlerAdress = New KApp.DelegateGeomDrawObjects(AddressOf OnDraw)
        K.GeomDeleteHandlerAdress = New KApp.DelegateGeomDeleteObjects(AddressOf OnDelete)
        K.GeomModifyEnable = True : K.GeomDrawEnable = True : K.GeomAdd_CalcParentEnable = True
        PolyT = K.Themes.Cast(Of cOOCTheme).First(Function(t) t.Type = cOOCTheme.ThemeTypes.OOCPoly).ID
        LineT = K.Themes.Cast(Of cOOCTheme).First(Function(t) t.Type = cOOCTheme.ThemeTypes.OOCLine).ID
    End Sub

    ' like EventHandler_GeomDraw: the CAD gives every new object a handle
    Private Sub OnDraw(msg As OOCKernelMessage, objs As TORTERIOArray, lvl As Integer)
        ' The ID is recorded before any renumbering, so Drawn holds the ID the kernel drew the
        ' object under.
        For Each o As OOCGeomBase In objs
            Drawn.Add(o.ExternalID)
            ' In a single-line If both statements after Then are conditional, so NextHandle only
            ' advances for new or negative-ID objects, which are then reported back under the new
            ' handle.
            If o.IsNew OrElse o.ExternalID < 0 Then NextHandle += 1 : K.GeomModified_ID(msg, o.Theme.ID, NextHandle, o.ExternalID)
            o.IsNew = False : o.IsChanged = False
        Next
        objs.Clear()
    End Sub
    Private Sub OnDelete(msg As OOCKernelMessage, objs As TORTERIOArray)
        For Each o As OOCGeomBase In objs
            ' Each object is logged once and then reported back as removed by its external ID.
            Deleted.Add(o.ExternalID) : K.GeomRemoved(msg, o.ExternalID, True)
        Next
    End Sub

    ''' <summary>
    ''' b is the bulge of the segment starting at this vertex; the tests expect b = 1 from (0,0) to
    ''' (10,0) to give a half circle of length 5π.
    ''' </summary>
    Private Shared Function P(x As Double, y As Double, Optional b As Double = 0) As OOCGeomBaseXYZR
        Return New OOCGeomBaseXYZR(x, y, 0, 0, b)
    End Function
    ''' <summary>
    ''' Closed ring of five points with the first repeated last; its area is (x2-x1)*(y2-y1), e.g.
    ''' Sq(0,0,10,10) is 100.
    ''' </summary>
    Private Shared Function Sq(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As TORTERIOArray
        Return New TORTERIOArray From {P(x1, y1), P(x2, y1), P(x2, y2), P(x1, y2), P(x1, y1)}
    End Function
    ''' <summary>
    ''' Arguments are key/value pairs; an odd count indexes past the end, and a repeated key makes
    ''' Collection.Add throw.
    ''' </summary>
    Private Shared Function Atts(ParamArray kv() As String) As Collection
        Dim c As New Collection
        For i = 0 To kv.Length - 1 Step 2
            Dim a As New TORTERIOAttribute(kv(i), kv(i + 1)) : c.Add(a, a.Key)
        Next
        Return c
    End Function
    Private Function Obj(id As Long) As OOCGeomBase
        Return DirectCast(K.GetObjectByExternalID(id), OOCGeomBase)
    End Function
    Private Function Polys() As List(Of OOCGeomBase)
        Return K.Themes.Theme_GetByID(PolyT).GeomObjects.Cast(Of OOCGeomBase).ToList()
    End Function
    ''' <summary>
    ''' Bulk load with drawing, modifying and parent calculation switched off, so no handler runs;
    ''' all three are switched back on unconditionally afterwards, even if a test had turned one off
    ''' before.
    ''' </summary>
    Private Sub Load(ParamArray sqs() As TORTERIOArray)
        K.GeomDrawEnable = False : K.GeomModifyEnable = False : K.GeomAdd_CalcParentEnable = False
        For i = 0 To sqs.Length - 1
            ' Squares get IDs 10, 11, 12…; only the third gets OOCObjectID 6 and USE B, the others
            ' 5 and A.
            Assert.Equal(0, K.GeomAdd(M, PolyT, 10 + i, sqs(i), Atts("OOCObjectID", If(i = 2, "6", "5"), "USE", If(i = 2, "B", "A"))))
        Next
        K.GeomDrawEnable = True : K.GeomModifyEnable = True : K.GeomAdd_CalcParentEnable = True
    End Sub

    <Fact>
    Public Sub ErrorPaths_UnknownTheme_OpenPolygon_DuplicateID_UnknownID()
        ' Return codes: 1 for an unknown theme, 2 for a ring that does not close; neither adds an
        ' object.
        Assert.Equal(1, K.GeomAdd(M, 987654, 5, Sq(0, 0, 1, 1), Atts()))
        Assert.Equal(2, K.GeomAdd(M, PolyT, 5, New TORTERIOArray From {P(0, 0), P(1, 0), P(1, 1)}, Atts()))
        Assert.Empty(Polys())
        Load(Sq(0, 0, 1, 1))
        ' Re-adding ID 10 returns -1, and modifying the unknown ID 9999 returns 1, leaving the one
        ' polygon alone.
        Assert.Equal(-1, K.GeomAdd(M, PolyT, 10, Sq(5, 5, 6, 6), Atts()))
        Assert.Equal(1, K.GeomModified(M, PolyT, 9999, Sq(0, 0, 1, 1), Nothing, False))
        Assert.Single(Polys())
    End Sub

    <Fact>
    Public Sub LoadDrawsNothing_DissolveDefersDelete_DrawAllDrawsAndDeletes()
        Load(Sq(0, 0, 10, 10), Sq(10, 0, 20, 10), Sq(20, 0, 30, 10))
        Assert.Empty(Drawn)
        K.GeomDrawEnable = False
        ' With drawing off, the merge reduces three squares to two objects but does not call the
        ' delete handler yet.
        Assert.Equal(1, K.DissolvePolys(M, PolyT, Nothing, True, Nothing))
        Assert.Equal(2, Polys().Count)
        Assert.Empty(Deleted)
        K.GeomDrawEnable = True
        ' Draw_All then draws both remaining objects and flushes the one deferred delete; squares
        ' 10 and 11 (USE A) merge into 0..20 by 0..10, area 200, while the USE B square stays.
        Assert.Equal(2, K.Draw_All(M, False, False, PolyT, Nothing))
        Assert.Equal(2, Drawn.Count)
        Assert.Single(Deleted)
        Assert.Contains(Polys(), Function(o) Math.Abs(o.AreaNetto - 200) < 0.000001)
    End Sub

    <Fact>
    Public Sub Island_BecomesChild_AndPointAndPolygonQueriesFindTheRightObject()
        Load(Sq(0, 0, 10, 10), Sq(10, 0, 20, 10), Sq(2, 2, 4, 4))
        Dim a = Obj(10)
        ' The 2x2 square lies inside square 10 and becomes its child, so the net area is 100 - 4 =
        ' 96.
        Assert.Equal(1, a.ChildObjects.Count)
        Assert.Equal(96, a.AreaNetto, 6)
        ' A point inside the island hits the island 12 first; a point outside it hits only square
        ' 10.
        Assert.Equal(12L, DirectCast(K.GetElementsByPoint(PolyT, P(3, 3))(0), OOCGeomBase).ExternalID)
        Dim hit = K.GetElementsByPoint(PolyT, P(1, 1))
        Assert.Equal(1, hit.Count)
        Assert.Equal(10L, DirectCast(hit(0), OOCGeomBase).ExternalID)
        ' The box spans x 9..21, so only square 11 lies wholly inside it, and one object is
        ' expected.
        Assert.Equal(1, K.GetElementsByPoly(Sq(9, -1, 21, 11), K.Themes.Theme_GetByID(PolyT), False).Count)
    End Sub

    <Fact>
    Public Sub PolygonCutInTwo_ThenConnectBackToOne()
        Load(Sq(10, 0, 20, 10))
        ' The cut line overshoots both edges at x = 15, giving two halves of 50 each.
        Assert.Equal(1, K.GISPolyCut(M, PolyT, New TORTERIOArray From {10L}, New TORTERIOArray From {P(15, -1), P(15, 11)}, False))
        Dim halves = K.GetElementsByPoly(Sq(9, -1, 21, 11), K.Themes.Theme_GetByID(PolyT), False).Cast(Of OOCGeomBase).ToList()
        Assert.Equal(2, halves.Count)
        Assert.All(halves, Sub(o) Assert.Equal(50, o.AreaNetto, 6))
        ' Connecting returns 0, deletes exactly one half and leaves the result under ID 10 with
        ' the full area 100.
        Assert.Equal(0, K.GISPolyConnect(M, PolyT, New TORTERIOArray(halves.Select(Function(o) o.ExternalID).ToArray())))
        Assert.Single(Deleted)
        Assert.Equal(100, Obj(10).AreaNetto, 6)
    End Sub

    <Fact>
    Public Sub Lines_CutConnect_ArcVertexAndReverseKeepTheLength()
        Assert.Equal(0, K.GeomAdd(M, LineT, 20, New TORTERIOArray From {P(0, 20), P(10, 20)}, Atts()))
        Dim lines = Function() K.Themes.Theme_GetByID(LineT).GeomObjects.Cast(Of OOCGeomBase).ToList()
        Assert.Equal(0, K.GISArcCut(M, LineT, NextHandle, P(5, 21), P(5, 21)))
        Assert.Equal(2, lines().Count)
        ' Joining the two pieces with tolerance 0.01 restores a single line of length 10.
        Assert.Equal(0, K.GISArcConnect(M, LineT, New TORTERIOArray(lines().Select(Function(o) o.ExternalID).ToArray()), 0.01))
        Assert.Single(lines())
        Assert.Equal(10, lines()(0).Length2D, 6)
        K.GeomAdd(M, LineT, 50, New TORTERIOArray From {P(0, 0, 1), P(10, 0)}, Atts())
        Dim arc = lines().Last(), l0 = arc.Length2D
        ' Bulge 1 over a 10-unit chord is a half circle of radius 5: π*5 ≈ 15.708.
        Assert.Equal(Math.PI * 5, l0, 6)
        ' (5,-5) lies on that circle (centre (5,0), radius 5), so inserting it adds a vertex
        ' without changing the length.
        K.AddVertexToPoly(M, LineT, arc.ExternalID, P(5, -5))
        Assert.Equal(3, arc.Vertizes.Count)
        Assert.Equal(l0, arc.Length2D, 6)
        K.GeomReverseDirection(M, arc.ExternalID)
        Assert.Equal(l0, arc.Length2D, 6)
        ' After reversing, the old end point (10,0) comes first.
        Assert.Equal(10.0, DirectCast(arc.Vertizes(0), OOCGeomBaseXYZR).X, 6)
    End Sub

    <Fact>
    Public Sub BulgeCircle_AreaLengthAndSegmentation()
        ' Two half circles with bulge 1 over the same 10-unit diameter form a full circle: area
        ' 25π ≈ 78.54, perimeter 10π.
        Dim circ As New TORTERIOArray From {P(0, 0, 1), P(10, 0, 1), P(0, 0, 1)}
        Dim th = K.Themes.Theme_GetByID(PolyT)
        Assert.Equal(Math.PI * 25, KernelGeom.Area(circ, th), 6)
        Assert.Equal(Math.PI * 10, KernelGeom.Length2D(circ, th), 6)
        ' The segmented polygon is expected just below the true area, by at most 0.05, and never
        ' above it.
        Assert.InRange(KernelGeom.ToPolygon(circ).Area, Math.PI * 25 - 0.05, Math.PI * 25)
        Load(Sq(0, 0, 10, 10))
        Dim strips = K.GetAngleSegmentedPoly(M, PolyT, 10, New TORTERIOArray From {2.0, 3.0}, 0)
        ' Whatever the strip pattern, the strips' first elements must cover the 10x10 square
        ' exactly once.
        Assert.Equal(100, strips.Cast(Of TORTERIOArray).Sum(Function(e) KernelGeom.ToPolygon(e(0)).Area), 5)
    End Sub

    <Fact>
    Public Sub DissolvedOutline_Neighbours_AndAreaBalanceFilter()
        Load(Sq(0, 0, 10, 10), Sq(10, 0, 20, 10), Sq(2, 2, 4, 4))
        Dim dso = K.GetDisolvedOutline(M, PolyT, 10, Atts("USE", "A"), True, False, False)
        Assert.Equal(2, dso.Count)
        ' The island has USE B, so only squares 10 and 11 merge into an outline of 20 x 10 = 200.
        Assert.Equal(200, KernelGeom.ToPolygon(dso(0)).Area, 6)
        Dim nb = K.getNeighboursIs2Poly(K.Themes.Theme_GetByID(PolyT), Obj(10).Vertizes, "10")
        ' The shared corner (10,0) of square 10 is expected tagged with the neighbour ID "11" in
        ' TempStr.
        Assert.Contains(nb.Cast(Of OOCGeomBaseXYZR), Function(v) v.X = 10 AndAlso v.Y = 0 AndAlso v.TempStr = "11")
        ' USE A covers 96 (square 10 minus the island) plus 100 = 196; a value no object has gives
        ' 0.
        Assert.Equal(196, K.GetAreaBalance(M, PolyT, 5, "(USE='A')"), 6)
        Assert.Equal(0, K.GetAreaBalance(M, PolyT, 5, "(USE='C')"))
    End Sub

    <Fact>
    Public Sub Overlaps_AndGapsBetweenPolygons()
        Load(Sq(0, 0, 10, 10), Sq(9, 0, 20, 10))
        ' The squares overlap in the strip x 9..10, which gives one double entry and no gap.
        Assert.Equal(1, K.FindDoublePolys(PolyT).Count)
        Assert.Null(K.GetIslandPoints(M, New TORTERIOArray From {PolyT}, False))
        ' Four squares form a frame around the open cell x 10..20, y 40..50, which is expected as
        ' a gap with four entries.
        K.GeomAdd(M, PolyT, 31, Sq(0, 30, 30, 40), Atts()) : K.GeomAdd(M, PolyT, 32, Sq(0, 40, 10, 50), Atts())
        K.GeomAdd(M, PolyT, 33, Sq(20, 40, 30, 50), Atts()) : K.GeomAdd(M, PolyT, 34, Sq(0, 50, 30, 60), Atts())
        Dim isl = K.GetIslandPoints(M, New TORTERIOArray From {PolyT}, False)
        Assert.NotNull(isl)
        Assert.Equal(4, DirectCast(isl(0), TORTERIOArray).Count)
    End Sub

    <Fact>
    Public Sub SplitByOutline_ModifyCutsNeighbour_SplitByNeighbour_Clip()
        Load(Sq(0, 0, 10, 10), Sq(10, 0, 20, 10))
        ' Growing square 10 to x = 14 with the last argument True trims square 11 to 14..20, area
        ' 60.
        Assert.Equal(0, K.GeomModified(M, PolyT, 10, Sq(0, 0, 14, 10), Nothing, True))
        Assert.Equal(60, Obj(11).AreaNetto, 6)
        Dim sp = K.SplitPolyByNeighbourV02(Sq(-5, 0, 0, 10), New TORTERIOArray From {PolyT}, New TORTERIOArray From {Atts("OOCObjectID", "5")}, "")
        Assert.Equal(1, sp.Count)
        Assert.Equal(4, DirectCast(sp(0), TORTERIOArray).Count)
        ' The strip x 5..8 crosses square 10, and the call is expected to return 2.
        Assert.Equal(2, K.SplitPolys(M, PolyT, New TORTERIOArray From {Sq(5, -5, 8, 20)}))
        K.ClipObjectsAll(New TORTERIOArray From {Sq(0, 0, 15, 10)}, True, True, True, True)
        ' Clipping to 0..15 by 0..10 leaves 15 x 10 = 150 in total.
        Assert.Equal(150, Polys().Sum(Function(o) o.AreaNetto), 6)
    End Sub

    <Fact>
    Public Sub SegmentationAlongCentreLine_AndDividePositions()
        Dim cl = K.getCenterLine(M, Sq(0, 0, 20, 4), P(0, 2), P(20, 2))
        Assert.True(cl.Count > 2)
        ' The centre line of a 20 x 4 rectangle runs along y = 2.
        Assert.All(cl.Cast(Of OOCGeomBaseXYZR), Sub(v) Assert.Equal(2, v.Y, 6))
        Assert.Equal(4, K.GetArcDividePositions(M, New TORTERIOArray From {P(0, 0), P(10, 0)}, New TORTERIOArray From {2.5}, 0).Count)
        K.GeomAdd(M, PolyT, 60, Sq(0, 0, 20, 4), Atts()) : K.GeomAdd(M, LineT, 61, New TORTERIOArray From {P(0, 2), P(20, 2)}, Atts())
        ' The polygon theme holds only the rectangle here, so Polys()(0) is ID 60 or its new
        ' handle; five pieces over length 20 match alternating lengths 5 and 3 (5,3,5,3,4), and
        ' piece 1 is 3 x 4 = 12.
        Dim sg = K.GetSegmentetPoly(M, LineT, PolyT, Polys()(0).ExternalID, New TORTERIOArray From {5.0, 3.0})
        Assert.Equal(5, sg.Count)
        Assert.Equal(12, KernelGeom.ToPolygon(sg(1)).Area, 4)
    End Sub

    <Fact>
    Public Sub Formulas_ArithmeticPlaceholdersFormatTextAndPoint()
        ' Attribute values are substituted into the expression: 3 * 2 gives "6".
        Assert.Equal("6", K.OOCFormulaEvalJS("FLAE * 2", Atts("FLAE", "3"), Nothing, 0))
        Assert.Equal("Ax", K.OOCFormulaEvalJS("'<<USE>>' + 'x'", Atts("USE", "A"), Nothing, 0))
        ' "2,5" is read through the 0.00 format as 2.5, so the result is 3.5.
        Assert.Equal("3.5", K.OOCFormulaEvalJS("<<A;0.00>> + 1", Atts("A", "2,5"), Nothing, 0))
        ' Text that is not a valid expression comes back unchanged.
        Assert.Equal("Höhe 3m", K.OOCFormulaEvalJS("Höhe 3m", Atts(), Nothing, 0))
        ' The point's X (2) and the scale argument (500) feed the two built-in names, giving 502.
        Assert.Equal("502", K.OOCFormulaEvalJS("OOCPntAbsX + OOCDispRepScale", Atts(), P(2, 3), 500))
    End Sub
End Class

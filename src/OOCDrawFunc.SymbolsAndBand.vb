' Places block symbols at the vertices of offset copies of a feature's outline polygons, and
' builds band hatches along those outlines, returning one cloned geometry-info record for each
' entity drawn. Both functions first call an offset helper (prepareOffsetPolys or
' prepareOffsetBandHatches) on the base polygons, then on the island polygons with the offset sign
' inverted. They then work inside the caller's transaction and model space. Each new entity gets
' default properties and a draw order, and may be exploded, in which case its pieces replace it.
' Configured sizes are multiplied by DrawScale / 1000 before use.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel

Partial Public Class OOCDrawFunc

#Region "Basis Functions"

    ''' <summary>
    ''' Walks every vertex of every offset polyline, pairing the incoming segment SegLine01 with the
    ''' outgoing segment SegLine12, and wraps around at both ends. A start symbol sits on the
    ''' outgoing segment and an end symbol on the incoming one. Each side is gated by its own block
    ''' lookup, minimum segment length, offset distance and turning-angle threshold. The result
    ''' holds one OOCGeomInfo per entity drawn, and is empty when nothing qualifies.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SymbAtVertex(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                ByRef TrAct As Transaction, _
                                ByRef GisGeomInfo As OOCAcad.OOCGeomInfo, _
                                ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                ByRef DispRepInfo As OOCAcad.LstItemDispRep, _
                                ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                ByRef BasePolys As DBObjectCollection, _
                                ByRef BasePolysIslands As DBObjectCollection, _
                                ByRef OffSetToOuterSign As Double, _
                                ByRef PolyInsideStr As String) As Collection

        ' creates Symbols (Block references/Dynamic Blocks) at vertices of the base polygon preserving the order
        ' BlockName example - |||OOC_Symbols4_LineEnds|| can have following syntax:
        '               A) BasicEnd_|||BasicStart_|||
        '               B) BasisStart_|||BasicEnd_

        Dim currentAction As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        ' This Collection is returned on every path, so callers get an empty Collection rather
        ' than Nothing when no symbol is placed.
        Dim colGeomInfos As New Collection
        Dim PolyCol As System.Collections.IEnumerator

        ' With Resume Next, a failing statement is skipped and execution goes on, so the Nothing
        ' and Count checks below are what stop later steps from running on missing results.
        On Error Resume Next ' --------- gilt für das gesamtenachfolgende Teilprogramm ---------------------

        ' The function gives up only when both names are empty; one configured side is enough, and
        ' the other side is switched off later by its own _OK flag.
        If (OOCDrawFuncPropsA.SymbVertexStart_BlockName Is Nothing _
                    OrElse OOCDrawFuncPropsA.SymbVertexStart_BlockName.Length <= 0) _
                AndAlso (OOCDrawFuncPropsA.SymbVertexEnd_BlockName Is Nothing _
                OrElse OOCDrawFuncPropsA.SymbVertexEnd_BlockName.Length <= 0) _
        Then
            ' Only a message is logged here; the function still returns the empty colGeomInfos.
            TORTERIOMessaging.MessageAdd2("Blockname not found or not defined " &
                        "(BlockName on SegStart:'" & OOCDrawFuncPropsA.SymbVertexStart_BlockName &
                        "', on SegEnd:'" & OOCDrawFuncPropsA.SymbVertexEnd_BlockName &
                        "')", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else

            ' create offset polys
            Dim OffsetPolys As DBObjectCollection = Nothing
            ' Stays Nothing unless island polygons exist and their offset succeeds.
            Dim OffsetPolysIslands As DBObjectCollection = Nothing
            ' The helper fills OffsetPolys by reference; nothing is drawn unless it reports
            ' success.
            If prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, OffSetToOuterSign, OffsetPolys, 1) Then

                ' Base and island offsets are merged so one vertex loop serves both, while
                ' OffsetPolys keeps only the base rings.
                Dim OffsetPolysAll As New DBObjectCollection
                PolyCol = OffsetPolys.GetEnumerator
                Do While PolyCol.MoveNext
                    OffsetPolysAll.Add(CType(PolyCol.Current, Polyline))
                Loop
                ' Enumerators are disposed explicitly when they implement IDisposable, since the
                ' loop is hand-written rather than For Each.
                If TypeOf PolyCol Is IDisposable Then
                    CType(PolyCol, IDisposable).Dispose()
                End If

                If Not BasePolysIslands Is Nothing AndAlso BasePolysIslands.Count > 0 Then
                    ' Islands are offset with the opposite sign to the outer rings: with
                    ' OffSetToOuterSign = 1, the island offset uses -1.
                    If prepareOffsetPolys(KernelConnDoc, BasePolysIslands, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, -1 * OffSetToOuterSign, OffsetPolysIslands, 1) Then
                        PolyCol = OffsetPolysIslands.GetEnumerator
                        Do While PolyCol.MoveNext
                            OffsetPolysAll.Add(CType(PolyCol.Current, Polyline))
                        Loop
                        If TypeOf PolyCol Is IDisposable Then
                            CType(PolyCol, IDisposable).Dispose()
                        End If
                    End If
                End If

                ' When neither offset produced a polyline, the function returns without a message.
                If OffsetPolysAll.Count > 0 Then

                    ' Only the first "|||"-separated entry is resolved here, to decide whether the
                    ' start side is usable; the whole array goes on to the insert call.
                    Dim SymbVertexStart_BlockNames() As String = Split(OOCDrawFuncPropsA.SymbVertexStart_BlockName, "|||")
                    Dim SymbVertexStart_FullName As String = TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, SymbVertexStart_BlockNames(0), OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                    ' Uniform scale is DrawScale / 1000 times the configured factor; e.g.
                    ' DrawScale 500 and factor 2 give 0.5 * 2 = 1.0 on all three axes.
                    Dim SymbVertexStart_Scale As Scale3d = New Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000) * OOCDrawFuncPropsA.SymbVertexStart_Scale
                    Dim SymbVertexStart_OK As Boolean = False
                    ' A start block is used only when its full name resolves and its scale factor
                    ' is positive; a factor of 0 or less disables the start side.
                    If Not SymbVertexStart_FullName Is Nothing AndAlso SymbVertexStart_FullName.Length > 0 AndAlso OOCDrawFuncPropsA.SymbVertexStart_Scale > 0 Then
                        SymbVertexStart_OK = True
                    End If
                    Dim SymbVertexStart_DistFromStart As Double = OOCDrawFuncPropsA.SymbVertexStart_DistFromStart * DispRepInfo.DrawScale / 1000

                    ' The end side is prepared the same way as the start side, from its own name,
                    ' scale and distance settings.
                    Dim SymbVertexEnd_BlockNames() As String = Split(OOCDrawFuncPropsA.SymbVertexEnd_BlockName, "|||")
                    Dim SymbVertexEnd_FullName As String = TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, SymbVertexEnd_BlockNames(0), OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                    Dim SymbVertexEnd_Scale As Scale3d = New Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000) * OOCDrawFuncPropsA.SymbVertexEnd_Scale
                    Dim SymbVertexEnd_OK As Boolean = False
                    If Not SymbVertexEnd_FullName Is Nothing AndAlso SymbVertexEnd_FullName.Length > 0 AndAlso OOCDrawFuncPropsA.SymbVertexEnd_Scale > 0 Then
                        SymbVertexEnd_OK = True
                    End If
                    Dim SymbVertexEnd_DistFromEnd As Double = OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd * DispRepInfo.DrawScale / 1000

                    ' When neither side resolves, nothing is inserted and the message in the Else
                    ' branch is logged.
                    If SymbVertexStart_OK = True OrElse SymbVertexEnd_OK = True Then

                        Dim currModelSpace As BlockTableRecord
                        ' Model space is opened for write once and reused for every insertion
                        ' below.
                        currModelSpace = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

                        Dim OffsetPolyCol As System.Collections.IEnumerator
                        OffsetPolyCol = OffsetPolysAll.GetEnumerator

                        Do While OffsetPolyCol.MoveNext

                            ' -------------------- OFFSET POLY
                            Dim OffsetPoly As Autodesk.AutoCAD.DatabaseServices.Polyline = CType(OffsetPolyCol.Current, Autodesk.AutoCAD.DatabaseServices.Polyline)

                            Dim OffsetPoly_AllPoints As New Point3dCollection
                            ' The vertex positions come from the polyline's stretch points, and
                            ' all indexing below is into this point list.
                            OffsetPoly.GetStretchPoints(OffsetPoly_AllPoints)
                            Dim IsIsland As Boolean = Not OffsetPolys.Contains(OffsetPoly)

                            If Not OffsetPoly_AllPoints Is Nothing AndAlso OffsetPoly_AllPoints.Count > 0 Then

                                ' --------------- PREPARE START AND END INDEX FOR LOOP
                                Dim i_start As Integer = 0
                                ' With i_start = 1, vertex 0 gets no symbol but still serves as
                                ' the predecessor of vertex 1.
                                If GisGeomInfo.OOCThemeGeomType = 2 Then
                                    i_start = 1 ' WICHTIG: OBERE ODER UNTERE PUNKTEBASISLINIE FÜR POLYGONE AUSLASSEN !!!!!
                                End If

                                ' By default every point is processed, from i_start to the last
                                ' index.
                                Dim i_end As Integer = OffsetPoly_AllPoints.Count - 1
                                If GisGeomInfo.OOCThemeGeomType = 2 Then
                                    ' For geometry type 2 on an open polyline, the last point is
                                    ' dropped too; e.g. 5 points give indices 1 to 3.
                                    If OffsetPoly.Closed = False Then
                                        i_end = OffsetPoly_AllPoints.Count - 2
                                    End If
                                End If

                                ' ---------------- PREPARE START AND END SEGLINES (3 POINT VERSION)
                                Dim SegLine01 As LineSeg = Nothing
                                Dim SegLine12 As LineSeg = Nothing

                                ' ----------------- get polyline direction (for alignment setting)
                                Dim OffsetPolyClockWise As Boolean = getClockWise(OffsetPoly_AllPoints)

                                ' ------------------ go through all vertices of the current offset poly  --------------
                                For i = i_start To i_end

                                    ' get segline01 (3 point version)
                                    If i > 0 Then
                                        ' Incoming segment from the previous point to the current
                                        ' one.
                                        SegLine01 = New LineSeg(OffsetPoly_AllPoints(i - 1), OffsetPoly_AllPoints(i))
                                    Else
                                        ' At i = 0, which happens only when i_start is 0 and hence
                                        ' i_end is the last index, the predecessor wraps to the
                                        ' last point.
                                        SegLine01 = New LineSeg(OffsetPoly_AllPoints(i_end), OffsetPoly_AllPoints(i))
                                    End If

                                    ' get segline12 (3 point version)
                                    If i < (OffsetPoly_AllPoints.Count - 1) Then
                                        ' Outgoing segment from the current point to the next one.
                                        SegLine12 = New LineSeg(OffsetPoly_AllPoints(i), OffsetPoly_AllPoints(i + 1))
                                    Else
                                        ' At the last index the successor wraps to point 0; e.g.
                                        ' with 4 points, i = 3 gives a segment from point 3 to
                                        ' point 0.
                                        SegLine12 = New LineSeg(OffsetPoly_AllPoints(i), OffsetPoly_AllPoints(0))
                                    End If

                                    ' ---------------- ONE SYMBOL POS AT SEGMENTS START  ---------------------
                                    If SymbVertexStart_OK = True Then

                                        ' The outgoing segment must exceed SegMinSize, compared
                                        ' unscaled, and the scaled start distance. With
                                        ' DistFromStart 2 and DrawScale 500 it must be longer than
                                        ' 1 unit, so the shifted point stays on the segment.
                                        If SegLine12.Length > OOCDrawFuncPropsA.SymbVertexStart_SegMinSize _
                                            AndAlso SegLine12.Length > (OOCDrawFuncPropsA.SymbVertexStart_DistFromStart * DispRepInfo.DrawScale / 1000) Then

                                            ' The threshold is converted from degrees to radians,
                                            ' e.g. 30 becomes about 0.524; vertices whose
                                            ' AngleDiff2 value is below it get no start symbol.
                                            If SegLine01.AngleDiff2(SegLine12) >= (OOCDrawFuncPropsA.SymbVertexStart_SegMinAngle * Math.PI / 180) Then

                                                Dim SymbAngle As Double = 0
                                                ' The mode picks the base angle; the configured
                                                ' extra angle and a half turn are added after the
                                                ' Select.
                                                Select Case OOCDrawFuncPropsA.SymbVertexStart_AngleType
                                                    Case OOCConfig.OOCConfigData.SymbVertexAngleMode.EQUAL_TO_SEGMENT
                                                        Dim alignFaktor As Double = 0
                                                        If GisGeomInfo.OOCThemeGeomType = 3 Then
                                                            ' For geometry type 3, the symbol is turned by a
                                                            ' half turn (π) when a clockwise ring meets
                                                            ' ALIGN_OUTER_FIX or a counter-clockwise ring meets
                                                            ' ALIGN_INNER_FIX.
                                                            If OffsetPolyClockWise = True AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_OUTER_FIX Then alignFaktor = 180 * Math.PI / 180
                                                            If OffsetPolyClockWise = False AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_INNER_FIX Then alignFaktor = 180 * Math.PI / 180
                                                        Else  ' other geometry
                                                            ' For other geometry types, only ALIGN_LEFT_FIX
                                                            ' turns the start symbol by π.
                                                            If OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_LEFT_FIX Then alignFaktor = 180 * Math.PI / 180
                                                        End If
                                                        ' The base direction follows the outgoing segment.
                                                        SymbAngle = SegLine12.Angle + alignFaktor

                                                    Case OOCConfig.OOCConfigData.SymbVertexAngleMode.IN_HALF_OF_ADJOINING
                                                        ' This mode starts with a π turn, which only the
                                                        ' conditions below can clear; ALIGN_ALWAYS always
                                                        ' keeps it.
                                                        Dim alignFaktor As Double = 180 * Math.PI / 180
                                                        If OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment <> OOCConfig.OOCConfigData.SymbAlignment.ALIGN_ALWAYS Then
                                                            If GisGeomInfo.OOCThemeGeomType = 3 Then
                                                                If OffsetPolyClockWise = True AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_INNER_FIX Then alignFaktor = 0 * Math.PI / 180
                                                                If OffsetPolyClockWise = False AndAlso OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_OUTER_FIX Then alignFaktor = 0 * Math.PI / 180
                                                            Else ' other geometry
                                                                If OOCDrawFuncPropsA.SymbVertexStart_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_RIGHT_FIX Then alignFaktor = 0 * Math.PI / 180
                                                            End If
                                                        End If
                                                        ' Bisector angle: the outgoing direction plus half
                                                        ' of AngleDiff from the incoming segment, plus the
                                                        ' alignment turn.
                                                        SymbAngle = SegLine12.Angle + (SegLine01.AngleDiff(SegLine12) / 2) + alignFaktor

                                                    Case OOCConfig.OOCConfigData.SymbVertexAngleMode.EQUAL_TO_OTHER_OBJECT
                                                        ' Only the configured angle and the fixed half turn
                                                        ' below then apply.
                                                        SymbAngle = 0
                                                End Select
                                                ' Start symbols always get an extra π; end symbols
                                                ' do not. E.g. segment angle 0,
                                                ' SymbVertexStart_Angle 90 and no flip give 0 + π/2
                                                ' + π = 3π/2.
                                                SymbAngle = SymbAngle + (OOCDrawFuncPropsA.SymbVertexStart_Angle * Math.PI / 180) + (180 * Math.PI / 180)

                                                ' The symbol sits on the vertex unless a start
                                                ' distance is set, in which case it moves forward
                                                ' along the outgoing segment by the scaled distance.
                                                Dim StartPoint3d As Point3d = OffsetPoly_AllPoints(i)
                                                If Not OOCDrawFuncPropsA.SymbVertexStart_DistFromStart = 0 Then
                                                    ' get correct point on line with distance from start point
                                                    StartPoint3d = TORTERIOAcTools.getPolarPoint(StartPoint3d, OOCDrawFuncPropsA.SymbVertexStart_DistFromStart * DispRepInfo.DrawScale / 1000, SegLine12.Angle)
                                                End If

                                                ' The full name array is passed so the insert
                                                ' routine can use every "|||" entry, not just the
                                                ' one resolved above.
                                                Dim SymbolObj As Autodesk.AutoCAD.DatabaseServices.BlockReference = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, _
                                                                                                                                                   currModelSpace, StartPoint3d, SymbVertexStart_Scale, SymbAngle, DispRepInfo.DrawScale, SymbVertexStart_BlockNames)

                                                ' Properties are applied to the block reference
                                                ' before any explosion.
                                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(SymbolObj, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                                Dim tmpColObjectsReg As DBObjectCollection = New DBObjectCollection
                                                ' When exploding, the resulting pieces take the
                                                ' reference's place in the results; otherwise the
                                                ' reference itself is recorded.
                                                If OOCDrawFuncPropsA.EntExplode = True Then
                                                    ' if required explode block
                                                    tmpColObjectsReg = TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, SymbolObj)
                                                Else
                                                    tmpColObjectsReg.Add(CType(SymbolObj, DBObject))
                                                End If
                                                ' Each piece gets its own clone of GisGeomInfo
                                                ' pointing at that entity, so the result holds one
                                                ' record per entity.
                                                If Not tmpColObjectsReg Is Nothing AndAlso tmpColObjectsReg.Count > 0 Then
                                                    ' gather geominfos of all created objects
                                                    Dim TempGeomInfoReg As OOCAcad.OOCGeomInfo = Nothing
                                                    Dim entColReg As System.Collections.IEnumerator = tmpColObjectsReg.GetEnumerator
                                                    Do While entColReg.MoveNext
                                                        Dim actObjectReg As DBObject = CType(entColReg.Current, DBObject)
                                                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, actObjectReg, OOCDrawFuncPropsA)
                                                        TempGeomInfoReg = GisGeomInfo.Clone
                                                        TempGeomInfoReg.AcadEnt = CType(actObjectReg, Entity)
                                                        TempGeomInfoReg.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                                        TempGeomInfoReg.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                                        ' Base handles are overwritten only when
                                                        ' PolyInsideStr is given; otherwise the cloned value
                                                        ' stays.
                                                        If Not PolyInsideStr Is Nothing Then
                                                            TempGeomInfoReg.DispRepBaseHandles = PolyInsideStr
                                                        End If
                                                        ' Added without a key, so entries are never rejected
                                                        ' as duplicates and keep insertion order.
                                                        colGeomInfos.Add(TempGeomInfoReg, Key:=Nothing, Before:=Nothing, After:=Nothing)
                                                    Loop
                                                    If TypeOf entColReg Is IDisposable Then
                                                        CType(entColReg, IDisposable).Dispose()
                                                    End If
                                                End If
                                                ' delete original symbol (exploded in OOCEnats already)
                                                If Not SymbolObj Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode = True Then
                                                    ' After exploding, the original reference is erased
                                                    ' and disposed, so only its pieces remain in the
                                                    ' drawing and in the results.
                                                    SymbolObj.Erase()
                                                    SymbolObj.Dispose()
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' ---------------- ONE SYMBOL POS AT SEGMENTS END  ---------------------
                                    If SymbVertexEnd_OK = True Then

                                        ' The end side checks the incoming segment against its own
                                        ' SegMinSize and scaled DistFromEnd, mirroring the start
                                        ' check.
                                        If SegLine01.Length > OOCDrawFuncPropsA.SymbVertexEnd_SegMinSize _
                                            AndAlso SegLine01.Length > (OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd * DispRepInfo.DrawScale / 1000) Then

                                            ' The same turning test is applied here with the end
                                            ' side's own minimum angle.
                                            If SegLine01.AngleDiff2(SegLine12) >= (OOCDrawFuncPropsA.SymbVertexEnd_SegMinAngle * Math.PI / 180) Then

                                                Dim SymbAngle As Double = 0
                                                Select Case OOCDrawFuncPropsA.SymbVertexEnd_AngleType
                                                    Case OOCConfig.OOCConfigData.SymbVertexAngleMode.EQUAL_TO_SEGMENT
                                                        Dim alignFaktor As Double = 0
                                                        If GisGeomInfo.OOCThemeGeomType = 3 Then
                                                            ' The end side pairs orientation and alignment
                                                            ' differently from the start side: clockwise with
                                                            ' ALIGN_INNER_FIX, or counter-clockwise with
                                                            ' ALIGN_OUTER_FIX, gives the π turn.
                                                            If OffsetPolyClockWise = True AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_INNER_FIX Then alignFaktor = 180 * Math.PI / 180
                                                            If OffsetPolyClockWise = False AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_OUTER_FIX Then alignFaktor = 180 * Math.PI / 180
                                                        Else  ' other geometry
                                                            ' For other geometry types, ALIGN_RIGHT_FIX flips
                                                            ' the end symbol, where the start side uses
                                                            ' ALIGN_LEFT_FIX.
                                                            If OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_RIGHT_FIX Then alignFaktor = 180 * Math.PI / 180
                                                        End If
                                                        ' The base direction follows the incoming segment.
                                                        SymbAngle = SegLine01.Angle + alignFaktor

                                                    Case OOCConfig.OOCConfigData.SymbVertexAngleMode.IN_HALF_OF_ADJOINING
                                                        Dim alignFaktor As Double = 180 * Math.PI / 180
                                                        If OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment <> OOCConfig.OOCConfigData.SymbAlignment.ALIGN_ALWAYS Then
                                                            If GisGeomInfo.OOCThemeGeomType = 3 Then
                                                                If OffsetPolyClockWise = True AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_INNER_FIX Then alignFaktor = 0 * Math.PI / 180
                                                                If OffsetPolyClockWise = False AndAlso OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_OUTER_FIX Then alignFaktor = 0 * Math.PI / 180
                                                            Else ' other geometry
                                                                If OOCDrawFuncPropsA.SymbVertexEnd_SymbAlignment = OOCConfig.OOCConfigData.SymbAlignment.ALIGN_RIGHT_FIX Then alignFaktor = 0 * Math.PI / 180
                                                            End If
                                                        End If
                                                        ' The half angle is taken from SegLine12 to
                                                        ' SegLine01, the reverse order of the start case,
                                                        ' and added to the incoming direction.
                                                        SymbAngle = SegLine01.Angle + (SegLine12.AngleDiff(SegLine01) / 2) + alignFaktor

                                                    Case OOCConfig.OOCConfigData.SymbVertexAngleMode.EQUAL_TO_OTHER_OBJECT
                                                        SymbAngle = 0
                                                End Select
                                                ' No extra half turn here, unlike the start symbol.
                                                SymbAngle = SymbAngle + (OOCDrawFuncPropsA.SymbVertexEnd_Angle * Math.PI / 180)

                                                ' The symbol sits on the vertex unless an end
                                                ' distance is set, in which case it moves back along
                                                ' the incoming segment.
                                                Dim EndPoint3d As Point3d = OffsetPoly_AllPoints(i)
                                                If Not OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd = 0 Then
                                                    ' get correct point on line with distance from end point
                                                    EndPoint3d = TORTERIOAcTools.getPolarPoint(EndPoint3d, -1 * OOCDrawFuncPropsA.SymbVertexEnd_DistFromEnd * DispRepInfo.DrawScale / 1000, SegLine01.Angle)
                                                End If

                                                ' The end block is inserted and then handled exactly
                                                ' like the start block: properties, optional
                                                ' explode, records, erase.
                                                Dim SymbolObj As Autodesk.AutoCAD.DatabaseServices.BlockReference = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, _
                                                                                                                                            currModelSpace, EndPoint3d, SymbVertexEnd_Scale, SymbAngle, DispRepInfo.DrawScale, SymbVertexEnd_BlockNames)

                                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(SymbolObj, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                                Dim tmpColObjectsReg As DBObjectCollection = New DBObjectCollection
                                                If OOCDrawFuncPropsA.EntExplode = True Then
                                                    ' if required explode block
                                                    tmpColObjectsReg = TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, SymbolObj)
                                                Else
                                                    tmpColObjectsReg.Add(CType(SymbolObj, DBObject))
                                                End If
                                                If Not tmpColObjectsReg Is Nothing AndAlso tmpColObjectsReg.Count > 0 Then
                                                    ' gather geominfos of all created objects
                                                    Dim TempGeomInfoReg As OOCAcad.OOCGeomInfo = Nothing
                                                    Dim entColReg As System.Collections.IEnumerator = tmpColObjectsReg.GetEnumerator
                                                    Do While entColReg.MoveNext
                                                        Dim actObjectReg As DBObject = CType(entColReg.Current, DBObject)
                                                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, actObjectReg, OOCDrawFuncPropsA)
                                                        TempGeomInfoReg = GisGeomInfo.Clone
                                                        TempGeomInfoReg.AcadEnt = CType(actObjectReg, Entity)
                                                        TempGeomInfoReg.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                                        TempGeomInfoReg.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                                        If Not PolyInsideStr Is Nothing Then
                                                            TempGeomInfoReg.DispRepBaseHandles = PolyInsideStr
                                                        End If
                                                        colGeomInfos.Add(TempGeomInfoReg, Key:=Nothing, Before:=Nothing, After:=Nothing)
                                                    Loop
                                                    If TypeOf entColReg Is IDisposable Then
                                                        CType(entColReg, IDisposable).Dispose()
                                                    End If
                                                End If
                                                ' delete original symbol (exploded in OOCEnats already)
                                                If Not SymbolObj Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode = True Then
                                                    SymbolObj.Erase()
                                                    SymbolObj.Dispose()
                                                End If
                                            End If
                                        End If
                                    End If

                                Next

                            End If

                        Loop
                        ' Disposed once all offset polylines have been walked.
                        If TypeOf OffsetPolyCol Is IDisposable Then
                            CType(OffsetPolyCol, IDisposable).Dispose()
                        End If

                    Else
                        ' Reached when offsets exist but neither block name resolves with a
                        ' positive scale.
                        TORTERIOMessaging.MessageAdd2("Blockname not found or not defined " &
                                "(BlockName on SegStart:'" & OOCDrawFuncPropsA.SymbVertexStart_BlockName &
                                "', on SegEnd:'" & OOCDrawFuncPropsA.SymbVertexEnd_BlockName &
                                "')", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            End If
        End If

        ' Records are in vertex order, start before end at each vertex, with base rings ahead of
        ' islands.
        Return colGeomInfos

        On Error GoTo 0              ' ------- gilt für das gesamtenachfolgende Teilprogramm ---------------------

    End Function


    ''' <summary>
    ''' Builds band hatches in two passes, first around the base polygons and then around the
    ''' islands with the offset sign inverted. Each hatch from prepareOffsetBandHatches is added to
    ''' model space here and registered with the transaction. It may then be exploded, and one
    ''' OOCGeomInfo is returned per resulting entity.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_Band(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                ByRef TrAct As Transaction, _
                                ByRef GisGeomInfo As OOCAcad.OOCGeomInfo, _
                                ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                ByRef DispRepInfo As OOCAcad.LstItemDispRep, _
                                ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                ByRef BasePolys As DBObjectCollection, _
                                ByRef BasePolysIslands As DBObjectCollection, _
                                ByRef OffSetToOuterSign As Double, _
                                ByRef PolyInsideStr As String) As Collection

        ' creates band hatches

        Dim colGeomInfos As New Collection

        ' Resume Next is in force, so the Err.Number check after AppendEntity is the explicit
        ' guard against a failed append.
        On Error Resume Next ' --------- gilt für das gesamtenachfolgende Teilprogramm ---------------------

        ' A Width of 0 or less draws nothing and returns the empty collection.
        If OOCDrawFuncPropsA.Width > 0 Then

            ' IsBase selects which polygon set the current pass uses.
            Dim IsBase As Boolean = True
            Dim actOffSetToOuterSign As Double = OffSetToOuterSign

            ' current modelspace
            Dim currModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

            ' Runs exactly twice: base polygons first, then islands, after which the check at the
            ' bottom exits.
            Do

                Dim ActBasePolys As DBObjectCollection = Nothing
                If IsBase = True Then
                    ActBasePolys = BasePolys
                Else
                    ActBasePolys = BasePolysIslands
                    ' Only the island pass negates the sign; e.g. OffSetToOuterSign 1 becomes -1.
                    actOffSetToOuterSign = -1 * OffSetToOuterSign
                End If

                ' An empty or missing polygon set skips that pass but not the other.
                If Not ActBasePolys Is Nothing AndAlso ActBasePolys.Count > 0 Then

                    Dim OffsetAreas As DBObjectCollection = Nothing
                    ' The helper returns the hatches by reference in OffsetAreas; they are added
                    ' to the database below.
                    If prepareOffsetBandHatches(KernelConnDoc, TrAct, currModelSpace, ActBasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, actOffSetToOuterSign, OffsetAreas) Then
                        If Not OffsetAreas Is Nothing AndAlso OffsetAreas.Count > 0 Then

                            Dim OffsetCol As System.Collections.IEnumerator
                            OffsetCol = OffsetAreas.GetEnumerator
                            Do While OffsetCol.MoveNext
                                Dim OffsetHatch As Hatch = CType(OffsetCol.Current, Hatch)

                                ' Properties are set before the hatch joins the database.
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(OffsetHatch, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                                Dim TempObjId As Autodesk.AutoCAD.DatabaseServices.ObjectId
                                ' Clearing first means Err.Number below reflects only the
                                ' AppendEntity call.
                                Err.Clear()
                                TempObjId = currModelSpace.AppendEntity(OffsetHatch)

                                ' A hatch that failed to append is skipped entirely and produces
                                ' no record.
                                If TempObjId.IsValid AndAlso Err.Number = 0 Then

                                    ' Registering the new hatch with the transaction makes it
                                    ' commit or roll back with the caller's work.
                                    TrAct.AddNewlyCreatedDBObject(OffsetHatch, True)

                                    Dim tmpColObjectsReg As DBObjectCollection = New DBObjectCollection
                                    ' SOLID hatches are never exploded, whatever EntExplode says;
                                    ' the pattern name is compared case-insensitively.
                                    If (OOCDrawFuncPropsA.EntExplode = True AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID") Then
                                        ' if required explode hatch
                                        tmpColObjectsReg = TORTERIOAcTools.HatchExplode(TrAct, KernelConnDoc.AcadDocDB, OffsetHatch)
                                    Else
                                        tmpColObjectsReg.Add(CType(OffsetHatch, DBObject))
                                    End If
                                    If Not tmpColObjectsReg Is Nothing AndAlso tmpColObjectsReg.Count > 0 Then
                                        ' gather geominfos of all created objects
                                        Dim TempGeomInfoReg As OOCAcad.OOCGeomInfo = Nothing
                                        Dim entColReg As System.Collections.IEnumerator = tmpColObjectsReg.GetEnumerator
                                        Do While entColReg.MoveNext
                                            Dim actObjectReg As DBObject = CType(entColReg.Current, DBObject)
                                            ' Here the draw order is passed as an integer, with
                                            ' DispOrder 0 mapped to 1 and any other value passed
                                            ' unchanged.
                                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, actObjectReg, CInt(IIf(OOCDrawFuncPropsA.DispOrder = 0, 1, OOCDrawFuncPropsA.DispOrder)))
                                            TempGeomInfoReg = GisGeomInfo.Clone
                                            TempGeomInfoReg.AcadEnt = CType(actObjectReg, Entity)
                                            TempGeomInfoReg.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                            TempGeomInfoReg.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                            If Not PolyInsideStr Is Nothing Then
                                                TempGeomInfoReg.DispRepBaseHandles = PolyInsideStr
                                            End If
                                            colGeomInfos.Add(TempGeomInfoReg, Key:=Nothing, Before:=Nothing, After:=Nothing)
                                        Loop
                                        If TypeOf entColReg Is IDisposable Then
                                            CType(entColReg, IDisposable).Dispose()
                                        End If
                                    End If
                                    ' delete original hatch (exploded already)

                                    If Not OffsetHatch Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode = True AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                        ' Uses the same condition as the explode choice above, so
                                        ' only hatches that were actually exploded are erased.
                                        OffsetHatch.Erase()
                                        OffsetHatch.Dispose()
                                    End If

                                End If

                            Loop
                            If TypeOf OffsetCol Is IDisposable Then
                                CType(OffsetCol, IDisposable).Dispose()
                            End If

                        End If
                    End If
                End If

                ' After the base pass, the loop switches to islands; after the island pass it
                ' leaves.
                If IsBase = True Then
                    IsBase = False
                Else
                    Exit Do
                End If

            Loop

        End If

        ' Records are in hatch order, with base-pass hatches ahead of island-pass hatches.
        Return colGeomInfos
        On Error GoTo 0              ' ------- gilt für das gesamtenachfolgende Teilprogramm ---------------------

    End Function

#End Region

End Class

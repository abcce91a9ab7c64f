' Builds 3D wall meshes for one geometry object by extruding its offset outline polylines upward,
' with an optional flat top region, and returns one cloned geometry-info record per created
' entity. Control runs through stages that a single success flag gates. First, for polygons with a
' segment base theme, it collects the XY vertices of the arcs inside the polygon. Next it prepares
' offset outer and island polylines and reads the terrain height range along the outline. It then
' evaluates the base-height offset and the extrusion height, which may be literal numbers or
' formulas. Finally, for each polyline, it writes a two-row PolyFaceMesh and, for plain polygons,
' a holed top region. All entities are created inside the caller's transaction and collected in
' one list before their properties are set.
Option Strict Off
Option Explicit On

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCExChange
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO_RegUpdate

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.HMap.HMapDGM
Imports TORTERIO.OOC.OOCAcad

Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Returns a Collection of OOCGeomInfo clones, one per mesh or region drawn into model space.
    ''' The collection is empty when 3D updating is off, when the inputs yield nothing to extrude,
    ''' or when an error is caught before any entity is listed.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_Extrude(ByRef KernelConnDoc As OOCKernelConnDoc,
                                                        ByRef TrAct As Transaction,
                                                        ByRef GisGeomInfo As OOCGeomInfo,
                                                        ByRef KernelGeomObj As OOCGeomBase,
                                                        ByRef DispRepInfo As LstItemDispRep,
                                                        ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA,
                                                        DrawFuncID As Integer,
                                                        ByRef BasePolys As DBObjectCollection,
                                                        ByRef BasePolysIslands As DBObjectCollection,
                                                        ByRef OffSetToOuterSign As Double,
                                                        DispRepScale As Double) As Microsoft.VisualBasic.Collection
        ' The result list is created before any check. Every path therefore returns a collection,
        ' never Nothing.
        Dim OOCObjectDBList As New Microsoft.VisualBasic.Collection


        ' The whole extrusion runs only when the drawing's OOCUpdate3DDispReps setting converts to
        ' True. This conversion sits outside the Try, so a value CBool cannot convert is not
        ' handled here.
        If CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) Then
            Try

                '[A] Prepare for extrusion
                Dim SegmBasePnts3d As Point3dCollection = Nothing


                'If the extruded geometry is a polygon, the vertices of the arcs inside the polygon on the segment base theme are collected.
                '  They are used later as top edge points of the extrusion
                If OOCDrawFuncPropsA.SegBaseThemeID > 0 Then

                    ' Segment base points are gathered only for polygon geometries. For any other
                    ' geometry with a segment base theme set, SegmBasePnts3d stays Nothing, and
                    ' the check further down then skips the whole extrusion.
                    If GisGeomInfo.OOCThemeGeomType = TableTypes.Polygon Then
                        Dim ARcs As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetArcsInPolygon(CType(KernelGeomObj, OOCGeomPoly), OOCDrawFuncPropsA.SegBaseThemeID, False)

                        If ARcs IsNot Nothing AndAlso ARcs.Count > 0 Then
                            SegmBasePnts3d = New Point3dCollection

                            'Loop through all the arcs, and remove redundant points
                            For Each Arc1 As OOCGeomArc In ARcs
                                ' Only X and Y are kept, with Z forced to 0. The top vertices
                                ' later take their height from the computed top Z, not from the
                                ' arc.
                                If Arc1.Vertizes IsNot Nothing AndAlso Arc1.Vertizes.Count > 0 Then 'Loop through all 2D/3D segments = points
                                    For Each Vertiz As OOCGeomBaseXYZR In Arc1.Vertizes
                                        Dim ParPnt As New Point3d(Vertiz.X, Vertiz.Y, 0)
                                        ' Duplicate points are skipped, so arcs that share an end
                                        ' vertex add that point once.
                                        If Not SegmBasePnts3d.Contains(ParPnt) Then
                                            SegmBasePnts3d.Add(ParPnt)
                                        End If
                                    Next
                                End If
                            Next

                            ' An empty collection is turned into Nothing, so the check below
                            ' treats "no arc vertices" the same as "no arcs found".
                            If SegmBasePnts3d.Count = 0 Then SegmBasePnts3d = Nothing

                        End If
                    End If
                End If


                ' Drawing goes ahead when no segment base theme is configured, or when one is
                ' configured and at least one arc vertex was found. Example: a polygon with
                ' SegBaseThemeID 7 but no arcs inside it produces no entities.
                If OOCDrawFuncPropsA.SegBaseThemeID <= 0 OrElse SegmBasePnts3d IsNot Nothing Then
                    '[A] Prepare Base Polygon(s)
                    Dim OffSetTmp As Double = OffSetToOuterSign
                    Dim BaseAdd As DBObjectCollection = Nothing
                    Dim BaseSub As DBObjectCollection = Nothing
                    ' BaseSubTemp holds the island regions. They are built at most once per call
                    ' and reused for every outer ring's top region.
                    Dim BaseSubTemp As DBObjectCollection = Nothing
                    Dim createIslandRegionsDone As Boolean = False

                    ' SolidsA collects every mesh and region created, for the property and result
                    ' loop at the end.
                    Dim SolidsA As New DBObjectCollection



                    ' A polyline is built from the raw kernel vertices. It serves as the success
                    ' seed and as the path for terrain sampling. If it cannot be built, ExtVal is
                    ' False and nothing is drawn.
                    Dim TmpPLREg As Polyline = createPLineFromVertArr(KernelGeomObj.Vertizes, KernelConnDoc.Tolerance)
                    Dim ExtVal As Boolean = TmpPLREg IsNot Nothing



                    'Prepare Base Polygon(s)
                    If ExtVal Then ExtVal = prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, OffSetTmp, BaseAdd, 1.0)
                    ' Island rings are prepared only when islands were supplied. They are passed
                    ' the negated offset of the outer rings. BaseAdd and BaseSub are only read
                    ' after these calls.
                    If ExtVal AndAlso BasePolysIslands IsNot Nothing AndAlso BasePolysIslands.Count > 0 Then
                        ExtVal = prepareOffsetPolys(KernelConnDoc, BasePolysIslands, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale, -1.0 * OffSetTmp, BaseSub, 1.0)
                    End If


                    ' These stay 0 when no terrain is used. In that case the HighestZ, Mid and
                    ' LowestZ cases all put the base at AddBaseHgt.
                    Dim DgmZMin As Double = 0
                    Dim DgmZMax As Double = 0
                    Dim DgmValid As Boolean = False
                    Dim DGMID As ObjectId


                    ' Terrain is considered only when it is enabled for the document and the
                    ' base-height type is not QuasiGeologic, which ignores terrain by design of
                    ' the Select below.
                    Dim IsDgm As Boolean = KernelConnDoc.DgmEnabled AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType <> OOC3DBaseHeightTypes.oocQuasiGeologic

                    If ExtVal Then
                        If IsDgm Then
                            Dim DGMName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString()

                            If DGMName IsNot Nothing AndAlso DGMName.Length > 0 Then
                                DGMID = getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, DGMName)

                                If DGMID.IsValid Then
                                    ' The terrain is sampled along the unoffset outline, not the
                                    ' offset rings. The min and max here therefore describe the
                                    ' original footprint.
                                    Dim DgmPnts As Point3dCollection = OOCDrawObjectSingle_getDgmPntsAlongPolyline(KernelConnDoc, TrAct, TmpPLREg, DGMID)

                                    If DgmPnts IsNot Nothing AndAlso DgmPnts.Count > 0 Then
                                        ' Seeding with the opposite extremes lets the first sample
                                        ' replace both values. Example: samples at Z 402.5, 398
                                        ' and 405 give DgmZMin 398 and DgmZMax 405.
                                        DgmZMin = Double.MaxValue
                                        DgmZMax = Double.MinValue

                                        For Each Pnt As Point3d In DgmPnts
                                            If Pnt.Z < DgmZMin Then DgmZMin = Pnt.Z
                                            If Pnt.Z > DgmZMax Then DgmZMax = Pnt.Z
                                        Next

                                        DgmValid = True
                                    End If
                                Else
                                    ' A terrain name was found but no terrain object matches it.
                                    ' The extrusion continues without terrain, and the Z range
                                    ' stays 0.
                                    TORTERIOMessaging.MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                                End If

                            Else
                                ' No terrain name is stored in the drawing. The extrusion still
                                ' continues, only with a different message type.
                                TORTERIOMessaging.MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Geländename vorhanden)", Nothing, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
                            End If

                        End If

                    End If

                    ' From here on, terrain counts as used only if its ID resolved. A default
                    ' ObjectId is not valid, so skipped or failed lookups leave IsDgm False.
                    IsDgm = IsDgm AndAlso DGMID.IsValid


                    Dim AddBaseHgt As Double = 0
                    Dim AddBaseHgtStr As String


                    If ExtVal Then
                        Try
                            'Calculate Hoehenanpassung
                            AddBaseHgtStr = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr
                            ' A value containing "=" is treated as a formula. The text from the
                            ' "=" onward, including it, goes to the kernel evaluator with the
                            ' object's attributes and the display scale. Otherwise the text is
                            ' read as a number.
                            If AddBaseHgtStr.IndexOf("=") >= 0 Then
                                Dim FormStr As String = AddBaseHgtStr.Substring(AddBaseHgtStr.IndexOf("="))
                                ' Commas are turned into dots because Val only accepts a dot as
                                ' the decimal separator. Example: "2,5" becomes "2.5", which gives
                                ' 2.5. Non-numeric text gives 0.
                                AddBaseHgt = Val(KernelConnDoc.Kernel_FormulaEval(FormStr, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Replace(",", "."))
                            Else
                                ' Any failure in this block, including a missing string, is
                                ' swallowed and leaves the base offset at 0.
                                AddBaseHgt = Val(AddBaseHgtStr.Replace(",", "."))
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    Dim HgtTmpStr As String
                    Dim Hgt As Double = 0

                    If ExtVal Then
                        'Calculate Hoehe des Solids
                        HgtTmpStr = OOCDrawFuncPropsA.ThreeDExtrusionHeightStr
                        ' The height is parsed the same way as the base offset, but without its
                        ' own Try. A failure here reaches the outer handler, and nothing is drawn.
                        If HgtTmpStr.IndexOf("=") >= 0 Then
                            Dim FormStr As String = HgtTmpStr.Substring(HgtTmpStr.IndexOf("="))
                            Hgt = Val(KernelConnDoc.Kernel_FormulaEval(FormStr, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing).Replace(",", "."))
                        Else
                            Hgt = Val(HgtTmpStr.Replace(",", "."))
                        End If

                        ' A height of exactly 0 cancels the extrusion. A negative height is
                        ' accepted and puts the top row below the base row.
                        ExtVal = Hgt <> 0
                    End If

                    Dim btr As BlockTableRecord

                    ' Model space is opened for writing only when at least one outer polyline
                    ' exists. Islands alone never produce output.
                    If ExtVal AndAlso BaseAdd IsNot Nothing AndAlso BaseAdd.Count > 0 Then
                        btr = getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

                        ' Pass 0 extrudes the outer rings in BaseAdd, and pass 1 extrudes the
                        ' island rings in BaseSub. Only pass 0 can add a top region.
                        For First As Integer = 0 To 1
                            Dim BasePlys As DBObjectCollection

                            If First = 0 Then
                                BasePlys = BaseAdd
                            Else
                                BasePlys = BaseSub
                            End If

                            If BasePlys IsNot Nothing AndAlso BasePlys.Count > 0 Then
                                For Each PlyTmp As Polyline In BasePlys
                                    Dim PlyFace As New PolyFaceMesh
                                    Dim FaceRec As FaceRecord
                                    Dim Vert As PolyFaceMeshVertex
                                    Dim CPnts As New Point3dCollection


                                    'Add to database
                                    btr.AppendEntity(PlyFace)
                                    ' The mesh must be in the database before vertices can be
                                    ' appended to it. That is why it is added here, before any
                                    ' points are known, and erased again on failure.
                                    TrAct.AddNewlyCreatedDBObject(PlyFace, True)

                                    Try
                                        ' With the Geologic type and a resolved terrain, points
                                        ' are sampled along the offset ring and carry terrain Z.
                                        ' Otherwise the ring's own vertices are used.
                                        If IsDgm AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType = OOC3DBaseHeightTypes.oocGeologic Then
                                            CPnts = OOCDrawObjectSingle_getDgmPntsAlongPolyline(KernelConnDoc, TrAct, PlyTmp, DGMID)
                                        Else
                                            PlyTmp.GetStretchPoints(CPnts)
                                        End If

                                        If CPnts IsNot Nothing AndAlso CPnts.Count > 0 Then
                                            ' Outer rings are reversed when the offset is
                                            ' positive, and island rings are reversed when it is
                                            ' negative. With an offset of exactly 0, no case
                                            ' matches, and both keep their order.
                                            If OffSetTmp > 0 AndAlso First = 0 Then
                                                'Invert direction
                                                Dim CPnts2 As New Point3dCollection

                                                For li As Integer = CPnts.Count - 1 To 0 Step -1
                                                    CPnts2.Add(CPnts(li))
                                                Next

                                                CPnts = CPnts2
                                            ElseIf OffSetTmp < 0 AndAlso First = 0 Then
                                                'Keep direction as is
                                            ElseIf OffSetTmp > 0 AndAlso First = 1 Then
                                                'Keep direction as is
                                            ElseIf OffSetTmp < 0 AndAlso First = 1 Then
                                                'Invert direction
                                                Dim CPnts2 As New Point3dCollection

                                                For li As Integer = CPnts.Count - 1 To 0 Step -1
                                                    CPnts2.Add(CPnts(li))
                                                Next

                                                CPnts = CPnts2
                                            End If


                                            Vert = Nothing
                                            FaceRec = Nothing



                                            Dim ZVal, ZVal2 As Double

                                            ' The base (ZVal) and top (ZVal2) heights are fixed
                                            ' per ring for every type except Geologic. Example:
                                            ' HighestZ with DgmZMax 405, AddBaseHgt 1 and Hgt 3
                                            ' gives a base of 406 and a top of 409. Mid with
                                            ' DgmZMin 398 gives a base of 402.5.
                                            Select Case OOCDrawFuncPropsA.ThreeDBaseHeightType
                                                Case OOC3DBaseHeightTypes.oocHighestZ
                                                    '0=TopEdge
                                                    ZVal = DgmZMax + AddBaseHgt
                                                    ZVal2 = DgmZMax + AddBaseHgt + Hgt
                                                Case OOC3DBaseHeightTypes.oocMidOfHightAndLowestZ
                                                    '1=MidZ
                                                    ZVal = (DgmZMax + DgmZMin) / 2 + AddBaseHgt
                                                    ZVal2 = (DgmZMax + DgmZMin) / 2 + AddBaseHgt + Hgt
                                                Case OOC3DBaseHeightTypes.oocLowestZ
                                                    '2=LowestZ
                                                    ZVal = DgmZMin + AddBaseHgt
                                                    ZVal2 = DgmZMin + AddBaseHgt + Hgt

                                                Case OOC3DBaseHeightTypes.oocQuasiGeologic
                                                    ZVal = AddBaseHgt
                                                    ZVal2 = AddBaseHgt + Hgt
                                                Case OOC3DBaseHeightTypes.oocGeologic
                                                    'ZVal and ZVal2 are applied within loop, for every point one height
                                            End Select

                                            Dim ArrPntsB As Autodesk.AutoCAD.Geometry.Point3d

                                            ' Each base point appends two vertices, the bottom one
                                            ' first and then the top one. Point i therefore owns
                                            ' 1-based mesh vertices 2i+1 and 2i+2, which the face
                                            ' records below rely on.
                                            For PointIndex As Integer = 0 To CPnts.Count - 1
                                                ArrPntsB = CPnts.Item(PointIndex)

                                                ' In the Geologic case, every point gets its own
                                                ' base and top from its Z. The wall then follows the
                                                ' ground, with a constant height.
                                                If OOCDrawFuncPropsA.ThreeDBaseHeightType = OOC3DBaseHeightTypes.oocGeologic Then 'geologisch
                                                    ZVal = ArrPntsB.Z + AddBaseHgt
                                                    ZVal2 = ArrPntsB.Z + AddBaseHgt + Hgt
                                                End If


                                                Vert = New PolyFaceMeshVertex(New Point3d(ArrPntsB.X, ArrPntsB.Y, ZVal))
                                                PlyFace.AppendVertex(Vert)
                                                TrAct.AddNewlyCreatedDBObject(Vert, True)


                                                ' Without segment base points, the top vertex sits
                                                ' straight above the base point.
                                                If SegmBasePnts3d Is Nothing Then
                                                    Vert = New PolyFaceMeshVertex(New Point3d(ArrPntsB.X, ArrPntsB.Y, ZVal2))
                                                Else
                                                    Dim NearestBasePnt As Point3d
                                                    ' With segment base points, the top is pulled toward
                                                    ' the nearest arc vertex. The XY line from the base
                                                    ' point to that vertex is tested against all outer
                                                    ' and island rings.
                                                    NearestBasePnt = getNearestPointInCollection(ArrPntsB, SegmBasePnts3d)
                                                    Dim NearestPntBase As New Point3d(ArrPntsB.X, ArrPntsB.Y, 0)
                                                    Dim NearestPoint2dBase As New Point3d(NearestBasePnt.X, NearestBasePnt.Y, 0)
                                                    Dim LineNear As New Line(NearestPntBase, NearestPoint2dBase)


                                                    Dim IsIntersecting As Boolean = False

                                                    'Check outer base polylines
                                                    For Each Curve1 As Curve In BaseAdd
                                                        Dim IntersectionPoints As Point3dCollection = getIntersectPoints(CType(LineNear, Curve), Curve1, Intersect.OnBothOperands)
                                                        ' The test line starts on a vertex of the current
                                                        ' ring, so one hit there is expected. Only two or
                                                        ' more intersection points with a ring count as
                                                        ' crossing it.
                                                        If IntersectionPoints IsNot Nothing AndAlso IntersectionPoints.Count > 1 Then
                                                            IsIntersecting = True
                                                        End If
                                                        If IsIntersecting = True Then
                                                            Exit For
                                                        End If
                                                    Next
                                                    'Check island base polylines
                                                    If IsIntersecting = False AndAlso BaseSub IsNot Nothing Then
                                                        For Each Curve1 As Curve In BaseSub
                                                            Dim IntersectionPoints As Point3dCollection = getIntersectPoints(CType(LineNear, Curve), Curve1, Intersect.OnBothOperands)
                                                            If IntersectionPoints IsNot Nothing AndAlso IntersectionPoints.Count > 1 Then
                                                                IsIntersecting = True
                                                            End If
                                                            If IsIntersecting = True Then
                                                                Exit For
                                                            End If
                                                        Next
                                                    End If

                                                    ' When nothing is crossed, the top vertex moves to
                                                    ' the arc vertex at top height. When something is
                                                    ' crossed, the top vertex takes the base height at
                                                    ' the same XY, giving a zero-height edge at that
                                                    ' point.
                                                    If IsIntersecting = False Then
                                                        Vert = New PolyFaceMeshVertex(New Point3d(NearestBasePnt.X, NearestBasePnt.Y, ZVal2))
                                                    Else
                                                        Vert = New PolyFaceMeshVertex(New Point3d(ArrPntsB.X, ArrPntsB.Y, ZVal))
                                                    End If

                                                    ' The test line was never added to the database, so
                                                    ' it is disposed here directly.
                                                    LineNear.Dispose()
                                                    LineNear = Nothing
                                                End If

                                                PlyFace.AppendVertex(Vert)
                                                TrAct.AddNewlyCreatedDBObject(Vert, True)
                                            Next


                                            ' Segment i joins bottom i, top i, top i+1 and bottom
                                            ' i+1. Example with 4 points: faces (1,2,4,3),
                                            ' (3,4,6,5) and (5,6,8,7). A single point gives no
                                            ' faces.
                                            For SegInd As Integer = 0 To CPnts.Count - 2
                                                FaceRec = New FaceRecord(2 * SegInd + 1, 2 * SegInd + 2, 2 * SegInd + 4, 2 * SegInd + 3)
                                                PlyFace.AppendFaceRecord(FaceRec)
                                                TrAct.AddNewlyCreatedDBObject(FaceRec, True)
                                            Next

                                            ' Closed rings get one more face joining the last pair
                                            ' back to the first. With 4 points this is (7,8,2,1).
                                            If PlyTmp.Closed Then
                                                FaceRec = New FaceRecord(2 * (CPnts.Count - 1) + 1, 2 * (CPnts.Count - 1) + 2, 2, 1)
                                                PlyFace.AppendFaceRecord(FaceRec)
                                                TrAct.AddNewlyCreatedDBObject(FaceRec, True)
                                            End If

                                            SolidsA.Add(PlyFace)

                                            'If Top or low edge and for first polyline
                                            If First = 0 AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType <> OOC3DBaseHeightTypes.oocGeologic AndAlso
                                           (KernelGeomObj.Theme.Type = TableTypes.Polygon) AndAlso (SegmBasePnts3d Is Nothing) Then
                                                ' The top region is made only for outer rings, for
                                                ' types other than Geologic, for polygon themes and
                                                ' without segment base points. Any error here is
                                                ' swallowed, and the wall mesh already added is
                                                ' kept.
                                                Try
                                                    Dim CurvesCol As New DBObjectCollection
                                                    Dim Regions As DBObjectCollection

                                                    CurvesCol.Add(PlyTmp)

                                                    Regions = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(CurvesCol)

                                                    If Regions IsNot Nothing AndAlso Regions.Count > 0 Then
                                                        ' Island regions are built on the first outer ring
                                                        ' that yields a region. The flag stops them being
                                                        ' rebuilt for later rings, even if none could be
                                                        ' built.
                                                        If createIslandRegionsDone = False Then
                                                            If BaseSub IsNot Nothing AndAlso BaseSub.Count > 0 Then
                                                                BaseSubTemp = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(BaseSub)
                                                            End If

                                                            createIslandRegionsDone = True
                                                        End If

                                                        If BaseSubTemp IsNot Nothing AndAlso BaseSubTemp.Count > 0 Then
                                                            'Subtract island regions if required
                                                            For Each Reg2 As Region In Regions
                                                                For Each IslandReg As Region In BaseSubTemp
                                                                    ' The subtraction empties the region it takes, so each
                                                                    ' outer ring takes a copy of the island.
                                                                    Using IslandCopy As Region = CType(IslandReg.Clone(), Region)
                                                                        Reg2.BooleanOperation(BooleanOperationType.BoolSubtract, IslandCopy)
                                                                    End Using
                                                                Next
                                                            Next
                                                        End If

                                                        ' Regions are created at the ring's own elevation
                                                        ' and then displaced by the top height, so they cap
                                                        ' the wall. Example: a ring at Z 0 with ZVal2 409
                                                        ' gives a region at 409.
                                                        For Each Reg2 As Region In Regions
                                                            'Move regions to correct heights
                                                            Reg2.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, ZVal2)))
                                                            'Add regions to drawing
                                                            btr.AppendEntity(Reg2)
                                                            TrAct.AddNewlyCreatedDBObject(Reg2, True)
                                                            SolidsA.Add(Reg2)
                                                        Next

                                                    End If


                                                Catch ex As Exception
                                                    'Keine Alert-Meldung
                                                End Try
                                            End If
                                        Else
                                            ' No points could be taken from the ring. The mesh
                                            ' already in the database is erased, so no empty mesh
                                            ' is left behind. The handle is reported in hex.
                                            TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Extrusion einer Polylinie (Handle: &h" & Hex(GisGeomInfo.ExternalID) & ")", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                                            If PlyFace IsNot Nothing Then
                                                PlyFace.Erase()
                                                PlyFace.Dispose()
                                            End If
                                        End If

                                    Catch ex As Exception
                                        TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Extrusion einer Polylinie (Handle: &h" & Hex(GisGeomInfo.ExternalID) & ")", ex, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                                        If PlyFace IsNot Nothing Then
                                            PlyFace.Erase()
                                            PlyFace.Dispose()
                                        End If
                                        ' An exception on one ring erases that ring's mesh and
                                        ' moves on to the next polyline, so the other rings still
                                        ' get drawn.
                                        Continue For
                                    End Try

                                Next
                            End If
                        Next

                    End If

                    If ExtVal AndAlso OOCDrawFuncPropsA.ThreeDBaseHeightType <> OOC3DBaseHeightTypes.oocGeologic AndAlso
                  (KernelGeomObj.Theme.Type = TableTypes.Polygon) AndAlso (BaseAdd IsNot Nothing AndAlso BaseAdd.Count > 0) Then
                    End If

                    'Add created entities to result list
                    If ExtVal AndAlso SolidsA IsNot Nothing AndAlso SolidsA.Count > 0 Then
                        'Set properties of the created entities
                        For Each Entt As Entity In SolidsA
                            'Set properties
                            OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, Entt, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)

                            'Set DrawOrderPosition
                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, CType(Entt, DBObject), OOCDrawFuncPropsA)

                            ' Each created mesh or region gets its own clone of the source
                            ' geometry info, pointing at that entity, with the display
                            ' representation, geometry display type and final draw order.
                            Dim GeomInfoNew As OOCGeomInfo
                            Dim IsNewCreated As Boolean = False

                            'Create new GeomInfo-Object from original
                            GeomInfoNew = GisGeomInfo.Clone
                            'Set geometry entity
                            GeomInfoNew.AcadEnt = Entt
                            'Set Display representation
                            GeomInfoNew.OOCDispRepID = CInt(DispRepInfo.ID)
                            'Set gis geometry flag
                            GeomInfoNew.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                            'Set drawing order position
                            GeomInfoNew.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal


                            If GeomInfoNew IsNot Nothing Then
                                OOCObjectDBList.Add(GeomInfoNew)
                            End If
                        Next
                    End If


                End If 'no polygone in geomettry or polygon, but sement based, which exists

            Catch ex As Exception
                ' Errors anywhere in the extrusion are reported with the source handle. Records
                ' already added to the result list are still returned.
                TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Extrusion" & ", GisGeomHandle: &h'" & Hex(GisGeomInfo.ExternalID) & "')", ex, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
            Finally
            End Try
        End If


        ' The list holds only clones for entities that reached the final loop. The caller receives
        ' them in creation order: meshes and regions as they were added.
        Return OOCObjectDBList
    End Function

End Class

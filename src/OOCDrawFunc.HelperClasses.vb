Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Partial Public Class OOCDrawFunc

#Region "Helper types"
    ''' <summary>
    ''' One annotation to draw: the kernel geometry it belongs to, the kernel annotation, the
    ''' annotation's geometry info, its rotation and GIS position, and its stored move offset.
    ''' </summary>
    Friend Class AnnoBase
        Friend pKernelGeomObj As OOCGeomBase
        Friend pAnnotation As OOCGeomAnnotation
        Friend pGeomInfo As OOCAcad.OOCGeomInfo
        Friend pAnnoRot As Double
        Friend pAnnoPosGIS As Point3d
        Friend pMoveX As Double
        Friend pMoveY As Double

        Friend Sub New(ByRef KernelGeomObj As OOCGeomBase, ByRef Annotation As OOCGeomAnnotation, ByRef GeomInfo As OOCAcad.OOCGeomInfo, ByVal AnnoRot As Double, ByVal AnnoPosGIS As Point3d)
            pKernelGeomObj = KernelGeomObj
            pAnnotation = Annotation
            pGeomInfo = GeomInfo
            pAnnoRot = AnnoRot
            pAnnoPosGIS = AnnoPosGIS
            ' The offset of the displayed annotation from its GIS anchor (saveAnnoMoveVector).
            pMoveX = GeomInfo.AnnoMoveX
            pMoveY = GeomInfo.AnnoMoveY
        End Sub
    End Class

    ''' <summary>
    ''' A band around a base curve: the offset curves on side A and side B. Closed pieces that
    ''' the offset of an open curve yields are kept apart in fPolyOffsetsSpecial.
    ''' </summary>
    Friend Class BandPolyObject
        Friend fBasePoly As Curve
        Friend fOffsetsOK As Boolean
        Friend fPolyOffsetsA As New DBObjectCollection
        Friend fPolyOffsetsB As New DBObjectCollection
        Friend fPolyOffsetsSpecial As New DBObjectCollection

        Friend Sub New(ByRef BaseCurve As Curve)
            fBasePoly = BaseCurve
            fOffsetsOK = BaseCurve IsNot Nothing
        End Sub

        ''' <summary>
        ''' Adds the offset curves of the base curve at Dist * Sign to OffsetColl. A distance of 0
        ''' adds a copy of the base curve. False when the offset fails.
        ''' </summary>
        Friend Function Offset(ByRef AcadDoc As Document, ByVal Dist As Double, ByVal Sign As Double, ByRef OffsetColl As DBObjectCollection) As Boolean
            Try
                If Math.Abs(Dist) < OOCDeclarations.GeomTolerance Then
                    OffsetColl.Add(CType(fBasePoly.Clone, Curve))
                    Return True
                End If
                Dim OffsetCurves As DBObjectCollection = TORTERIOAcPLine.offsetCurve(AcadDoc, fBasePoly, Dist * Sign, True, 0, -1)
                If OffsetCurves Is Nothing OrElse OffsetCurves.Count = 0 Then Return False
                For Each OffsetCurve As Curve In OffsetCurves
                    If OffsetCurve.Closed AndAlso Not fBasePoly.Closed Then fPolyOffsetsSpecial.Add(OffsetCurve) Else OffsetColl.Add(OffsetCurve)
                Next
                Return True
            Catch ex As Exception
                MessageAdd2("Fehler bei Offset", ex, MsgTypes.Warning, False, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' For a closed band: the side whose rings enclose the larger area gives the outlines,
        ''' the other side the islands.
        ''' </summary>
        Friend Function getOutlinesAndIslands(ByRef col_outline As DBObjectCollection, ByRef col_islands As DBObjectCollection) As Boolean
            If ringArea(fPolyOffsetsA) >= ringArea(fPolyOffsetsB) Then
                col_outline = fPolyOffsetsA
                col_islands = fPolyOffsetsB
            Else
                col_outline = fPolyOffsetsB
                col_islands = fPolyOffsetsA
            End If
            Return col_outline.Count > 0
        End Function

        Private Shared Function ringArea(ByRef Rings As DBObjectCollection) As Double
            Dim SumArea As Double = 0
            For Each Ring As Curve In Rings
                If Ring.Closed Then SumArea += Math.Abs(Ring.Area)
            Next
            Return SumArea
        End Function

        ''' <summary>
        ''' Disposes the offset curves that did not go into the drawing. The base curve belongs to
        ''' the caller and is kept.
        ''' </summary>
        Friend Sub myDispose()
            For Each OffsetColl As DBObjectCollection In {fPolyOffsetsA, fPolyOffsetsB, fPolyOffsetsSpecial}
                For Each OffsetCurve As DBObject In OffsetColl
                    If Not OffsetCurve.IsDisposed AndAlso OffsetCurve.ObjectId.IsNull Then OffsetCurve.Dispose()
                Next
                OffsetColl.Clear()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A straight segment in the XY plane: its direction angle (0 to 2π) and length.
    ''' </summary>
    Friend Class LineSeg
        Private pStart As Point3d
        Private pEnd As Point3d

        Friend Sub New(ByVal StartPnt As Point3d, ByVal EndPnt As Point3d)
            pStart = StartPnt
            pEnd = EndPnt
        End Sub

        Friend ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(pEnd.Y - pStart.Y, pEnd.X - pStart.X)
                If a < 0 Then a += 2 * Math.PI
                Return a
            End Get
        End Property

        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt((pEnd.X - pStart.X) ^ 2 + (pEnd.Y - pStart.Y) ^ 2)
            End Get
        End Property

        ''' <summary>
        ''' Signed angle from Other's direction to this one, in (-π, π].
        ''' </summary>
        Friend Function AngleDiff(ByVal Other As LineSeg) As Double
            Dim d As Double = Me.Angle - Other.Angle
            If d > Math.PI Then d -= 2 * Math.PI
            If d <= -Math.PI Then d += 2 * Math.PI
            Return d
        End Function

        ''' <summary>
        ''' The bend between the two segments, 0 to π.
        ''' </summary>
        Friend Function AngleDiff2(ByVal Other As LineSeg) As Double
            Return Math.Abs(AngleDiff(Other))
        End Function
    End Class

    ''' <summary>
    ''' A vertex and whether the segment starting there is visible.
    ''' </summary>
    Friend Class PntVisibleStart
        Friend Pnt As Point3d
        Friend VisibleStart As Boolean

        Friend Sub New(ByVal Pnt As Point3d, ByVal VisibleStart As Boolean)
            Me.Pnt = Pnt
            Me.VisibleStart = VisibleStart
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Point array of polylines, lines, arcs, circles and points (OOCDocCommands.getPointsFromEntity).
    ''' </summary>
    Friend Shared Function getPointsFromEntity(ByRef Ent As Entity, ByVal Tolerance As Double, Optional ByVal PointRot As Double = 0) As OOCKernel.TORTERIOArray
        Return OOCDocCommands.getPointsFromEntity(Ent, Tolerance, PointRot)
    End Function

    ''' <summary>
    ''' Offset of the base curves of a line theme by the signed distance (left positive).
    ''' </summary>
    Private Shared Function Kernel_GetArcOffset(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                ByRef BasePolys As DBObjectCollection,
                                                ByRef Offset As Double) As DBObjectCollection
        Return Kernel_GetPolyOffset(KernelConnDoc, BasePolys, Offset, 1.0)
    End Function

    ''' <summary>
    ''' Symbol blocks along the base curves: every BlockDist (from BlockDistStr, per 1000 of the
    ''' drawing scale unless BlockDistIsAbsolute) starting half a distance from the start, or one
    ''' block at the start (SetBlockStart) or the end (SetBlockEnd). Each block is turned to the
    ''' curve direction (FollowLineSymbAlignment, RotationRad); in 3D it is raised to the terrain
    ''' and by ThreeDBaseHeightAddValueStr. Returns one OOCGeomInfo per created entity.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_SymbFollowLine(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                               ByRef TrAct As Transaction,
                                                               ByRef GisGeomInfo As OOCAcad.OOCGeomInfo,
                                                               ByRef KernelGeomObj As OOCGeomBase,
                                                               ByRef DispRepInfo As OOCAcad.LstItemDispRep,
                                                               ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                               ByRef BasePolys As DBObjectCollection,
                                                               ByRef BasePolysIslands As DBObjectCollection,
                                                               ByRef OffSetToOuterSign As Double,
                                                               ByRef PolyInsideStr As String,
                                                               ByVal SetBlockStart As Boolean,
                                                               ByVal SetBlockEnd As Boolean,
                                                               ByVal Is3D As Boolean) As Collection
        Dim ReturnColl As New Collection
        If BasePolys Is Nothing OrElse BasePolys.Count = 0 Then Return ReturnColl
        If Is3D AndAlso Not CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) Then Return ReturnColl

        Try
            Dim BlockDist As Double = 0
            If Not SetBlockStart AndAlso Not SetBlockEnd AndAlso OOCDrawFuncPropsA.BlockDistStr.Trim.Length > 0 Then
                Dim DistStr As String = OOCDrawFuncPropsA.BlockDistStr.Trim
                If DistStr.IndexOf(":"c) >= 0 Then DistStr = Mid(DistStr, DistStr.IndexOf(":"c) + 2).Trim
                BlockDist = Val(KernelConnDoc.Kernel_FormulaEval(DistStr, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale).Trim.Replace(",", "."))
                If Not OOCDrawFuncPropsA.BlockDistIsAbsolute Then BlockDist = BlockDist * DispRepInfo.DrawScale / 1000
            End If

            Dim BlockScale As Double = Math.Abs(OOCDrawFuncPropsA.BlockScale)
            If Not Is3D AndAlso OOCDrawFuncPropsA.BlockScale > 0 Then BlockScale = BlockScale * DispRepInfo.DrawScale / 1000
            If BlockScale <= 0 Then
                MessageAdd2("Fehler bei BlockSkalierung, Wert muß > 0.0 sein")
                Return ReturnColl
            End If
            Dim BlockScale3d As New Scale3d(BlockScale, BlockScale, BlockScale)
            Dim modelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

            For Each BaseCurve As Curve In BasePolys
                Dim CurveLength As Double = BaseCurve.GetDistanceAtParameter(BaseCurve.EndParam)
                ' Distances along the curve where a block goes.
                Dim Dists As New List(Of Double)
                If SetBlockStart Then
                    Dists.Add(0)
                ElseIf SetBlockEnd Then
                    Dists.Add(CurveLength)
                ElseIf BlockDist > 0 Then
                    For d As Double = BlockDist / 2 To CurveLength Step BlockDist
                        Dists.Add(d)
                    Next
                Else
                    Dists.Add(CurveLength / 2)
                End If

                For Each d As Double In Dists
                    Dim InsertPoint As Point3d = BaseCurve.GetPointAtDist(d)
                    Dim Tangent As Vector3d = BaseCurve.GetFirstDerivative(InsertPoint)
                    Dim CurveAngle As Double = Math.Atan2(Tangent.Y, Tangent.X)
                    Dim BlockRot As Double = OOCDrawObjectSingle_SetAnnotationRotation(KernelConnDoc, InsertPoint, CurveAngle, TryCast(BaseCurve, Polyline), OOCDrawFuncPropsA)

                    If Is3D Then
                        Dim DgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString
                        If KernelConnDoc.DgmEnabled AndAlso DgmName.Length > 0 Then
                            Dim DgmID As ObjectId = HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, DgmName)
                            If DgmID.IsValid Then
                                Dim DgmPnt As Point3d = HMap.HMapDGM.getDGMPointFromXY(TrAct, KernelConnDoc.AcadDoc, DgmID, InsertPoint.X, InsertPoint.Y)
                                If Not DgmPnt.Equals(Point3d.Origin) Then InsertPoint = New Point3d(InsertPoint.X, InsertPoint.Y, DgmPnt.Z)
                            Else
                                MessageAdd2("SymbFollowLine3D konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)")
                            End If
                        End If
                        If OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim.Length > 0 Then
                            Dim AddStr As String = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim
                            If AddStr.IndexOf(":"c) >= 0 Then AddStr = Mid(AddStr, AddStr.IndexOf(":"c) + 2).Trim
                            Dim dzAdd As Double = Val(KernelConnDoc.Kernel_FormulaEval(AddStr, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale).Trim.Replace(",", "."))
                            InsertPoint = New Point3d(InsertPoint.X, InsertPoint.Y, InsertPoint.Z + dzAdd)
                        End If
                    End If

                    Dim newBlockRef As BlockReference = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, modelSpace, InsertPoint, BlockScale3d, BlockRot, DispRepInfo.DrawScale, Nothing)
                    If newBlockRef Is Nothing Then Continue For
                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, newBlockRef, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes)

                    Dim entColl As New DBObjectCollection
                    If OOCDrawFuncPropsA.EntExplode Then
                        entColl = TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, newBlockRef)
                    Else
                        entColl.Add(newBlockRef)
                    End If
                    If entColl IsNot Nothing Then
                        For Each acDBObj As DBObject In entColl
                            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, acDBObj, OOCDrawFuncPropsA)
                            Dim GeomInfoLocal As OOCAcad.OOCGeomInfo = GisGeomInfo.Clone()
                            GeomInfoLocal.AcadEnt = CType(acDBObj, Entity)
                            GeomInfoLocal.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                            GeomInfoLocal.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                            If PolyInsideStr IsNot Nothing Then GeomInfoLocal.DispRepBaseHandles = PolyInsideStr
                            ReturnColl.Add(GeomInfoLocal)
                        Next
                    End If
                    If OOCDrawFuncPropsA.EntExplode Then
                        newBlockRef.Erase()
                        newBlockRef.Dispose()
                    End If
                Next
            Next
        Catch ex As Exception
            MessageAdd2("Symbole entlang Linie konnten nicht erstellt werden (Basisobjekt: '" & Hex(KernelGeomObj.ExternalID) & "')", ex, MsgTypes.Warning, False, Nothing)
        End Try

        Return ReturnColl
    End Function

End Class

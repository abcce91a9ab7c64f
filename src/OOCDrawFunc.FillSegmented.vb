' Draws a polygon as a segmented fill. It derives scaled hatch distances from the draw function
' properties and attribute formulas, then asks the kernel connection for a set of segment
' polylines, split either by an angle or against a base theme. Each part becomes a polyline in
' model space, an optional non-associative hatch bounded by that polyline, and an optional visible
' outline. Every entity that is kept is wrapped in a clone of the incoming geometry info and
' returned to the caller. Runtime errors are suppressed throughout, and hatch failures are
' detected only through Err.Number.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Imports TORTERIOTypeDescriptor.TORTERIOType.Types
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOAcadConn
Imports System
Imports System.Math
Imports System.Windows.Forms

Partial Public Class OOCDrawFunc

#Region "Geometry type specific sub functions"
    ''' <summary>
    ''' Must run inside the open transaction TrAct, which owns every entity created here. The result
    ''' is a collection of cloned OOCGeomInfo objects, one for each entity that was kept. It is
    ''' empty when the kernel returns no segments or nothing could be drawn.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_FillSingleSegmented(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                                    ByRef TrAct As Transaction,
                                                                    ByRef GisGeomInfo As OOCAcad.OOCGeomInfo,
                                                                    ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                                                    ByRef DispRepInfo As OOCAcad.LstItemDispRep,
                                                                    ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                                                    ByVal EvalSubObjects As Boolean) As Microsoft.VisualBasic.Collection

        Dim OOCGeomInfoColl As New Microsoft.VisualBasic.Collection
        Dim LastMessageIndex As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MB_App_OOCAcadConn)

        ' From here on, a failing statement is skipped. For example, a failed formula evaluation
        ' leaves MultValue at 0, so no multiplier is applied.
        On Error Resume Next

        ' Configured distances are in thousandths, scaled by the display scale. For example,
        ' SegHatchDist 10 with DrawScale 500 gives 10 / 1000 * 500 = 5 drawing units. The pattern
        ' scales and line widths below are converted the same way.
        Dim SegHatcDist As Double = OOCDrawFuncPropsA.SegHatchDist / 1000 * DispRepInfo.DrawScale

        Dim SegHatchDistBValue As Double
        ' Starts at 1 so that the second distance stays unchanged when no attribute multiplier is
        ' configured or the one given evaluates to zero or less.
        Dim SegHatchDateBMultiplierValue As Double = 1
        Dim UseSubObjects As Boolean

        If OOCDrawFuncPropsA.SegHatchDistAMultiplierAtt.Trim.Length > 0 Then
            ' Commas become dots because Val reads only a dot as the decimal separator. A result
            ' of "2,5" therefore yields 2.5 instead of 2. Results that are non-numeric or not
            ' positive are ignored.
            Dim MultValue As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegHatchDistAMultiplierAtt, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
            If MultValue > 0 Then
                SegHatcDist = SegHatcDist * MultValue
            End If
        End If

        ' Unlike multiplier A, this value is only stored here. It is applied later to
        ' SegHatchDist2, never to the first distance.
        If OOCDrawFuncPropsA.SegHatchDistBMultiplierAtt.Trim.Length > 0 Then
            Dim MultValue As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegHatchDistBMultiplierAtt, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
            If MultValue > 0 Then
                SegHatchDateBMultiplierValue = MultValue
            End If
        End If

        ' Sub-objects count only when the caller asks for them and the list exists and is
        ' non-empty. AndAlso short-circuits, so Count is never read on Nothing.
        UseSubObjects = EvalSubObjects AndAlso (Not GisGeomInfo.OOCObject.OOCSubObjects Is Nothing AndAlso GisGeomInfo.OOCObject.OOCSubObjects.Count > 0)

        Dim SegArray As TORTERIOArray = Nothing

        ' A base theme ID of zero or less selects angle-based segmentation. A positive ID segments
        ' the geometry against that base theme instead.
        If OOCDrawFuncPropsA.SegBaseThemeID <= 0 Then

            If Not UseSubObjects Then
                ' Distance list for the kernel: the first distance always, and the second only
                ' when SegHatchDist2 is positive.
                Dim LastPropVals As New TORTERIOArray
                LastPropVals.Add(SegHatcDist)
                If OOCDrawFuncPropsA.SegHatchDist2 > 0 Then
                    LastPropVals.Add(OOCDrawFuncPropsA.SegHatchDist2 * SegHatchDateBMultiplierValue / 1000 * DispRepInfo.DrawScale)
                End If

                ' The angle formula yields degrees, which are converted to radians. For example,
                ' 90 becomes 90 / 180 * PI = PI/2.
                Dim Angle = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegAngle, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", ".")) / 180 * PI
                SegArray = KernelConnDoc.Kernel_GetAngleSegmentedPoly(GisGeomInfo.OOCThemeID, GisGeomInfo.ExternalID, LastPropVals, Angle)
            Else
                ' One entry per sub-object, each holding the same first distance. SegHatchDist2
                ' and multiplier B play no part in this mode.
                Dim LastAllSubPropVals As New TORTERIOArray
                For i As Integer = 0 To GisGeomInfo.OOCObject.OOCSubObjects.Count - 1
                    LastAllSubPropVals.Add(SegHatcDist)
                Next
                Dim Angle = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.SegAngle, GisGeomInfo.OOCAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", ".")) / 180 * PI
                SegArray = KernelConnDoc.Kernel_GetAngleSegmentedPoly(GisGeomInfo.OOCThemeID, GisGeomInfo.ExternalID, LastAllSubPropVals, Angle)
            End If

        Else

            ' The kernel receives -1 as the second distance when SegHatchDist2 is not set.
            If OOCDrawFuncPropsA.SegHatchDist2 > 0 Then
                Dim LastPropVal As Double = OOCDrawFuncPropsA.SegHatchDist2 * SegHatchDateBMultiplierValue / 1000 * DispRepInfo.DrawScale
                SegArray = KernelConnDoc.Kernel_GetSegmentetPoly(GisGeomInfo.OOCThemeID, OOCDrawFuncPropsA.SegBaseThemeID, GisGeomInfo.ExternalID, SegHatcDist, LastPropVal)
            Else
                SegArray = KernelConnDoc.Kernel_GetSegmentetPoly(GisGeomInfo.OOCThemeID, OOCDrawFuncPropsA.SegBaseThemeID, GisGeomInfo.ExternalID, SegHatcDist, -1)
            End If

        End If

        'Add further GisGeomInfo to draw collector
        If Not SegArray Is Nothing AndAlso SegArray.Count > 0 Then

            'Here we are getting an array of polylines each representing one part of segmented geometry
            'Run along all these polylines and create hatch along them and/or linear shapes
            Dim msp As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)
            ' One-based count of the segment parts returned by the kernel. It drives the
            ' alternation between property sets 1 and 2.
            Dim SegCount As Integer = 0
            For Each ElemArray As TORTERIOArray In SegArray
                SegCount += 1 'counter for segment number (1st-x-th) segment index

                Dim ArrayItem As Integer = 1

                ' Parts made of OOCGeomBaseXYZR points alternate sets: part 1 uses set 1, part 2
                ' uses set 2, part 3 uses set 1 again. Otherwise the first element is an array
                ' whose TempStr carries a zero-based index, so "0" maps to 1 and "1" maps to 2.
                If ElemArray.Item(0).GetType.Equals(GetType(OOCGeomBaseXYZR)) Then
                    'evaluate segment number with break into convex/concave points
                    ArrayItem = IIf(SegCount Mod 2 <> 0, 1, 2)
                Else
                    'evaluate segment number with index in break up line in change of Z-value
                    ArrayItem = Val(CType(ElemArray.Item(0), TORTERIOArray).TempStr.Trim) + 1
                End If

                ' With a base theme, the loop runs once and the whole part is one vertex list. In
                ' angle mode, each element of the part is visited.
                Dim LastX As Integer = 0
                If OOCDrawFuncPropsA.SegBaseThemeID <= 0 Then
                    LastX = ElemArray.Count - 1
                End If
                For i As Integer = 0 To LastX
                    Dim CurPolyVertices As TORTERIOArray = ElemArray

                    ' Only elements that are themselves arrays replace the vertex list. Any other
                    ' element leaves CurPolyVertices pointing at the whole part.
                    If OOCDrawFuncPropsA.SegBaseThemeID <= 0 Then
                        If ElemArray.Item(i).GetType.Equals(GetType(TORTERIOArray)) Then
                            CurPolyVertices = ElemArray.Item(i)
                        End If
                    End If

                    'create pline object with temporary vertexes
                    Dim pl As Polyline = createPLineFromVertArr(CurPolyVertices, KernelConnDoc.Tolerance)

                    ' When no polyline can be built from the vertices, this part produces neither
                    ' a hatch nor an outline.
                    If Not pl Is Nothing Then
                        ' The polyline is appended to model space first, because the hatch loop
                        ' below refers to it by its ObjectId.
                        Dim resId As ObjectId = msp.AppendEntity(pl)
                        TrAct.AddNewlyCreatedDBObject(pl, True)

                        'draw hatch/pline along polyline segment
                        If ((ArrayItem = 1 AndAlso OOCDrawFuncPropsA.SegHatchVisible1) OrElse (ArrayItem = 2 AndAlso OOCDrawFuncPropsA.SegHatchVisible2)) OrElse UseSubObjects Then
                            'DRAW HATCH-----------------------------
                            Err.Clear()
                            ' A hatch is made when the part's property set is visible, or always
                            ' in sub-object mode. Err.Clear above ensures the check on Err.Number
                            ' later reflects only errors raised while building this hatch.
                            Dim ha As Hatch = New Hatch
                            ' Being non-associative, the hatch keeps its shape even if the
                            ' boundary polyline is erased further down.
                            ha.Associative = False

                            ha.HatchObjectType = HatchObjectType.HatchObject

                            If ArrayItem = 1 Then
                                ' Same per-mille scaling as the distances. For example, pattern
                                ' scale 2 with DrawScale 500 gives a scale of 1.
                                ha.PatternScale = OOCDrawFuncPropsA.HatchPatternScale * (DispRepInfo.DrawScale / 1000)

                                ' The final argument selects the property set: False for set 1,
                                ' True for set 2.
                                OOCDrawObjectSingle_SetHatchProperties(TrAct, ha, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle, False)
                            Else
                                ha.PatternScale = OOCDrawFuncPropsA.HatchPatternScale2 * (DispRepInfo.DrawScale / 1000)

                                OOCDrawObjectSingle_SetHatchProperties(TrAct, ha, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle2, True)
                            End If

                            'Add pline with temporary vertexes to hatch
                            Dim resIdCol As New ObjectIdCollection
                            resIdCol.Add(resId)
                            ' The appended polyline is the only, external boundary of the hatch.
                            ha.AppendLoop(HatchLoopTypes.External, resIdCol)

                            ' The fill is computed from the loop before the properties are applied
                            ' and before the hatch enters model space.
                            ha.EvaluateHatch(True)

                            If Not UseSubObjects Then
                                ' The last argument picks the property slot: 1 or 2 for hatches,
                                ' and 3 or 4 for the outline drawn further down.
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, ha, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, ArrayItem)
                            Else
                                ' In sub-object mode, ArrayItem selects the sub-object whose fill
                                ' draw function for this display representation supplies the hatch
                                ' properties.
                                Dim subGeomType As OOCConfigData.OOCObject = CType(GisGeomInfo.OOCObject.OOCSubObjects.Item(ArrayItem), OOCConfigData.OOCObject)
                                Dim SubDrawFunc As OOCConfigData.OOCObjectDrawFunc = OOCDrawObjectSingle_getSubDrawFuncFill(subGeomType, CInt(DispRepInfo.ID))

                                If SubDrawFunc IsNot Nothing Then
                                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, ha, SubDrawFunc.OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                Else
                                    ' With no matching sub draw function, the hatch is silently
                                    ' dropped. Since ha is then Nothing, no failure message is
                                    ' written either.
                                    ha.Dispose()
                                    ha = Nothing
                                End If
                            End If

                            Dim haId As ObjectId = ObjectId.Null
                            If Not ha Is Nothing Then
                                haId = msp.AppendEntity(ha)
                            End If
                            ' The hatch is committed only when the append produced a valid id and
                            ' no error occurred since Err.Clear.
                            If Not ha Is Nothing AndAlso haId.IsValid AndAlso Err.Number = 0 Then
                                TrAct.AddNewlyCreatedDBObject(ha, True)

                                'check hatch pattern for explode
                                Dim ObjColNew As New DBObjectCollection
                                ' Non-solid patterns are exploded into separate entities when
                                ' EntExplode is set. The ToUpper comparison also matches "solid"
                                ' written in any case.
                                If OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                    ObjColNew = TORTERIOAcTools.HatchExplode(TrAct, KernelConnDoc.AcadDocDB, ha)
                                Else
                                    ObjColNew.Add(ha)
                                End If

                                'add generated object infos to collector
                                If Not ObjColNew Is Nothing AndAlso ObjColNew.Count > 0 Then
                                    Dim OOCGeomInfoNew As OOCAcad.OOCGeomInfo = Nothing
                                    For Each acadEntNew As DBObject In ObjColNew
                                        ' Each resulting entity, whether the hatch itself or an
                                        ' exploded piece, gets its draw order and its own cloned
                                        ' info record.
                                        OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, acadEntNew, OOCDrawFuncPropsA)

                                        OOCGeomInfoNew = GisGeomInfo.Clone()
                                        OOCGeomInfoNew.AcadEnt = acadEntNew
                                        OOCGeomInfoNew.OOCDispRepID = DispRepInfo.ID
                                        OOCGeomInfoNew.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                        OOCGeomInfoNew.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                        OOCGeomInfoColl.Add(OOCGeomInfoNew)
                                    Next
                                End If

                                'erase ha object if exploded
                                If Not ha Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                                    ' After an explode, the original hatch is erased, so only the
                                    ' exploded pieces remain in the drawing.
                                    ha.Erase()
                                    ha.Dispose()
                                End If

                            Else
                                If Not ha Is Nothing Then
                                    ha.Dispose()
                                    ha = Nothing

                                    ' The message identifies the source geometry by its ExternalID
                                    ' in hexadecimal and passes along the current Err object.
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Hatch could not be appended to ModelSpace" & " (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", Err(), TORTERIOTools.TORTERIOMessaging.MsgTypes.MB_App_OOCAcadConn, False, Nothing)
                                End If
                            End If

                        End If

                        ' In sub-object mode, PLineDraw1 alone decides whether outlines are kept.
                        ' Otherwise the flag for the part's property set decides.
                        Dim CanDraw As Boolean = False
                        If UseSubObjects Then
                            CanDraw = OOCDrawFuncPropsA.PLineDraw1
                        Else
                            CanDraw = (ArrayItem = 1 AndAlso OOCDrawFuncPropsA.PLineDraw1) OrElse (ArrayItem = 2 AndAlso OOCDrawFuncPropsA.PLineDraw2)
                        End If

                        'DRAW PLINE-----------------------------
                        If CanDraw Then
                            'Add more properties from pline draw function
                            OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, pl, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, ArrayItem + 2)

                            'Set Pline Width 
                            If ArrayItem = 1 Then
                                If OOCDrawFuncPropsA.PLineWidth1 > 0 Then
                                    ' A width of zero or less leaves the polyline's width
                                    ' untouched. Any ArrayItem other than 1 takes width set 2.
                                    pl.ConstantWidth = OOCDrawFuncPropsA.PLineWidth1 * (DispRepInfo.DrawScale / 1000)
                                End If
                            Else
                                If OOCDrawFuncPropsA.PLineWidth2 > 0 Then
                                    pl.ConstantWidth = OOCDrawFuncPropsA.PLineWidth2 * (DispRepInfo.DrawScale / 1000)
                                End If
                            End If

                            Dim OOCGeomInfoNew As OOCAcad.OOCGeomInfo = Nothing

                            'add generated object to collector
                            OOCGeomInfoNew = GisGeomInfo.Clone()
                            OOCGeomInfoNew.AcadEnt = pl
                            OOCGeomInfoNew.OOCDispRepID = DispRepInfo.ID
                            OOCGeomInfoNew.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                            OOCGeomInfoNew.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                            OOCGeomInfoColl.Add(OOCGeomInfoNew)
                        Else
                            'Erase pline
                            pl.Erase()
                            ' An unwanted outline is erased from the drawing. The hatch built on
                            ' it survives because it is non-associative.
                            pl.Dispose()
                        End If
                        pl = Nothing
                        'DRAW PLINE-----------------------------
                    End If
                Next
            Next

        End If


        ' Holds the cloned info records in creation order: hatch entities come before the outline
        ' of the same part.
        Return OOCGeomInfoColl
        On Error GoTo 0
    End Function

#End Region

End Class

' Builds AutoCAD polylines from kernel vertex arrays to serve as the base outlines of draw
' functions, and gathers the annotation block references that belong to a graphic. prepareBasePoly
' and prepareBasePolyDissolved follow the same path: create the outer polyline, work out the
' offset-to-outer sign when an offset applies, pass it through
' prepareBasePoly_splitPolybyNeighbour, then build island polylines, reversing any island whose
' sign differs from the outer one. prepareBasePolyDissolved keeps a per-key handle collection in
' KernelConnDoc.pCalcedDissolvedBaseHandles, so a shared dissolved outline is built only for the
' first member object asked for it. prepareAnnotations fetches annotations by polygon or by
' external ID, filters them by scale and moves blocks whose kernel position has changed.
Option Explicit On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Partial Public Class OOCDrawFunc

#Region "prepareBasePoly - 1. Basis to create GisGraphics"

    ''' <summary>
    ''' Prepare base polygon, split by neighbour and get islands
    ''' </summary>
    ''' <param name="HasToCalcOffsetSign">without this flag, offset sign will only be calculated when :
    ''' if <see cref="TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase.Theme">Theme</see>.Type = 3 AndAlso (has to offset between dispreps OrElse offsetatt) 
    ''' With this flag, it is calculated, when Theme.Tye = 3 even if there is no offset funtion</param>
    Friend Shared Function prepareBasePoly(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                     ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                     ByRef DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc, _
                                     ByRef RetPolys As DBObjectCollection, _
                                     ByRef RetPolysIslands As DBObjectCollection, _
                                     ByVal CalcIslands As Boolean, _
                                     ByRef OffSetToOuterSign As Double, _
                                     ByVal HasToCalcOffsetSign As Boolean) As Boolean
        Dim RetVal As Boolean = True
        ' Both collections are created before the Try, so callers get non-null collections even
        ' when building fails.
        RetPolys = New DBObjectCollection
        RetPolysIslands = New DBObjectCollection

        Try
            Dim ApplyOffset As Boolean = False
            Dim aPolyline As Polyline
            Dim lVertizes As OOCKernel.TORTERIOArray = KernelGeomObj.Vertizes

            aPolyline = createPLineFromVertArr(lVertizes, KernelConnDoc.Tolerance)
            ' Writes back whatever array reference lVertizes holds after the call, so later reads
            ' of KernelGeomObj.Vertizes use the same array the polyline was built from.
            KernelGeomObj.Vertizes = DirectCast(lVertizes, OOCKernel.TORTERIOArray)

            ' A sign of 1 is the default when no offset is in play or the theme type is not 3.
            OffSetToOuterSign = 1
            If KernelGeomObj.Theme.Type = 3 Then
                ' An offset counts as active when forced by the flag, when |OffsetDist| exceeds
                ' the tolerance, or when an offset attribute is named; e.g. OffsetDist 0.0005 with
                ' tolerance 0.001 and no attribute is not active.
                If HasToCalcOffsetSign OrElse (Math.Abs(DrawFunc.OOCDrawFuncPropsA.OffsetDist) > KernelConnDoc.Tolerance OrElse DrawFunc.OOCDrawFuncPropsA.OffsetDistAttribute.Trim.Length > 0) Then
                    ApplyOffset = True
                    ' The sign is measured by a trial offset of cTestOffsetDist on the outer
                    ' polyline and is later compared with each island's sign.
                    OffSetToOuterSign = TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc, aPolyline, cTestOffsetDist)
                End If

                '---------------------------------------------------
                'split by neighbours
                '---------------------------------------------------
                RetPolys = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc, KernelGeomObj, aPolyline, KernelGeomObj.Vertizes, DrawFunc)

                '---------------------------------------------------
                'look for possibly there are
                'islands
                '---------------------------------------------------
                If CalcIslands AndAlso Not KernelGeomObj.ChildObjects Is Nothing AndAlso DirectCast(KernelGeomObj.ChildObjects, ArrayList).Count > 0 Then
                    ' The DirectCast requires a polygon geometry object; if it is not one, the
                    ' exception ends up in the empty Catch and only the outer pieces are returned.
                    Dim IslandHandles As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetChildDissolvedOutline(DirectCast(KernelGeomObj, OOCGeomPoly), Nothing, True)
                    If Not IslandHandles Is Nothing AndAlso IslandHandles.Count > 0 Then
                        For Each aHandleArray As OOCKernel.TORTERIOArray In IslandHandles
                            Dim aRevHandleArray As OOCKernel.TORTERIOArray = aHandleArray
                            aPolyline = createPLineFromVertArr(aRevHandleArray, KernelConnDoc.Tolerance)

                            ' A differing sign means the island runs the other way round from the
                            ' outer polygon, so it is rebuilt from reversed vertices so that one
                            ' common offset sign fits both; no check is made when no offset
                            ' applies.
                            If ApplyOffset AndAlso OffSetToOuterSign <> TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc, aPolyline, cTestOffsetDist) Then
                                'wenn die inselhandles einen gemeinsamen offset setzen wie das base polygön, missts umgedreht werden
                                aPolyline.Dispose()
                                aPolyline = Nothing
                                aRevHandleArray.Reverse()
                                aPolyline = createPLineFromVertArr(aRevHandleArray, KernelConnDoc.Tolerance)
                            End If
                            ' The polyline builder may return Nothing, and such islands are
                            ' skipped.
                            If Not aPolyline Is Nothing Then
                                ' The island array is passed in its possibly reversed order, so
                                ' the neighbour lookup follows the same vertex order as the
                                ' polyline.
                                Dim RetPolys2 As DBObjectCollection = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc, KernelGeomObj, aPolyline, aRevHandleArray, DrawFunc)
                                For Each aAddPoly As Curve In RetPolys2
                                    RetPolysIslands.Add(aAddPoly)
                                Next
                            End If
                        Next
                    End If
                End If
            Else
                ' Non-type-3 geometry yields exactly one polyline and no islands.
                RetPolys.Add(aPolyline)
            End If
        Catch ex As System.Exception
        End Try

        ' True only when at least one outer piece or island piece was produced.
        Return RetVal AndAlso (RetPolys.Count > 0 OrElse RetPolysIslands.Count > 0)
    End Function

    ''' <summary>
    ''' Methods to determine annotations for graphics to be drawn
    ''' - either by <see cref="TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase.ExternalID">ExternalID</see> from last level
    ''' - or by polygon
    ''' </summary>
    Private Shared Function prepareAnnotations(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                               ByRef TrAct As Transaction, _
                                               ByRef GisGeomInfo As OOCAcad.OOCGeomInfo, _
                                               ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                               ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                               ByRef RetAnnoBaseColl As Collection, _
                                               ByVal DispRepScale As Double) As Boolean
        ' Stays False unless at least one AnnoBase is collected.
        Dim RetVal As Boolean = False
        RetAnnoBaseColl = New Collection
        Dim lstPrev_KernelAnnotations As OOCKernel.TORTERIOArray = Nothing

        '----------------------------------------------------------
        'need to get annotations, whereby a polygon is used for referencing
        '----------------------------------------------------------
        If getAnnoByPolygon_whenNotGisControlled AndAlso _
            (KernelGeomObj.Theme.Type = 3 AndAlso _
             Not KernelGeomObj.Theme.IsGisControlled) Then
            lstPrev_KernelAnnotations = KernelConnDoc.Kernel_GetAnnotationsInPoly(KernelGeomObj.Theme.ID, _
                                                                                  KernelGeomObj.ExternalID)
        Else
            lstPrev_KernelAnnotations = KernelConnDoc.Kernel_GetAnnotations(KernelGeomObj.Theme.ID, KernelGeomObj.ExternalID)
        End If
        If Not lstPrev_KernelAnnotations Is Nothing AndAlso lstPrev_KernelAnnotations.Count > 0 Then
            '--------------------------------------------------------------
            'get OOCObject for Annotationpoint
            '--------------------------------------------------------------
            For Each aKernelAnno As OOCGeomAnnotation In lstPrev_KernelAnnotations
                ' Only single-vertex (point) annotations are handled; annotations with no vertices
                ' or several vertices are skipped.
                If Not aKernelAnno.Vertizes Is Nothing AndAlso aKernelAnno.Vertizes.Count = 1 Then
                    ' The annotation's external ID is a drawing handle; it is turned into an
                    ' ObjectId to load the annotation entity's info in the caller's transaction.
                    Dim aAnnotationOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(KernelConnDoc.AcadDocDB, aKernelAnno.ExternalID), TrAct)
                    If Not aAnnotationOOCGeomInfo Is Nothing Then
                        ' The scale filter is bypassed when the document is set to show all
                        ' display representations.
                        If KernelConnDoc.OOCScalesToShow_DispRepShowAll OrElse aAnnotationOOCGeomInfo.getShowByScale(DispRepScale) Then
                            ' Ties the annotation to the graphic being drawn.
                            aAnnotationOOCGeomInfo.GisGeomHandle = GisGeomInfo.GisGeomHandle
                            Dim aVert As OOCGeomBaseXYZR = DirectCast(aKernelAnno.Vertizes.Item(0), OOCGeomBaseXYZR)
                            ' Z is forced to 0, so the position check below compares only plan
                            ' positions.
                            Dim aPosAnnotation As New Point3d(aVert.X, aVert.Y, 0)

                            '----------------------------------------------------------------------
                            'Rotation des Annotationspoints retournieren und weiterverfolgen da sonst 
                            'die Verbindungslinien im falschen Winkel im Zusammentreffen zur Annotation stehen
                            'Rotation soll auch weiterhin getriggert werden, da sonst die Darstellunge nicht flüssig ineinander
                            'übergehen
                            '----------------------------------------------------------------------
                            Dim RetRotation As Double = OOCDrawObjectSingle_SetAnnotationRotation(KernelConnDoc, _
                                                                                                  aPosAnnotation, _
                                                                                                  aVert.Rotation, _
                                                                                                  TryCast(GisGeomInfo.AcadEnt, Polyline), _
                                                                                                  OOCDrawFuncPropsA)
                            'correct position from kernel, if necessary (happens after move of theme (double-check)
                            'old position will be corrected according too the new position
                            If aPosAnnotation.DistanceTo(DirectCast(aAnnotationOOCGeomInfo.AcadEnt, BlockReference).Position) > KernelConnDoc.Tolerance Then
                                Dim BlRef As BlockReference = CType(TrAct.GetObject(aAnnotationOOCGeomInfo.AcadEnt.ObjectId, OpenMode.ForWrite), BlockReference)
                                BlRef.Position = aPosAnnotation
                                ' The block stores the rotation less the configured RotationRad,
                                ' while AnnoBase keeps the full value; e.g. RetRotation 1.0 and
                                ' RotationRad 0.25 give a block rotation of 0.75.
                                BlRef.Rotation = RetRotation - OOCDrawFuncPropsA.RotationRad
                            End If
                            RetAnnoBaseColl.Add(New AnnoBase(KernelGeomObj,
                                    aKernelAnno, _
                                    aAnnotationOOCGeomInfo, _
                                    RetRotation, _
                                    aPosAnnotation))
                        End If
                    End If
                End If
            Next
            RetVal = Not RetAnnoBaseColl Is Nothing AndAlso RetAnnoBaseColl.Count > 0
        End If


        Return RetVal
    End Function

    ''' <summary>
    ''' Prepares the dissolved outline polygons and their islands
    ''' </summary>
    ''' <param name="HasToCalcOffsetSign">without this flag, offset sign will only be calculated when :
    ''' if <see cref="TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase.Theme">Theme</see>.Type = 3 AndAlso (has to offset between dispreps OrElse offsetatt) 
    ''' With this flag, it is calculated, when Theme.Tye = 3 even if there is no offset funtion</param>
    Friend Shared Function prepareBasePolyDissolved(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                    ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                    ByRef DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc, _
                                                    ByRef DissolvedHandlesColl As Collection, _
                                                    ByRef RetPolys As DBObjectCollection, _
                                                    ByRef RetPolysIslands As DBObjectCollection,
                                                    ByRef RetExternalIDListStr As String, _
                                                    ByVal CalcIslands As Boolean, _
                                                    ByRef OffSetToOuterSign As Double, _
                                                    ByVal HasToCalcOffsetSign As Boolean,
                                                    Optional ByVal DissolveAnyway As Boolean = False,
                                                    Optional ByVal ExactChildCheck As Boolean = False) As Boolean
        ' Also returns False when this object's outline was already built by an earlier call under
        ' the same key.
        Dim RetVal As Boolean = False
        'OOCUpdateComlexDispReps
        If DissolveAnyway OrElse (KernelConnDoc.pCalcDissolvedOutline AndAlso
                                  KernelConnDoc.OOCDrawingInfo.Item("OOCUpdateComlexDispReps")) Then
            Dim aCalcedDissolvedBaseHandles As Collection = Nothing
            Dim isFirstTimeCalc As Boolean = True
            Dim aKey As String = ""
            ' The cache key is per draw function ID when no DissolveName is set; otherwise per
            ' display representation and name, e.g. DispReprVID 7 and name "A" give
            ' "TORTERIOKey_7_A", so draw functions sharing both also share one cache.
            If DrawFunc.OOCDrawFuncPropsA.DissolveName.Trim.Length = 0 Then
                aKey = "TORTERIOKey_" & DrawFunc.ID.ToString
            Else
                aKey = "TORTERIOKey_" & DrawFunc.DispReprVID.ToString & "_" & DrawFunc.OOCDrawFuncPropsA.DissolveName.Trim
            End If
            ' The cache lives on KernelConnDoc, so it persists across calls for different objects.
            If Not KernelConnDoc.pCalcedDissolvedBaseHandles.Contains(aKey) Then
                aCalcedDissolvedBaseHandles = New Collection
                KernelConnDoc.pCalcedDissolvedBaseHandles.Add(aCalcedDissolvedBaseHandles, aKey)
            Else
                aCalcedDissolvedBaseHandles = KernelConnDoc.pCalcedDissolvedBaseHandles.Item(aKey)
                ' The object's ID is looked up as upper-case hex, e.g. ExternalID 255 gives
                ' "TORTERIOKey_FF"; a hit means the object already belongs to an outline built
                ' under this key.
                If aCalcedDissolvedBaseHandles.Contains("TORTERIOKey_" & Hex(KernelGeomObj.ExternalID)) Then
                    isFirstTimeCalc = False
                End If
            End If
            ' The caller receives the shared cache even when this object is skipped.
            DissolvedHandlesColl = aCalcedDissolvedBaseHandles
            If isFirstTimeCalc Then
                Dim DissolvedOutlineAtt_HandleOut_Arr As OOCKernel.TORTERIOArray = Nothing
                ' Removing the separators means a value such as ";;" counts as empty and falls
                ' through to the attribute-based modes.
                If DrawFunc.OOCDrawFuncPropsA.DissolveOOCObjIDs.Trim.Replace(";", "").Length > 0 Then
                    'only especified attribute values
                    Dim lArrOOCAttributeValueCollection As New OOCKernel.TORTERIOArray
                    Dim alstOOCObjIDs As String() = DrawFunc.OOCDrawFuncPropsA.DissolveOOCObjIDs.Trim.Split(";")
                    For Each ID1 As String In alstOOCObjIDs
                        ' Val filters out blank, non-numeric and zero entries; e.g. "12;abc;0;"
                        ' keeps only 12.
                        If Val(ID1.Trim) > 0 Then
                            Dim aOOCAttributeValuesColl As New Collection
                            Dim aAttributeValue As OOCKernel.TORTERIOAttribute
                            ' Each object ID becomes its own one-attribute collection keyed by its
                            ' OOCObjectID attribute, and the kernel receives the list of these
                            ' sets.
                            aAttributeValue = New OOCKernel.TORTERIOAttribute("OOCObjectID", ID1.Trim)
                            aOOCAttributeValuesColl.Add(aAttributeValue, aAttributeValue.Key)
                            lArrOOCAttributeValueCollection.Add(aOOCAttributeValuesColl)
                        End If
                    Next
                    If Not lArrOOCAttributeValueCollection Is Nothing AndAlso lArrOOCAttributeValueCollection.Count > 0 Then
                        DissolvedOutlineAtt_HandleOut_Arr = KernelConnDoc.Kernel_GetDisolvedOutlineAttributeAr(KernelGeomObj.Theme.ID,
                                                                              KernelGeomObj.ExternalID,
                                                                              lArrOOCAttributeValueCollection, True, ExactChildCheck)
                    End If
                Else
                    If Not DrawFunc.OOCDrawFuncPropsA.DissolveIncludeAttNames Is Nothing AndAlso DrawFunc.OOCDrawFuncPropsA.DissolveIncludeAttNames.Length > 0 Then
                        'only especified attributes
                        Dim lAttColl As New Collection
                        ' Wrapping the list and each name in semicolons and upper-casing both
                        ' makes matching whole-name and case-insensitive; e.g. "Area;Type" matches
                        ' TYPE but not TYP.
                        Dim lcmpStr As String = (";" & DrawFunc.OOCDrawFuncPropsA.DissolveIncludeAttNames & ";").ToUpper
                        For Each aAttrib As OOCKernel.TORTERIOAttribute In KernelGeomObj.Attributes
                            If lcmpStr.Contains(";" & aAttrib.Name.ToUpper & ";") Then
                                lAttColl.Add(aAttrib, aAttrib.Key)
                            End If
                        Next
                        DissolvedOutlineAtt_HandleOut_Arr = KernelConnDoc.Kernel_GetDissolvedOutline(KernelGeomObj.Theme.ID, KernelGeomObj.ExternalID, lAttColl, True, ExactChildCheck)
                    ElseIf Not DrawFunc.OOCDrawFuncPropsA.DissolveExludeAttNames Is Nothing AndAlso DrawFunc.OOCDrawFuncPropsA.DissolveExludeAttNames.Length > 0 Then
                        'all attributes except the excluded
                        Dim lAttColl As New Collection
                        ' Same semicolon matching as the include list, but inverted, so every
                        ' attribute not named is kept.
                        Dim lcmpStr As String = (";" & DrawFunc.OOCDrawFuncPropsA.DissolveExludeAttNames & ";").ToUpper
                        For Each aAttrib As OOCKernel.TORTERIOAttribute In KernelGeomObj.Attributes
                            If Not lcmpStr.Contains(";" & aAttrib.Name.ToUpper & ";") Then
                                OOCDeclarations.addAttributeToCollection(lAttColl, aAttrib)
                            End If
                        Next
                        DissolvedOutlineAtt_HandleOut_Arr = KernelConnDoc.Kernel_GetDissolvedOutline(KernelGeomObj.Theme.ID, KernelGeomObj.ExternalID, lAttColl, True, ExactChildCheck)
                    Else
                        ' Without ID, include or exclude lists, all of the object's attributes are
                        ' used.
                        DissolvedOutlineAtt_HandleOut_Arr = KernelConnDoc.Kernel_GetDissolvedOutline(KernelGeomObj.Theme.ID, KernelGeomObj.ExternalID, KernelGeomObj.Attributes, True, ExactChildCheck)
                    End If
                End If
                ' Element 0 is the outer outline and must hold vertices; any further elements are
                ' islands.
                If Not DissolvedOutlineAtt_HandleOut_Arr Is Nothing AndAlso
                    DissolvedOutlineAtt_HandleOut_Arr.Count > 0 AndAlso
                    Not DirectCast(DissolvedOutlineAtt_HandleOut_Arr(0), OOCKernel.TORTERIOArray).Count <= 0 Then
                    ' The outer outline's TempStr carries the semicolon-separated hex IDs of the
                    ' objects merged into it.
                    RetExternalIDListStr = DirectCast(DissolvedOutlineAtt_HandleOut_Arr(0), OOCKernel.TORTERIOArray).TempStr
                    Dim aAddedHandles As String = ""
                    If Not RetExternalIDListStr Is Nothing AndAlso
                        RetExternalIDListStr.Trim.Length > 0 Then
                        'ensure, that onlye one dissolved path is drawn (even if 2 not connected dispreps are quest for the same set of graph objs)
                        Dim aDissolvedOutlinesArr As String() = RetExternalIDListStr.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                        If aDissolvedOutlinesArr IsNot Nothing AndAlso Not aDissolvedOutlinesArr.GetUpperBound(0) < 0 Then
                            For i = 0 To aDissolvedOutlinesArr.GetUpperBound(0)
                                If Not aCalcedDissolvedBaseHandles.Contains("TORTERIOKey_" & aDissolvedOutlinesArr(i)) Then
                                    aCalcedDissolvedBaseHandles.Add(aDissolvedOutlinesArr(i), "TORTERIOKey_" & aDissolvedOutlinesArr(i))
                                End If
                                aDissolvedOutlinesArr(i) = CLng("&h" & aDissolvedOutlinesArr(i)).ToString
                            Next
                            aAddedHandles = Join(aDissolvedOutlinesArr, ";")
                        End If
                    End If


                    ' The ByRef collections are replaced only once an outline exists; when
                    ' skipped, callers keep whatever they passed in.
                    RetPolys = New DBObjectCollection
                    RetPolysIslands = New DBObjectCollection

                    Dim aPolyline As Polyline
                    aPolyline = createPLineFromVertArr(DirectCast(DissolvedOutlineAtt_HandleOut_Arr(0), OOCKernel.TORTERIOArray), KernelConnDoc.Tolerance)
                    OffSetToOuterSign = 1
                    Dim ApplyOffset As Boolean = False
                    ' Same offset rule as prepareBasePoly, but without its theme-type check.
                    If HasToCalcOffsetSign OrElse (Math.Abs(DrawFunc.OOCDrawFuncPropsA.OffsetDist) > KernelConnDoc.Tolerance OrElse DrawFunc.OOCDrawFuncPropsA.OffsetDistAttribute.Trim.Length > 0) Then
                        ApplyOffset = True
                        OffSetToOuterSign = TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc, aPolyline, cTestOffsetDist)
                    End If

                    'split by neighbours
                    RetPolys = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc, KernelGeomObj, aPolyline, DirectCast(DissolvedOutlineAtt_HandleOut_Arr(0), OOCKernel.TORTERIOArray), DrawFunc)
                    If CalcIslands AndAlso DissolvedOutlineAtt_HandleOut_Arr.Count > 1 Then
                        ' Islands are elements 1 to Count-1 of the kernel result.
                        For i = 1 To DissolvedOutlineAtt_HandleOut_Arr.Count - 1
                            Dim aIslandPolyline As Polyline
                            Dim alstHandlesArr As OOCKernel.TORTERIOArray = DissolvedOutlineAtt_HandleOut_Arr.Item(i)
                            aIslandPolyline = createPLineFromVertArr(alstHandlesArr, KernelConnDoc.Tolerance)
                            ' Islands whose orientation differs from the outer outline's are
                            ' reversed in place and rebuilt, as in prepareBasePoly.
                            If ApplyOffset AndAlso OffSetToOuterSign <> TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine.PolyOffset_getOffSetToOuterSign(KernelConnDoc.AcadDoc, aIslandPolyline, cTestOffsetDist) Then
                                'wenn die inselhandles einen gemeinsamen offset setzen wie das base polygön, missts umgedreht werden
                                aIslandPolyline.Dispose()
                                aIslandPolyline = Nothing
                                alstHandlesArr.Reverse()
                                aIslandPolyline = createPLineFromVertArr(alstHandlesArr, KernelConnDoc.Tolerance)
                            End If
                            If Not aIslandPolyline Is Nothing Then
                                '3-5-2010: TempStr for Tracing from First Dissovle Path added
                                alstHandlesArr.TempStr = DirectCast(DissolvedOutlineAtt_HandleOut_Arr(0), OOCKernel.TORTERIOArray).TempStr
                                Dim FoundPoly As DBObjectCollection = prepareBasePoly_splitPolybyNeighbour(KernelConnDoc, KernelGeomObj, aIslandPolyline, alstHandlesArr, DrawFunc)
                                For Each aIsland As Curve In FoundPoly

                                    ' An island piece is dropped as a duplicate when an already
                                    ' collected island matches it in area and length within
                                    ' cTestOffsetDist, and both its start point and the point at
                                    ' half its end parameter lie within cTestOffsetDist of that
                                    ' island.
                                    Dim IsBefounden As Boolean = True
                                    If RetPolysIslands.Count > 0 Then
                                        For Each aIsland2 As Curve In RetPolysIslands
                                            If Math.Abs(aIsland.Area - aIsland2.Area) < cTestOffsetDist AndAlso
                                                Math.Abs(aIsland.GetDistanceAtParameter(aIsland.EndParam) - aIsland2.GetDistanceAtParameter(aIsland2.EndParam)) < cTestOffsetDist Then

                                                Dim aPointStart As Point3d = aIsland.StartPoint
                                                If aIsland2.GetClosestPointTo(aPointStart, False).DistanceTo(aPointStart) < cTestOffsetDist Then
                                                    'Start point is closest point
                                                    Dim aPointMiddle As Point3d = aIsland.GetPointAtParameter(aIsland.EndParam / 2)
                                                    If aIsland2.GetClosestPointTo(aPointMiddle, False).DistanceTo(aPointMiddle) < cTestOffsetDist Then
                                                        'Also mid of Obj is on other island poly
                                                        IsBefounden = False
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    If IsBefounden Then
                                        RetPolysIslands.Add(aIsland)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Only outer pieces count; islands alone do not make the result True, unlike
                    ' in prepareBasePoly.
                    RetVal = RetPolys.Count > 0
                End If
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Prepare one Base segment
    ''' </summary>
    ''' <param name="Vertizes">
    ''' If filled these separator-string is added to the neighbours to watch out in string (No Vert)
    ''' String is given back as <see cref="TORTERIO.OOC.OOCKernel.TORTERIOArray.TempStr">TmpStr</see>
    ''' if Nothing, NobjIDs are got from DB 
    ''' </param>
    Private Shared Function prepareBasePoly_splitPolybyNeighbour(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                                 ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                                 ByRef SourcePoly As Curve, _
                                                                 ByRef Vertizes As OOCKernel.TORTERIOArray, _
                                                                 ByRef DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc) As DBObjectCollection
        ' Either the pieces from the neighbour split or just the unchanged source curve.
        Dim RetPolys As New DBObjectCollection

        ' Splitting needs both a neighbour-dependent draw function and the drawing info flag for
        ' neighbour-dependent display representations; otherwise the source is returned whole.
        If DrawFunc.isNeighbourDepending AndAlso _
           KernelConnDoc.OOCDrawingInfo.Item("OOCCalcNeighbourDependingDispReps") Then
            Dim lNeighbourOOCObjectArr As OOCKernel.TORTERIOArray = Nothing
            ' The ID list starts with the object's own external ID in decimal and is passed with
            ' the neighbour query and to the second split.
            Dim loJVertizes As String = KernelGeomObj.ExternalID.ToString

            ' With no vertex array supplied, the object's own vertices are used and no extra IDs
            ' are appended.
            If Vertizes Is Nothing Then
                lNeighbourOOCObjectArr = KernelConnDoc.Kernel_GetNeighboursAlongPoly(KernelGeomObj.Theme, KernelGeomObj.Vertizes, loJVertizes)
            Else
                If Not Vertizes.TempStr Is Nothing AndAlso
                    Vertizes.TempStr.Trim.Length > 0 Then
                    ' The hex IDs from TempStr are appended in decimal; e.g. ExternalID 100 with
                    ' TempStr "1A;2B" gives "100;26;43".
                    Dim aNotToUseNeighboursAr() As String = Vertizes.TempStr.Split(";")
                    For i = 0 To aNotToUseNeighboursAr.GetUpperBound(0)
                        If aNotToUseNeighboursAr(i).Trim.Length > 0 Then
                            loJVertizes &= ";" & CInt(Val("&h" & aNotToUseNeighboursAr(i).Trim)).ToString
                        End If
                    Next
                End If
                lNeighbourOOCObjectArr = KernelConnDoc.Kernel_GetNeighboursAlongPoly(KernelGeomObj.Theme, Vertizes, loJVertizes)
            End If

            ' The first split cuts the source at the neighbours found, using the configured
            ' hashtable of neighbour object IDs.
            Dim aPolysColl As DBObjectCollection = prepareBasePoly_splitPolybyNeighbourOOCObjectID(
                                        KernelConnDoc, _
                                        KernelGeomObj.Theme, _
                                        SourcePoly, _
                                        lNeighbourOOCObjectArr, _
                                        DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable)
            ' When a second neighbour hashtable is configured, each piece is split again by the
            ' kernel; the loop requires every piece to be a Polyline.
            If Not aPolysColl Is Nothing AndAlso aPolysColl.Count > 0 AndAlso
                Not DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2 Is Nothing AndAlso
                DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2.Count > 0 Then
                'check, if we have to split the poly further by an nodispary
                For Each aPLine As Polyline In aPolysColl
                    Dim aTestPolys As DBObjectCollection = KernelConnDoc.Kernel_SplitPolybyNeighbour(aPLine, DrawFunc, loJVertizes)
                    If Not aTestPolys Is Nothing AndAlso aTestPolys.Count > 0 Then
                        For Each aTPLine As Curve In aTestPolys
                            RetPolys.Add(aTPLine)
                        Next
                    End If
                Next
            Else
                ' Without the second split, zero-parameter pieces are disposed and dropped, so
                ' only curves with length reach the caller.
                For Each aPoly As Curve In aPolysColl
                    If aPoly.EndParam > 0 Then
                        RetPolys.Add(aPoly)
                    Else
                        aPoly.Dispose()
                    End If
                Next
            End If
        Else
            ' The source curve itself is returned, not a copy, so the caller owns it through the
            ' result.
            RetPolys.Add(SourcePoly)
        End If
        Return RetPolys
    End Function

#End Region


End Class

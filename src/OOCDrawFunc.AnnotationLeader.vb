' Builds an annotation leader line for one geometry. The line starts at PntStart, which may first
' be moved onto the border of the kernel polygon containing it. It runs toward PntEnd and is cut
' back to the crossing with the base entity (a block reference's parts and attributes, or a text)
' that lies closest to the start. The line is added to model space only if it is still longer than
' AnnoLineMinDist plus the kernel tolerance; optional blocks A and B are then inserted at its
' start and end. Each created entity is wrapped in a clone of the incoming OOCGeomInfo and
' returned in a Collection, which stays empty when nothing is drawn. All database work runs in the
' caller's transaction TrAct.
Imports TORTERIO.OOC.OOCConfig
Imports System.Math
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Class OOCDrawFunc

#Region "Geometrie ohne Geometrie zeichnen"

    ''' <summary>
    ''' Zeichnet für eine OOCGeomInfo eine Annotationline
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AnnotationVerweislinie(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                                ByRef TrAct As Transaction, _
                                                                ByRef ModelSpace As BlockTableRecord, _
                                                                ByRef GeomInfo As OOCAcad.OOCGeomInfo, _
                                                                ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                                ByVal PntStart As Point3d, _
                                                                ByVal PntEnd As Point3d, _
                                                                ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA, _
                                                                ByRef DispRepInfo As OOCAcad.LstItemDispRep, _
                                                                Optional ByVal BackGroundBlock As BlockReference = Nothing) As Collection

        ' The result is returned through the function name, so an early fall-through (no base
        ' entity, line too short) returns this empty collection rather than Nothing.
        OOCDrawObjectSingle_AnnotationVerweislinie = New Collection
        Dim BasePoint As Point3d = PntStart
        ' The leader is clipped against this entity. A supplied background block replaces the
        ' geometry's own AutoCAD entity as the clipping target.
        Dim BaseEntity As Entity = GeomInfo.AcadEnt
        If BackGroundBlock IsNot Nothing Then
            BaseEntity = BackGroundBlock
        End If
        ' Without any entity to clip against, nothing is drawn and the empty collection is
        ' returned.
        If Not BaseEntity Is Nothing Then

            'Line ggf. zum Rand verlegen---------------------------------------


            If OOCDrawFuncPropsA.AnnoLineToBorder Then
                ' Border snapping is skipped for geometries whose theme geometry type is 2; every
                ' other type is eligible.
                If Not GeomInfo.OOCThemeGeomType = 2 Then


                    Dim PolyArr As OOCKernel.TORTERIOArray = Nothing
                    ' A border theme ID of zero or less means searching the geometry's own theme
                    ' for polygons at the start point; a positive ID searches that theme instead.
                    If OOCDrawFuncPropsA.AnnoLineToBorderThemeID <= 0 Then
                        PolyArr = KernelConnDoc.Kernel_GetElementsByPoint(GeomInfo.OOCThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(BasePoint.X, BasePoint.Y, BasePoint.Z))
                    Else
                        PolyArr = KernelConnDoc.Kernel_GetElementsByPoint(OOCDrawFuncPropsA.AnnoLineToBorderThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(BasePoint.X, BasePoint.Y, BasePoint.Z))
                    End If

                    Dim EEndPoint As Point3d
                    ' A zero-length start/end pair would give no direction to intersect along. For
                    ' example, start (10,20,5) with an identical end becomes a probe line to
                    ' (10.1,20,0), which also drops Z to 0.
                    If BasePoint.DistanceTo(PntEnd) < KernelConnDoc.Tolerance Then
                        EEndPoint = New  _
                        Point3d(BasePoint.X + 0.1, BasePoint.Y, 0)
                    Else
                        EEndPoint = PntEnd
                    End If
                    ' TmpLine is only a probe for intersections with the polygon rings; it is
                    ' never added to the database and is disposed below.
                    Dim TmpLine As Line = New Line(BasePoint, EEndPoint)

                    ' Snapping needs exactly one polygon at the start point. Zero hits or several
                    ' overlapping hits produce a warning, and the start point stays unchanged.
                    If Not PolyArr Is Nothing AndAlso PolyArr.Count = 1 Then
                        Dim PolyArrCount As Integer = 0
                        Dim KernelGeomPoly As OOCKernel.OOCGeom.OOCGeomPoly = CType(PolyArr(0), OOCKernel.OOCGeom.OOCGeomPoly)
                        If KernelGeomPoly.ChildObjects IsNot Nothing Then
                            ' The loop below visits the outer polygon at index 0 and then each
                            ' child polygon at indices 1..N. With 2 children the count is 2 and
                            ' indices 0, 1 and 2 are processed.
                            PolyArrCount += KernelGeomPoly.ChildObjects.Count
                        End If

                        ' MinPoint is only read after MinDist has dropped below Double.MaxValue,
                        ' so its default origin value never reaches BasePoint.
                        Dim MinPoint As Point3d = Nothing
                        Dim MinDist As Double = Double.MaxValue
                        For PolyArrIdx As Integer = 0 To PolyArrCount
                            If PolyArrIdx = 0 Then
                                KernelGeomPoly = CType(PolyArr(0), OOCKernel.OOCGeom.OOCGeomPoly)
                            Else
                                KernelGeomPoly = CType(CType(PolyArr(0), OOCKernel.OOCGeom.OOCGeomPoly).ChildObjects(PolyArrIdx - 1), OOCKernel.OOCGeom.OOCGeomPoly)
                            End If

                            If KernelGeomPoly IsNot Nothing Then

                                ' Verweislinie kürzen-------------------------------
                                Dim TmpPline As Autodesk.AutoCAD.DatabaseServices.Polyline = createPLineFromVertArr(KernelGeomPoly.Vertizes.ClonePAr, KernelConnDoc.Tolerance)
                                ' The intersection uses the extending mode, so a crossing on the
                                ' probe line's extension also counts, not only between its two
                                ' points.
                                Dim IntersectPoints As Point3dCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(TmpPline, TmpLine, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)
                                If Not IntersectPoints Is Nothing Then
                                    If IntersectPoints.Count > 0 Then
                                        ' Among all rings, the crossing closest to the end point
                                        ' wins. A start inside the polygon is therefore moved to
                                        ' the border on the side facing PntEnd.
                                        Dim IntersectionPoint As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getNearestPointInCollection(EEndPoint, IntersectPoints)
                                        If EEndPoint.DistanceTo(IntersectionPoint) < MinDist Then
                                            MinPoint = IntersectionPoint
                                            MinDist = EEndPoint.DistanceTo(IntersectionPoint)
                                        End If
                                    End If
                                End If
                                ' The temporary polyline is disposed per ring because it is never
                                ' owned by the database.
                                If Not TmpPline Is Nothing Then
                                    TmpPline.Dispose()
                                    TmpPline = Nothing
                                End If
                                '--------------------------------------------------
                            End If
                        Next
                        ' BasePoint moves only when at least one ring was actually crossed;
                        ' otherwise the original start is kept.
                        If MinDist < Double.MaxValue Then
                            BasePoint = MinPoint
                        End If
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Fläche für 'AnnoLineToBorder' gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Warning_Standard, False, Nothing)
                    End If

                    If Not TmpLine Is Nothing Then
                        TmpLine.Dispose()
                        TmpLine = Nothing
                    End If
                End If
            End If
            '----------------------------------------------------------------------


            If BasePoint.DistanceTo(PntEnd) > (OOCDrawFuncPropsA.AnnoLineMinDist + KernelConnDoc.Tolerance) Then
                Dim EndPoint As Point3d = Point3d.Origin
                ' This runs only when the (possibly snapped) start lies farther from PntEnd than
                ' AnnoLineMinDist plus tolerance; for 0.5 and 0.001 the distance must exceed
                ' 0.501. AnnoLine is not in the database yet and is shortened in place below.
                Dim AnnoLine As Line = New Line(BasePoint, PntEnd)


                ' This collection is reused by the text branch further down.
                Dim IntersectPoints As Point3dCollection = New Point3dCollection

                If TypeOf BaseEntity Is BlockReference Then
                    Dim BlRefTest As BlockReference = CType(BaseEntity, BlockReference)
                    ' needsToBeExploded returns False as soon as the definition holds anything
                    ' other than points and attribute definitions, and that result is negated
                    ' here.
                    Dim BlockNeedsToBeExploded As Boolean = Not needsToBeExploded(TrAct, BlRefTest)

                    ' Security option: Block is always specified as to be expliciteley exploded
                    BlockNeedsToBeExploded = True
                    ' In this branch the block's extents are turned into a closed rectangle, and
                    ' the leader's end is pulled back to the rectangle edge nearest the start.
                    If Not BlockNeedsToBeExploded Then
                        Dim minPoint As Point3d
                        Dim maxPoint As Point3d
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(TrAct, CType(BaseEntity, BlockReference), True, minPoint, maxPoint, True)
                        Dim pline As Polyline = New Polyline
                        pline.AddVertexAt(0, New Point2d(minPoint.X, minPoint.Y), 0, 0, 0)
                        pline.AddVertexAt(1, New Point2d(maxPoint.X, minPoint.Y), 0, 0, 0)
                        pline.AddVertexAt(2, New Point2d(maxPoint.X, maxPoint.Y), 0, 0, 0)
                        pline.AddVertexAt(3, New Point2d(minPoint.X, maxPoint.Y), 0, 0, 0)
                        pline.Closed = True
                        Dim IntersectPoints2 As Point3dCollection = New Point3dCollection
                        ' OnBothOperands limits the result to real crossings of the rectangle and
                        ' the leader segment, without extensions.
                        IntersectPoints2 = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(pline, AnnoLine, Autodesk.AutoCAD.DatabaseServices.Intersect.OnBothOperands)
                        If Not IntersectPoints2 Is Nothing Then
                            If IntersectPoints2.Count > 0 Then
                                Dim NearestPoint As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getNearestPointInCollection(BasePoint, IntersectPoints2)
                                If NearestPoint <> Point3d.Origin Then
                                    ' An intersection only ever shortens the leader. It replaces
                                    ' the end point only if it is closer to the start than the
                                    ' current end.
                                    If BasePoint.DistanceTo(NearestPoint) < BasePoint.DistanceTo(AnnoLine.EndPoint) Then
                                        AnnoLine.EndPoint = NearestPoint
                                    End If
                                End If
                            End If
                        End If
                        pline.Dispose()
                    End If

                    If BlockNeedsToBeExploded Then

                        Dim BlRef As BlockReference = CType(BaseEntity, BlockReference)
                        Dim BlRefSubEntities As DBObjectCollection = New DBObjectCollection
                        Try
                            ' Explode fills the collection with non-database copies of the block's
                            ' contents, transformed by the reference.
                            BlRef.Explode(BlRefSubEntities)
                        Catch ex As Exception
                            ' A failed explode is reported only if it delivered nothing; partial
                            ' results are still used for clipping.
                            If BlRefSubEntities Is Nothing OrElse BlRefSubEntities.Count = 0 Then
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Explode von Blockreferenz (Handle: &h" & Hex(BlRef.Handle.Value) & ")", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Warning_Standard, False, Nothing)
                            End If
                            '' Comment: You should get an error if the block is doesn't contain any objects.
                        End Try

                        If BlRef.AttributeCollection.Count > 0 Then
                            For Each ObjId As ObjectId In BlRef.AttributeCollection
                                Dim Attribut As AttributeReference = CType(TrAct.GetObject(ObjId, OpenMode.ForRead), AttributeReference)
                                ' Attribute references are not part of the exploded result, so
                                ' clones are added here. The loop below skips them, and the
                                ' attribute pass further down clips against their text borders
                                ' instead.
                                BlRefSubEntities.Add(CType(Attribut.Clone, DBObject))
                            Next
                        End If

                        Dim I As Integer
                        ' Attribute definitions are removed, and the loop counts down so that
                        ' RemoveAt does not shift entries that have not yet been checked.
                        For I = (BlRefSubEntities.Count - 1) To 0 Step -1
                            If BlRefSubEntities(I).GetType.Equals(GetType(AttributeDefinition)) Then
                                BlRefSubEntities.RemoveAt(I)
                            End If
                        Next I

                        If Not BlRefSubEntities Is Nothing AndAlso BlRefSubEntities.Count > 0 Then
                            Dim Updated As Boolean = False
                            For Each DBObj As Entity In BlRefSubEntities
                                If Not DBObj.GetType.Equals(GetType(AttributeDefinition)) Then
                                    Dim Points As Point3dCollection = Nothing
                                    Try
                                        ' Text, attribute references and hatches are matched by
                                        ' exact type, so derived types fall through to the generic
                                        ' intersection in the Else branch.
                                        If DBObj.GetType().Equals(GetType(DBText)) Then
                                            Points = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(DBObj, AnnoLine, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)
                                        ElseIf DBObj.GetType.Equals(GetType(AttributeReference)) Then
                                            Points = Nothing
                                        ElseIf DBObj.GetType.Equals(GetType(Hatch)) Then
                                            ' Solid-filled hatches are excluded because the leader
                                            ' would cross their filled area. Matching is
                                            ' case-insensitive and suffix-based, so "solid" and
                                            ' "SOLID" are both skipped.
                                            If Not CType(DBObj, Hatch).PatternName.ToUpper Like "*SOLID" Then
                                                Points = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(DBObj, AnnoLine, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)
                                            End If
                                        Else
                                            Points = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(DBObj, AnnoLine, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                    ' Any intersection failure is swallowed above, so an entity
                                    ' that cannot be intersected simply leaves Points as Nothing
                                    ' and does not affect the clipping. A result equal to the
                                    ' origin is also ignored.
                                    If Not Points Is Nothing AndAlso Points.Count > 0 Then
                                        Dim NearestPoint As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getNearestPointInCollection(BasePoint, Points)
                                        If NearestPoint <> Point3d.Origin Then
                                            If BasePoint.DistanceTo(NearestPoint) < BasePoint.DistanceTo(AnnoLine.EndPoint) Then
                                                AnnoLine.EndPoint = NearestPoint
                                                Updated = True
                                            End If
                                        End If
                                    End If
                                End If
                                ' Each exploded part is disposed right after use because none of
                                ' them belongs to the database.
                                DBObj.Dispose()
                            Next

                            ' Attributes are clipped against the outline from getStringBorder, so
                            ' the leader stops at the text's box rather than at its glyphs.
                            If BlRef.AttributeCollection IsNot Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
                                For Each ObjId As ObjectId In BlRef.AttributeCollection
                                    Dim Attribut As Entity
                                    Try
                                        Attribut = CType(TrAct.GetObject(ObjId, OpenMode.ForRead), Entity)

                                        Dim blExtMin As Point3d
                                        Dim blExtMax As Point3d
                                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(TrAct, BlRef, True, blExtMin, blExtMax, True)

                                        ' If no border is available, this attribute is skipped.
                                        ' Errors for a single attribute are swallowed so the
                                        ' remaining attributes are still processed.
                                        Dim stringBorder As Curve = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getStringBorder(CType(Attribut, AttributeReference))
                                        Dim attrHeight As Double = CType(CType(Attribut, AttributeReference), DBText).Height
                                        Dim tolerance As Double = attrHeight / 10.0

                                        If Not stringBorder Is Nothing Then
                                            Dim Points As Point3dCollection
                                            Points = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(stringBorder, AnnoLine, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)

                                            If Not Points Is Nothing AndAlso Points.Count > 0 Then
                                                Dim NearestPoint As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getNearestPointInCollection(BasePoint, Points)
                                                If NearestPoint <> Point3d.Origin Then
                                                    If BasePoint.DistanceTo(NearestPoint) < BasePoint.DistanceTo(AnnoLine.EndPoint) Then
                                                        AnnoLine.EndPoint = NearestPoint
                                                    End If
                                                End If
                                            End If
                                            stringBorder.Dispose()
                                        End If

                                    Catch
                                    Finally

                                    End Try

                                Next
                            End If

                        End If

                        ' The collection holding the already disposed parts is released after both
                        ' passes.
                        If Not BlRefSubEntities Is Nothing Then
                            BlRefSubEntities.Dispose()
                        End If

                    End If

                ElseIf TypeOf BaseEntity Is DBText Then
                    ' A plain text is clipped through the dedicated text intersection helper. The
                    ' same nearest-to-start and shorten-only rules apply, so the leader ends at
                    ' the text's edge.
                    IntersectPoints = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPointsWithText(BaseEntity, AnnoLine, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)
                    If Not IntersectPoints Is Nothing AndAlso IntersectPoints.Count > 0 Then
                        Dim NearestPoint As Point3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getNearestPointInCollection(BasePoint, IntersectPoints)
                        If NearestPoint <> Point3d.Origin Then
                            If BasePoint.DistanceTo(NearestPoint) < BasePoint.DistanceTo(AnnoLine.EndPoint) Then
                                AnnoLine.EndPoint = NearestPoint
                            End If
                        End If
                    End If

                Else

                End If

                ' Linienlänge neu überprüfen
                If AnnoLine.StartPoint.DistanceTo(AnnoLine.EndPoint) > (OOCDrawFuncPropsA.AnnoLineMinDist + KernelConnDoc.Tolerance) Then

                    ' This re-check happens after clipping. For example, a 3.0 long leader cut
                    ' back to 0.4 with AnnoLineMinDist 0.5 is discarded instead of drawn. The
                    ' leader gets the same default-property treatment as the end blocks below.
                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(AnnoLine, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 5)


                    ' The entity must be appended to its owner before it is registered with the
                    ' transaction; otherwise it would not be committed with TrAct.
                    ModelSpace.AppendEntity(AnnoLine)
                    TrAct.AddNewlyCreatedDBObject(AnnoLine, True)

                    Dim IsSeperatedFromTheme As Boolean = False

                    ' The leader inherits the geometry's theme data through the clone, and only
                    ' its entity and draw order are replaced. setOOCGeomInfo_OOCInfoAll runs after
                    ' those assignments, so it sees the new line.
                    Dim NewEntInfo As OOCAcad.OOCGeomInfo = GeomInfo.Clone()
                    NewEntInfo.AcadEnt = AnnoLine
                    NewEntInfo.OOCGisDispType = GeomInfo.OOCGisDispType

                    ' For example, a final draw order of 10 places the leader at 8.
                    NewEntInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal - 2 'Line is a layer below point, text or circle
                    NewEntInfo.setOOCGeomInfo_OOCInfoAll(TrAct)

                    OOCDrawObjectSingle_AnnotationVerweislinie.Add(NewEntInfo)

                    ' Insert blocks at the ends of the Annotation Line
                    Dim blRefScale As Scale3d = New Scale3d(DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000, DispRepInfo.DrawScale / 1000)
                    ' The block scale is DrawScale divided by 1000, times the block's own factor;
                    ' a DrawScale of 500 with factor 2 gives 1.0. The angle follows the final
                    ' leader from start to end.
                    Dim weiseAngle As Double = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAngle(BasePoint, AnnoLine.EndPoint)

                    ' An empty block name means no block at the start. Block A is rotated by an
                    ' extra PI, so it faces back along the leader, opposite to block B at the end.
                    If OOCDrawFuncPropsA.AnnoBlockNameA.Length > 0 Then
                        Dim blockFullName As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, OOCDrawFuncPropsA.AnnoBlockNameA, OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                        If blockFullName.Length > 0 Then
                            ' Block A is inserted at the possibly snapped start on the leader's
                            ' layer.
                            Dim blRefID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, ModelSpace, blockFullName, BasePoint, AnnoLine.LayerId, blRefScale * OOCDrawFuncPropsA.AnnoBlockScaleA, weiseAngle + PI, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Error_Exception)
                            If blRefID.IsValid Then
                                Dim DispRepPtBlRef As BlockReference = CType(TrAct.GetObject(blRefID, OpenMode.ForWrite), BlockReference)
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(DispRepPtBlRef, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 5) ' XYZR-attributevalue etc. set
                                Dim RefBlockSubEntities As DBObjectCollection = New DBObjectCollection
                                ' With EntExplode, the inserted reference is replaced by its
                                ' exploded parts, and each part is returned under its own clone of
                                ' the leader's info. Otherwise the reference itself is returned.
                                If OOCDrawFuncPropsA.EntExplode Then
                                    RefBlockSubEntities = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, DispRepPtBlRef)
                                Else
                                    RefBlockSubEntities.Add(DispRepPtBlRef)
                                End If
                                If Not RefBlockSubEntities Is Nothing AndAlso RefBlockSubEntities.Count > 0 Then
                                    For Each RefBlEnt As DBObject In RefBlockSubEntities
                                        Dim RefBlEntInfo As OOCAcad.OOCGeomInfo = NewEntInfo.Clone
                                        RefBlEntInfo.AcadEnt = CType(RefBlEnt, Entity)
                                        OOCDrawObjectSingle_AnnotationVerweislinie.Add(RefBlEntInfo)
                                    Next
                                End If
                                ' After exploding, the original reference is erased, so only the
                                ' parts remain in model space.
                                If Not DispRepPtBlRef Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                                    DispRepPtBlRef.Erase()
                                    DispRepPtBlRef.Dispose()
                                End If
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockinsertion failed ('" & OOCDrawFuncPropsA.AnnoBlockNameA & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Error_Exception, False, Nothing)
                            End If
                        Else
                            ' A block name that cannot be resolved to a full name is reported as
                            ' an error, and no block is inserted.
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockname not found ('" & OOCDrawFuncPropsA.AnnoBlockNameA & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Error_Exception, False, Nothing)
                        End If
                    End If

                    If OOCDrawFuncPropsA.AnnoBlockNameB.Length > 0 Then
                        Dim blockFullName As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, OOCDrawFuncPropsA.AnnoBlockNameB, OOCDeclarations.OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                        If blockFullName.Length > 0 Then
                            ' Block B sits at the clipped end of the leader and uses the leader's
                            ' angle without the extra half turn.
                            Dim blRefID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, KernelConnDoc.AcadDoc, ModelSpace, blockFullName, AnnoLine.EndPoint, AnnoLine.LayerId, blRefScale * OOCDrawFuncPropsA.AnnoBlockScaleB, weiseAngle, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Error_Exception)
                            If blRefID.IsValid Then
                                Dim DispRepPtBlRef As BlockReference = CType(TrAct.GetObject(blRefID, OpenMode.ForWrite), BlockReference)
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, CType(DispRepPtBlRef, Entity), OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 5) ' XYZR-attributevalue etc. set
                                Dim RefBlockSubEntities As DBObjectCollection = New DBObjectCollection
                                If OOCDrawFuncPropsA.EntExplode Then
                                    RefBlockSubEntities = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, DispRepPtBlRef)
                                Else
                                    RefBlockSubEntities.Add(DispRepPtBlRef)
                                End If
                                If Not RefBlockSubEntities Is Nothing AndAlso RefBlockSubEntities.Count > 0 Then
                                    For Each RefBlEnt As DBObject In RefBlockSubEntities
                                        Dim RefBlEntInfo As OOCAcad.OOCGeomInfo = NewEntInfo.Clone
                                        RefBlEntInfo.AcadEnt = CType(RefBlEnt, Entity)
                                        OOCDrawObjectSingle_AnnotationVerweislinie.Add(RefBlEntInfo)
                                    Next
                                End If
                                ' The same explode-and-erase handling as for block A applies here.
                                If Not DispRepPtBlRef Is Nothing AndAlso OOCDrawFuncPropsA.EntExplode Then
                                    DispRepPtBlRef.Erase()
                                    DispRepPtBlRef.Dispose()
                                End If
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockinsertion failed ('" & OOCDrawFuncPropsA.AnnoBlockNameB & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Error_Exception, False, Nothing)
                            End If
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blockname not found ('" & OOCDrawFuncPropsA.AnnoBlockNameB & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Message_Error_Exception, False, Nothing)
                        End If
                    End If

                Else
                    ' A leader that became too short was never appended, so disposing it is the
                    ' only cleanup needed.
                    AnnoLine.Dispose()
                    AnnoLine = Nothing
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Überprüft ob eine Blockdefinition noch nicht aufgelöste Blockreferenzen, mit einem Layer enthält, die hier gezeichnet werden könnten
    ''' das bedeutet: es muss explodiert werden
    ''' Dies wird hier mit einer "Mindestanforderung" (Keine Punkte und keine Attdefs) überprüft
    ''' </summary>
    Private Shared Function needsToBeExploded(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean
        ' The default True stands for a definition containing nothing but points and attribute
        ' definitions, including an empty one.
        needsToBeExploded = True

        ' The block definition is opened read-only through the reference, so the check covers
        ' every reference of the same block.
        Dim BlockTableRecord As BlockTableRecord = CType(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
        For Each objectId As ObjectId In BlockTableRecord

            ' Invalid or erased IDs in the definition are ignored, so they never turn the result
            ' to False.
            If objectId.IsValid AndAlso Not objectId.IsErased Then

                ' The check reads only the DXF class name from the object ID, so no entity has to
                ' be opened. The comparison is case-insensitive.
                Select Case objectId.ObjectClass.DxfName.ToUpper
                    Case "POINT", "ATTDEF"
                        'Nichts machen
                    Case Else
                        'sonst Auflösen
                        needsToBeExploded = False
                        ' One entity of any other class decides the result, so the scan stops
                        ' there.
                        Exit For
                End Select


            End If

        Next
    End Function

#End Region


End Class

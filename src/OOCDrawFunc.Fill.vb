' Builds one AutoCAD hatch from outline polygons that are offset first, adds island loops taken
' either from offset hole polygons or from the kernel object's child polygons, applies the
' configured pattern, scale, angle and display properties, and appends the result to model space.
' Each boundary polyline is added to the database only long enough to obtain an ObjectId for
' AppendLoop and is erased right after. A non-solid hatch may be exploded into pieces. Each
' resulting entity is returned as its own clone of the incoming geometry info, and failures are
' reported through MessageAdd2 rather than rethrown.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports CadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports Cad = Autodesk.AutoCAD.DatabaseServices
Imports CadEd = Autodesk.AutoCAD.EditorInput

Imports GEO = TORTERIO.OOC.OOCKernel.OOCGeom
Imports INT = TORTERIO.OOC.OOCKernel.OOCInterface
Imports KERN = TORTERIO.OOC.OOCKernel


Partial Public Class OOCDrawFunc

    '-----------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------
    Private Shared Function OOCDrawObjectSingle_Fill(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc _
                                                     , ByRef TrAct As Cad.Transaction _
                                                     , ByRef GisGeomInfo As OOCAcad.OOCGeomInfo _
                                                     , ByRef KernelGeomObj As GEO.OOCGeomBase _
                                                     , ByRef DispRepInfo As OOCAcad.LstItemDispRep _
                                                     , ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA _
                                                     , ByRef BasePolys As Cad.DBObjectCollection _
                                                     , ByRef BasePolysIslands As Cad.DBObjectCollection _
                                                     , ByRef OffSetToOuterSign As Double _
                                                     , ByRef PolyInsideStr As String _
                                                     ) As Collection

        ' Collects one OOCGeomInfo per resulting entity; it stays empty whenever offsetting fails,
        ' the pattern cannot be set, the sub-object draw function is missing or appending fails.
        Dim RetVals As New Collection
        Dim retHatch As Cad.Hatch = Nothing
        Dim OffSetToOuterSignLoc As Double = OffSetToOuterSign
        Dim Singular As Boolean = True

        ' Model space is opened for write because boundary loops are added by ObjectId, so every
        ' temporary polyline must first become a database-resident entity here.
        Dim AcadModSpace As Cad.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, Cad.OpenMode.ForWrite)

        ' Evaluated once up front; it only matters later, when FillFromSubObjects decides whose
        ' draw properties the hatch gets.
        Dim AncestorsHaveSubObjs As Boolean = GisGeomInfo.OOCObject.OOCSubObjects IsNot Nothing AndAlso
            GisGeomInfo.OOCObject.OOCSubObjects.Count > 0

        Try
            '------- Offset the base polygons
            Dim BasePolysOS As Cad.DBObjectCollection = Nothing
            ' prepareOffsetPolys fills BasePolysOS through its ByRef argument; when it returns
            ' False no hatch is built and the empty collection is returned.
            If prepareOffsetPolys(KernelConnDoc, BasePolys, KernelGeomObj, OOCDrawFuncPropsA, DispRepInfo.DrawScale,
                                  OffSetToOuterSign, BasePolysOS, 1) Then

                ' The configured scale is relative to a 1:1000 drawing scale, e.g.
                ' HatchPatternScale 2 at DrawScale 500 gives 2 * 0.5 = 1.
                Dim PatternScale As Double = OOCDrawFuncPropsA.HatchPatternScale * (DispRepInfo.DrawScale / 1000)
                ' An optional formula evaluated against the object's attributes multiplies the
                ' scale; commas become periods because Val only reads a period as the decimal
                ' separator, e.g. "1,5" turns a scale of 1 into 1.5.
                If (OOCDrawFuncPropsA.HatchScaleMultiplierAtt.Trim.Length > 0) Then
                    Dim mult As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.HatchScaleMultiplierAtt,
                                                        KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
                    ' Val yields 0 for non-numeric text, so an empty or unparsable formula result,
                    ' like any zero or negative one, leaves the scale unchanged.
                    If mult > 0 Then
                        PatternScale = PatternScale * mult
                    End If
                End If
                Dim PatternAngle As Double = OOCDrawFuncPropsA.HatchPatternAngle
                ' The angle formula is added rather than multiplied, e.g. a configured 30 plus a
                ' result of 15 gives 45.
                If (OOCDrawFuncPropsA.HatchAngleAdditiveAtt.Trim.Length > 0) Then
                    Dim angle As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.HatchAngleAdditiveAtt,
                               KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
                    ' Only positive results are added, so a zero, negative or unparsable result
                    ' leaves the configured angle as it is.
                    If angle > 0 Then
                        PatternAngle = PatternAngle + angle
                    End If
                End If
                retHatch = New Cad.Hatch()
                ' The hatch is made non-associative because the boundary polylines it is built
                ' from are erased as soon as their loops are appended.
                retHatch.Associative = False
                retHatch.HatchObjectType = Cad.HatchObjectType.HatchObject
                retHatch.PatternScale = PatternScale
                retHatch.HatchStyle = Cad.HatchStyle.Normal

                ' Pattern name and angle are applied by the helper; if that fails the hatch is
                ' discarded and nothing is drawn for this object.
                If Not OOCDrawObjectSingle_SetHatchProperties(TrAct, retHatch, OOCDrawFuncPropsA, PatternAngle, False) Then
                    MessageAdd2("Fehler beim Setzen des Schraffurmusters '" & OOCDrawFuncPropsA.HatchPatternName &
                                "' (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", Err, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    retHatch.Dispose()
                Else
                    '---------- add the base polygons as a hatch boundaries to the hatch
                    For Each BasePoly As Cad.Polyline In BasePolysOS
                        Dim ObjIDs As New Cad.ObjectIdCollection

                        ' Appending the polyline and registering it with the transaction gives it
                        ' the ObjectId that AppendLoop needs.
                        Dim BaseOID As Cad.ObjectId = AcadModSpace.AppendEntity(CType(BasePoly, Cad.Entity))
                        TrAct.AddNewlyCreatedDBObject(CType(BasePoly, Cad.DBObject), True)
                        ObjIDs.Add(BaseOID)
                        Try
                            ' A failure on one outer loop is swallowed, so the remaining outer
                            ' loops are still added to the hatch.
                            retHatch.AppendLoop(Cad.HatchLoopTypes.External, ObjIDs)
                        Catch ex As System.Exception
                        End Try
                        '-------------- finally the polygon is not needed any more
                        BasePoly.Erase()
                        BasePoly.Dispose()
                    Next


                    '---------- add the holes polygons as a hatch boundaries to the hatch
                    If (BasePolysIslands IsNot Nothing AndAlso BasePolysIslands.Count > 0) Then
                        Dim BasePolysIslandsOS As Cad.DBObjectCollection = Nothing
                        ' When the drawing flag is set or an offset distance is configured, the
                        ' holes are offset with the opposite sign to the outer boundary; otherwise
                        ' the kernel object's child polygons are used as holes without any offset.
                        If CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdateComlexDispReps")) OrElse Not OOCDrawFuncPropsA.OffsetDist = 0 Then
                            If prepareOffsetPolys(KernelConnDoc,
                                               BasePolysIslands,
                                               KernelGeomObj,
                                               OOCDrawFuncPropsA,
                                               DispRepInfo.DrawScale,
                                               -1 * OffSetToOuterSign,
                                               BasePolysIslandsOS,
                                               1) Then


                                For Each BasePolyIsl As Cad.Polyline In BasePolysIslandsOS

                                    Dim ObjIDs As New Cad.ObjectIdCollection

                                    Dim BaseOID As Cad.ObjectId = AcadModSpace.AppendEntity(CType(BasePolyIsl, Cad.Entity))
                                    TrAct.AddNewlyCreatedDBObject(CType(BasePolyIsl, Cad.DBObject), True)
                                    ObjIDs.Add(BaseOID)
                                    ' Unlike the outer loops there is no local Try here, so a
                                    ' failing island loop ends the whole method through the outer
                                    ' Catch.
                                    retHatch.AppendLoop(Cad.HatchLoopTypes.Default, ObjIDs)
                                    ObjIDs.Dispose()
                                    ObjIDs = Nothing
                                    '-------------- finally the polygon is not needed any more
                                    BasePolyIsl.Erase()
                                    BasePolyIsl.Dispose()
                                Next
                            End If
                        Else
                            '------- use the childobjects to fill the hatch
                            If (KernelGeomObj.ChildObjects IsNot Nothing) Then
                                ' Every child object is expected to be an OOCGeomPoly; a child of
                                ' another type raises a cast exception that is handled by the
                                ' outer Catch.
                                For Each Sauenverts As GEO.OOCGeomPoly In KernelGeomObj.ChildObjects
                                    Dim ObjIDs As New Cad.ObjectIdCollection
                                    Dim AcadPLineVia As Cad.Polyline =
                                    createPLineFromVertArr(Sauenverts.Vertizes, KernelConnDoc.Tolerance)

                                    Dim oid As Cad.ObjectId = AcadModSpace.AppendEntity(CType(AcadPLineVia, Cad.Entity))
                                    TrAct.AddNewlyCreatedDBObject(CType(AcadPLineVia, Cad.DBObject), True)
                                    ObjIDs.Add(oid)
                                    retHatch.AppendLoop(Cad.HatchLoopTypes.Default, ObjIDs)
                                    ObjIDs.Dispose()
                                    ObjIDs = Nothing
                                    '-------------- finally the polygon is not needed any more
                                    AcadPLineVia.Erase()
                                    AcadPLineVia.Dispose()
                                Next
                            End If
                        End If
                    End If

                    Try
                        ' Evaluation computes the pattern lines inside the loops; if it fails, the
                        ' error is logged together with the area (-1 if even that cannot be read)
                        ' and the hatch is still kept.
                        retHatch.EvaluateHatch(True)
                    Catch ex As System.Exception
                        Dim Area As Double = -1
                        Try
                            Area = retHatch.Area
                        Catch ex2 As System.Exception
                        End Try
                        MessageAdd2("Hatch could not be evaluated (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) &
                            "', Hatch-Area: " & Format(Area, "0.00") & ")", ex,
                            TORTERIOMessaging.MsgTypes.Err Or TORTERIOMessaging.MsgTypes.Dev, False, Nothing)

                    End Try

                    ' With sub-objects and FillFromSubObjects set, display properties come from
                    ' the first sub-object's fill draw function for this display representation;
                    ' VB Collections are 1-based, hence index 1.
                    If AncestorsHaveSubObjs AndAlso OOCDrawFuncPropsA.FillFromSubObjects Then
                        Dim subOOCObj1 As OOCConfig.OOCConfigData.OOCObject = CType(GisGeomInfo.OOCObject.OOCSubObjects(1),
                                                                        OOCConfig.OOCConfigData.OOCObject)
                        Dim DispRepId As Integer = CInt(DispRepInfo.ID)

                        Dim subOOCObj1Draw As OOCConfig.OOCConfigData.OOCObjectDrawFunc =
                            OOCDrawObjectSingle_getSubDrawFuncFill(subOOCObj1, DispRepId)

                        If subOOCObj1Draw IsNot Nothing Then
                            OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct,
                                                            retHatch,
                                                            subOOCObj1Draw.OOCDrawFuncPropsA, DispRepInfo,
                                                            KernelGeomObj.Attributes,
                                                            0)
                        Else
                            ' Without a matching sub-object fill function the hatch is dropped,
                            ' and the Nothing check below then skips appending and messaging.
                            retHatch.Dispose()
                            retHatch = Nothing
                        End If
                    Else

                        OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct,
                                                            retHatch,
                                                             OOCDrawFuncPropsA, DispRepInfo,
                                                            KernelGeomObj.Attributes,
                                                            0)
                    End If

                    ' Err is reset so that the Err.Number test below reflects only the append that
                    ' follows.
                    Err.Clear()
                    Dim retHatchOID As Cad.ObjectId
                    If (retHatch IsNot Nothing) Then
                        retHatchOID = AcadModSpace.AppendEntity(CType(retHatch, Cad.Entity))
                    End If
                    ' A default ObjectId is not valid, so this test also rejects the case where
                    ' the hatch was never appended.
                    If retHatch IsNot Nothing AndAlso retHatchOID.IsValid AndAlso Err.Number = 0 Then
                        TrAct.AddNewlyCreatedDBObject(CType(retHatch, Cad.DBObject), True)
                        Dim retHatchExploded As New Cad.DBObjectCollection
                        ' Only non-solid patterns are exploded when EntExplode is set; a SOLID
                        ' hatch is always returned as the single hatch entity.
                        If OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                            retHatchExploded = TORTERIOAcadConn.TORTERIOAcTools.HatchExplode(TrAct, KernelConnDoc.AcadDocDB, retHatch)
                        Else
                            retHatchExploded.Add(retHatch)
                        End If
                        If retHatchExploded IsNot Nothing AndAlso retHatchExploded.Count > 0 Then
                            Dim newGisGeomInfo As OOCAcad.OOCGeomInfo = Nothing
                            For Each loopObj As Cad.DBObject In retHatchExploded
                                ' Draw order is set on each resulting entity, i.e. on every
                                ' exploded piece or on the hatch itself.
                                OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, loopObj, OOCDrawFuncPropsA)

                                Dim addOnlyIfSubObj As Boolean = False

                                ' Each entity gets its own clone of the geometry info, so the
                                ' returned items do not share one AcadEnt.
                                newGisGeomInfo = GisGeomInfo.Clone

                                newGisGeomInfo.AcadEnt = CType(loopObj, Cad.Entity)
                                newGisGeomInfo.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                newGisGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                ' Base handles are only overwritten when a string is supplied;
                                ' otherwise the clone keeps the value it was cloned with.
                                If PolyInsideStr IsNot Nothing Then
                                    newGisGeomInfo.DispRepBaseHandles = PolyInsideStr
                                End If
                                RetVals.Add(newGisGeomInfo)
                            Next
                            newGisGeomInfo = Nothing
                        End If
                        ' After exploding, the pieces replace the hatch, so the hatch itself is
                        ' erased from model space.
                        If retHatch IsNot Nothing AndAlso OOCDrawFuncPropsA.EntExplode AndAlso OOCDrawFuncPropsA.HatchPatternName.ToUpper <> "SOLID" Then
                            retHatch.Erase()
                            retHatch.Dispose()
                        End If

                    ElseIf retHatch IsNot Nothing Then
                        ' Reached when appending produced an invalid id or set Err; the hatch is
                        ' discarded and the Err state is logged.
                        retHatch.Dispose()
                        retHatch = Nothing
                        MessageAdd2("Hatch could not be appended to ModelSpace (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) &
                            "'", Err, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                End If
            End If


        Catch ex As System.Exception
            ' Any unexpected exception discards the hatch under construction; items already
            ' collected are still returned.
            If retHatch IsNot Nothing Then
                retHatch.Dispose()
                retHatch = Nothing
            End If
            MessageAdd2("Hatch could not be created (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) &
                "'", ex, TORTERIOMessaging.MsgTypes.Err Or TORTERIOMessaging.MsgTypes.Dev, False, Nothing)
        End Try

        ' Callers get a possibly empty Collection of OOCGeomInfo, never Nothing.
        Return RetVals
    End Function


End Class

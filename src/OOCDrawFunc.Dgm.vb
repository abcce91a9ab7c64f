' Builds derived terrain-model (DGM) objects for one drawn object inside the caller's open
' transaction. It either cuts the named base DGM along the object's boundary polygons or grades it
' from the first boundary polygon. Both routines read the base DGM's name from the drawing info
' and resolve it through HMap.HMapDGM. They turn configured text values into numbers, evaluating
' them as kernel formulas when they contain "=", and hand the work to the HMap routines. Each
' returned entity is placed in model space when needed, styled and ordered through the shared draw
' helpers, and wrapped in a clone of the incoming OOCGeomInfo; failures inside the main work are
' logged through MessageAdd2 rather than thrown.
Option Explicit On
Option Strict On

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad

Partial Public Class OOCDrawFunc

#Region " Private Methods"

    ''' --------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Must be called within a transaction!
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------
    Private Shared Function OOCDrawObjectSingle_DgmSplit(ByRef KernelConnDoc As OOCKernelConnDoc, _
                                                         ByRef TrAct As Transaction, _
                                                         ByRef GisGeomInfo As OOCGeomInfo, _
                                                         ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                         ByRef DispRepInfo As LstItemDispRep, _
                                                         ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                                         ByRef BasePolys As DBObjectCollection, _
                                                         ByRef BasePolysIslands As DBObjectCollection, _
                                                         ByRef OffSetToOuterSign As Double, _
                                                         ByRef PolyInsideStr As String, _
                                                         ByVal DrawFuncID As Integer) As Microsoft.VisualBasic.Collection

        ' Holds one OOCGeomInfo per derived entity; it is returned empty when the gate below
        ' fails, the name is empty or no base DGM is found.
        Dim result As New Microsoft.VisualBasic.Collection
        Dim r As Object = Nothing

        Dim acadPoint3dCollection As Point3dCollection = Nothing
        Dim btrDgmDrawPart As BlockTableRecord = Nothing

        ' Work is done only when 3D display representations are to be updated, DGM support is on
        ' for the document and at least one boundary polygon was passed; otherwise the empty
        ' collection is returned. This test sits outside the Try, so an exception raised while
        ' reading or converting the drawing-info value is not caught here.
        If CBool(KernelConnDoc.OOCDrawingInfo.Item("OOCUpdate3DDispReps")) AndAlso _
           KernelConnDoc.DgmEnabled AndAlso _
           Not BasePolys Is Nothing AndAlso BasePolys.Count > 0 Then

            Try
                ' If the item is Nothing, ToString throws and the Catch below logs it as an
                ' unknown error.
                Dim DgmName As String = KernelConnDoc.OOCDrawingInfo.Item("OOCDgmName").ToString
                Dim DgmId As ObjectId = ObjectId.Null

                ' An empty DGM name skips all work without any message, and the empty collection
                ' is returned.
                If Not DgmName Is Nothing AndAlso DgmName.Length > 0 Then

                    ' Lookup by name within the current transaction; an invalid ID leads to the
                    ' "no base terrain" message in the Else branch.
                    DgmId = HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, DgmName)
                    If DgmId.IsValid Then

                        Dim DgmDBOBject As DBObject = TrAct.GetObject(DgmId, OpenMode.ForRead)
                        Dim ResultDBObjColl As DBObjectCollection = Nothing
                        ' Vertical offset passed to the HMap routines; it stays 0 when
                        ' DgmMoveUpStr is Nothing or blank.
                        Dim MoveUpVal As Double = 0.0

                        If Not OOCDrawFuncPropsA.DgmMoveUpStr Is Nothing AndAlso _
                           OOCDrawFuncPropsA.DgmMoveUpStr.Trim.Length > 0 Then
                            Dim DgmMoveUpStr As String = OOCDrawFuncPropsA.DgmMoveUpStr
                            ' A value containing "=" is treated as a formula: the text from the
                            ' first "=" onward, "=" included, is evaluated against the object's
                            ' attributes and the display representation's draw scale, so "h=A+1"
                            ' is sent as "=A+1" and the "h" is dropped.
                            If DgmMoveUpStr.IndexOf("=") >= 0 Then
                                Dim DgmMoveUpStrFormula As String = DgmMoveUpStr.Substring(DgmMoveUpStr.IndexOf("="))
                                Dim DgmMoveUpStrWithoutFormula As String = KernelConnDoc.Kernel_FormulaEval(DgmMoveUpStrFormula, KernelGeomObj.Attributes, Nothing, DispRepInfo.DrawScale, Nothing)
                                ' Commas become dots because Val reads only "." as decimal
                                ' separator and stops at the first character it cannot parse:
                                ' "1,25" gives 1.25, "2,5m" gives 2.5, and text with no leading
                                ' number gives 0.
                                MoveUpVal = Val(DgmMoveUpStrWithoutFormula.Replace(",", "."))
                            Else
                                MoveUpVal = Val(DgmMoveUpStr.Replace(",", "."))
                            End If
                        End If

                        ' Four variants: with DgmRemoveInsideData a new DGM is built from the
                        ' boundaries and islands, otherwise the base is copied and split along
                        ' them. DgmExpToFaces selects the True flag and a "_Temp" name;
                        ' copy-and-split still appends the hex ExternalID to that name,
                        ' create-from-boundaries does not.
                        If OOCDrawFuncPropsA.DgmRemoveInsideData Then
                            If OOCDrawFuncPropsA.DgmExpToFaces Then
                                ResultDBObjColl = HMap.HMapDGM.DGMCreateFromBoundaries(TrAct, KernelConnDoc.AcadDoc, CObj(DgmDBOBject), OOCDrawFuncPropsA.DgmDestName & "_Temp", BasePolys, BasePolysIslands, "TORTERIOOoCBorder", True, True, MoveUpVal)
                            Else
                                ' Without face export the destination name ends in the object's
                                ' ExternalID in hex, e.g. ExternalID 255 gives DgmDestName &
                                ' "_FF".
                                ResultDBObjColl = HMap.HMapDGM.DGMCreateFromBoundaries(TrAct, KernelConnDoc.AcadDoc, CObj(DgmDBOBject), OOCDrawFuncPropsA.DgmDestName & "_" & Hex(KernelGeomObj.ExternalID), BasePolys, BasePolysIslands, "TORTERIOOoCBorder", False, True, MoveUpVal)
                            End If
                        Else
                            If OOCDrawFuncPropsA.DgmExpToFaces Then
                                ResultDBObjColl = HMap.HMapDGM.DGMCopyAndSplit(TrAct, KernelConnDoc.AcadDoc, CObj(DgmDBOBject), OOCDrawFuncPropsA.DgmDestName & "_Temp_" & Hex(KernelGeomObj.ExternalID), BasePolys, BasePolysIslands, "TORTERIOOoCBorder", True, True, MoveUpVal, True)
                            Else
                                ResultDBObjColl = HMap.HMapDGM.DGMCopyAndSplit(TrAct, KernelConnDoc.AcadDoc, CObj(DgmDBOBject), OOCDrawFuncPropsA.DgmDestName & "_" & Hex(KernelGeomObj.ExternalID), BasePolys, BasePolysIslands, "TORTERIOOoCBorder", False, True, MoveUpVal, True)
                            End If
                        End If

                        ' A missing or empty result is logged as a creation error, and nothing is
                        ' added to the returned collection.
                        If Not ResultDBObjColl Is Nothing AndAlso _
                           ResultDBObjColl.Count > 0 Then

                            Dim newDgmPartOOCGeomInfo As OOCGeomInfo = Nothing

                            ' For Each casts every element to Entity; a non-entity element throws,
                            ' and the Catch then leaves the entries already added in result, which
                            ' is still returned.
                            For Each dragPartEntity As Entity In ResultDBObjColl
                                ' Entities that the HMap routine already placed in the transaction
                                ' are left as they are; only new ones are appended to model space
                                ' and registered with the transaction, so they are committed along
                                ' with it.
                                If Not dragPartEntity.IsTransactionResident Then
                                    ' Model space is opened for write once, on the first entity
                                    ' that needs it, and reused for the rest.
                                    If btrDgmDrawPart Is Nothing Then
                                        btrDgmDrawPart = getModelSpace(TrAct, KernelConnDoc.AcadDoc.Database, OpenMode.ForWrite)
                                    End If

                                    btrDgmDrawPart.AppendEntity(dragPartEntity)
                                    TrAct.AddNewlyCreatedDBObject(dragPartEntity, True)
                                End If

                                ' Both property calls come after the append, so a new entity is
                                ' already in the database when its default properties and draw
                                ' order are applied.
                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, dragPartEntity, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, CType(dragPartEntity, DBObject), OOCDrawFuncPropsA)

                                Dim useVPOverrides As Boolean = False
                                ' Each derived entity gets its own clone of the incoming
                                ' GisGeomInfo, retargeted to the new entity and marked as a
                                ' geometry display of this display representation;
                                ' setOOCGeomInfo_OOCInfoAll runs only after all these fields are
                                ' set.
                                newDgmPartOOCGeomInfo = GisGeomInfo.Clone
                                newDgmPartOOCGeomInfo.AcadEnt = dragPartEntity
                                newDgmPartOOCGeomInfo.OOCDispRepID = CInt(DispRepInfo.ID)
                                newDgmPartOOCGeomInfo.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                newDgmPartOOCGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                newDgmPartOOCGeomInfo.setOOCGeomInfo_OOCInfoAll(TrAct)
                                result.Add(newDgmPartOOCGeomInfo)
                            Next

                        Else
                            ' Logged without exception details and without throwing; the entity is
                            ' identified by its ExternalID in hex, prefixed "&h".
                            MessageAdd2("Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If

                    Else
                        MessageAdd2("Kein Basisgelände gefunden zur Erstellung eines abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If

                End If
            Catch ex As System.Exception
                ' Any exception in the work above, including one from the HMap routines or the
                ' formula evaluation, is logged with its details and swallowed, and the function
                ' still returns result.
                MessageAdd2("Unbekannter Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Finally
                If Not acadPoint3dCollection Is Nothing Then
                    acadPoint3dCollection.Dispose()
                    acadPoint3dCollection = Nothing
                End If
            End Try
        End If

        ' Callers get one entry per derived entity, or an empty collection when nothing was
        ' produced.
        Return result
    End Function

    ''' --------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Must be called within a transaction!
    ''' </summary>
    ''' --------------------------------------------------------------------------------------------
    Private Shared Function OOCDrawObjectSingle_DgmGrading(ByRef KernelConnDoc As OOCKernelConnDoc, _
                                                         ByRef TrAct As Transaction, _
                                                         ByRef GisGeomInfo As OOCGeomInfo, _
                                                         ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                         ByRef DispRepInfo As LstItemDispRep, _
                                                         ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                                         ByRef BasePolys As DBObjectCollection, _
                                                         ByRef BasePolysIslands As DBObjectCollection, _
                                                         ByRef OffSetToOuterSign As Double, _
                                                         ByRef PolyInsideStr As String, _
                                                         ByVal DrawFuncID As Integer, _
                                                         ByVal DispRepScale As Double) As Microsoft.VisualBasic.Collection

        ' Same result contract as the split: one OOCGeomInfo per graded entity, empty when nothing
        ' was produced.
        Dim result As New Microsoft.VisualBasic.Collection
        Dim r As Object = Nothing

        Dim acadPoint3dCollection As Point3dCollection = Nothing
        Dim btrDgmDrawPart As BlockTableRecord = Nothing

        ' Same gate as in the split; it also guarantees that BasePolys.Item(0) exists for the
        ' grading call below.
        If CBool(KernelConnDoc.OOCDrawingInfo.Item("OOCUpdate3DDispReps")) AndAlso _
           KernelConnDoc.DgmEnabled AndAlso _
           Not BasePolys Is Nothing AndAlso BasePolys.Count > 0 Then

            Try
                Dim DgmName As String = KernelConnDoc.OOCDrawingInfo.Item("OOCDgmName").ToString
                Dim DgmId As ObjectId = ObjectId.Null

                ' An empty name skips all work silently, as in the split.
                If Not DgmName Is Nothing AndAlso DgmName.Length > 0 Then

                    DgmId = HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, DgmName)
                    If DgmId.IsValid Then

                        ' Only the object ID of the base DGM is passed on to the grading routine,
                        ' not the opened object itself.
                        Dim DgmDBOBject As DBObject = TrAct.GetObject(DgmId, OpenMode.ForRead)
                        Dim ResultDBObjColl As DBObjectCollection = Nothing

                        ' The destination height mode defaults to TransStart and changes only when
                        ' the configured text names the highest or lowest point.
                        Dim DestHeightType As HMap.HMapDGMGradingObj.DestHeightType = HMap.HMapDGMGradingObj.DestHeightType.TransStart
                        Dim DestHeightTypeStr As String = OOCDrawFuncPropsA.DgmGradingDestHeightType
                        ' Unlike DgmMoveUpStr in the split, this text is not checked for Nothing,
                        ' so a missing value throws and is logged by the Catch; the same holds for
                        ' the height and slope strings below. Formulas here are evaluated with
                        ' DispRepScale instead of the display representation's draw scale.
                        If DestHeightTypeStr.IndexOf("=") >= 0 Then
                            Dim FormulaStr As String = DestHeightTypeStr.Substring(DestHeightTypeStr.IndexOf("="))
                            Dim ReformatStr As String = KernelConnDoc.Kernel_FormulaEval(FormulaStr, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                            DestHeightTypeStr = ReformatStr.Replace(",", ".")
                        End If
                        ' Matching is made case-insensitive by ToUpper and looks for the German
                        ' stems for highest and lowest anywhere in the text; "HÖCH" is tested
                        ' first, so a text containing both selects HighestPoint.
                        If DestHeightTypeStr.ToUpper Like "*HÖCH*" Then
                            DestHeightType = HMap.HMapDGMGradingObj.DestHeightType.HighestPoint
                        ElseIf DestHeightTypeStr.ToUpper Like "*TIEF*" Then
                            DestHeightType = HMap.HMapDGMGradingObj.DestHeightType.LowestPoint
                        End If

                        ' The destination height is parsed like the move-up value in the split:
                        ' formula when "=" is present, then comma to dot and Val, so "12,5" gives
                        ' 12.5.
                        Dim DgmGradingDestHeightVal As Double = 0
                        Dim DgmGradingDestHeightStr As String = OOCDrawFuncPropsA.DgmGradingDestHeightStr
                        If DgmGradingDestHeightStr.IndexOf("=") >= 0 Then
                            Dim DgmGradingDestHeightFormula As String = DgmGradingDestHeightStr.Substring(DgmGradingDestHeightStr.IndexOf("="))
                            Dim DgmGradingDestHeightStrReformatStr As String = KernelConnDoc.Kernel_FormulaEval(DgmGradingDestHeightFormula, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                            DgmGradingDestHeightVal = Val(DgmGradingDestHeightStrReformatStr.Replace(",", "."))
                        Else
                            DgmGradingDestHeightVal = Val(DgmGradingDestHeightStr.Replace(",", "."))
                        End If

                        ' The slope is parsed the same way; text without a leading number, e.g.
                        ' "abc", yields 0 rather than an error.
                        Dim DgmGradingNeigungVal As Double = 0
                        Dim DgmGradingNeigungStr As String = OOCDrawFuncPropsA.DgmGradingNeigungStr
                        If DgmGradingNeigungStr.IndexOf("=") >= 0 Then
                            Dim DgmGradingNeigungFormula As String = DgmGradingNeigungStr.Substring(DgmGradingNeigungStr.IndexOf("="))
                            Dim DgmGradingDestNeigungReformatStr As String = KernelConnDoc.Kernel_FormulaEval(DgmGradingNeigungFormula, KernelGeomObj.Attributes, Nothing, DispRepScale, Nothing)
                            DgmGradingNeigungVal = Val(DgmGradingDestNeigungReformatStr.Replace(",", "."))
                        Else
                            DgmGradingNeigungVal = Val(DgmGradingNeigungStr.Replace(",", "."))
                        End If

                        ' Only the first base polygon is graded; further polygons and the islands
                        ' are not used. It must be a Curve, or the cast throws and the error is
                        ' logged. With face export the "_Temp" name is used; otherwise the
                        ' object's ExternalID is appended in hex, as in the split.
                        If OOCDrawFuncPropsA.DgmExpToFaces Then
                            ResultDBObjColl = HMap.HMapDGMGradingObj.createDtmGradeObj(TrAct, KernelConnDoc.AcadDoc, DgmDBOBject.ObjectId, CType(BasePolys.Item(0), Curve), OOCDrawFuncPropsA.DgmDestName & "_Temp", DgmGradingNeigungVal, DgmGradingDestHeightVal, DestHeightType, True)
                        Else
                            ResultDBObjColl = HMap.HMapDGMGradingObj.createDtmGradeObj(TrAct, KernelConnDoc.AcadDoc, DgmDBOBject.ObjectId, CType(BasePolys.Item(0), Curve), OOCDrawFuncPropsA.DgmDestName & "_" & Hex(KernelGeomObj.ExternalID), DgmGradingNeigungVal, DgmGradingDestHeightVal, DestHeightType, False)
                        End If

                        ' A missing or empty grading result is logged as a creation error, and
                        ' result stays empty.
                        If Not ResultDBObjColl Is Nothing AndAlso _
                           ResultDBObjColl.Count > 0 Then

                            Dim newDgmPartOOCGeomInfo As OOCGeomInfo = Nothing

                            ' Same placement as in the split: a non-entity element throws into the
                            ' Catch, and entities already handled stay in model space and in
                            ' result.
                            For Each dragPartEntity As Entity In ResultDBObjColl
                                If Not dragPartEntity.IsTransactionResident Then
                                    If btrDgmDrawPart Is Nothing Then
                                        ' Model space is taken from AcadDocDB here, whereas the
                                        ' split uses AcadDoc.Database; it is still opened only
                                        ' once.
                                        btrDgmDrawPart = getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)
                                    End If

                                    btrDgmDrawPart.AppendEntity(dragPartEntity)
                                    TrAct.AddNewlyCreatedDBObject(dragPartEntity, True)
                                End If

                                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, dragPartEntity, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes, 0)
                                OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, CType(dragPartEntity, DBObject), OOCDrawFuncPropsA)

                                Dim useVPOverrides As Boolean = False
                                ' Each graded entity gets its own clone, filled before
                                ' setOOCGeomInfo_OOCInfoAll is called.
                                newDgmPartOOCGeomInfo = GisGeomInfo.Clone
                                newDgmPartOOCGeomInfo.AcadEnt = dragPartEntity
                                newDgmPartOOCGeomInfo.OOCDispRepID = CInt(DispRepInfo.ID)
                                newDgmPartOOCGeomInfo.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                newDgmPartOOCGeomInfo.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                newDgmPartOOCGeomInfo.setOOCGeomInfo_OOCInfoAll(TrAct)
                                result.Add(newDgmPartOOCGeomInfo)
                            Next

                        Else
                            MessageAdd2("Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If

                    Else
                        ' Reached when the named base DGM cannot be resolved to a valid ID.
                        MessageAdd2("Kein Basisgelände gefunden zur Erstellung eines abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If

                End If
            Catch ex As System.Exception
                ' As in the split, failures are logged and swallowed, and entries added before the
                ' failure stay in result.
                MessageAdd2("Unbekannter Fehler bei der Erstellung des abgeleiteten DGM's für OoC-Entity-Handle: &h" & Hex(KernelGeomObj.ExternalID), ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Finally
                If Not acadPoint3dCollection Is Nothing Then
                    acadPoint3dCollection.Dispose()
                    acadPoint3dCollection = Nothing
                End If
            End Try
        End If

        ' Callers get one entry per graded entity, or an empty collection when nothing was
        ' produced.
        Return result
    End Function

#End Region

End Class

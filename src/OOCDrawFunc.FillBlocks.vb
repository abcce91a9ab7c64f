' Fills the outline of one geometry object with inserted block references, laid out on a regular
' grid across the outline's bounding box and optionally jittered in position, rotation and scale.
' Each spacing and variation setting is a formula string evaluated against the object's
' attributes, and a shared flag stops the chain of settings at the first invalid one. Each grid
' point that falls inside a polygon built from the outline and its islands gets a block. In 3D
' mode the block is lifted onto a terrain model and raised by an offset. The inserted blocks, or
' their exploded parts, are wrapped in cloned geometry-info records and returned.
Imports System.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports System.Xml.Serialization

Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.TORTERIOTypeDescriptor

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOStringLib

Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Application

Partial Public Class OOCDrawFunc


    ''' <summary>
    ''' Expects BasePolys(0) to be a curve; only that first element sets the grid extents and, with
    ''' BasePolysIslands as holes, the inside test. Returns one geometry-info record per created
    ''' entity, so an exploded block adds one record for each of its parts.
    ''' </summary>
    Private Overloads Shared Function OOCDrawObjectSingle_FillBlocks(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc,
                                                  ByRef TrAct As Transaction,
                                                  ByRef GisGeomInfo As TORTERIO.OOC.OOCAcad.OOCGeomInfo,
                                                  ByRef KernelGeomObj As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase,
                                                  ByRef DispRepInfo As LstItemDispRep,
                                                  ByRef OOCDrawFuncPropsA As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                  ByRef BasePolys As DBObjectCollection,
                                                  ByRef BasePolysIslands As DBObjectCollection,
                                                  ByRef OffSetToOuterSign As Double,
                                                  ByRef PolyInsideStr As String,
                                                  is3D As Boolean
                                                  ) As Microsoft.VisualBasic.Collection

        ' Stays empty when 3D output is suppressed, the extents are degenerate, a setting is
        ' invalid or no grid point lies inside the outline.
        Dim returnCol As New Microsoft.VisualBasic.Collection

        ' In 3D mode, fill blocks are regenerated only when the drawing info flag
        ' OOCUpdate3DDispReps is set; in 2D mode this step always runs.
        If is3D = False OrElse CBool(KernelConnDoc.OOCDrawingInfo.Item("OOCUpdate3DDispReps")) = True Then
            ' Model space is opened for write once, before the loop, and every block is inserted
            ' into it within the passed transaction.
            Dim modelSpace = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

            Try
                ' The inside test below uses this polygon with islands, so grid points that fall
                ' inside a hole are skipped.
                Dim MPPolyA As New TORTERIOAcadConn.MPolygon_TORTERIO(CType(BasePolys(0), Curve), BasePolysIslands)
                If Not MPPolyA Is Nothing Then
                    Dim ext As Extents3d = CType(BasePolys(0), Entity).GeometricExtents
                    ' A zero width or height leaves no area to fill, so such outlines are reported
                    ' instead of filled.
                    If ext.MaxPoint.X - ext.MinPoint.X > 0 AndAlso ext.MaxPoint.Y - ext.MinPoint.Y > 0 Then

                        ' BlockRot, in radians, is the centre value around which the rotation
                        ' jitter varies.
                        Dim BlockRot As Double = OOCDrawFuncPropsA.RotationRad
                        Dim BlockDist As Double = 0
                        ' BlockDistCalced gates every later step. Each optional setting clears it
                        ' before parsing and sets it again only for a valid value, so one bad
                        ' setting stops all later parsing and the drawing. If a formula evaluates
                        ' to an empty string, the flag stays false and no message is written.
                        Dim BlockDistCalced As Boolean = True
                        If BlockDistCalced = True Then
                            ' With no spacing setting, BlockDist stays 0, and the check before the
                            ' loop then draws nothing.
                            If OOCDrawFuncPropsA.BlockDistStr.Trim.Length Then
                                BlockDistCalced = False
                                Dim tmpBlockDistStr As String = OOCDrawFuncPropsA.BlockDistStr.Trim
                                ' Drops an optional label ending in a colon. IndexOf is zero-based
                                ' and Mid is one-based: for "dist: 5", IndexOf gives 4, Mid from
                                ' position 6 returns " 5", and trimming leaves "5".
                                If tmpBlockDistStr.IndexOf(":"c) >= 0 Then tmpBlockDistStr = Mid(tmpBlockDistStr, tmpBlockDistStr.IndexOf(":"c) + 2).Trim
                                ' The formula can use the object's attributes and the display
                                ' scale. Val reads the result after decimal commas become points,
                                ' so "2,5" gives 2.5, and non-numeric text gives 0, which fails
                                ' the > 0 check.
                                Dim tmpBlockDistValStr As String = KernelConnDoc.Kernel_FormulaEval(
                                    tmpBlockDistStr,
                                    KernelGeomObj.Attributes,
                                    Nothing, DispRepInfo.DrawScale).Trim
                                If tmpBlockDistValStr.Length Then

                                    Dim tmpBlockDistVal As Double = Val(tmpBlockDistValStr.Replace(",", "."))
                                    If tmpBlockDistVal > 0 Then
                                        ' Absolute spacing is used unchanged. Relative spacing is
                                        ' multiplied by DrawScale / 1000, so a value of 5 at
                                        ' DrawScale 500 gives 5 * 500 / 1000 = 2.5 drawing units.
                                        If OOCDrawFuncPropsA.BlockDistIsAbsolute Then
                                            BlockDist = tmpBlockDistVal
                                        Else
                                            'immer Meter
                                            BlockDist = tmpBlockDistVal * DispRepInfo.DrawScale / 1000

                                        End If
                                        BlockDistCalced = True
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Fehler bei BlockDist, Wert muß > 0.0 sein")
                                    End If
                                End If
                            End If
                        End If

                        Dim BlockDistVaria As Double = 0
                        If BlockDistCalced = True Then
                            If OOCDrawFuncPropsA.BlockDistVariaStr.Trim.Length Then
                                BlockDistCalced = False
                                Dim tmpBlockDistVariaStr As String = OOCDrawFuncPropsA.BlockDistVariaStr.Trim
                                If tmpBlockDistVariaStr.IndexOf(":"c) >= 0 Then tmpBlockDistVariaStr = Mid(tmpBlockDistVariaStr, tmpBlockDistVariaStr.IndexOf(":"c) + 2).Trim
                                Dim tmpBlockDistVariaValStr As String = KernelConnDoc.Kernel_FormulaEval(
                                    tmpBlockDistVariaStr,
                                    KernelGeomObj.Attributes,
                                    Nothing, DispRepInfo.DrawScale).Trim
                                If tmpBlockDistVariaValStr.Length Then

                                    Dim tmpBlockDistVariaVal As Double = Val(tmpBlockDistVariaValStr.Replace(",", "."))
                                    ' Position jitter is a percentage of the spacing: 20 with a
                                    ' spacing of 2.5 gives 0.5, so each point moves up to 0.25
                                    ' either way on each axis.
                                    If tmpBlockDistVariaVal >= 0 AndAlso tmpBlockDistVariaVal <= 100 Then
                                        BlockDistVaria = tmpBlockDistVariaVal * BlockDist / 100
                                        BlockDistCalced = True
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Fehler bei BlockDistVaria, Wert muß zwischen 0.0 und 100.0 liegen")
                                    End If
                                End If
                            End If
                        End If

                        Dim BlockRotVaria As Double = 0
                        If BlockDistCalced = True Then
                            If OOCDrawFuncPropsA.BlockRotationVariaStr.Trim.Length Then
                                BlockDistCalced = False
                                Dim tmpBlockRotationVariaStr As String = OOCDrawFuncPropsA.BlockRotationVariaStr.Trim
                                If tmpBlockRotationVariaStr.IndexOf(":"c) >= 0 Then tmpBlockRotationVariaStr = Mid(tmpBlockRotationVariaStr, tmpBlockRotationVariaStr.IndexOf(":"c) + 2).Trim
                                Dim tmpBlockRotationVariaValStr As String = KernelConnDoc.Kernel_FormulaEval(
                                    tmpBlockRotationVariaStr,
                                    KernelGeomObj.Attributes,
                                    Nothing, DispRepInfo.DrawScale).Trim
                                If tmpBlockRotationVariaValStr.Length Then

                                    Dim tmpBlockRotationVariaVal As Double = Val(tmpBlockRotationVariaValStr.Replace(",", "."))
                                    ' Rotation jitter is given in degrees and stored in radians:
                                    ' 90 becomes π/2, so each block turns by up to π/4 either side
                                    ' of BlockRot.
                                    If tmpBlockRotationVariaVal >= 0 AndAlso tmpBlockRotationVariaVal <= 360 Then
                                        BlockRotVaria = tmpBlockRotationVariaVal * Math.PI / 180
                                        BlockDistCalced = True
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Fehler bei BlockRotationVaria, Wert muß zwischen 0.0 und 360.0 liegen")
                                    End If
                                End If
                            End If
                        End If

                        Dim BlockScale As Double = 1
                        If BlockDistCalced = True Then
                            ' The sign of the configured scale is dropped here.
                            BlockScale = Math.Abs(OOCDrawFuncPropsA.BlockScale)
                            ' In 2D, a positive configured scale is multiplied by DrawScale /
                            ' 1000, so 2 at DrawScale 500 gives 1.0. A negative scale, and any
                            ' scale in 3D, is used as its absolute value without the display
                            ' scale.
                            If is3D = False AndAlso OOCDrawFuncPropsA.BlockScale > 0 Then BlockScale = Math.Abs(OOCDrawFuncPropsA.BlockScale) * DispRepInfo.DrawScale / 1000
                            ' A configured scale of 0, or a non-positive display scale in 2D, ends
                            ' here.
                            If BlockScale <= 0 Then
                                TORTERIOMessaging.MessageAdd2("Fehler bei BlockSkalierung, Wert muß > 0.0 sein")
                                BlockDistCalced = False
                            End If
                        End If

                        Dim BlockScaleVaria As Double = 0
                        If BlockDistCalced = True Then
                            If OOCDrawFuncPropsA.BlockScaleVariaStr.Trim.Length Then
                                BlockDistCalced = False
                                Dim tmpblockScaleVariaStr As String = OOCDrawFuncPropsA.BlockScaleVariaStr.Trim
                                If tmpblockScaleVariaStr.IndexOf(":"c) >= 0 Then tmpblockScaleVariaStr = Mid(tmpblockScaleVariaStr, tmpblockScaleVariaStr.IndexOf(":"c) + 2).Trim
                                Dim tmpblockScaleVariaValStr As String = KernelConnDoc.Kernel_FormulaEval(
                                    tmpblockScaleVariaStr,
                                    KernelGeomObj.Attributes,
                                    Nothing, DispRepInfo.DrawScale).Trim
                                If tmpblockScaleVariaValStr.Length Then

                                    Dim tmpblockScaleVariaVal As Double = Val(tmpblockScaleVariaValStr.Replace(",", "."))
                                    ' Scale jitter is a percentage of the final scale: 50 with a
                                    ' scale of 1.0 gives 0.5, so each block is scaled between 0.75
                                    ' and 1.25.
                                    If tmpblockScaleVariaVal >= 0 AndAlso tmpblockScaleVariaVal <= 100 Then
                                        BlockScaleVaria = BlockScale * tmpblockScaleVariaVal / 100
                                        BlockDistCalced = True
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Fehler bei BlockScaleVaria, Wert muß zwischen 0.0 und 100.0 liegen")
                                    End If
                                End If
                            End If
                        End If

                        ' Drawing needs every setting to be valid and the spacing to be positive;
                        ' a missing spacing setting leaves BlockDist at 0.
                        If BlockDistCalced = True AndAlso BlockDist > 0 Then
                            ' Seeds Rnd from the system timer, so jittered layouts differ between
                            ' runs.
                            Randomize()
                            ' Without scale jitter, this one Scale3d is used for every block; with
                            ' jitter, it is replaced at each grid point.
                            Dim BlockScale3d As Scale3d = New Scale3d(BlockScale, BlockScale, BlockScale)
                            ' BlockRotValue starts at BlockRot and is only reassigned when
                            ' BlockRotVaria is non-zero.
                            Dim BlockRotValue As Double = BlockRot
                            ' The grid starts at the lower-left corner of the first outline's
                            ' extents and steps by BlockDist. A point on the maximum edge is
                            ' visited only when a step lands on it exactly.
                            For x As Double = ext.MinPoint.X To ext.MaxPoint.X Step BlockDist
                                Dim xPos As Double = x
                                For y As Double = ext.MinPoint.Y To ext.MaxPoint.Y Step BlockDist
                                    Dim yPos As Double = y

                                    ' Each axis moves independently by a random amount in
                                    ' [-BlockDistVaria/2, +BlockDistVaria/2). The loop counters x
                                    ' and y stay unjittered, so the offsets do not add up across
                                    ' the grid.
                                    If BlockDistVaria > 0 Then
                                        xPos = x - BlockDistVaria / 2 + Rnd() * BlockDistVaria
                                        yPos = y - BlockDistVaria / 2 + Rnd() * BlockDistVaria
                                    End If
                                    ' The range check keeps BlockRotVaria at 0 or above, so this
                                    ' branch runs only for a positive jitter.
                                    If BlockRotVaria <> 0 Then
                                        BlockRotValue = BlockRot - BlockRotVaria / 2 + Rnd() * BlockRotVaria
                                    End If
                                    ' At each point, random values are drawn for position, then
                                    ' rotation, then scale, and each only when its jitter is
                                    ' enabled.
                                    If BlockScaleVaria > 0 Then
                                        Dim actBlockScale As Double = BlockScale - BlockScaleVaria / 2 + Rnd() * BlockScaleVaria
                                        BlockScale3d = New Scale3d(actBlockScale, actBlockScale, actBlockScale)
                                    End If

                                    Dim Point As Point3d = New Point3d(xPos, yPos, 0)
                                    ' The inside test uses the jittered point, so jitter can drop
                                    ' a block near the border or move one just inside it.
                                    If MPPolyA.isInside2D(Point, 0) = True Then
                                        If is3D = True Then
                                            ' The terrain name is read from drawing info at every
                                            ' inside point. The terrain lookup runs only when
                                            ' terrain is enabled and a name is given.
                                            Dim dgmName As String = KernelConnDoc.OOCDrawingInfo.Item("OOCDgmName").ToString
                                            If KernelConnDoc.DgmEnabled = True AndAlso
                                                Not dgmName Is Nothing AndAlso
                                                dgmName.Length > 0 Then
                                                Dim objDGMID As ObjectId = TORTERIO.HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, dgmName)
                                                If objDGMID.IsValid = True Then
                                                    Dim objDGMPointZ As Point3d = TORTERIO.HMap.HMapDGM.getDGMPointFromXY(TrAct, KernelConnDoc.AcadDoc, objDGMID, xPos, yPos)
                                                    ' A returned point equal to the origin counts as a
                                                    ' failed lookup: Z stays 0 and a message is written
                                                    ' for that point.
                                                    If Not objDGMPointZ.Equals(Point3d.Origin) Then
                                                        Point = New Point3d(xPos, yPos, objDGMPointZ.Z)
                                                    Else
                                                        TORTERIOMessaging.MessageAdd2("Höhe konnte nicht geländebasierend ermittelt werden")
                                                    End If
                                                Else
                                                    TORTERIOMessaging.MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)")
                                                End If
                                            Else
                                                If KernelConnDoc.DgmEnabled = True Then
                                                    TORTERIOMessaging.MessageAdd2("SetBlock3D konnte nicht geländebasierend erstellt werden (kein Gelände angegeben)", Nothing, MsgTypes.Err)
                                                End If
                                            End If

                                            ' The height offset formula is evaluated again for
                                            ' every block and added to the Z from the terrain
                                            ' step, or to 0. A result of 0, or non-numeric text,
                                            ' leaves the point unchanged.
                                            If OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim.Length Then
                                                Dim tmpThreeDBaseHeightAddValueStr As String = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim
                                                If tmpThreeDBaseHeightAddValueStr.IndexOf(":"c) >= 0 Then tmpThreeDBaseHeightAddValueStr = Mid(tmpThreeDBaseHeightAddValueStr, tmpThreeDBaseHeightAddValueStr.IndexOf(":"c) + 2).Trim
                                                Dim tmpValueStr As String = KernelConnDoc.Kernel_FormulaEval(
                                                                            tmpThreeDBaseHeightAddValueStr,
                                                                            KernelGeomObj.Attributes,
                                                                            Nothing, DispRepInfo.DrawScale).Trim
                                                If tmpValueStr.Length Then

                                                    Dim tmpVal As Double = Val(tmpValueStr.Replace(",", "."))
                                                    If tmpVal <> 0 Then Point = New Point3d(xPos, yPos, Point.Z + tmpVal)
                                                End If
                                            End If
                                        End If

                                        ' Inserts the block with the current rotation and scale,
                                        ' then applies the configured default properties to the
                                        ' new reference.
                                        Dim newBlockRef = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, TrAct, KernelGeomObj, OOCDrawFuncPropsA, modelSpace, Point, BlockScale3d, BlockRotValue, DispRepInfo.DrawScale, Nothing)
                                        OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, newBlockRef, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes)

                                        Dim entColl As DBObjectCollection = New DBObjectCollection
                                        ' When exploding, the parts take the reference's place in
                                        ' the result; otherwise the reference itself is the only
                                        ' entity returned for this point.
                                        If OOCDrawFuncPropsA.EntExplode = True Then
                                            entColl = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, newBlockRef)
                                        Else
                                            entColl.Add(newBlockRef)
                                        End If

                                        ' If explode yields nothing, no record is added for this
                                        ' point.
                                        If Not entColl Is Nothing AndAlso entColl.Count > 0 Then

                                            Dim GisGeomInfo_local As TORTERIO.OOC.OOCAcad.OOCGeomInfo = Nothing

                                            For Each acDBObjA As DBObject In entColl
                                                Call OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, acDBObjA, OOCDrawFuncPropsA)
                                                ' Each entity gets its own clone of the passed
                                                ' geometry info, so the records do not share their
                                                ' AcadEnt or draw order fields.
                                                GisGeomInfo_local = GisGeomInfo.Clone()
                                                GisGeomInfo_local.AcadEnt = CType(acDBObjA, Entity)
                                                GisGeomInfo_local.OOCGisDispType = OOCAcad.OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                                                GisGeomInfo_local.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                                                ' When PolyInsideStr is given, it links each record
                                                ' to the base outline handles.
                                                If Not PolyInsideStr Is Nothing Then GisGeomInfo_local.DispRepBaseHandles = PolyInsideStr

                                                returnCol.Add(GisGeomInfo_local)

                                            Next

                                        End If


                                        ' After exploding, the original reference is erased and
                                        ' disposed, so only its parts remain in model space.
                                        If Not newBlockRef Is Nothing Then
                                            If OOCDrawFuncPropsA.EntExplode = True Then
                                                newBlockRef.Erase()
                                                newBlockRef.Dispose()
                                            End If
                                        End If

                                    End If
                                Next
                            Next
                        End If


                    Else
                        ' Reports degenerate extents, naming the outline by the hexadecimal form
                        ' of GisGeomInfo.ExternalID.
                        TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Fuellung aus Bloecken fuer Outline Handle: &h" &
                            Hex(GisGeomInfo.ExternalID) & vbNewLine &
                            "(Problem bei MPolygonextents)")
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Fuellung aus Bloecken fuer Outline Handle: &h" &
                        Hex(GisGeomInfo.ExternalID) & vbNewLine &
                        "(Problem bei MPolygonerstellung)")
                End If
            Catch ex As System.Exception
                ' Any exception ends the fill, but records already added stay in returnCol and are
                ' still returned.
                TORTERIOMessaging.MessageAdd2("FillBlocks could not be created (OutlineHandle: '" & Hex(KernelGeomObj.ExternalID) & "'", ex, TORTERIOMessaging.MsgTypes.Err)

            End Try

        End If

        ' Holds one record per created entity, in grid order: columns by x, then rows by y within
        ' each column.
        Return returnCol

    End Function



End Class

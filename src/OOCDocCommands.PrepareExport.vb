' Builds temporary AutoCAD entities in model space for a shape export, one layer per target shape
' file, and attaches an object-data record to each entity. For every theme geometry, the object ID
' attribute selects a config object, and each draw function on the export display representation
' that passes its filter adds points, opened polylines, hatched MPolygons or label points to a
' layer named prefix plus shape file name. Each entity's field values come from the draw
' function's attribute expressions and are placed in the order of the matching DataSet table. They
' are then written with setMapODRecords2, and the entity is erased if that write fails. All
' database work runs in one transaction that is committed only at the end, and the layer names and
' geometry types are handed back to the caller keyed by layer name.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCAcad.OOCConvert
Imports TORTERIO.OOC.OOCKernel

Partial Public Class OOCDocCommands

#Region "Shp-Export"

    ''' <summary>
    ''' Entities für ext We ist sowas wie --> Export Shape (über GIS)
    ''' Plus erzeugen der Shape
    ''' </summary>
    Private Shared Function prepareEntsForExport(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, _
                                                 ByRef KernelConnDoc As OOCKernelConnDoc, _
                                                 ByRef OOCConfigObjects As Collection, _
                                                 ByRef OOCExportDispRep As OOCConfig.OOCConfigData.OOCDispRep, _
                                                 ByRef StructureDS As DataSet, _
                                                 ByVal ShpNamePrefix As String, _
                                                 ByRef RetLayerNames As Collection, _
                                                 ByRef RetGeomTypes As Collection, _
                                                 ByRef ManualInputValues As TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor.TORTERIOTypeDesc, _
                                                 ByRef DissolveBeforeExport As Boolean, _
                                                 ByVal ExportViaFDO As Boolean, _
                                                 ByVal ExportScaleFilter As Integer) As Boolean

        ' No path assigns False, so callers cannot rely on the return value. An exception leaves
        ' RetLayerNames and RetGeomTypes set to Nothing, and a failed precondition leaves them as
        ' the empty collections created below.
        prepareEntsForExport = True

        ' The flag stays False, so inner rings never come from Kernel_GetChildDissolvedOutline.
        ' They come either from the dissolve inner boundaries or from the child polygons.
        Dim DissolveInnerPolys As Boolean = False

        ' Both are replaced on every call, whatever the caller passed in, and both are keyed by
        ' layer name.
        RetLayerNames = New Collection
        RetGeomTypes = New Collection

        ' Tracks the layers already cleaned and registered in this call. Without it, the second
        ' geometry on the same layer would clean the layer again and would hit a duplicate-key
        ' error when adding to the VB Collections.
        Dim ExportLayers As New Collection

        ' Counts geometry/draw-function pairs that produced at least one entity, not single
        ' entities. It drives the progress message.
        Dim GeomCountAll As Integer = 0

        ' Every reference used below must exist and at least one theme must be present. Otherwise
        ' nothing is created and only message (2) is reported.
        If Not AcadDoc Is Nothing AndAlso Not KernelConnDoc Is Nothing AndAlso Not KernelConnDoc.OOCKernel Is Nothing AndAlso Not KernelConnDoc.OOCKernel.Themes Is Nothing AndAlso KernelConnDoc.OOCKernel.Themes.Count > 0 AndAlso Not OOCExportDispRep Is Nothing Then

            With KernelConnDoc.OOCKernel
                ' Declared outside the Try so the Finally block can dispose it if an exception
                ' skips the commit.
                Dim OOCKernelTA As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

                Try
                    ' Transaktion starten
                    OOCKernelTA = AcadDoc.TransactionManager.StartTransaction

                    ' Model space is opened for write because each prepared entity is appended to
                    ' it.
                    Dim oModelSpace As BlockTableRecord = getModelSpace(OOCKernelTA, AcadDoc.Database, OpenMode.ForWrite)

                    For Each Theme As TORTERIO.OOC.OOCKernel.cOOCTheme In .Themes
                        If Not Theme.GeomObjects Is Nothing AndAlso Theme.GeomObjects.Count > 0 Then
                            Dim dissolvePolygons As Boolean = My.Settings.OOCExchange_ExportDissolvePolygons

                            ' A fresh collection is created for each theme. After that theme's
                            ' geometries are done it is cleared and set to Nothing, so it never
                            ' carries over between themes.
                            KernelConnDoc.pCalcedDissolvedBaseHandles = New Collection

                            For Each oGeom As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase In Theme.GeomObjects
                                ' The geometry's object ID attribute is converted to text and used
                                ' as the key into OOCConfigObjects. A missing key makes the VB
                                ' Collection throw, which ends the whole export through the Catch
                                ' block without a commit.
                                Dim lOOCObjectID As Integer = CType(CType(oGeom.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value, Integer)
                                Dim OOCEntity As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject = OOCConfigObjects.Item(lOOCObjectID.ToString)
                                For Each lOOCObjectDrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCEntity.OOCDrawFuncColl(False)
                                    ' Only draw functions that belong to the export display
                                    ' representation take part. A config object with none of them
                                    ' adds nothing for this geometry.
                                    If lOOCObjectDrawFunc.OOCDispRep.ID = OOCExportDispRep.ID Then
                                        Dim lFuncUse As Boolean = True
                                        ' An empty or missing filter means the draw function is
                                        ' used. Otherwise the result is checked
                                        ' case-insensitively: "ERROR…" is reported but still used,
                                        ' "TRUE…" is used, and anything else, such as "FALSE" or
                                        ' an empty string, skips it.
                                        If Not lOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval Is Nothing AndAlso lOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0 Then
                                            Dim lResult As String = KernelConnDoc.Kernel_FormulaEval(lOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval, oGeom.Attributes, Nothing, 0, Nothing)
                                            If lResult.ToUpper.StartsWith("ERROR") Then
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Formelauswertung des Filters '" & lOOCObjectDrawFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & vbNewLine & lResult)
                                                lFuncUse = True
                                            ElseIf lResult.ToUpper.StartsWith("TRUE") Then
                                                lFuncUse = True
                                            Else
                                                lFuncUse = False
                                            End If
                                        End If
                                        If lFuncUse Then
                                            ' The check compares exact types, so only the
                                            ' ImportAnnotation subtype itself switches to
                                            ' exporting label anchor points instead of the
                                            ' geometry.
                                            Dim isImportAnno As Boolean = lOOCObjectDrawFunc.OOCDrawFuncPropsSubType.GetType.Equals(GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation))
                                            ' A draw function without a shape file name creates no
                                            ' layer and no entity.
                                            If Not lOOCObjectDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName Is Nothing AndAlso lOOCObjectDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.Length > 0 Then
                                                Dim lShapeFileName As String = lOOCObjectDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName
                                                ' For example, prefix "EXP_" and file "Roads" give
                                                ' "EXP_Roads". This one name is used for the layer,
                                                ' the DataSet table and the object-data table.
                                                Dim ShapeLayerName As String = ShpNamePrefix & lShapeFileName

                                                ' createLayer runs for every geometry to get the
                                                ' layer's ObjectId, with color 7. cleanLayer only
                                                ' runs the first time a name is seen.
                                                Dim LayerId As Autodesk.AutoCAD.DatabaseServices.ObjectId = createLayer(OOCKernelTA, AcadDoc.Database, ShapeLayerName, 7)
                                                If Not ExportLayers.Contains(ShapeLayerName) Then
                                                    ' Because of the Contains check, cleaning happens
                                                    ' before any entity of this call is placed on the
                                                    ' layer. It never runs on a layer that already holds
                                                    ' entities from this call.
                                                    cleanLayer(OOCKernelTA, AcadDoc, ShapeLayerName)
                                                    ExportLayers.Add(ShapeLayerName, ShapeLayerName)
                                                    RetLayerNames.Add(ShapeLayerName, ShapeLayerName)
                                                    If isImportAnno Then
                                                        ' The geometry type is fixed by whichever draw
                                                        ' function reaches a layer first. Annotation layers
                                                        ' report the fixed code 1 instead of the theme type.
                                                        RetGeomTypes.Add(CInt(1), ShapeLayerName)
                                                    Else
                                                        RetGeomTypes.Add(Theme.Type, ShapeLayerName)
                                                    End If
                                                End If

                                                Dim tmpEntities As New DBObjectCollection
                                                Dim tmpLabels As New Collection
                                                ' Kept outside the Select so its Area can be read
                                                ' later when the polygon attributes are built.
                                                Dim tmpPolyA As Autodesk.AutoCAD.DatabaseServices.MPolygon = Nothing
                                                Dim tmpPolyL As Autodesk.AutoCAD.DatabaseServices.Polyline = Nothing

                                                Select Case Theme.Type
                                                    Case OOCKernel.enumOOCThemeType.Point
                                                        ' A filter of 0 disables scale filtering. Otherwise
                                                        ' getShowByScale decides, and when no geometry info
                                                        ' is found for the handle the point is skipped
                                                        ' because the flag stays False.
                                                        Dim CreateOnlyIfInScale As Boolean = (ExportScaleFilter = 0)
                                                        If Not CreateOnlyIfInScale Then
                                                            Dim oGeomInfo As OOCAcad.OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, oGeom.ExternalID), OOCKernelTA)
                                                            If Not oGeomInfo Is Nothing Then
                                                                CreateOnlyIfInScale = oGeomInfo.getShowByScale(ExportScaleFilter)
                                                            End If
                                                        End If
                                                        If CreateOnlyIfInScale Then
                                                            ' Only the first vertex is exported; the point keeps
                                                            ' its Z value.
                                                            Dim tmpVert As OOCGeom.OOCGeomBaseXYZR = CType(oGeom.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)
                                                            Dim tmpDBP As New DBPoint(New Point3d(tmpVert.X, tmpVert.Y, tmpVert.Z))
                                                            tmpEntities.Add(tmpDBP)
                                                        End If
                                                    Case OOCKernel.enumOOCThemeType.Polyline
                                                        If Not isImportAnno Then
                                                            Dim tmpPL As Autodesk.AutoCAD.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(oGeom.Vertizes, KernelConnDoc.Tolerance)
                                                            ' A closed polyline is turned into an open one, and
                                                            ' its start point is appended as a final vertex. A
                                                            ' closed square with 4 vertices therefore becomes an
                                                            ' open polyline of 5 vertices whose last point
                                                            ' equals the first.
                                                            If tmpPL.Closed Then
                                                                tmpPL.Closed = False
                                                                tmpPL.AddVertexAt(tmpPL.NumberOfVertices, tmpPL.GetPoint2dAt(0), 0, 0, 0)
                                                            End If
                                                            tmpEntities.Add(tmpPL)
                                                        Else
                                                            ' Labels mitnehmen
                                                            Dim oAnnoLabels As TORTERIO.OOC.OOCKernel.TORTERIOArray = CType(oGeom, TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomArc).LabelObjects
                                                            If Not oAnnoLabels Is Nothing AndAlso oAnnoLabels.Count > 0 Then
                                                                For Each oLabel As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomAnnotation In oAnnoLabels
                                                                    ' The same scale rule as for points applies, but it
                                                                    ' is checked against the label's own ExternalID
                                                                    ' rather than the parent geometry's.
                                                                    Dim CreateOnlyIfInScale As Boolean = (ExportScaleFilter = 0)
                                                                    If Not CreateOnlyIfInScale Then
                                                                        Dim oGeomInfo As OOCAcad.OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, (CType(oLabel, OOCKernel.OOCGeom.OOCGeomBase)).ExternalID), OOCKernelTA)
                                                                        If Not oGeomInfo Is Nothing Then
                                                                            CreateOnlyIfInScale = oGeomInfo.getShowByScale(ExportScaleFilter)
                                                                        End If
                                                                    End If
                                                                    If CreateOnlyIfInScale Then
                                                                        Dim tmpVert As OOCGeom.OOCGeomBaseXYZR = CType(oLabel.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)
                                                                        Dim tmpDBP As New DBPoint(New Point3d(tmpVert.X, tmpVert.Y, tmpVert.Z))
                                                                        tmpEntities.Add(tmpDBP)
                                                                        ' tmpLabels is filled in step with tmpEntities, so
                                                                        ' the n-th point and the n-th label belong together
                                                                        ' when rotation and anchor values are looked up
                                                                        ' below.
                                                                        tmpLabels.Add(oLabel)
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                    Case OOCKernel.enumOOCThemeType.Polygon
                                                        If Not isImportAnno Then
                                                            ' The polygon is rebuilt as a SOLID MPolygon. Its
                                                            ' outer loop comes from tmpPolyL, and each hole is
                                                            ' appended as a further loop.
                                                            tmpPolyA = New MPolygon
                                                            Dim tmpBoundaries As New DBObjectCollection
                                                            Dim tmpIBoundaries As New DBObjectCollection

                                                            If DissolveBeforeExport Then
                                                                Dim tmpChildOutlines As Collection = Nothing
                                                                Dim tmpChildOutlineHatchHandles As String = ""

                                                                ' When the dissolve succeeds, only the first outer
                                                                ' boundary is used. If it returns False, tmpPolyL
                                                                ' stays Nothing, the MPolygon is disposed below, and
                                                                ' this geometry adds nothing.
                                                                If OOCDrawFunc.prepareBasePolyDissolved(KernelConnDoc, oGeom, lOOCObjectDrawFunc, tmpChildOutlines, tmpBoundaries, tmpIBoundaries, tmpChildOutlineHatchHandles, True, 0, False, True, True) Then
                                                                    tmpPolyL = tmpBoundaries(0)
                                                                End If
                                                            Else
                                                                tmpPolyL = OOCDrawFunc.createPLineFromVertArr(oGeom.Vertizes, KernelConnDoc.Tolerance)
                                                            End If
                                                            tmpPolyA.SetPattern(HatchPatternType.PreDefined, "SOLID")
                                                            Dim Outline As MPolygonLoop = New MPolygonLoop
                                                            If Not tmpPolyL Is Nothing Then
                                                                ' The outer loop is copied into the MPolygon.
                                                                ' tmpPolyL itself is never added to the database and
                                                                ' is disposed once the loops are done.
                                                                tmpPolyA.AppendLoopFromBoundary(tmpPolyL, False, 0)

                                                                Dim tmpOuterOutlineInnerPolys As TORTERIO.OOC.OOCKernel.TORTERIOArray = Nothing

                                                                If DissolveInnerPolys Then
                                                                    tmpOuterOutlineInnerPolys = KernelConnDoc.Kernel_GetChildDissolvedOutline(CType(oGeom, OOCGeom.OOCGeomPoly), Nothing, True)
                                                                Else
                                                                    If DissolveBeforeExport Then
                                                                        ' With dissolving, the inner boundaries returned by
                                                                        ' prepareBasePolyDissolved become the holes.
                                                                        If Not tmpIBoundaries Is Nothing AndAlso tmpIBoundaries.Count > 0 Then
                                                                            For Each TLs As Polyline In tmpIBoundaries
                                                                                tmpPolyA.AppendLoopFromBoundary(TLs, False, 0)
                                                                            Next
                                                                        End If
                                                                    Else
                                                                        ' Without dissolving, each child object is cast to
                                                                        ' OOCGeomPoly and its vertex array becomes one hole
                                                                        ' loop.
                                                                        If Not oGeom.ChildObjects Is Nothing AndAlso oGeom.ChildObjects.Count > 0 Then
                                                                            tmpOuterOutlineInnerPolys = New TORTERIO.OOC.OOCKernel.TORTERIOArray
                                                                            For Each iID As OOCGeom.OOCGeomPoly In oGeom.ChildObjects
                                                                                tmpOuterOutlineInnerPolys.Add(iID.Vertizes)
                                                                            Next
                                                                            If Not tmpOuterOutlineInnerPolys Is Nothing AndAlso tmpOuterOutlineInnerPolys.Count > 0 Then
                                                                                For Each tmpOOIPoly As TORTERIO.OOC.OOCKernel.TORTERIOArray In tmpOuterOutlineInnerPolys
                                                                                    Dim tmpOOIPolyPline As Autodesk.AutoCAD.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(tmpOOIPoly, KernelConnDoc.Tolerance)
                                                                                    If Not tmpOOIPolyPline Is Nothing Then tmpPolyA.AppendLoopFromBoundary(tmpOOIPolyPline, False, 0)
                                                                                    ' The temporary polyline is only a source for the
                                                                                    ' loop, so it is disposed straight after being
                                                                                    ' appended.
                                                                                    tmpOOIPolyPline.Dispose()
                                                                                    tmpOOIPolyPline = Nothing
                                                                                Next
                                                                            End If
                                                                        End If
                                                                    End If
                                                                    ' Runs after every loop is appended, before the
                                                                    ' MPolygon is added and before its Area is read for
                                                                    ' the OOCEntArea attribute.
                                                                    tmpPolyA.EvaluateHatch(True)
                                                                    tmpEntities.Add(tmpPolyA)
                                                                    tmpPolyL.Dispose()
                                                                    tmpPolyL = Nothing
                                                                End If
                                                            Else
                                                                ' Without an outer boundary, the MPolygon is
                                                                ' discarded and no entity results for this geometry.
                                                                tmpPolyA.Dispose()
                                                                tmpPolyA = Nothing
                                                            End If
                                                        Else
                                                            ' Labels mitnehmen
                                                            Dim oAnnoLabels As TORTERIO.OOC.OOCKernel.TORTERIOArray = CType(oGeom, TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomPoly).LabelObjects
                                                            If Not oAnnoLabels Is Nothing AndAlso oAnnoLabels.Count > 0 Then
                                                                For Each oLabel As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomAnnotation In oAnnoLabels
                                                                    Dim CreateOnlyIfInScale As Boolean = (ExportScaleFilter = 0)
                                                                    If Not CreateOnlyIfInScale Then
                                                                        Dim oGeomInfo As OOCAcad.OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, (CType(oLabel, OOCKernel.OOCGeom.OOCGeomBase)).ExternalID), OOCKernelTA)
                                                                        If Not oGeomInfo Is Nothing Then
                                                                            CreateOnlyIfInScale = oGeomInfo.getShowByScale(ExportScaleFilter)
                                                                        End If
                                                                    End If
                                                                    If CreateOnlyIfInScale Then
                                                                        Dim tmpVert As OOCGeom.OOCGeomBaseXYZR = CType(oLabel.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)
                                                                        Dim tmpDBP As New DBPoint(New Point3d(tmpVert.X, tmpVert.Y, tmpVert.Z))
                                                                        tmpEntities.Add(tmpDBP)
                                                                        tmpLabels.Add(oLabel)
                                                                    End If
                                                                Next
                                                            End If
                                                        End If
                                                End Select

                                                If Not tmpEntities Is Nothing AndAlso tmpEntities.Count > 0 Then
                                                    ' Starts at -1 so the increment at the top of the
                                                    ' loop gives 0 for the first entity.
                                                    Dim tmpEntCount As Integer = -1
                                                    For Each tmpEnt As Entity In tmpEntities
                                                        tmpEntCount += 1
                                                        tmpEnt.LayerId = LayerId

                                                        ' From here on the entity belongs to the database
                                                        ' and the transaction. On failure below it is
                                                        ' therefore erased, not disposed.
                                                        oModelSpace.AppendEntity(tmpEnt)
                                                        OOCKernelTA.AddNewlyCreatedDBObject(tmpEnt, True)

                                                        ' Keys are the upper-cased field names taken from
                                                        ' comma part 0 of each attribute expression. Values
                                                        ' are the computed strings.
                                                        Dim tmpODRecsColl As New Collection


                                                        If Not lOOCObjectDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval Is Nothing AndAlso lOOCObjectDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval.Length > 0 Then
                                                            ' Expressions are separated by "|||". Each one
                                                            ' carries a field name and, after a colon, the
                                                            ' formula or directive that produces its value.
                                                            Dim AttrEval As String() = Split(lOOCObjectDrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")
                                                            If Not AttrEval Is Nothing AndAlso AttrEval.GetUpperBound(0) >= 0 Then
                                                                Dim oGeomAttr As OOCKernel.TORTERIOAttribute = Nothing
                                                                ' Helper attributes are added to the geometry's own
                                                                ' attribute collection so the formulas below can
                                                                ' refer to them. They are removed again after this
                                                                ' entity, so the next entity or label can add them
                                                                ' anew.
                                                                If Not isImportAnno Then
                                                                    ' The comparison uses exact type names, so
                                                                    ' subclasses match none of the branches. Other
                                                                    ' geometry types get no helper attributes.
                                                                    Dim lClassName As String = oGeom.GetType.ToString()
                                                                    If lClassName = GetType(OOCGeom.OOCGeomPoly).ToString() Then
                                                                        oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCEntArea", tmpPolyA.Area)
                                                                        oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                        oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCEntLength", oGeom.Length2D)
                                                                        oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                    ElseIf lClassName = GetType(OOCGeom.OOCGeomArc).ToString() Then
                                                                        oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCEntLength", oGeom.Length2D)
                                                                        oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                    ElseIf lClassName = GetType(OOCGeom.OOCGeomNode).ToString() Then
                                                                        'OOCGeom.OOCGeomNote: um die richtige Rotation zu erhalten
                                                                        Dim oGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, oGeom.ExternalID), OOCKernelTA)
                                                                        ' Node rotation comes from the first vertex. The
                                                                        ' absolute point adds the geometry info's annotation
                                                                        ' offset, rounded to 6 decimals: X 100.0 with
                                                                        ' AnnoMoveX 2.1234567 gives 102.123457.
                                                                        oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCEntRot", (CType(oGeom.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)).Rotation)
                                                                        oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                        'OOCGeom.OOCGeomNote: um den Annofesten Punkt zu erhalten
                                                                        If oGeomInfo Is Nothing Then oGeomInfo = New OOCGeomInfo(KernelConnDoc)
                                                                        oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCPntAbsX", CType(tmpEnt, DBPoint).Position.X + Math.Round(oGeomInfo.AnnoMoveX, 6))
                                                                        oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                        oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCPntAbsY", CType(tmpEnt, DBPoint).Position.Y + Math.Round(oGeomInfo.AnnoMoveY, 6))
                                                                        oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                    End If
                                                                Else
                                                                    ' tmpEntCount is the position of tmpEnt in
                                                                    ' tmpEntities, counted from 0. Here it selects the
                                                                    ' matching entry of tmpLabels (the labels whose points
                                                                    ' were added), or of oGeom.LabelObjects when no label
                                                                    ' points were added, which supplies the rotation and
                                                                    ' anchor values.
                                                                    Dim oLabel As OOCGeom.OOCGeomAnnotation
                                                                    ' tmpLabels is a VB Collection and starts at 1,
                                                                    ' hence the +1. The third point, with tmpEntCount 2,
                                                                    ' reads tmpLabels(3). LabelObjects is indexed with
                                                                    ' tmpEntCount as is.
                                                                    If tmpLabels.Count > 0 Then
                                                                        oLabel = CType(tmpLabels(tmpEntCount + 1), OOCGeom.OOCGeomAnnotation)
                                                                    Else
                                                                        oLabel = CType(oGeom.LabelObjects(tmpEntCount), OOCGeom.OOCGeomAnnotation)
                                                                    End If

                                                                    ' The geometry info comes from the label's handle,
                                                                    ' so the annotation offset is the label's own and
                                                                    ' not the parent geometry's.
                                                                    Dim oGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, CType(oLabel, OOCGeom.OOCGeomBase).ExternalID), OOCKernelTA)
                                                                    'OOCGeom.OOCGeomNote: um die richtige Rotation zu erhalten
                                                                    oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCEntRot", (CType(oLabel.Vertizes(0), OOCGeom.OOCGeomBaseXYZR)).Rotation)
                                                                    oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                    'OOCGeom.OOCGeomNote: um den Annofesten Punkt zu erhalten
                                                                    If oGeomInfo Is Nothing Then oGeomInfo = New OOCGeomInfo(KernelConnDoc)
                                                                    oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCPntAbsX", CType(tmpEnt, DBPoint).Position.X + Math.Round(oGeomInfo.AnnoMoveX, 6))
                                                                    oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                    oGeomAttr = New OOCKernel.TORTERIOAttribute("OOCPntAbsY", CType(tmpEnt, DBPoint).Position.Y + Math.Round(oGeomInfo.AnnoMoveY, 6))
                                                                    oGeom.Attributes.Add(oGeomAttr, oGeomAttr.Key)
                                                                End If


                                                                For Each crStr As String In AttrEval
                                                                    If crStr.Trim.Length > 0 Then
                                                                        ' Looked up for every non-blank expression, but only
                                                                        ' the SubObjectAnnotations directive uses it.
                                                                        Dim oGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, oGeom.ExternalID), OOCKernelTA)
                                                                        ' The placeholder is found case-insensitively and
                                                                        ' replaced by the manual input stored under the
                                                                        ' field name. A missing entry gives an empty string.
                                                                        ' When ManualInputValues is Nothing, the placeholder
                                                                        ' stays in the text.
                                                                        If crStr.ToUpper.IndexOf("<<OOCManualInput>>".ToUpper) >= 0 Then
                                                                            If Not ManualInputValues Is Nothing Then ' Dictionary TorterioTypedesc
                                                                                Dim oMIV As String = ""
                                                                                If Not ManualInputValues(TORTERIO_StringPart(crStr, 0, ",")) Is Nothing Then
                                                                                    oMIV = ManualInputValues(TORTERIO_StringPart(crStr, 0, ",")).ToString
                                                                                End If
                                                                                crStr = TORTERIO_StringReplace(crStr, "<<OOCManualInput>>", oMIV)
                                                                            End If
                                                                        End If

                                                                        ' Zuweisen der Attributwerte
                                                                        If crStr.ToUpper.IndexOf("<<SubObjectAnnotations".ToUpper) >= 0 Then
                                                                            ' At least two semicolons are required. Part 1 goes
                                                                            ' to getSubObjectsInfo and part 2 is the name, with
                                                                            ' a trailing "'", then ">>", cut off and the rest
                                                                            ' trimmed at the first comma.
                                                                            ' "X,<<SubObjectAnnotations;A;B>>'" gives name "B".
                                                                            If TORTERIO_CharCount(crStr, ";") >= 2 Then
                                                                                Dim oCrStrs As String() = Split(crStr, ";")
                                                                                Dim lASOName As String = oCrStrs(2)
                                                                                If lASOName.EndsWith("'") Then lASOName = Microsoft.VisualBasic.Left(lASOName, lASOName.Length - 1)
                                                                                If lASOName.EndsWith(">>") Then lASOName = Microsoft.VisualBasic.Left(lASOName, lASOName.Length - 2)
                                                                                If lASOName.Contains(",") Then lASOName = Split(lASOName, ",")(0)
                                                                                Dim oAttValinetList As String = getSubObjectsInfo(KernelConnDoc, OOCConfigObjects, OOCExportDispRep, oGeomInfo, oCrStrs(1), lASOName, 0)
                                                                                ' An empty result is not stored, so that field stays
                                                                                ' Nothing in the record.
                                                                                If Not oAttValinetList Is Nothing AndAlso oAttValinetList.Length > 0 Then tmpODRecsColl.Add(oAttValinetList, TORTERIO_StringPart(crStr, 0, ",").ToUpper)
                                                                            Else
                                                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler in Syntax von 'SubObjectAnnotations' ('" & crStr & "')")
                                                                            End If
                                                                        Else


                                                                            ' Directe Wert zuweisung
                                                                            Dim oFormelRes As String = KernelConnDoc.OOCKernel.OOCFormulaEvalJS(TORTERIO_StringPart(crStr, 1, ":"), oGeom.Attributes, Nothing, 0)
                                                                            If Not oFormelRes Is Nothing AndAlso oFormelRes.Length > 0 Then
                                                                                ' Empty results are dropped. Two expressions with
                                                                                ' the same field name, ignoring case, would make
                                                                                ' Collection.Add throw and end the export through
                                                                                ' the Catch block.
                                                                                tmpODRecsColl.Add(oFormelRes, TORTERIO_StringPart(crStr, 0, ",").ToUpper)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Next

                                                                ' The helper attributes are removed under their
                                                                ' TORTERIOKey_ names, so they do not stay on the
                                                                ' kernel geometry after export.
                                                                If oGeom.Attributes.Contains("TORTERIOKey_OOCEntArea") Then oGeom.Attributes.Remove("TORTERIOKey_OOCEntArea")
                                                                If oGeom.Attributes.Contains("TORTERIOKey_OOCEntLength") Then oGeom.Attributes.Remove("TORTERIOKey_OOCEntLength")
                                                                If oGeom.Attributes.Contains("TORTERIOKey_OOCEntRot") Then oGeom.Attributes.Remove("TORTERIOKey_OOCEntRot")
                                                                If oGeom.Attributes.Contains("TORTERIOKey_OOCPntAbsX") Then oGeom.Attributes.Remove("TORTERIOKey_OOCPntAbsX")
                                                                If oGeom.Attributes.Contains("TORTERIOKey_OOCPntAbsY") Then oGeom.Attributes.Remove("TORTERIOKey_OOCPntAbsY")
                                                            End If
                                                        End If

                                                        ' Stays an empty array only if the block below is
                                                        ' skipped; tmpODRecsColl is created per entity, so
                                                        ' the block runs every time.
                                                        Dim UserDatas(-1) As Object

                                                        If Not tmpODRecsColl Is Nothing Then

                                                            ' The DataSet table must share the layer's name. A
                                                            ' missing table makes the Columns access throw,
                                                            ' which is caught below. Sorting on column 3 sets
                                                            ' the order of the values.
                                                            Dim oDV As DataView = New DataView(StructureDS.Tables(ShpNamePrefix & lShapeFileName))
                                                            oDV.Sort = StructureDS.Tables(ShpNamePrefix & lShapeFileName).Columns(3).ColumnName

                                                            ' There is one slot per field row, and fields
                                                            ' without a computed value stay Nothing. Sorted rows
                                                            ' ID, NAME, AREA with keys NAME and AREA give
                                                            ' {Nothing, name, area}.
                                                            ReDim UserDatas(oDV.Count - 1)
                                                            Dim UserDatasCounter As Integer = 0

                                                            For Each oDRV As DataRowView In oDV
                                                                If tmpODRecsColl.Contains(oDRV.Item(0).ToString.ToUpper) Then
                                                                    ' Contains is checked with upper-cased text, while
                                                                    ' Item uses the raw column value. Both find the same
                                                                    ' entry because VB Collection keys compare
                                                                    ' case-insensitively.
                                                                    UserDatas(UserDatasCounter) = tmpODRecsColl.Item(oDRV.Item(0))
                                                                End If
                                                                ' Advances for every row, matched or not, so each
                                                                ' value stays at its sorted row's position.
                                                                UserDatasCounter += 1
                                                            Next

                                                        End If

                                                        ' The record goes to the object-data table named
                                                        ' like the layer. If writing fails, the new entity
                                                        ' is erased so the layer holds no entity without
                                                        ' data.
                                                        If Not TORTERIO.TORTERIOMapConn.setMapODRecords2(OOCKernelTA, AcadDoc.Database, tmpEnt, ShpNamePrefix & lShapeFileName, UserDatas) Then tmpEnt.Erase(True)

                                                    Next
                                                    GeomCountAll += 1
                                                    ' Progress is reported after every 100
                                                    ' geometry/draw-function pairs, overwriting the same
                                                    ' command-line line through vbCr.
                                                    If GeomCountAll Mod 100 = 0 Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Prepared: " & GeomCountAll.ToString, , , )
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                            Next

                            ' neue Handles aus Dissolve Aktion entfernen
                            KernelConnDoc.pCalcedDissolvedBaseHandles.Clear()
                            KernelConnDoc.pCalcedDissolvedBaseHandles = Nothing

                        End If
                    Next


                    ' The commit happens only after all themes. An exception anywhere before it
                    ' leaves every entity, layer and record of this call uncommitted.
                    OOCKernelTA.Commit()
                    ' Set to Nothing so the Finally block does not dispose it a second time.
                    OOCKernelTA.Dispose()
                    OOCKernelTA = Nothing
                    prepareEntsForExport = True
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei ElementErstellung für Export aufgetreten (1)", ex)
                    ' Nothing in both return collections is the only failure signal to the caller,
                    ' since the function result stays True.
                    RetLayerNames = Nothing
                    RetGeomTypes = Nothing
                Finally
                    ' Reached with a live transaction only after an exception. Disposing the
                    ' uncommitted transaction aborts it.
                    If Not OOCKernelTA Is Nothing Then
                        OOCKernelTA.Dispose()
                        OOCKernelTA = Nothing
                    End If
                End Try
            End With
        Else
            ' Reported when a precondition fails. The return collections stay empty but not
            ' Nothing.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei ElementErstellung für Export aufgetreten (2)")
        End If

        ' Runs on every path, including failures, and reports the final count of pairs that
        ' produced entities.
        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & "Prepared: " & GeomCountAll.ToString, True, , )

    End Function


#End Region


End Class

' Keeps the drawing and the object kernel in step in both directions. Kernel geometry is written
' back into existing drawing entities: points move, and polylines get their vertices rebuilt.
' Drawing events (selection, end of command, appended objects) are turned into entries in the
' document's pick-first, added, modified and erased info collections, which the
' GeomObjects_Handle* routines then process. Display entities are resolved through their stored
' handles to the GIS geometry or annotation they stand for. Debug helpers draw raw kernel geometry
' into model space.
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools

Imports Autodesk.AutoCAD.GraphicsSystem
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors


Namespace OOCAcad
Partial Public Class OOCKernelConnDoc


    ''' <summary>
    ''' Writes a kernel object's geometry into its existing drawing entity and returns that entity,
    ''' or Nothing if the theme or a live entity cannot be found. The entity is resolved from
    ''' ExternalID as a handle and opened for write even on a locked layer. Erased entities are left
    ''' alone. Under On Error Resume Next a failing statement is skipped rather than raised.
    ''' </summary>
    Private Function OOCDrawObjectSingle_UpdateGISGraphic(ByRef TrAct As Transaction, ByRef GeomObject As OOCGeomBase) As Entity
        Dim retEnt As Entity = Nothing
        On Error Resume Next
        Dim blkref As Entity = Nothing
        ' The theme is looked up in the configuration by the string form of its ID; an unknown ID
        ' leaves pOOCTheme as Nothing and ends in the "No geom-entity" message.
        Dim pOOCTheme As OOCTheme = CType(pOOCConfigData.OOCThemeColl(GeomObject.Theme.ID.ToString), OOCTheme)

        Dim tmpObjID As ObjectId = getObjectIDByHandle(pAcadDocDB, GeomObject.ExternalID)
        If tmpObjID.IsValid = True Then
            If tmpObjID.IsErased = False Then
                blkref = TrAct.GetObject(getObjectIDByHandle(pAcadDocDB, GeomObject.ExternalID), OpenMode.ForWrite, False, True)
            End If
        End If

        If pOOCTheme IsNot Nothing AndAlso blkref IsNot Nothing Then
            Select Case GeomObject.Theme.Type
                ' Object-class and object-info themes change nothing and make the function return
                ' Nothing.
                Case enumOOCThemeTypes.eObjectClass

                Case enumOOCThemeTypes.ePoint
                    ' Only the first vertex matters for a point; the entity is treated as a block
                    ' reference and its insertion point moved there.
                    Dim ptOOCObj As OOCGeomBaseXYZR = CType(GeomObject.Vertizes(0), OOCGeomBaseXYZR)
                    If ptOOCObj IsNot Nothing Then
                        CType(blkref, BlockReference).Position = New Autodesk.AutoCAD.Geometry.Point3d(ptOOCObj.X, ptOOCObj.Y, ptOOCObj.Z)
                    Else
                        TORTERIOMessaging.MessageAdd2("Position to modify point not defined")
                    End If
                    retEnt = blkref

                Case enumOOCThemeTypes.ePolyline, enumOOCThemeTypes.ePolygon
                    Dim PolyEnt As Polyline = CType(blkref, Polyline)

                    If PolyEnt IsNot Nothing AndAlso GeomObject.Vertizes IsNot Nothing AndAlso GeomObject.Vertizes.Count > 0 Then
                        ' The polyline is opened and stripped down to one vertex, which is kept as
                        ' an anchor. The new vertices are inserted after it, and the anchor is
                        ' removed at the end.
                        PolyEnt.Closed = False
                        Do While PolyEnt.NumberOfVertices > 1
                            PolyEnt.RemoveVertexAt(0)
                        Loop

                        Dim ix As Integer = 1
                        ' For polygons the last kernel vertex repeats the first, so it is skipped
                        ' and closure comes from Closed. Example: 5 polygon vertices give jx 0..3,
                        ' inserted at ix 1..4; removing the anchor leaves 4 vertices, closed.
                        ' Vertices that are not XYZR are skipped without advancing ix, so insert
                        ' positions stay contiguous.
                        For jx As Integer = 0 To GeomObject.Vertizes.Count - If(GeomObject.Theme.Type = enumOOCThemeTypes.ePolygon, 2, 1)
                            Dim vertexOOBXYZR As OOCGeomBaseXYZR = CType(GeomObject.Vertizes(jx), OOCGeomBaseXYZR)
                            If vertexOOBXYZR IsNot Nothing Then
                                PolyEnt.AddVertexAt(ix, New Point2d(vertexOOBXYZR.X, vertexOOBXYZR.Y), vertexOOBXYZR.Buldge, 0, 0)
                                ix += 1
                                vertexOOBXYZR = Nothing
                            End If
                        Next jx
                        PolyEnt.RemoveVertexAt(0)
                        If GeomObject.Theme.Type = enumOOCThemeTypes.ePolygon Then PolyEnt.Closed = True
                    Else
                        TORTERIOMessaging.MessageAdd2("Modifying gis-object failed")
                    End If
                    ' The layer is taken from the theme's layer name through createLayer, passing
                    ' colour index 7.
                    PolyEnt.LayerId = createLayer(TrAct, AcadDocDB, pOOCTheme.OOCLayerName, 7)

                    retEnt = PolyEnt

                Case enumOOCThemeTypes.eObjectInfo
            End Select
        Else
            TORTERIOMessaging.MessageAdd2("No geom-entity found to update graphic")
        End If

        Return retEnt
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Appends to model space, in red (colour index 1), only those entities in the collection that
    ''' are not yet database-resident (invalid ObjectId). Entities already in the drawing are
    ''' ignored.
    ''' </summary>
    Private Sub debugDrawPreparedPolys(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef EntColl As DBObjectCollection)
        Dim blkTblRec As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
        If EntColl IsNot Nothing AndAlso EntColl.Count > 0 Then
            For Each Ent As Entity In EntColl
                If Ent.ObjectId.IsValid = False Then
                    Ent.ColorIndex = 1
                    blkTblRec.AppendEntity(Ent)
                    TrAct.AddNewlyCreatedDBObject(Ent, True)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the first draw function of the object whose display representation ID equals
    ''' DispRepID and whose sub-type is exactly OOCObjectExchangeFunc_ImportGeom. Subclasses do not
    ''' match, because the test compares runtime types with Equals. Returns Nothing when there is no
    ''' match or no draw functions.
    ''' </summary>
    Friend Function OOCDrawObjectSingle_getSubDrawFuncShapeExport(ByRef OOCObject As OOCObject, ByRef DispRepID As Integer) As OOCObjectDrawFunc
        OOCDrawObjectSingle_getSubDrawFuncShapeExport = Nothing
        If OOCObject IsNot Nothing AndAlso OOCObject.OOCDrawFuncColl(False) IsNot Nothing AndAlso OOCObject.OOCDrawFuncColl(False).Count > 0 Then
            For Each oocDrawFunc As OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                If CType(oocDrawFunc.OOCDispRep, OOCBaseClass).ID = DispRepID Then
                    Dim tmpType As Object = oocDrawFunc.OOCDrawFuncPropsSubType
                    If tmpType.GetType.Equals(GetType(OOCObjectExchangeFunc_ImportGeom)) Then
                        OOCDrawObjectSingle_getSubDrawFuncShapeExport = oocDrawFunc
                        Exit For
                    End If
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Maps kernel objects to the live drawing entities they and their annotations occupy.
    ''' ExternalID is converted to a hexadecimal handle string for the lookup. Annotations are
    ''' searched only for objects that were found. Missing or erased entities are reported and left
    ''' out, so the result can be shorter than the input.
    ''' </summary>
    Public Function getObjIDsFromKernelObjArr(ByRef KernelObjects As TORTERIOArray) As ObjectIdCollection
        getObjIDsFromKernelObjArr = New ObjectIdCollection
        If KernelObjects IsNot Nothing Then
            For Each oocobj As OOCGeomBase In KernelObjects
                Dim tmpAcadObjID As ObjectId = getObjectIDByHandle(AcadDocDB, Hex(oocobj.ExternalID))
                If tmpAcadObjID.IsValid = True AndAlso tmpAcadObjID.IsErased = False Then
                    getObjIDsFromKernelObjArr.Add(tmpAcadObjID)
                    Dim annoArr As TORTERIOArray = Kernel_GetAnnotations(oocobj.Theme.ID, oocobj.ExternalID)
                    If annoArr IsNot Nothing AndAlso annoArr.Count > 0 Then
                        For Each anno As OOCGeomAnnotation In annoArr
                            Dim anno_tmpID As ObjectId = getObjectIDByHandle(AcadDocDB, Hex(CType(anno, OOCGeomBase).ExternalID))
                            If anno_tmpID.IsValid = True AndAlso anno_tmpID.IsErased = False Then
                                getObjIDsFromKernelObjArr.Add(anno_tmpID)
                            Else
                                TORTERIOMessaging.MessageAdd2("OOCKernel-Annotation ist nicht in Zeichnung (ExternalID: " & CType(anno, OOCGeomBase).ExternalID.ToString)
                            End If
                        Next
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("OOCKernel-Element ist nicht in Zeichnung (ExternalID: " & oocobj.ExternalID.ToString)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Draws a kernel geometry as a new zero-width polyline in model space with the given colour
    ''' and returns 1 on success, 0 on failure. Errors are tracked through Err under On Error Resume
    ''' Next instead of being thrown.
    ''' </summary>
    Private Function DebugDrawObjectSingle_PLine(ByRef TrAct As Transaction, ByRef GeomObj As OOCGeomBase, ByVal EntColor As Color) As Integer
        Dim retint As Integer = 0
        On Error Resume Next

        Dim PLine As New Polyline(GeomObj.Vertizes.Count - 1)

        For i As Integer = 0 To GeomObj.Vertizes.Count - 1
            Dim tmpPt As New Point2d(CType(GeomObj.Vertizes(i), OOCGeomBaseXYZR).X, CType(GeomObj.Vertizes(i), OOCGeomBaseXYZR).Y)
            PLine.AddVertexAt(i, tmpPt, 0, -1, -1)
            ' Stops adding vertices at the first failing one, so a bad vertex (for example one
            ' that is not XYZR) leaves Err set and the polyline is not appended.
            If Err.Number <> 0 Then Exit For
        Next

        If Not PLine Is Nothing And Err.Number = 0 Then
            ' Only OOCGeomPoly instances are closed; other geometries stay open even if their
            ' first and last vertices coincide.
            If TypeOf (GeomObj) Is OOCGeomPoly Then PLine.Closed = True

            Dim AcadBlkRec As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
            AcadBlkRec.AppendEntity(PLine)
            PLine.Color = EntColor
            TrAct.AddNewlyCreatedDBObject(PLine, True)
        Else
            TORTERIOMessaging.MessageAdd2("Polyline could not be built", Err)
        End If

        If Err.Number = 0 AndAlso PLine IsNot Nothing Then retint = 1

        DebugDrawObjectSingle_PLine = retint
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Adds a model-space DBPoint at the geometry's XYZ in the given colour; returns 1 if no error
    ''' occurred, otherwise 0.
    ''' </summary>
    Private Function DebugDrawObjectSingle_Point(ByRef TrAct As Transaction, ByRef GeomObj As OOCGeomBaseXYZR, ByVal EntColor As Color) As Integer
        Dim retint As Integer = 0
        On Error Resume Next
        Dim tmpX As Double = 0.0
        Dim tmpY As Double = 0.0
        Dim tmpZ As Double = 0.0

        With GeomObj
            tmpX = .X
            tmpY = .Y
            tmpZ = .Z
        End With

        Dim DBPoint As New DBPoint(New Point3d(tmpX, tmpY, tmpZ))
        DBPoint.Color = EntColor

        Dim AcadBlkRec As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
        AcadBlkRec.AppendEntity(DBPoint)
        TrAct.AddNewlyCreatedDBObject(DBPoint, True)

        If Err.Number = 0 AndAlso DBPoint IsNot Nothing Then retint = 1
        DebugDrawObjectSingle_Point = retint
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Adds a model-space single-line text showing TempStr at the geometry's XYZ with the given
    ''' height and colour; returns 1 if no error occurred, otherwise 0.
    ''' </summary>
    Private Function DebugDrawObjectSingle_Text(ByRef TrAct As Transaction, ByRef GeomObj As OOCGeomBaseXYZR, ByVal TextHeight As Double, ByVal EntColor As Color) As Integer
        DebugDrawObjectSingle_Text = 0
        On Error Resume Next
        Dim tmpX As Double = 0.0
        Dim tmpY As Double = 0.0
        Dim tmpZ As Double = 0.0

        With GeomObj
            tmpX = .X
            tmpY = .Y
            tmpZ = .Z
        End With

        Dim DBText As New DBText
        DBText.Position = New Point3d(tmpX, tmpY, tmpZ)
        DBText.Height = TextHeight
        DBText.TextString = GeomObj.TempStr
        DBText.Color = EntColor

        Dim AcadBlkRec As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
        AcadBlkRec.AppendEntity(DBText)
        TrAct.AddNewlyCreatedDBObject(DBText, True)

        If Err.Number = 0 AndAlso DBText IsNot Nothing Then DebugDrawObjectSingle_Text = 1
        On Error GoTo 0
    End Function


    ''' <summary>
    ''' Reacts to an AutoCAD selection change by classifying each selected entity. A display entity
    ''' is replaced by the GIS geometry or annotation its handle points to. A GIS entity is taken as
    ''' it is. An entity with no info is treated as plain geometry. The results update the tree
    ''' highlighting, the attribute panel and the pick-first collection. Every path ends in
    ''' GeomObjects_HandleModified.
    ''' </summary>
    Friend Sub pNEW_SelectionChanged(ByVal ObjIDs() As ObjectId) Handles pAcadDocEvents.SelectionChanged
        OOC_UiMain.OOCMainUI.TREE_ClearMarkedNodes()

        ' An empty array (upper bound -1) skips the whole block and leaves the pick-first
        ' collection untouched; only a Nothing array clears it.
        If ObjIDs IsNot Nothing AndAlso ObjIDs.GetUpperBound(0) >= 0 Then
            Dim SelectAsGIS As Boolean = OOC_UiMain.OOCMainUI.SelectAsGIS
            Dim GeomInfoColl As New Collection
            Dim GeomEntColl As New ObjectIdCollection

            Dim containsGisGeom As Boolean = False

            Dim tmpTrAct As Transaction = Nothing
            Try
                Dim LastGeomInfo As OOCGeomInfo = Nothing 'für farbmarkierung von layern und themen
                Dim OOCObjectGeomInfoColl As New Collection
                tmpTrAct = AcadDocDB_TransActionAdd()
                For Each ObjID As ObjectId In ObjIDs
                    Dim tmpGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, tmpTrAct)
                    If tmpGeomInfo IsNot Nothing Then
                        ' A display geometry counts only when it carries a GIS geometry handle.
                        ' The resolved GIS info is collected once per Key, and the display info
                        ' itself becomes LastGeomInfo.
                        If tmpGeomInfo.IsDispGeom AndAlso tmpGeomInfo.GisGeomHandle.Length > 0 Then
                            containsGisGeom = True
                            Dim tmpGeomInfo_GEOM As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, getObjectIDByHandle(AcadDocDB, tmpGeomInfo.GisGeomHandle), tmpTrAct)
                            If tmpGeomInfo_GEOM IsNot Nothing AndAlso Not GeomInfoColl.Contains(tmpGeomInfo_GEOM.Key) Then
                                GeomInfoColl.Add(tmpGeomInfo_GEOM, tmpGeomInfo_GEOM.Key)
                                tmpGeomInfo_GEOM = Nothing
                            End If
                            LastGeomInfo = tmpGeomInfo 'für farbmarkierung von layern und themen
                        ElseIf tmpGeomInfo.IsDispAnno AndAlso tmpGeomInfo.GisAnnoHandle.Length > 0 Then
                            containsGisGeom = True
                            Dim tmpGeomInfo_ANNO As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, getObjectIDByHandle(AcadDocDB, tmpGeomInfo.GisAnnoHandle), tmpTrAct)
                            If tmpGeomInfo_ANNO IsNot Nothing Then
                                If Not GeomInfoColl.Contains(tmpGeomInfo_ANNO.Key) Then GeomInfoColl.Add(tmpGeomInfo_ANNO, tmpGeomInfo_ANNO.Key)
                                ' For a display annotation, the tree is marked from its GIS
                                ' geometry when one is linked; otherwise LastGeomInfo keeps the
                                ' value it had from an earlier entity.
                                If tmpGeomInfo.GisGeomHandle.Length > 0 Then LastGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, getObjectIDByHandle(AcadDocDB, tmpGeomInfo.GisGeomHandle), tmpTrAct) 'für farbmarkierung von layern und themen
                                tmpGeomInfo_ANNO = Nothing
                            End If

                        ElseIf tmpGeomInfo.IsGisGeom Or tmpGeomInfo.IsGisAnno Then
                            If Not GeomInfoColl.Contains(tmpGeomInfo.Key) Then GeomInfoColl.Add(tmpGeomInfo, tmpGeomInfo.Key)
                            LastGeomInfo = tmpGeomInfo 'für farbmarkierung von layern und themen
                        End If
                        tmpGeomInfo = Nothing
                    Else
                        GeomEntColl.Add(ObjID)
                    End If

                    ' LastGeomInfo carries over between iterations, so an entity without info
                    ' repeats the previous object; the keyed Contains check keeps each OOCObject
                    ' in the collection only once.
                    If LastGeomInfo IsNot Nothing AndAlso LastGeomInfo.OOCObject IsNot Nothing Then
                        If Not OOCObjectGeomInfoColl.Contains(LastGeomInfo.OOCObjectID.ToString) Then OOCObjectGeomInfoColl.Add(LastGeomInfo.OOCObject, LastGeomInfo.OOCObjectID.ToString)
                    End If
                Next
                If OOCObjectGeomInfoColl IsNot Nothing AndAlso OOCObjectGeomInfoColl.Count > 0 Then
                    ' All objects touched by the selection are coloured in the tree, while only
                    ' the last one becomes the selected node.
                    OOC_UiMain.OOCMainUI.TREE_SetNodeColorsByOOCObject(OOCObjectGeomInfoColl)
                End If
                If LastGeomInfo IsNot Nothing Then
                    OOC_UiMain.OOCMainUI.TREE_SetNodeByOOCObject(LastGeomInfo.OOCObject)
                End If

                If tmpTrAct IsNot Nothing Then AcadDocDB_TransActionStop(tmpTrAct)
            Catch ex As Exception
            Finally
                If tmpTrAct IsNot Nothing Then AcadDocDB_TransActionStop(tmpTrAct)
            End Try

            ' In GIS mode the user's selection is replaced. Each GIS entity is joined by its
            ' kernel annotations, and plain entities are added only when the
            ' OOCSelect_IncludeEmptyGeom setting is on. The attribute panel is then editable.
            If SelectAsGIS = True Then
                Me.pAcadDoc.Editor.SetImpliedSelection(New ObjectId() {})

                If GeomInfoColl.Count > 0 OrElse
                GeomEntColl.Count > 0 Then

                    '"GeomInfoColl"-Array anlegen, um evt. KernelObjects zu finden
                    Dim OOCGeomInfoColl(GeomInfoColl.Count - 1) As OOCGeomInfo
                    ' If GeomInfoColl is empty but plain entities were picked, the array above is
                    ' declared with upper bound -1 and therefore has no elements.
                    Dim i As Integer = 0

                    Dim ObjIDColl As New ObjectIdCollection

                    If GeomInfoColl.Count > 0 Then
                        For Each tmpGeomInfo As OOCGeomInfo In GeomInfoColl
                            ObjIDColl.Add(getObjectIDByHandle(AcadDocDB, tmpGeomInfo.ExternalID))
                            OOCGeomInfoColl(i) = tmpGeomInfo
                            i = i + 1
                            If Not pAcadPickFirst_OOCObjInfoColl.Contains(tmpGeomInfo.Key) Then pAcadPickFirst_OOCObjInfoColl.Add(tmpGeomInfo, tmpGeomInfo.Key)

                            'Annotations suchen
                            Dim AnnoKernelObjs As TORTERIOArray = Me.Kernel_GetAnnotations(tmpGeomInfo.OOCThemeID, tmpGeomInfo.ExternalID)
                            If AnnoKernelObjs IsNot Nothing AndAlso AnnoKernelObjs.Count > 0 Then
                                For ixAnno As Integer = 0 To AnnoKernelObjs.Count - 1
                                    Dim annoOOCGeom As OOCGeomAnnotation = CType(AnnoKernelObjs(ixAnno), OOCGeomAnnotation)
                                    ObjIDColl.Add(getObjectIDByHandle(AcadDocDB, Hex(CType(annoOOCGeom, OOCGeomBase).ExternalID)))
                                Next
                            End If
                        Next
                    End If
                    ' Plain entities that have no kernel info are appended last and are not passed
                    ' to the attribute panel.
                    If My.Settings.OOCSelect_IncludeEmptyGeom = True AndAlso GeomEntColl.Count > 0 Then
                        For Each tmpEntID As ObjectId In GeomEntColl
                            ObjIDColl.Add(tmpEntID)
                        Next
                    End If

                    If ObjIDColl.Count > 0 Then
                        Dim tmpObjIDs(ObjIDColl.Count - 1) As ObjectId
                        ObjIDColl.CopyTo(tmpObjIDs, 0)
                        Me.pAcadDoc.Editor.SetImpliedSelection(tmpObjIDs)

                    End If

                    OOC_UiMain.OOCMainUI.UC_OOCAttributes.ShowReadOnly = False
                    OOC_UiMain.OOCMainUI.UC_OOCAttributes.OOCGeomInfoColl = OOCGeomInfoColl
                End If
            ElseIf GeomInfoColl.Count > 0 Then
                ' Outside GIS mode the selection stays as the user made it; only the attribute
                ' panel and the pick-first collection are filled.
                Dim OOCGeomInfoColl(GeomInfoColl.Count - 1) As OOCGeomInfo
                Dim i As Integer = 0

                For Each tmpGeomInfo As OOCGeomInfo In GeomInfoColl
                    OOCGeomInfoColl(i) = tmpGeomInfo
                    i = i + 1

                    If Not pAcadPickFirst_OOCObjInfoColl.Contains(tmpGeomInfo.Key) Then pAcadPickFirst_OOCObjInfoColl.Add(tmpGeomInfo, tmpGeomInfo.Key)
                Next

                'If it is set, show read only as "disp" object was selected! [Non-Readonly-GeomInfo ob Geom oder Anno not known here!]
                OOC_UiMain.OOCMainUI.UC_OOCAttributes.ShowReadOnly = containsGisGeom
                OOC_UiMain.OOCMainUI.UC_OOCAttributes.OOCGeomInfoColl = OOCGeomInfoColl
            End If
        Else
            If ObjIDs Is Nothing Then
                If pAcadPickFirst_OOCObjInfoColl IsNot Nothing Then pAcadPickFirst_OOCObjInfoColl.Clear()
            End If
        End If

        GeomObjects_HandleModified()

    End Sub

    ''' <summary>
    ''' After a command, processes collected modifications, creations and erasures in that order.
    ''' AcadEventsActive is switched off meanwhile so that pNEW_ObjectAppended ignores objects the
    ''' handlers add, and its previous value is restored afterwards. Errors in the handlers are
    ''' skipped under On Error Resume Next.
    ''' </summary>
    Private Sub pNEW_CommandEnded(ByVal CommandName As String) Handles pAcadDocEvents.CommandEnded

        If AcadEventsActive = True AndAlso (pAcadModified_OOCObjInfoColl IsNot Nothing AndAlso pAcadModified_OOCObjInfoColl.Count > 0) OrElse (pAcadAdded_OOCObjInfoColl IsNot Nothing AndAlso pAcadAdded_OOCObjInfoColl.Count > 0) OrElse (pAcadErased_OOCObjInfoColl IsNot Nothing AndAlso pAcadErased_OOCObjInfoColl.Count > 0) Then
            On Error Resume Next
            Dim tempActdiv As Boolean = AcadEventsActive
            AcadEventsActive = False

            GeomObjects_HandleModified()
            GeomObjects_HandleCreated()
            GeomObjects_HandleErased()
            AcadEventsActive = tempActdiv
            On Error GoTo 0
        End If
    End Sub

    ''' <summary>
    ''' Classifies each entity appended while events are active. AcadEventsActive is switched off
    ''' for the duration and restored afterwards, even when an exception is swallowed.
    ''' </summary>
    Private Sub pNEW_ObjectAppended(ByVal DBObject As DBObject) Handles pAcadDocEvents.ObjectAppended

        If AcadEventsActive = True Then
            Dim tempActdiv As Boolean = AcadEventsActive
            AcadEventsActive = False

            Dim tmpTrAct As Transaction = Nothing
            Try
                tmpTrAct = AcadDocDB_TransActionAdd(True)

                Dim tmpGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, DBObject.ObjectId, tmpTrAct)
                ' A new GIS geometry or annotation is handled by the active command name, which is
                ' matched in the form ";NAME;".
                If tmpGeomInfo IsNot Nothing AndAlso (tmpGeomInfo.IsGisGeom OrElse tmpGeomInfo.IsGisAnno) Then
                    'Neues element angelegt
                    Select Case pAcadDocEvents.pAcadCommandActive
                        Case ";GRIP_STRETCH;",
                             ";GRIP_MOVE;",
                             ";GRIP_ROTATE;",
                             ";GRIP_MIRROR;",
                             ";GRIP_SCALE;",
                             ";PASTECLIP;",
                             ";PASTEORIG;"
                            'zB. gripstretch, GRIP_MOVE:
                            'aus strg-c -> strg-v
                            If Not pAcadAdded_OOCObjInfoColl.Contains(tmpGeomInfo.Key) Then pAcadAdded_OOCObjInfoColl.Add(tmpGeomInfo, tmpGeomInfo.Key)
                            ' Grip edits and pastes produce new GIS entities, so each is
                            ' registered as added exactly once and any pending modification entry
                            ' under the same Key is dropped. This keeps the same Key from being
                            ' handled as both added and modified.
                            If pAcadModified_OOCObjInfoColl.Contains(tmpGeomInfo.Key) Then pAcadModified_OOCObjInfoColl.Remove(tmpGeomInfo.Key)

                        Case ";OFFSET;",
                             ";COPY;"
                            ' For OFFSET and COPY the appended object's extended data is removed
                            ' through pAcadDoc_ObjectAppended_RemoveXData.
                            pAcadDoc_ObjectAppended_RemoveXData(DBObject)

                        Case Else

                    End Select
                ElseIf tmpGeomInfo IsNot Nothing Then
                    'hier lösr der cad-user anno-texte zur automat geometrien..., und copy objects mit shift-alternate
                    OOCGeomInfo.removeOOCGeomInfo(CType(DBObject, Entity))
                End If

                AcadDocDB_TransActionStop(tmpTrAct, True)
            Catch ex As Exception
            Finally
                If tmpTrAct IsNot Nothing Then AcadDocDB_TransActionStop(tmpTrAct)
            End Try
            AcadEventsActive = tempActdiv
        End If
    End Sub

End Class
End Namespace

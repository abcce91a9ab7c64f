' Moves drawing geometry into the kernel and draws kernel geometry back into the drawing for
' debugging. Each debug handler opens one transaction, draws every item in the same colour, stops
' the transaction and reports a count. OOCGeomToKernel collects entities into parallel arrays: GIS
' geometries and annotations come from an extended-data filter, from all of model space or from a
' user selection. It then sends them to the kernel in bulk, with the kernel's draw,
' parent-calculation and modify flags switched for the call. The single-object functions handle
' one entity or one annotation, check it against the theme type and commit their drawing changes
' before calling the kernel.
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCDrawFunc


Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Database
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc


    ''' <summary>
    ''' EventHandler_DebugDrawPline
    ''' </summary>
    ''' <param name="MsgID"></param>
    ''' <param name="GeomObjects"></param>
    ''' <remarks></remarks>
    Public Sub EventHandler_DebugDrawPline(ByVal MsgID As OOCKernel.OOCKernelMessage, ByVal GeomObjects As OOCKernel.TORTERIOArray, ByVal ColorInd As Short)

        ' With Resume Next, a failure while drawing any item is skipped, and the count message is
        ' still sent at the end.
        On Error Resume Next
        ' When Kernel_BeforeStartFunction returns False, nothing is drawn and no message is sent.
        If Not Kernel_BeforeStartFunction() Then Exit Sub

        Dim cnt As Integer = 0
        Dim Col As Color
        Col = Color.FromColorIndex(ColorMethod.None, ColorInd)
        

        If Not GeomObjects Is Nothing Then
            If GeomObjects.Count > 0 Then

                Dim trans As Transaction = AcadDocDB_TransActionAdd(True)
                If Not trans Is Nothing Then
                    For Each tmpGeomInfo As OOCKernel.OOCGeom.OOCGeomBase In GeomObjects
                        ' cnt is assigned, not summed, so the message shows the value returned for
                        ' the last item.
                        cnt = DebugDrawObjectSingle_PLine(trans, tmpGeomInfo, Col)
                    Next
                    ' True is the flag used on every path in this file that keeps its changes; the
                    ' paths that must discard them pass False.
                    AcadDocDB_TransActionStop(trans, True, False)
                End If
            End If
        End If

        AcSendMessage(cnt & " Objects drawn", True, False, True)

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' EventHandler_DebugDrawPoints
    ''' </summary>
    ''' <param name="MsgID"></param>
    ''' <param name="GeomObjects"></param>
    ''' <remarks></remarks>
    Public Sub EventHandler_DebugDrawPoints(ByVal MsgID As OOCKernel.OOCKernelMessage, ByVal GeomObjects As OOCKernel.TORTERIOArray, ByVal ColorInd As Short)

        ' The same pattern as the polyline handler: errors are skipped, and the count is reported
        ' even after a failure.
        On Error Resume Next
        If Not Kernel_BeforeStartFunction() Then Exit Sub
        Dim cnt As Integer = 0
        Dim Col As Color
        Col = Color.FromColorIndex(ColorMethod.None, ColorInd)


        If Not GeomObjects Is Nothing Then
            If GeomObjects.Count > 0 Then

                Dim trans As Transaction = AcadDocDB_TransActionAdd(True)
                If Not trans Is Nothing Then

                    ' Items are cast to OOCGeomBaseXYZR here, while the polyline handler accepts
                    ' any OOCGeomBase.
                    For Each tmpGeomInfo As OOCKernel.OOCGeom.OOCGeomBaseXYZR In GeomObjects
                        cnt = DebugDrawObjectSingle_Point(trans, tmpGeomInfo, Col)
                    Next

                    AcadDocDB_TransActionStop(trans, True, False)
                End If
            End If
        End If

        AcSendMessage(cnt & " Objects drawn", True, False, True)

        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' EventHandler_DebugDrawTexts
    ''' </summary>
    ''' <param name="MsgID"></param>
    ''' <param name="GeomObjs"></param>
    ''' <param name="TextHeight"></param>
    ''' <remarks></remarks>
    Public Sub EventHandler_DebugDrawTexts(ByVal MsgID As OOCKernel.OOCKernelMessage, ByVal GeomObjs As OOCKernel.TORTERIOArray, ByVal TextHeight As Double, ByVal ColorInd As Short)

        On Error Resume Next
        If Not Kernel_BeforeStartFunction() Then Exit Sub

        Dim cnt As Integer = 0
        Dim Col As Color
        Col = Color.FromColorIndex(ColorMethod.None, ColorInd)


        If Not GeomObjs Is Nothing Then
            If GeomObjs.Count > 0 Then

                Dim trans As Transaction = AcadDocDB_TransActionAdd(True)
                If Not trans Is Nothing Then

                    For Each tmpGeomInfo As OOCKernel.OOCGeom.OOCGeomBaseXYZR In GeomObjs

                        ' The same TextHeight and colour are used for every text drawn in this
                        ' call.
                        cnt = DebugDrawObjectSingle_Text(trans, tmpGeomInfo, TextHeight, Col)

                    Next

                    AcadDocDB_TransActionStop(trans, True, False)
                End If
            End If
        End If

        AcSendMessage(cnt & " Objects drawn", True, False, True)

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' OOCGeomToKernel
    ''' </summary>
    ''' <param name="ThemeIDStr"></param>
    ''' <param name="GeomModifyEnable"></param>
    ''' <remarks></remarks>
    Public Sub OOCGeomToKernel(Optional ByVal ThemeIDStr As String = "", Optional ByVal GeomModifyEnable As Boolean = True, Optional ByVal doRestoreAtts As Boolean = False)
        ' Resume Next stays active for the whole sub, so one failing entity does not stop the
        ' collection of the others.
        On Error Resume Next

        ' Snapshots the message log position, so that at the end only messages added during this
        ' run are checked and shown.
        Dim LastID As Long = MessagesLastID(MsgTypes.All)
        Dim count As Integer = 0

        'Themengeometrien
        Dim tmpThemeIDs As New OOCKernel.TORTERIOArray
        ' The four theme arrays are parallel: index i in each describes the same entity, so every
        ' Add must go to all four together before they reach Kernel_GeomAdd.
        Dim tmpExtIDs As New OOCKernel.TORTERIOArray
        Dim tmpPointColls As New OOCKernel.TORTERIOArray
        Dim tmpAttColls As New OOCKernel.TORTERIOArray

        'Annotationen
        Dim tmpAnnoThemeIDs As New OOCKernel.TORTERIOArray
        ' The annotation arrays are parallel in the same way but carry no attributes.
        Dim tmpAnnoExtIDs As New OOCKernel.TORTERIOArray
        Dim tmpAnnoPointColls As New OOCKernel.TORTERIOArray

        Dim tmpOOCObject As OOCConfig.OOCConfigData.OOCObject = Nothing
        Dim tmpOOCTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
        ' With a theme ID, the theme's DefaultObject supplies attributes for all taken entities.
        ' If the theme or its default object is missing, tmpOOCObject stays Nothing and the loop
        ' below collects nothing.
        If ThemeIDStr.Length > 0 Then
            tmpOOCTheme = Me.pOOCConfigData.OOCThemeColl(ThemeIDStr)
            If Not tmpOOCTheme Is Nothing Then
                If Not tmpOOCTheme.DefaultObject Is Nothing Then
                    tmpOOCObject = tmpOOCTheme.DefaultObject
                End If
            End If
        End If

        'BeginTransAction
        Dim trans As Transaction = AcadDocDB_TransActionAdd(True)

        ' Without a transaction nothing is collected, so both kernel calls below are skipped
        ' because the arrays are empty.
        If Not trans Is Nothing Then

            Dim tmpModelSpaceBlkTblRec As BlockTableRecord
            ' Model space is only read; entities are opened for write individually, and only in
            ' repair mode.
            tmpModelSpaceBlkTblRec = getModelSpace(trans, Me.AcadDocDB, OpenMode.ForRead)

            If Not tmpModelSpaceBlkTblRec Is Nothing Then
                Dim tmpSSColl As New ArrayList
                Dim tmpSSObjEnum As IEnumerator = Nothing

                ' Chooses the source. With no theme, an active visible document uses the selection
                ' filtered by the "ISHXOOC_GIS*" pattern; otherwise every model-space entry is
                ' used. With a theme, the user is prompted.
                If ThemeIDStr = "" Then
                    If Me.AcadDoc.IsActive AndAlso Not Me.AcadDoc.Window Is Nothing AndAlso Me.AcadDoc.Window.Visible Then
                        Dim tmpSS As ObjectIdCollection
                        tmpSS = getSelectionObjIDs_ByEEDAppName(AcadDocED, "ISHXOOC_GIS*")
                        If Not tmpSS Is Nothing AndAlso tmpSS.Count > 0 Then tmpSSObjEnum = tmpSS.GetEnumerator
                    Else
                        ' Enumerating the block table record yields ObjectIds, just like the
                        ' selection, so one loop serves both sources.
                        tmpSSObjEnum = tmpModelSpaceBlkTblRec.GetEnumerator
                    End If
                Else
                    Dim tmpSS As ObjectIdCollection
                    tmpSS = getSelectionSet_byUser_asIDs(AcadDocED, "Objekte zur Themenbildung selektieren: ", False, "")
                    If Not tmpSS Is Nothing AndAlso tmpSS.Count > 0 Then tmpSSObjEnum = tmpSS.GetEnumerator
                End If


                If Not tmpSSObjEnum Is Nothing Then
                    Do While tmpSSObjEnum.MoveNext
                        Dim tmpObjID As ObjectId = tmpSSObjEnum.Current
                        ' Invalid or erased IDs are skipped before any geometry info is read.
                        If tmpObjID.IsValid AndAlso Not tmpObjID.IsErased Then
                            If ThemeIDStr = "" Then
                                Dim tmpGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, tmpObjID, trans)
                                If Not tmpGeomInfo Is Nothing Then
                                    ' In normal mode, GIS geometries go to the theme arrays and
                                    ' GIS annotations to the annotation arrays; anything else is
                                    ' ignored.
                                    If Not pGeomIsInRepair Then
                                        If tmpGeomInfo.IsGisGeom Then
                                            tmpThemeIDs.Add(tmpGeomInfo.OOCThemeID)
                                            tmpExtIDs.Add(tmpObjID.Handle.Value)
                                            tmpPointColls.Add(tmpGeomInfo.KernelPointColl)
                                            tmpAttColls.Add(tmpGeomInfo.OOCAttributes)
                                        ElseIf tmpGeomInfo.IsGisAnno Then
                                            tmpAnnoThemeIDs.Add(tmpGeomInfo.OOCThemeID)
                                            tmpAnnoExtIDs.Add(tmpObjID.Handle.Value)
                                            tmpAnnoPointColls.Add(tmpGeomInfo.KernelPointColl)
                                        End If
                                    Else
                                        ' In repair mode, only non-point GIS geometries are
                                        ' collected, and annotations are not collected at all.
                                        If tmpGeomInfo.IsGisGeom AndAlso tmpGeomInfo.OOCThemeGeomType <> TORTERIO.OOC.OOCKernel.OOCGeom.GeomType.gtPoint Then
                                            tmpThemeIDs.Add(tmpGeomInfo.OOCThemeID)
                                            tmpExtIDs.Add(tmpObjID.Handle.Value)
                                            tmpPointColls.Add(tmpGeomInfo.KernelPointColl)
                                            tmpAttColls.Add(tmpGeomInfo.OOCAttributes)
                                            ' The erase only persists because the transaction is
                                            ' stopped below with pGeomIsInRepair as the keep flag.
                                            CType(getEntityByObjectID(trans, tmpObjID, OpenMode.ForWrite), DBObject).Erase(True)
                                        End If
                                    End If
                                End If
                            Else
                                If Not tmpOOCObject Is Nothing Then
                                    Dim tmpGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, tmpObjID, trans)
                                    ' An entity is taken when it has no OOC info, or when it is a
                                    ' GIS geometry of another theme. GIS geometries already in
                                    ' this theme are skipped, as are objects that have info but
                                    ' are not GIS geometries.
                                    If (tmpGeomInfo Is Nothing OrElse (tmpGeomInfo.OOCThemeID.ToString <> ThemeIDStr AndAlso tmpGeomInfo.IsGisGeom)) Then
                                        Dim geomInfoNew As New OOCGeomInfo(Me)
                                        geomInfoNew.OOCObject = tmpOOCObject
                                        tmpThemeIDs.Add(CInt(ThemeIDStr))
                                        tmpExtIDs.Add(tmpObjID.Handle.Value)
                                        ' Points are read from the entity with the document
                                        ' tolerance. Attributes come from a fresh OOCGeomInfo
                                        ' holding the theme's default object, not from the entity.
                                        tmpPointColls.Add(getPointsFromEntity(getEntityByObjectID(trans, tmpObjID, OpenMode.ForRead), Me.Tolerance))
                                        tmpAttColls.Add(geomInfoNew.OOCAttributes)
                                    End If
                                End If
                            End If
                        End If
                    Loop
                End If
            Else
                MessageAdd2("Opening 'Modelspace.BlockTableRecord' failed", Err, MsgTypes.All, False, Nothing)
            End If

            ' Changes are kept only in repair mode; in normal mode nothing was written.
            If Not trans Is Nothing Then AcadDocDB_TransActionStop(trans, pGeomIsInRepair, False)

        Else
            MessageAdd2("Creating TransAction failed", Err, MsgTypes.All, False, Nothing)
        End If

        'set GeomModify temp Enable
        Dim BoolGeomModifyCtr As Boolean = pKernel.GeomModifyEnable
        ' The caller's modify flag is saved here and restored after both adds.
        pKernel.GeomModifyEnable = GeomModifyEnable

        If tmpExtIDs.Count > 0 Then
            count = 0
            ' Only the unthemed path switches the draw and parent-calculation flags. After the
            ' add, both flags are set to True rather than restored to their earlier values.
            If ThemeIDStr.Length = 0 Then
                pKernel.GeomDrawEnable = GeomModifyEnable
                pKernel.GeomAdd_CalcParentEnable = GeomModifyEnable
                pKernel.GeomModifyEnable = GeomModifyEnable
            End If
            ' The result is reported as the number of objects transmitted.
            count = Kernel_GeomAdd(tmpThemeIDs, tmpExtIDs, tmpPointColls, tmpAttColls, Nothing, Nothing, doRestoreAtts)
            pKernel.GeomAdd_CalcParentEnable = True
            pKernel.GeomDrawEnable = True
            AcSendMessage("OOC-Objects transmitted to Kernel (finished): " & count, False, True, True, True)
        End If

        If tmpAnnoExtIDs.Count > 0 Then
            count = 0
            If ThemeIDStr.Length = 0 Then
                ' For annotations, drawing and parent calculation are turned off whatever
                ' GeomModifyEnable is, and then set back to True.
                pKernel.GeomDrawEnable = False
                pKernel.GeomAdd_CalcParentEnable = False
                pKernel.GeomModifyEnable = GeomModifyEnable
            End If
            count = Kernel_GeomAnnotationAdd(tmpAnnoThemeIDs, tmpAnnoExtIDs, tmpAnnoPointColls, False, Nothing, Nothing, Nothing)
            pKernel.GeomAdd_CalcParentEnable = True
            pKernel.GeomDrawEnable = True
            AcSendMessage("OOC-Annotations transmitted to Kernel (finished): " & count, False, True, True, True)
        End If

        'restore GeomModify Enable
        pKernel.GeomModifyEnable = BoolGeomModifyCtr

        'Processmeldung ausgeben
        AcSendCommandPrompt()

        'Meldungen ausgeben    
        If MessagesErrOccured(LastID) = True Then Call MessagesShow(LastID, MsgTypes.All, Nothing, False, False)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Adds one entity to the kernel (IsNew) or updates an entity that is already mapped. Returns 1
    ''' only when a kernel add reports status 0, and 0 otherwise, including after a successful
    ''' attribute update.
    ''' </summary>
    Friend Function OOCGeomToKernel_SingleGeomObject(ByRef ObjID As ObjectId, ByVal IsNew As Boolean, ByVal NewOOCObject As OOCConfig.OOCConfigData.OOCObject, ByVal DeleteGisSourceObj As Boolean, Optional ByVal OOCAttsStr As String = "") As Integer
        ' Error trapping is off except around formula evaluation, so any other exception in this
        ' function reaches the caller.
        On Error GoTo 0

        Dim count As Integer = 0
    
        Dim trans As Transaction = AcadDocDB_TransActionAdd(True)
        ' The entity is opened read-only, not when erased, and also when it lies on a locked
        ' layer.
        Dim tmpAcadGeom As Entity = trans.GetObject(ObjID, OpenMode.ForRead, False, True)
        
        If IsNew Then 'new Object to add
            ' Exact type names are compared below, so a subclass of an accepted type does not
            ' match.
            Dim entTypeName As String = tmpAcadGeom.GetType().ToString
            Dim ThemeOK As Boolean = True
            If Not NewOOCObject Is Nothing Then
                Dim tmpGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, trans)
                If Not tmpGeomInfo Is Nothing Then
                    ' When the entity already belongs to another theme, adding is refused unless
                    ' the kernel holds an object with its handle.
                    If tmpGeomInfo.IsGisGeom AndAlso CInt(tmpGeomInfo.OOCThemeID) <> NewOOCObject.OOCTheme.ID Then
                        'Replace Object
                        'lösche alte geometrie und füge neue geometrie hinzu
                        If Kernel_GetObjectByExternalID(ObjID.Handle.Value) Is Nothing Then
                            ThemeOK = False
                        End If
                    End If
                End If
            Else
                MessageAdd2("New Object to add to Kernel without OOCObject-Info", Nothing, MsgTypes.All, False, Nothing)
                ThemeOK = False
            End If

            If ThemeOK Then
                ' Theme type 1 accepts points, block references and text. Type 2 accepts
                ' polylines, 2D polylines, lines and circles. Type 3 accepts closed polylines, 2D
                ' polylines and circles. Types 5 to 8 are refused, and any other value passes
                ' unchecked.
                Select Case CLng(NewOOCObject.OOCTheme.OOCDefThemeType("ID"))
                    Case 1
                        If entTypeName <> GetType(DBPoint).ToString AndAlso _
                            entTypeName <> GetType(BlockReference).ToString AndAlso _
                            entTypeName <> GetType(DBText).ToString Then ThemeOK = False
                    Case 2
                        If entTypeName <> GetType(Polyline).ToString AndAlso _
                            entTypeName <> GetType(Polyline2d).ToString AndAlso _
                            entTypeName <> GetType(Line).ToString AndAlso _
                            entTypeName <> GetType(Autodesk.AutoCAD.DatabaseServices.Circle).ToString Then ThemeOK = False
                    Case 3 'Flächen
                        If entTypeName <> GetType(Polyline).ToString AndAlso _
                            entTypeName <> GetType(Polyline2d).ToString AndAlso _
                            entTypeName <> GetType(Autodesk.AutoCAD.DatabaseServices.Circle).ToString Then ThemeOK = False
                        If ThemeOK Then
                            ' The cast to Curve holds because only curve types reach this line; a
                            ' closed type of 0 counts as open.
                            If CurveClosedType(CType(tmpAcadGeom, Curve), Tolerance) = 0 Then ThemeOK = False
                        End If
                    Case 5, 6, 7, 8
                        ThemeOK = False
                End Select
                If Not ThemeOK Then
                    ' The mismatch message carries the handle in hex, so the entity can be found
                    ' in the drawing.
                    AcSendMessage("gewählte Geometrie nicht passend zu ThemenTyp (OOCTheme: '" & NewOOCObject.OOCTheme.Name & "', Elementtyp: '" & entTypeName & "', Handle: '" & Hex(tmpAcadGeom.Handle.Value) & "')", True, False, True)
                End If
            End If
        
            If ThemeOK Then
                Dim tmpGeomInfo As New OOCGeomInfo(Me)
                tmpGeomInfo.OOCObject = NewOOCObject
                Dim tmpPointColl As OOCKernel.TORTERIOArray = getPointsFromEntity(tmpAcadGeom, Me.Tolerance)
                Dim tmpAttrs As Collection = tmpGeomInfo.OOCAttributes
                ' Overrides apply only when the theme has attributes and OOCAttsStr is not empty.
                ' For example, "TYP:A|||NR:12" sets the attribute named Typ to "A" and Nr to "12",
                ' with names matched ignoring case.
                If Not tmpAttrs Is Nothing AndAlso tmpAttrs.Count > 0 _
                    AndAlso Not OOCAttsStr Is Nothing AndAlso OOCAttsStr.Length > 0 Then 'if not all attributes are defined set attribute with getAttText
                    Dim tmpOOCAtts() As String = Split(OOCAttsStr, "|||")
                    For Each tmpTypeSingleAttribute As OOCKernel.TORTERIOAttribute In tmpAttrs 'OOCTheme
                        For Each tmpOOCAtt As String In tmpOOCAtts
                            ' Items without a colon are ignored; the part before the colon is the
                            ' name and is uppercased.
                            If tmpOOCAtt.IndexOf(":"c) >= 0 Then
                                Dim tmpAttName As String = TORTERIO_StringPart(tmpOOCAtt, 0, ":").ToUpper
                                Dim tmpAttValue As String = TORTERIO_StringPart(tmpOOCAtt, 1, ":")
                                ' The formula is evaluated before the name comparison, so it runs
                                ' again on each pass of the outer loop that reaches this item.
                                If tmpAttValue.StartsWith("=") Then 'Formel auswerten
                                    On Error Resume Next
                                    Err.Clear()
                                    Dim tmpAttFormula As String = tmpAttValue.Substring(1)
                                    tmpAttValue = Kernel_FormulaEval(tmpAttFormula, Nothing, Nothing, 0, Nothing)
                                    ' A failed evaluation is logged, and the value becomes "???"
                                    ' instead of aborting the add.
                                    If Err.Number <> 0 Then
                                        MessageAdd2("Fehler bei Formelauswertung", Err.Description, MsgTypes.All, False, Nothing)
                                        tmpAttValue = "???"
                                        Err.Clear()
                                    End If
                                    On Error GoTo 0
                                End If
                                If tmpTypeSingleAttribute.Name.ToUpper = tmpAttName Then
                                    tmpTypeSingleAttribute.Value = tmpAttValue
                                    ' The first item with a matching name wins; later items with
                                    ' the same name are not applied to that attribute.
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                End If

                ' The source entity is deleted in the same transaction, which is committed before
                ' the kernel is called.
                If DeleteGisSourceObj Then OOCGeomToKernel_deleteCadObject(trans, ObjID)
                AcadDocDB_TransActionStop(trans, True, False)

                'add Object to Kernel (DB & GeoZoom)
                ' The single add returns a status (0 = added), as at the other call below.
                count = If(Kernel_GeomAdd(NewOOCObject.OOCTheme.ID, -1, tmpPointColl, tmpAttrs, 0) = 0, 1, 0)

                tmpGeomInfo = Nothing
            Else
                AcadDocDB_TransActionStop(trans, False, False)
            End If
        Else 'modified Object in Map
            ' Modify branch: the entity's stored info decides what is updated.
            Dim tmpGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, trans)

            If Not tmpGeomInfo Is Nothing Then 'existiert in Map
                If tmpGeomInfo.IsGisGeom OrElse tmpGeomInfo.IsDispGeom Then
                    'Attribute neu zuweisen
                    If Not NewOOCObject Is Nothing AndAlso NewOOCObject.OOCTheme.ID.ToString = tmpGeomInfo.OOCThemeID.ToString Then
                        ' Attributes are set to Nothing before the new object is assigned, and
                        ' setOOCGeomInfo_OOCInfoAll then writes the info to the entity.
                        tmpGeomInfo.OOCAttributes = Nothing
                        tmpGeomInfo.OOCObject = NewOOCObject
                        If tmpGeomInfo.setOOCGeomInfo_OOCInfoAll(trans) Then

                            AcadDocDB_TransActionStop(trans, True, False)

                            ' GisGeomHandle is a hex string; prefixing "&h" lets CLng parse it,
                            ' for example "1A3" gives 419.
                            Kernel_GeomModified_Attributes(tmpGeomInfo.OOCObject.OOCTheme.ID, CLng("&h" & tmpGeomInfo.GisGeomHandle), tmpGeomInfo.OOCAttributes)
                        Else
                            ' On failure the transaction is still open and is discarded by the
                            ' final stop below.
                            MessageAdd2("Failed to Assign OOCData to Geometry", Nothing, MsgTypes.All, False, Nothing)
                        End If

                    Else 'oder zum ThemenTyp wechseln (bzw neuen ThemenTyp zuweisen)
                        ' With no object given, the entity is re-added under its stored theme and
                        ' data. When an object of another theme is given, nothing happens.
                        If NewOOCObject Is Nothing Then
                            AcadDocDB_TransActionStop(trans, True, False)

                            Dim tmpRetVal As Integer
                            tmpRetVal = Kernel_GeomAdd(tmpGeomInfo.OOCThemeID, tmpGeomInfo.ExternalID, tmpGeomInfo.KernelPointColl, tmpGeomInfo.OOCAttributes, 0)
                            ' Status -1 means duplicates, 0 means success, and any other value is
                            ' a general failure.
                            If tmpRetVal = -1 Then
                                MessageAdd2("Geometryimport into Kernel failed (Duplicates) (2)", Nothing, CType(160, MsgTypes), False, Nothing)
                            ElseIf tmpRetVal = 0 Then
                                count = 1
                            Else
                                MessageAdd2("Geometryimport into Kernel failed (2)", Nothing, CType(160, MsgTypes), False, Nothing)
                            End If
                        End If
                    End If
                ElseIf tmpGeomInfo.IsGisAnno Then

                End If
            End If
        End If

        ' Covers the paths that did not stop the transaction above, such as failed checks, so
        ' their changes are not kept.
        If Not trans Is Nothing Then
            AcadDocDB_TransActionStop(trans, False, False)
        End If

        OOCGeomToKernel_SingleGeomObject = count
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Creates an annotation block at Pnt with rotation Rot, linked to the kernel geometry through
    ''' its ExternalID. After committing, it registers the annotation in the kernel and returns that
    ''' call's result. It returns 0 when not new, when an argument is Nothing or when an exception
    ''' occurs.
    ''' </summary>
    Friend Function OOCGeomToKernel_SingleAnnotationObj(ByVal Pnt As Point3d, ByVal Rot As Double, ByVal IsNew As Boolean, ByVal OOCTheme As OOCConfig.OOCConfigData.OOCTheme, ByVal KernelGisGeom As OOCKernel.OOCGeom.OOCGeomBase) As Integer
        With Me

            Dim count As Integer = 0

            If IsNew AndAlso Not OOCTheme Is Nothing AndAlso Not KernelGisGeom Is Nothing Then
                Dim trans As Transaction = AcadDocDB_TransActionAdd(True)
                ' Model space is opened for write because the annotation block is added to it.
                Dim tmpModelSpaceBlkTblRec As BlockTableRecord = getModelSpace(trans, AcadDoc.Database, OpenMode.ForWrite)
                Try
                    Dim newOOCInfo As OOCGeomInfo = .OOCAnnotation_BlockCreate(trans, tmpModelSpaceBlkTblRec, KernelGisGeom.ExternalID, Pnt, Rot, OOCTheme, New Vector3d(0, 0, 0), "notDefined", -1)
                    If Not newOOCInfo Is Nothing Then
                        AcadDocDB_TransActionStop(trans, True, False)

                        Dim tmpXYZR As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, Rot)
                        ' The new block's AcadEntExternalID becomes the annotation's external ID
                        ' in the kernel.
                        count = .Kernel_GeomAnnotationAdd(OOCTheme.ID, newOOCInfo.AcadEntExternalID, tmpXYZR)
                    End If
                Catch ex As System.Exception

                End Try
                ' After an exception, or when no block was created, the transaction is stopped
                ' without keeping changes.
                If Not trans Is Nothing Then AcadDocDB_TransActionStop(trans, False, False)
            End If
            Return count
        End With
    End Function

    ''' <summary>
    ''' Finds the kernel element of the theme at Pnt and creates an annotation block for it. Returns
    ''' the new block's handle as a number, or -1 when there is no theme, no element is found or an
    ''' exception occurs.
    ''' </summary>
    Friend Function OOCGeomToKernel_SingleAnnotationObj(ByVal Pnt As Point3d, ByVal Rot As Double, ByVal OOCTheme As OOCConfig.OOCConfigData.OOCTheme) As Long
        With Me
            Dim retVal As Long = -1 'AnnoKernelinternID

            If Not OOCTheme Is Nothing Then
                Dim trans As Transaction = AcadDocDB_TransActionAdd(True)
                Dim tmpModelSpaceBlkTblRec As BlockTableRecord = getModelSpace(trans, AcadDoc.Database, OpenMode.ForWrite)
                Try
                    Dim tmpKernelGeom As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z)
                    ' The search point carries only coordinates; Rot is used only for the block.
                    Dim tmpKernelGeomFounds As OOCKernel.TORTERIOArray = .Kernel_GetElementsByPoint(OOCTheme.ID, tmpKernelGeom)

                    If Not tmpKernelGeomFounds Is Nothing AndAlso tmpKernelGeomFounds.Count > 0 Then
                        ' When several elements match, the first one returned is used.
                        Dim KernelGisGeom As OOCKernel.OOCGeom.OOCGeomBase = tmpKernelGeomFounds(0)

                        Dim newOOCInfo As OOCGeomInfo = .OOCAnnotation_BlockCreate(trans, tmpModelSpaceBlkTblRec, KernelGisGeom.ExternalID, Pnt, Rot, OOCTheme, New Vector3d(0, 0, 0), "notDefined", -1)
                        If Not newOOCInfo Is Nothing Then
                            AcadDocDB_TransActionStop(trans, True, False)

                            ' GisAnnoHandle is hex text, so "2B" becomes 43; a conversion error is
                            ' caught and leaves -1.
                            retVal = CInt("&h" & newOOCInfo.GisAnnoHandle)
                        End If
                    End If
                Catch ex As System.Exception
                    retVal = -1
                End Try
                If Not trans Is Nothing Then AcadDocDB_TransActionStop(trans, False, False)
            End If
            Return retVal
        End With
    End Function
End Class
End Namespace

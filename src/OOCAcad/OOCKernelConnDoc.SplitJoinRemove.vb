' Lets the user split, join and remove GIS geometry that exists both as AutoCAD entities and as
' themed objects in the kernel, and creates an annotation from a template at a point. Each command
' picks entities in the drawing, gathers their handle values or vertex lists, and passes them to
' kernel calls such as Kernel_GISArcCut, Kernel_GISPolyCut, Kernel_GISArcConnect and
' Kernel_GISPolyConnect, with the path chosen by the theme's base type (point, line or polygon).
' Drawing access goes through pairs of AcadDocDB_TransActionAdd and AcadDocDB_TransActionStop, and
' a transaction is stopped before kernel work that reads the drawing again. The conditional
' imports choose the namespace of the Application class for the AC2010 build symbol or for other
' builds.
#If AC2010 Then
Imports Autodesk.AutoCAD.ApplicationServices.Application
#Else
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
#End If

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCConfig


Namespace OOCAcad
Partial Public Class OOCKernelConnDoc



    ''' <summary>
    ''' Split und Join
    ''' </summary>
    ''' <param name="OOCObject"></param>
    ''' <param name="ActionType"></param>
    ''' <remarks></remarks>
    Public Sub OOCModify_AssignMultiple_FDOPolygon_OLDunused(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, _
                                                     ByVal ActionType As OOCActionType)
        'Alle Ereignisse stoppen
        Dim ReEnableAcadEvents As Boolean = Me.AcadEventsActive
        ' Events stay off for the whole command, so the entities appended and erased below do not
        ' reach the document's own event handlers; the previous state is restored at the end, also
        ' when OOCObject is Nothing.
        Me.AcadEventsActive = False

        If OOCObject IsNot Nothing Then
            Dim pRet As Integer = 0

            Dim pColl As Collection = Nothing
            Dim AcadDBObjectColl As DBObjectCollection = Nothing
            Dim AcadDBObjectCollTMP As DBObjectCollection = Nothing
            Dim pNewTransAct As Transaction = Nothing


            Try

                ' pNewTransAct is reassigned after each stop, so the Finally block only stops
                ' whichever transaction is still held in it.
                pNewTransAct = AcadDocDB_TransActionAdd(True)

                'Start selection
                Dim pFdoObjects As Object = OOCFdoLink_internal.getFdoObjects(Me.AcadDoc, vbCrLf & "FDO-Elemente wählen: ", False)

                If pFdoObjects IsNot Nothing Then

                    'Lets convert to Autocad Polyline(2d)
                    pColl = OOCFdoLink_internal.convertFdoPolygonToAcadPolylines(pFdoObjects, Me.Tolerance)

                    ' pColl is read as two DBObjectCollections: item 2 holds the islands
                    ' (TempObjectIsland) and item 1 the polygons (TempObjectPolyAssigned). Item 1
                    ' must be non-empty, while item 2 may be empty.
                    If pColl IsNot Nothing AndAlso pColl.Count = 2 AndAlso pColl(1) IsNot Nothing AndAlso CType(pColl(1), DBObjectCollection).Count > 0 Then
                        'Lets create the Island(because If one of the FDO Polygons are in another, the first one is used as Island without testing
                        Dim OOCObject_Island As OOCConfigData.OOCObject = OOCConfigData.OOCObject.TempObjectIsland
                        ' Islands are added to the kernel before the polygons, so they are already
                        ' present when the polygons arrive.
                        AcadDBObjectColl = TryCast(pColl(2), DBObjectCollection)
                        If AcadDBObjectColl IsNot Nothing AndAlso AcadDBObjectColl.Count > 0 Then
                            Dim pAcadBTR As BlockTableRecord = TORTERIOAcTools.getModelSpace(pNewTransAct, Me.AcadDocDB, OpenMode.ForWrite)
                            ' Four parallel arrays with one entry per entity at the same index
                            ' (theme ID, handle value, point list, attribute collection), in the
                            ' form Kernel_GeomAdd takes them.
                            Dim anClass As New TORTERIOArray
                            Dim ahClass As New TORTERIOArray
                            Dim apClass As New TORTERIOArray
                            Dim ahEntClass As New TORTERIOArray
                            For Each ent As Entity In AcadDBObjectColl
                                ' The entity is appended and registered so that it gets a handle;
                                ' its handle and points are read, and then it is erased and
                                ' disposed, so only the data in the arrays is kept.
                                pAcadBTR.AppendEntity(ent)
                                pNewTransAct.AddNewlyCreatedDBObject(ent, True)
                                anClass.Add(OOCObject_Island.OOCTheme.ID)
                                Dim pGeomInfo As New OOCGeomInfo(Me)
                                pGeomInfo.OOCObject = OOCObject_Island
                                ahClass.Add(ent.Handle.Value)
                                apClass.Add(OOCDrawFunc.getPointsFromEntity(ent, Me.Tolerance))
                                ahEntClass.Add(pGeomInfo.OOCAttributes)
                                ent.Erase()
                                ent.Dispose()
                                ent = Nothing
                            Next

                            'Stop OOC-Add
                            Me.AcadDocDB_TransActionStop(pNewTransAct, True, True)

                            If anClass.Count > 0 Then
                                Dim aaClass As TORTERIOArray = Nothing
                                ' pRet is overwritten by the polygon pass, so the closing message
                                ' reports the count from the last Kernel_GeomAdd that ran.
                                pRet = Kernel_GeomAdd(anClass, ahClass, apClass, ahEntClass, aaClass, Nothing, False)
                            End If

                            'Start OOC-Split
                            pNewTransAct = AcadDocDB_TransActionAdd(True)

                        End If

                        'Next the single Polygons
                        Dim OOCObject_Polygon As OOCConfigData.OOCObject = OOCConfigData.OOCObject.TempObjectPolyAssigned
                        AcadDBObjectColl = TryCast(pColl(1), DBObjectCollection)
                        Dim htNON As Collection = Nothing
                        If AcadDBObjectColl IsNot Nothing AndAlso AcadDBObjectColl.Count > 0 Then
                            Dim pAcadBTR As BlockTableRecord = TORTERIOAcTools.getModelSpace(pNewTransAct, Me.AcadDocDB, OpenMode.ForWrite)
                            Dim anClass As New TORTERIOArray
                            Dim ahClass As New TORTERIOArray
                            Dim apClass As New TORTERIOArray
                            Dim ahEntClass As New TORTERIOArray
                            For Each ent As Entity In AcadDBObjectColl
                                pAcadBTR.AppendEntity(ent)
                                pNewTransAct.AddNewlyCreatedDBObject(ent, True)
                                anClass.Add(OOCObject_Polygon.OOCTheme.ID)
                                Dim pGeomInfo As New OOCGeomInfo(Me)
                                pGeomInfo.OOCObject = OOCObject_Polygon
                                ahClass.Add(ent.Handle.Value)
                                apClass.Add(OOCDrawFunc.getPointsFromEntity(ent, Me.Tolerance))
                                ahEntClass.Add(pGeomInfo.OOCAttributes)
                                ' htNON keeps the attributes of the last polygon in the loop, and
                                ' that collection is the single entry handed to TmpThemeSplit.
                                ' Because item 1 was checked to be non-empty, the loop runs at
                                ' least once.
                                htNON = pGeomInfo.OOCAttributes

                                ent.Erase()
                                ent.Dispose()
                                ent = Nothing
                            Next

                            'Stop OOC-Add
                            Me.AcadDocDB_TransActionStop(pNewTransAct, True, True)

                            If anClass.Count > 0 Then
                                Dim aaClass As TORTERIOArray = Nothing
                                pRet = Kernel_GeomAdd(anClass, ahClass, apClass, ahEntClass, aaClass, Nothing, False)
                            End If

                        End If


                        'Now the Split
                        Dim pListAUF As New TORTERIOArray
                        pListAUF.Add(htNON)
                        Dim pGeomInfoAUF As New OOCGeomInfo(Me)
                        pGeomInfoAUF.OOCObject = OOCObject
                        ' The temporary polygon theme is split into OOCObject.ThemeVID, using the
                        ' attributes of a geometry info built for the target object.
                        pKernel.TmpThemeSplit(OOCConfigData.OOCTheme.TempThemePoly.ID, pListAUF, OOCObject.ThemeVID, pGeomInfoAUF.OOCAttributes)

                        ' The geometries still left in the temporary theme after the split are
                        ' read back so they can be removed.
                        Dim pListNewDataAUF As TORTERIOArray = Me.OOCKernel.Themes.Theme_GetByID(OOCConfigData.OOCTheme.TempThemePoly.ID).GeomObjects

                        'Alle PP entfernen (nur temporäres Theme legt PP für das importierte Theme an 
                        If pListNewDataAUF.Count > 0 Then
                            'Polygone löschen PP bleiben
                            pNewTransAct = AcadDocDB_TransActionAdd(True)

                            ' The loop runs from the last index down to 0, so the indexes that
                            ' remain stay valid if a removal shortens this list.
                            For i As Integer = pListNewDataAUF.Count - 1 To 0 Step -1

                                Dim pGeomAUF As OOCKernel.OOCGeom.OOCGeomBase = pListNewDataAUF(i)
                                Dim nNrAUF As Long = pGeomAUF.ExternalID

                                Dim pMsgPrim As OOCKernelMessage = Nothing

                                ' ExternalID is the handle value of the drawing entity. pMsgPrim
                                ' starts as Nothing and is handed on by reference to
                                ' Kernel_GeomRemoved.
                                OOCModify_Remove(pNewTransAct, nNrAUF, Nothing, pMsgPrim)


                            Next
                            Me.AcadDocDB_TransActionStop(pNewTransAct, True, True)


                        End If
                    End If

                Else
                    'nix ausgewählt
                End If

            Catch ex As Exception
                ' Errors are only reported on the command line. The Finally block then stops the
                ' open transaction with False as the second argument, unlike the success path.
                TORTERIOAcConn.AcSendMessage("Fehler beim Teilen: " & ex.Message, True, False, True)
            Finally
                If pNewTransAct IsNot Nothing Then _
                    Me.AcadDocDB_TransActionStop(pNewTransAct, False, True)

            End Try
            ' Nothing is reported when no geometry reached the kernel.
            If pRet > 0 Then
                TORTERIOAcConn.AcSendMessage(pRet & " Element(e) an Kernel übergeben", True, False, True)
            End If

        End If

        'Alle Ereignisse starten
        Me.AcadEventsActive = ReEnableAcadEvents
    End Sub


    ''' <summary>
    ''' Split Richtungsweisend
    ''' </summary>
    ''' <param name="OOCObject"></param>
    ''' <param name="Curve"></param>
    ''' <remarks></remarks>
    Public Sub OOCModify_Split(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject, Optional ByVal Curve As Curve = Nothing, Optional ByVal CurveID As ObjectId = Nothing)
        ' With On Error Resume Next, a runtime error anywhere in the split carries on at the next
        ' statement, so the method does not throw to its caller.
        On Error Resume Next

        Select Case CType(OOCObject.OOCTheme.DefThemeTypeVID.ToString, OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID)
            Case OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Point
                TORTERIOAcConn.AcSendMessage("Punktelemente können nicht geteilt werden", True, False, True)

            Case OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Line
                ' Repeats split after split. When Curve or CurveID is given, every round uses that
                ' same object, and the loop ends only when a point pick is cancelled.
                While True
                    Dim AcadObjID As ObjectId = Nothing
                    ' The user is asked for the object only when neither Curve nor a valid CurveID
                    ' was passed.
                    If Curve Is Nothing AndAlso Not CurveID.IsValid Then
                        AcadObjID = Me.OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Zu teilendes Objekt zeigen: ", True, 512)
                    Else
                        If Curve IsNot Nothing Then
                            AcadObjID = Curve.ObjectId
                        Else
                            If CurveID.IsValid Then AcadObjID = CurveID
                        End If
                    End If

                    If AcadObjID.IsValid And Not AcadObjID.IsErased Then

                        Dim pPick As Point3d
                        Dim p1 As Point3d
                        Dim p2 As Point3d
                        Dim pcheck As Boolean = False
                        ' pcheck reports whether a point was actually picked; cancelling the first
                        ' point ends the loop.
                        TORTERIOAcTools.getPoint(Me.AcadDocED, "Punkt 1 für Teilung/Brechen zeigen: ", pPick, pcheck, 4609, False)
                        If pcheck = True Then
                            p1 = TORTERIOAcTools.getWcsPoint(Me.AcadDoc, pPick)

                            pcheck = False
                            TORTERIOAcTools.getPoint(Me.AcadDocED, "Punkt 2 für Teilung/Brechen zeigen: ", pPick, pcheck, 4609, False)
                            If pcheck = True Then
                                p2 = TORTERIOAcTools.getWcsPoint(Me.AcadDoc, pPick)
                            Else
                                ' If the second point is cancelled, both cut points are equal, so
                                ' the kernel gets a single position. For example, picking (10,5)
                                ' and then pressing Esc sends (10,5) twice.
                                p2 = p1
                            End If

                            ' The kernel finds the line by theme ID and entity handle value; Z is
                            ' forced to 0 for both points.
                            Kernel_GISArcCut(OOCObject.OOCTheme.ID, AcadObjID.Handle.Value, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(p1.X, p1.Y, 0), New OOCKernel.OOCGeom.OOCGeomBaseXYZR(p2.X, p2.Y, 0))
                        Else
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                End While


            Case OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Polygon
                'Polyline wählen, an der geteilt werden soll
                Dim pPolyTR As Transaction = AcadDocDB_TransActionAdd(False)
                ' Only Polyline or Polyline2d entities can serve as the cutting line, and they are
                ' read inside a non-committing transaction.
                Dim ahPoly As ObjectId = TORTERIOAcTools.selectSingle_byGeomName_asID(pPolyTR, Me.AcadDoc, "Polylinie zeigen, an der geteilt werden soll: " _
                                                   , New String() {GetType(Autodesk.AutoCAD.DatabaseServices.Polyline).ToString, GetType(Autodesk.AutoCAD.DatabaseServices.Polyline2d).ToString})

                Dim pAcadObj As DBObject = Nothing
                If ahPoly.IsValid AndAlso Not ahPoly.IsErased Then
                    pAcadObj = pPolyTR.GetObject(ahPoly, OpenMode.ForRead)
                End If

                If pAcadObj IsNot Nothing AndAlso Not pAcadObj.IsErased Then

                    'Lets select the objects 
                    Dim pObjIDs As TORTERIOArray = New TORTERIOArray
                    Dim pCol As New Collection

                    ' Each pick selects the theme object under the point. The point goes into pCol
                    ' and the handle into pObjIDs, so the two stay aligned by position; cancelling
                    ' a pick ends the loop.
                    While True
                        Dim b As Boolean = False
                        Dim p1 As Point3d
                        TORTERIOAcTools.getPoint(Me.AcadDocED, "Punkt für Objektwahl zeigen: ", p1, b, 0, False)
                        If b Then
                            p1 = TORTERIOAcTools.getWcsPoint(Me.AcadDoc, p1)
                            Dim pNewObj As ObjectId = Me.OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl zeigen: ", True, p1)
                            If pNewObj.IsValid And Not pNewObj.IsErased Then
                                'Punkt merken und ID übergeben
                                pCol.Add(p1)
                                pObjIDs.Add(pNewObj.Handle.Value)
                            End If
                        Else
                            Exit While
                        End If
                    End While

                    'lets calc the PP
                    Dim apPP As TORTERIOArray = Nothing
                    If pObjIDs.Count > 0 Then
                        ' The cutting line's vertices are read only when at least one polygon was
                        ' chosen, and before the transaction is stopped, because pAcadObj belongs
                        ' to it.
                        apPP = OOCDrawFunc.getPointsFromEntity(DirectCast(pAcadObj, Entity), Me.Tolerance)
                    End If

                    If pPolyTR IsNot Nothing Then Me.AcadDocDB_TransActionStop(pPolyTR, False, False)

                    'lets cut the Polygon(l)
                    If pObjIDs.Count > 0 Then
                        Dim nR As Integer = 0

                        'Polygon(e) teilen
                        Kernel_GISPolyCut(OOCObject.OOCTheme.ID, pObjIDs, apPP)

                        'Alle verwendeten Elemente (die die Polygone überschneiden und geteilt haben) übertragen

                        For Each p As Point3d In pCol
                            ' After the cut, each stored pick point is selected again. An object
                            ' there whose handle is not among the original ones is a new piece,
                            ' and it is transferred to the kernel. For example, if one polygon
                            ' picked at (3,4) was replaced by a new entity there, nR becomes 1.
                            Dim pAcadIDIntersect As ObjectId = Me.OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "", False, p)
                            If pAcadIDIntersect.IsValid AndAlso Not pAcadIDIntersect.IsErased Then
                                If Not pObjIDs.Contains(pAcadIDIntersect.Handle.Value) Then
                                    nR += Me.OOCGeomToKernel_SingleGeomObject(pAcadIDIntersect, False, OOCObject, False, "")
                                End If
                            End If
                        Next
                        ' The cutting polyline is deleted only when at least one piece was
                        ' transferred and the CadGeom_Delete setting is on.
                        If nR > 0 Then
                            'Alten Polygon löschen
                            If My.Settings.CadGeom_Delete Then
                                Me.OOCGeomToKernel_deleteCadObject(pAcadObj.ObjectId)
                            End If
                        End If

                    End If
                End If
                If pPolyTR IsNot Nothing Then Me.AcadDocDB_TransActionStop(pPolyTR, False, False)

        End Select

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Abwärtskompatibilität
    ''' </summary>
    ''' <param name="OOCObject"></param>
    ''' <remarks></remarks>
    Public Sub OOCModify_SplitMultiple(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, _
                                        ByVal ActionType As OOCActionType)

        ' Only polygon themes are processed; point and line themes just get a message.
        If OOCObject IsNot Nothing AndAlso OOCObject.OOCTheme IsNot Nothing Then
            If CType(OOCObject.OOCTheme.DefThemeTypeVID.ToString, OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID) = OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Polygon Then

                Dim pSelSet As SelectionSet = Nothing
                Dim pTrActMain As Transaction = Nothing

                Try

                    pTrActMain = AcadDocDB_TransActionAdd(True)
                    ' SplitMultipleByLayer takes the whole layer of an object that the user picks,
                    ' and SplitMultipleBySelect filters the selection by "*Polyline*". Any other
                    ' ActionType leaves pSelSet as Nothing, which leads to the "keine Elemente
                    ' selektiert!" message.
                    If ActionType = OOCActionType.SplitMultipleByLayer Then
                        pSelSet = TORTERIOAcTools.selectMultiple_byLayerShow(pTrActMain, Me.AcadDoc, vbCr & "Layer durch Objekt auswählen: ", True, False, Nothing)
                    ElseIf ActionType = OOCActionType.SplitMultipleBySelect Then
                        pSelSet = TORTERIOAcTools.getSelectionSet_ByObjectType(Me.AcadDocED, "*Polyline*", "*", True, True, vbCrLf & "Geschlossene Polylinie(n) wählen: ")
                    End If

                    If pSelSet IsNot Nothing AndAlso pSelSet.GetObjectIds.Length > 0 Then
                        Dim anClass As New TORTERIOArray
                        For Each ah As ObjectId In pSelSet.GetObjectIds
                            If ah.IsValid AndAlso Not ah.IsErased Then
                                Dim pP As DBObject = pTrActMain.GetObject(ah, OpenMode.ForRead)
                                Dim pC As Curve = TryCast(pP, Curve)
                                ' Only closed curves count, and their vertex list must have more
                                ' than one entry. Each list becomes one element of anClass, so the
                                ' kernel receives outlines rather than handles.
                                If pC IsNot Nothing AndAlso pC.Closed Then
                                    Dim aint As TORTERIOArray = OOCDrawFunc.getPointsFromEntity(CType(pC, Entity), Me.Tolerance)
                                    If aint IsNot Nothing AndAlso aint.Count > 1 Then
                                        anClass.Add(aint)
                                    End If
                                End If
                            End If
                        Next
                        ' The transaction is stopped before the kernel cut runs.
                        Me.AcadDocDB_TransActionStop(pTrActMain, False, False)

                        If anClass IsNot Nothing AndAlso anClass.Count > 0 Then
                            If CType(OOCObject.OOCTheme.DefThemeTypeVID.ToString, OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID) = OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Line Then
                                Kernel_GISArcCut(OOCObject.OOCTheme.ID, anClass)
                            ElseIf CType(OOCObject.OOCTheme.DefThemeTypeVID.ToString, OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID) = OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Polygon Then
                                Kernel_GISPolyCut(OOCObject.OOCTheme.ID, anClass)
                            End If
                        End If

                    Else
                        TORTERIOAcConn.AcSendMessage("keine Elemente selektiert!", True, False, True)
                    End If

                Catch ex As Exception
                    TORTERIOAcConn.AcSendMessage("Fehler beim Teilen: " & ex.Message, True, False, True)
                Finally
                    If pTrActMain IsNot Nothing Then Me.AcadDocDB_TransActionStop(pTrActMain, False, False)
                End Try

            ElseIf CType(OOCObject.OOCTheme.DefThemeTypeVID.ToString, OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID) = OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Point Then
                TORTERIOAcConn.AcSendMessage("Punktelemente können nicht geteilt werden!", True, False, True)

            ElseIf CType(OOCObject.OOCTheme.DefThemeTypeVID.ToString, OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID) = OOCConfig.OOCConfigData.OOCTheme.OOCThemeBaseVID.Line Then
                TORTERIOAcConn.AcSendMessage("Linienelemente können nicht geteilt werden!", True, False, True)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Join
    ''' </summary>
    ''' <param name="OOCObject"></param>
    ''' <remarks></remarks>
    Public Sub OOCModify_Join(ByRef OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject, ByVal DropX As Integer, ByVal DropY As Integer)
        ' As in the split, On Error Resume Next lets errors carry on silently, and the method does
        ' not throw.
        On Error Resume Next

        Select Case OOCObject.OOCTheme.DefThemeTypeVID
            Case OOCConfigData.OOCTheme.OOCThemeBaseVID.Point
                TORTERIOAcConn.AcSendMessage("Punktelemente können nicht vereinigt werden", True, False, True)


            Case OOCConfigData.OOCTheme.OOCThemeBaseVID.Line
                While True
                    ' Joins two lines at a time, passing their handle values in pick order. A
                    ' negative result from Kernel_GISArcConnect counts as failure, and the loop
                    ' ends when either pick is cancelled.
                    Dim AcadObj1ID As ObjectId = OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Objekt 1 zeigen: ", True, 512)
                    If AcadObj1ID.IsValid And Not AcadObj1ID.IsErased Then
                        Dim AcadObj2ID As ObjectId = OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Objekt 2 zeigen: ", True, 512)
                        If AcadObj2ID.IsValid And Not AcadObj2ID.IsErased Then

                            Dim pList As New TORTERIOArray
                            pList.Add(AcadObj1ID.Handle.Value)
                            pList.Add(AcadObj2ID.Handle.Value)
                            If Kernel_GISArcConnect(OOCObject.OOCTheme.ID, pList) < 0 Then
                                TORTERIOAcConn.AcSendMessage("Elemente konnten nicht vereinigt werden", True, False, True)
                            End If
                        Else
                            Exit While
                        End If
                    Else
                        Exit While
                    End If
                End While



            ' For polygons, the first base point comes from the drop position (DropX, DropY)
            ' converted to world coordinates; in later rounds the user picks the point.
            Case OOCConfigData.OOCTheme.OOCThemeBaseVID.Polygon
                'Zwei oder mehrere Polygone vereinigen
                Dim bFinished As Boolean = False
                Dim pFirst As Boolean = True
                Dim ahID As ObjectId = Nothing
                Dim nMsgLastID As Long
                Dim p1 As Point3d
                While Not bFinished

                    'Basisobjekt wählen
                    nMsgLastID = MessagesLastID(MsgTypes.AcadMessages Or MsgTypes.MsgLine)
                    Dim bCheck As Boolean = False
                    If pFirst Then
                        p1 = TORTERIOAcConn.getWorldCoordsFromScreenCoords(DropX, DropY)
                        bCheck = True
                    Else
                        TORTERIOAcTools.getPoint(Me.AcadDocED, "Punkt für Objektwahl (Basisobjekt) zeigen: ", p1, bCheck, 0, False)
                        p1 = TORTERIOAcTools.getWcsPoint(Me.AcadDoc, p1)
                    End If


                    If bCheck Then
                        'Basisobjekt selektieren und highlighten

                        While Not bFinished

                            Dim objIDColl As New TORTERIOArray
                            Dim pAcadID As ObjectId
                            pAcadID = New ObjectId()
                            pAcadID = OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl (Basisobjekt) zeigen: ", True, p1)

                            ' If there is no object at the point in the first round, only this
                            ' inner loop ends and the user is then asked for a point; in later
                            ' rounds the command finishes.
                            If Not pAcadID.IsValid Or pAcadID.IsErased Then
                                If pFirst Then
                                    Exit While
                                Else
                                    bFinished = True
                                    Exit While
                                End If
                            End If
                            ahID = pAcadID
                            objIDColl.Add(pAcadID.Handle.Value)

                            'Polygon selektieren und highlighten
                            Dim pAcadIDSecond As ObjectId = OOCSelectGeom_byTheme(Me.AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl (zu vereinigendes Objekt) zeigen: ", True, 0)
                            ' The second object must be valid and different from the base; picking
                            ' the base again or cancelling ends the inner loop.
                            If pAcadIDSecond.IsValid AndAlso Not pAcadID = pAcadIDSecond Then
                                'ok Polygone sind unterschiedlich

                                objIDColl.Add(pAcadIDSecond.Handle.Value)
                                Kernel_GISPolyConnect(OOCObject.OOCTheme.ID, objIDColl)

                            Else
                                Exit While
                            End If

                        End While

                        'Highlight des Elementes aus der letzen Schleife entfernen
                        If ahID.IsValid AndAlso Not ahID.IsErased Then
                            Dim pTransAct As Transaction = Me.AcadDocDB_TransActionAdd(True)
                            If pTransAct IsNot Nothing Then
                                Dim pAcadObj As Entity = pTransAct.GetObject(ahID, OpenMode.ForRead)
                                TORTERIOAcTools.setObjectHighlight(pAcadObj, False)
                                Me.AcadDocDB_TransActionStop(pTransAct, False, False)
                            End If
                        End If
                    Else
                        ' A cancelled point pick ends the command.
                        bFinished = True
                    End If

                    ' From the second round on, the base point is picked by the user instead of
                    ' taken from the drop position.
                    If pFirst = True Then pFirst = False
                End While

        End Select

    End Sub

    ''' <summary>
    ''' löscht im Kernel ein Element mit einer definierten ExternalID
    ''' </summary>
    ''' <param name="ExternalID">löschende ExternalID</param>
    ''' <remarks></remarks>
    Public Overloads Sub OOCModify_Remove(ByRef TrAct As Transaction, _
                                          ByVal ExternalID As Long, _
                                          ByVal DispRepObjectIDColl As ObjectIdCollection, _
                                          Optional ByRef KernelMsgID As OOCKernelMessage = Nothing)
        ' ExternalID is the entity's handle value, and zero or negative values are ignored.
        If ExternalID > 0 Then
            ' Display representation objects are removed first and outside the Try, so an error
            ' there is not caught by this method.
            OOCDispRepObjectsRemoveSingle2(TrAct, ExternalID, DispRepObjectIDColl)
            Try
                ' The entity is opened for write in the caller's transaction; stopping or
                ' committing that transaction is left to the caller.
                Dim pAcadEntRem As Entity = TORTERIOAcTools.getObjectByHandle(TrAct, Me.AcadDocDB, ExternalID, OpenMode.ForWrite)
                If pAcadEntRem IsNot Nothing Then
                    OOCGeomInfo.removeOOCGeomInfo(pAcadEntRem)
                    ' Kernel_GeomRemoved receives KernelMsgID by reference. If it is set
                    ' afterwards, the entity is erased; otherwise the entity stays in the drawing
                    ' on layer "0", already stripped of its geometry info.
                    Kernel_GeomRemoved(KernelMsgID, ExternalID)
                    If KernelMsgID IsNot Nothing Then
                        pAcadEntRem.Erase()
                    Else

                        pAcadEntRem.Layer = "0"
                    End If
                Else
                    ' The handle is shown in hexadecimal; for example, an ExternalID of 1234
                    ' appears as '4D2'.
                    MessageAdd2("OOC-Gis-Geomtry zum Löschen nicht verfügbar (handle: '" & Hex(ExternalID) & "')", Nothing, MsgTypes.AcadMessages Or MsgTypes.MsgLine, False, Nothing)
                End If
            Catch ex As Exception
                MessageAdd2("OOC-Gis-Geomtry zum Löschen nicht verfügbar oder falscher Typ (handle: '" & Hex(ExternalID) & "')", Nothing, MsgTypes.AcadMessages Or MsgTypes.MsgLine, False, Nothing)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Looks up the theme's elements at (X, Y) and creates an annotation there with rotation Rot
    ''' for the first hit. It returns the result of OOCGeomToKernel_SingleAnnotationObj, or 0 when
    ''' nothing is found or an exception occurs.
    ''' </summary>
    Public Function OOCAnnotation_CreateByLinkTemplate(OOCThemeID As Integer, _
                                                       X As Double, _
                                                       Y As Double, _
                                                       Rot As Double) As Integer
        Dim pRet As Integer = 0
        Try
            Dim list As OOCKernel.TORTERIOArray = Kernel_GetElementsByPoint(OOCThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(X, Y, 0))

            If list IsNot Nothing AndAlso list.Count > 0 Then
                'bei mehren Treffer immer den ersten nehmen  
                Dim pToNav As OOCKernel.OOCGeom.OOCGeomBase = list(0)
                ' The theme is looked up in OOCThemeColl using its ID as a string key.
                Dim ooctheme As OOCConfigData.OOCTheme = OOCKernelConnApp.OOCThemeColl(OOCThemeID.ToString)

                pRet = OOCGeomToKernel_SingleAnnotationObj(New Point3d(X, Y, 0), Rot, True, ooctheme, pToNav)
            End If
        Catch ex As Exception
            pRet = 0
        End Try

        Return pRet

    End Function

End Class
End Namespace

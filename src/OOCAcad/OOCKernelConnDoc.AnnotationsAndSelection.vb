' Interactive AutoCAD commands and helpers that link picked drawing positions to kernel geometries
' for creating, inserting and selecting annotations and for the island ('Insel/entwidmen') action.
' Each interactive routine asks for a point, converts it to WCS, and asks the kernel for the
' geometries there with Kernel_GetElementsByPoint, either for one theme or for all themes.
' OOCSelectTheme_byPoint resolves the theme and geometry, showing a popup when several themes are
' hit. Results go back through OOCGeomToKernel_SingleAnnotationObj,
' OOCGeomToKernel_SingleGeomObject or OOCModify_Assign. All members share the document state
' AcadDoc, AcadDocED, AcadDocDB and the theme collection pOOCConfigData.OOCThemeColl.
Imports TORTERIO.OOC.OOCConn
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.KernelRecordSet
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOStringLib

Imports acad = Autodesk.AutoCAD.Interop.AcadApplication
Imports acadDocument = Autodesk.AutoCAD.Interop.AcadDocument
Imports acinterop = Autodesk.AutoCAD.Interop
Imports acObjectDBX = Autodesk.AutoCAD.Interop.AcadObject

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Interop

Imports AcadException = Autodesk.AutoCAD.Runtime.Exception

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "OOCKernlelConnDoc  -   Documentr - / DocDb - / TransActionValues"

#Region "Autocad: Global Ref to AutoCADdocument and AutocadDb"
#End Region

#End Region

    ''' <summary>
    ''' Creates one annotation per call. Until a theme is known, the first pick resolves both theme
    ''' and geometry through OOCSelectTheme_byPoint. Once both are known, the user may be asked for
    ''' a rotation, the annotation is handed to the kernel and the loop ends. Enter/Escape also ends
    ''' the loop. When the theme is fixed but none of its geometries lie at the point, a message is
    ''' shown and the user is asked again.
    ''' </summary>
    Public Sub OOCAnnotation_Create()

        ' With Resume Next a failing call is skipped instead of aborting, so the OSMODE restore at
        ' the end still runs.
        On Error Resume Next

        Dim loopExit As Boolean = False
        Dim annoCount As Integer = 0
        Dim selectedOOCTheme As OOCTheme = Nothing
        ' The user's OSMODE is saved here so it can be put back after the prompts, which run with
        ' OSMODE 588.
        Dim AcadSysVarOSMode As Integer = CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE"))

        Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", 588)

        Do While Not loopExit
            Dim esc As Boolean = False
            Dim annoPos As Point3d

            'Die Anzeigeposition von OOCAnnotations kann frei positioniert werden
            If Not selectedOOCTheme Is Nothing AndAlso selectedOOCTheme.DefThemeTypeVID = 3 Then
                getPoint(AcadDocED, "Beschriftungsposition zeigen: ", annoPos, esc, -1, False)
            Else
                getPoint(AcadDocED, "Beschriftungsposition zeigen: ", annoPos, esc, 588, False)
            End If

            ' getPoint sets its fourth argument when a point was given (False on Enter/escape).
            If esc Then
                ' Kernel queries work in WCS, so the pick, which is given in the current UCS, is
                ' converted first.
                Dim pntWCS As Point3d = getWcsPoint(AcadDoc, annoPos)
                Dim KernelGisGeom As OOCGeomBase = Nothing

                'Verifizierung des selektierten Themas
                If Not selectedOOCTheme Is Nothing Then
                    ' The query is limited to the already chosen theme's ID, and only the first
                    ' hit is used.
                    Dim arrGeoms = Kernel_GetElementsByPoint(selectedOOCTheme.ID, New OOCGeomBaseXYZR(pntWCS.X, pntWCS.Y, pntWCS.Z, 0, 0))

                    If Not arrGeoms Is Nothing AndAlso arrGeoms.Count > 0 Then
                        KernelGisGeom = CType(arrGeoms(0), OOCGeomBase)
                    Else
                        AcSendMessage(vbCr & "Kein OOCObjekt (Thema: '" & selectedOOCTheme.Description & "' an angegebener Position", True, False, True)
                    End If
                Else
                    Dim selOOCTheme As LstItemTheme = Nothing

                    ' Failure here ends the whole command rather than asking again; the helper has
                    ' already printed the message.
                    If OOCSelectTheme_byPoint(pntWCS, vbCr & "Kein Objekt zum Beschriften an angegebener Position vorhanden", KernelGisGeom, selOOCTheme) = False Then
                        selectedOOCTheme = Nothing
                        KernelGisGeom = Nothing
                        Exit Do
                    End If
                    ' The popup or list item carries only ID, name and description, so the full
                    ' OOCTheme is fetched from the configuration collection by that ID.
                    selectedOOCTheme = CType(pOOCConfigData.OOCThemeColl(selOOCTheme.ID), OOCTheme)
                End If

                If Not KernelGisGeom Is Nothing AndAlso Not selectedOOCTheme Is Nothing Then
                    Dim annoAngle As Double = 0

                    ' A rotation is asked for only for theme type 2 or when the drawing info flag
                    ' DocRotateReq is true; otherwise the annotation keeps angle 0. The UCS pick
                    ' annoPos is the base point of the rotation prompt.
                    If selectedOOCTheme.DefThemeTypeVID = 2 OrElse CBool(pDrawingInfo("DocRotateReq")) = True Then
                        annoAngle = getRotAngle(AcadDocED, "Drehung: ", annoPos, True, 513)
                    End If

                    ' The helper's return value is added to the counter that feeds the summary
                    ' message below.
                    annoCount += OOCGeomToKernel_SingleAnnotationObj(pntWCS, annoAngle, True, selectedOOCTheme, KernelGisGeom)

                    KernelGisGeom = Nothing
                    Exit Do
                End If
            Else
                loopExit = True
            End If

        Loop

        If annoCount > 0 Then
            AcSendMessage(annoCount & " Annotation(s) an Kernel übergeben", True, False, True)
        End If

        'AcadSysVarOSMode wieder aktivieren
        Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", AcadSysVarOSMode)
        AcSendCommandPrompt()

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Inserts the annotation block at Pnt on the theme's layer and builds its OOCGeomInfo. It
    ''' reads the info of the drawing object whose handle is GisGeomExternalID, retargets a copy to
    ''' the new block, and writes it back. It returns Nothing when the block is not valid, when an
    ''' exception occurs, or when the write-back reports False. The caller supplies and owns the
    ''' transaction.
    ''' </summary>
    Public Function OOCAnnotation_BlockCreate(ByRef TrAct As Transaction, ByRef ModelSpace As BlockTableRecord, ByVal GisGeomExternalID As Long, ByVal Pnt As Point3d, ByVal Rot As Double, ByRef OOCTheme As OOCTheme, ByVal OffsetVec As Vector3d, Optional DisplayScaleFilter As String = "notDefined", Optional ScaleFactor As Double = -1) As OOCGeomInfo
        Dim annoInfo As OOCGeomInfo = Nothing
        Dim annoLayerID As ObjectId = createLayer(TrAct, AcadDocDB, OOCTheme.OOCLayerName, 7, -1, 0, "", True, True, 0)
        Dim annoScale As Scale3d = OOCDeclarations.OOCAnnotation_BlockScale

        ' ScaleFactor defaults to -1, so any value of 0 or below keeps the configured block scale.
        ' For example, 2 doubles every axis.
        If ScaleFactor > 0 Then annoScale = annoScale * ScaleFactor

        ' BlockNameToFullName resolves the annotation block name against the configured block
        ' paths, searching all subdirectories.
        Dim annoObjID As ObjectId = BlockRefInsert(TrAct, AcadDoc, ModelSpace, BlockNameToFullName(TrAct, AcadDocDB, OOCDeclarations.OOCAnnotation_BlockName, OOCDeclarations.OOCConfig_BlockPaths(), BlInsert_SearchAllDirectories), Pnt, annoLayerID, annoScale, Rot, True, MsgTypes.Exclamation + MsgTypes.OK)

        If annoObjID.IsValid Then
            Try
                Dim KernelGeomDbObj As DBObject = getObjectByHandle(TrAct, AcadDocDB, GisGeomExternalID, OpenMode.ForRead)
                Dim annoObj As Entity = CType(TrAct.GetObject(annoObjID, OpenMode.ForWrite, False, True), Entity)

                Dim annoInfoLoc As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, KernelGeomDbObj.ObjectId, TrAct)
                ' Changes go to a clone rather than to the object read for the geometry.
                Dim annoInfoContainer As OOCGeomInfo = annoInfoLoc.Clone()

                annoInfoContainer.AcadEnt = annoObj 'für OOCGeomAnnoObj: AcadBlock
                ' The block handle is stored as a hex string; a handle value of 255 becomes "FF".
                annoInfoContainer.GisAnnoHandle = Hex(annoObj.Handle.Value)
                annoInfoContainer.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Annotation
                'zusätzliche Annotation Properties
                annoInfoContainer.AnnoMoveX = OffsetVec.X
                annoInfoContainer.AnnoMoveY = OffsetVec.Y
                ' "notDefined" is the sentinel for no filter given, which falls back to the
                ' settings default. An explicitly passed empty string is stored as it is.
                If Not DisplayScaleFilter = "notDefined" Then
                    annoInfoContainer.ScalesToShow = DisplayScaleFilter
                Else
                    annoInfoContainer.ScalesToShow = My.Settings.OOCScalesToShowDefault
                End If
                'Werte von OOCGeomInfo an die Annotationseigenschaften übergeben
                If Not annoInfoContainer Is Nothing Then
                    ' annoInfo is only set when the info could be written to the block, so a
                    ' failed write yields Nothing.
                    If annoInfoContainer.setOOCGeomInfo_OOCInfoAll(TrAct) = True Then
                        annoInfo = annoInfoContainer
                    End If
                End If

            Catch ex As System.Exception
                ' The exception is only printed to the debug output. The block already inserted
                ' stays in the caller's transaction.
                System.Diagnostics.Debug.Print(ex.Message)
            End Try
        End If

        Return annoInfo
    End Function

    ''' <summary>
    ''' Lets the user window-select annotation blocks and then choose a scale filter. It keeps the
    ''' blocks that pass the filter and makes them the current gripped selection, which is also
    ''' passed to pNEW_SelectionChanged.
    ''' </summary>
    Public Sub OOCAnnotation_Select()
        Dim myTransAction As Transaction = Nothing

        Try
            Dim AcadSelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, OOCDeclarations.OOCAnnotation_BlockName, "*", True, False, "Annotations selektieren: ")

            If Not AcadSelSet Is Nothing AndAlso AcadSelSet.GetObjectIds.Length > 0 Then
                Dim annoObjID As ObjectId
                Dim showScalesText As String = ""
                ' Encoding: -1 means the keyword prompt was cancelled, 0 is "Keine", -99 is
                ' "Ohne", and a positive value is a numeric scale. Only values above 0 and -99
                ' filter anything; every other value keeps all selected blocks.
                Dim showScaleValue As Integer = -1 ' kein Maßstabsfilter
                Dim annoObjIDColl(-1) As ObjectId
                Dim annoInfo As OOCGeomInfo

                AcSetFocus()
                Dim annoFilter As PromptResult = AcadDoc.Editor.GetKeywords("Keine Maßstabsfilterung, Ohne Maßstabszuweisung, Numerisch (alle Elemente, die in numerisch angegebenem Maßstab aktiv sind, z.B. 5000)", New String() {"Keine", "Ohne", "Numerisch"})
                If annoFilter.Status = PromptStatus.OK OrElse annoFilter.Status = PromptStatus.Keyword Then
                    ' Only the upper-cased first letter is compared, so "n", "N" and "Numerisch"
                    ' all pick the numeric branch.
                    Select Case Left(annoFilter.StringResult.ToUpper, 1)
                        Case "K"
                            showScaleValue = 0
                        Case "O"
                            showScaleValue = -99
                        Case "N"
                            Dim annoScaleInfo As PromptIntegerResult = AcadDoc.Editor.GetInteger("Maßstab: ")
                            If annoScaleInfo.Status = PromptStatus.OK Then
                                ' A numeric entry of 0 or below keeps all blocks. An entry of -99
                                ' behaves exactly like "Ohne".
                                showScaleValue = annoScaleInfo.Value
                            End If
                    End Select
                End If

                If showScalesText.Trim.Length > 0 Then
                    myTransAction = AcadDocDB_TransActionAdd(False)
                End If

                For Each selObjID As ObjectId In AcadSelSet.GetObjectIds
                    annoObjID = selObjID

                    Dim objectOK As Boolean = True

                    If showScalesText.Length > 0 Then
                        objectOK = False
                        annoInfo = OOCGeomInfo.getOOCGeomInfo(Me, annoObjID, myTransAction)
                        If Not annoInfo Is Nothing Then
                            If annoInfo.ScalesToShow = showScalesText Then objectOK = True
                        End If
                    ElseIf showScaleValue > 0 Then
                        objectOK = False
                        annoInfo = OOCGeomInfo.getOOCGeomInfo(Me, annoObjID, myTransAction)
                        If Not annoInfo Is Nothing Then
                            ' For a scale such as 5000, the block is kept only when its info
                            ' reports it as shown at that scale.
                            If annoInfo.getShowByScale(showScaleValue) = True Then objectOK = True
                        End If
                    ElseIf showScaleValue = -99 Then 'ohne Maßstab / undefiniert
                        objectOK = False
                        annoInfo = OOCGeomInfo.getOOCGeomInfo(Me, annoObjID, myTransAction)
                        If Not annoInfo Is Nothing Then
                            If annoInfo.getShowByScale(showScaleValue) = True Then objectOK = True
                        End If
                    End If

                    If objectOK Then
                        ' The array starts empty (upper bound -1) and grows by one slot for each
                        ' accepted ID.
                        ReDim Preserve annoObjIDColl((annoObjIDColl.GetUpperBound(0) + 1))
                        annoObjIDColl(annoObjIDColl.GetUpperBound(0)) = annoObjID
                    End If
                Next

                ' The transaction is stopped without committing, since it is used only for
                ' reading; Finally then disposes it.
                If Not myTransAction Is Nothing Then AcadDocDB_TransActionStop(myTransAction, False, False)

                'Neue Selektion und mit Gripps darstellen
                If annoObjIDColl.GetUpperBound(0) >= 0 Then
                    ' When no block passes, this is skipped and the existing selection is left as
                    ' it is.
                    AcadDoc.Editor.SetImpliedSelection(annoObjIDColl)
                    pNEW_SelectionChanged(annoObjIDColl)
                End If
            End If

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Beschriftungen/Annotations selektieren", ex, MsgTypes.Exclamation + MsgTypes.OK, False, Nothing)
        Finally
            If Not myTransAction Is Nothing Then
                myTransAction.Dispose()
                myTransAction = Nothing
            End If
            AcSendCommandPrompt()
        End Try
    End Sub

    ''' <summary>
    ''' Repeats picks until Enter/Escape. For an area theme (type 3) that has a DefaultObject,
    ''' createIsland True assigns that default object through OOCModify_Assign with AssignCAD. False
    ''' instead sends the picked geometry's drawing object to the kernel again with the default
    ''' object. Other themes, or themes without a default object, only produce a message.
    ''' </summary>
    Public Sub OOCGisIsland(ByVal createIsland As Boolean)
        On Error Resume Next

        Dim ioCnt As Integer = 0
        Dim loopExit As Boolean = False

        Do While Not loopExit
            Dim esc As Boolean = False
            Dim pntCAD As Point3d

            getPoint(AcadDocED, "Element für 'Insel/entwidmen' zeigen: ", pntCAD, esc, 588, False)

            ' getPoint sets its fourth argument when a point was given (False on Enter/escape).
            If esc Then
                Dim pntWCS As Point3d = getWcsPoint(AcadDoc, pntCAD)
                Dim KernelGisGeom As OOCGeomBase = Nothing
                Dim selOOCTheme As LstItemTheme = Nothing

                If OOCSelectTheme_byPoint(pntWCS, "Kein Objekt für 'Insel/entwidmen' an angegebener Position vorhanden", KernelGisGeom, selOOCTheme) Then
                    'Wenn es ein Objekt ist, das in der aktuellen Config-Db vorhanden ist, dann
                    'können wir eine Insel ausbauen
                    If pOOCConfigData.OOCThemeColl.Contains(selOOCTheme.ID) Then
                        Dim selTheme As OOCTheme = Nothing

                        selTheme = CType(pOOCConfigData.OOCThemeColl(selOOCTheme.ID), OOCTheme)
                        If Not selTheme Is Nothing Then
                            'Only 'FlächenTyp' (DefThemeTypeVID = 3)
                            If selTheme.DefThemeTypeVID = 3 Then
                                If Not selTheme.DefaultObject Is Nothing Then
                                    If createIsland Then
                                        Dim defObject As OOCObject = selTheme.DefaultObject
                                        OOCModify_Assign(defObject, OOCActionType.AssignCAD, 0, 0)
                                    Else
                                        ' The kernel geometry's ExternalID is turned into a hex
                                        ' handle string to find the drawing object.
                                        OOCGeomToKernel_SingleGeomObject(getObjectIDByHandle(AcadDocDB, Hex(KernelGisGeom.ExternalID)), False, selTheme.DefaultObject, False, "")
                                    End If
                                Else
                                    MessageAdd2("Für den gezeigten Typ ('" & selOOCTheme.Name & "') gibt es keine Inseldefinition", Nothing, MsgTypes.Exclamation + MsgTypes.OK, False, Nothing)
                                End If
                            Else
                                If Not selTheme Is Nothing Then
                                    MessageAdd2("gezeigtes Element ist keine OOC-Fläche", Nothing, MsgTypes.Exclamation + MsgTypes.OK, False, Nothing)
                                End If
                            End If
                        End If
                    End If
                End If
                ' Both results are cleared so the next pick starts fresh.
                selOOCTheme = Nothing

                KernelGisGeom = Nothing
            Else
                loopExit = True
            End If

        Loop

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Queries all themes at Pnt. A single hit is taken directly. Several hits are reduced to one
    ''' entry per theme and offered in a popup at the mouse position, and the first geometry of the
    ''' chosen theme is returned. The function returns True only when both the theme item and the
    ''' geometry are set; otherwise it prints MsgFailed if that is not empty.
    ''' </summary>
    Private Function OOCSelectTheme_byPoint(ByVal Pnt As Point3d, ByVal MsgFailed As String, ByRef KernelGisGeom As OOCGeomBase, ByRef ThemeItem As LstItemTheme) As Boolean
        On Error Resume Next

        Dim ok As Boolean = False
        Dim arrGeoms = Kernel_GetElementsByPoint(New OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z, 0, 0))

        If Not arrGeoms Is Nothing AndAlso arrGeoms.Count > 0 Then
            If arrGeoms.Count > 1 Then
                Dim oocThemeColl As New Collection

                For Each oocGom As OOCGeomBase In arrGeoms
                    Dim li As New LstItemTheme(oocGom.Theme.ID.ToString, oocGom.Theme.Name, oocGom.Theme.Description)

                    ' The collection is keyed by theme ID, so three hits from two themes give two
                    ' popup entries; Contains avoids the duplicate-key error.
                    If oocThemeColl.Contains(li.ID) = False Then
                        oocThemeColl.Add(li, li.ID)
                    End If
                Next

                'Popup anzeigen und manuellen Choose durchführen
                Dim mousePnt As Point = Control.MousePosition
                Dim fThemePopup As New F_ThemePopup

                fThemePopup.myShow(oocThemeColl, mousePnt.X, mousePnt.Y)
                ThemeItem = fThemePopup.ThemeSelected
                fThemePopup.Dispose()
                fThemePopup = Nothing

                'selektiertes Thema in aktueller (durch Pnt definierten) Gom-Collection finden
                'und auszeichnen (Thema und Objekt)
                If Not ThemeItem Is Nothing Then
                    For Each oocGom As OOCGeomBase In arrGeoms
                        ' Matching is by theme name, not ID; with equal names the first geometry
                        ' in the kernel result wins.
                        If ThemeItem.Name = oocGom.Theme.Name Then
                            KernelGisGeom = oocGom
                            Exit For
                        End If
                    Next
                End If

                If Not ThemeItem Is Nothing AndAlso Not KernelGisGeom Is Nothing Then
                    ok = True
                End If
            Else
                If arrGeoms.Count = 1 Then
                    ' Err is cleared so that Err.Number below reflects only these two statements.
                    ' Under Resume Next a failure there would otherwise go unnoticed, and ok would
                    ' still become True.
                    Err.Clear()
                    KernelGisGeom = CType(arrGeoms(0), OOCGeomBase)
                    ThemeItem = New LstItemTheme(KernelGisGeom.Theme.ID.ToString, KernelGisGeom.Theme.Name, KernelGisGeom.Theme.Description)
                    If Err.Number = 0 Then ok = True
                End If
            End If
        End If

        If ok = False AndAlso MsgFailed.Length > 0 Then
            AcSendMessage(MsgFailed, True, False, True)
        End If

        OOCSelectTheme_byPoint = ok

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Prompts for a point and delegates to the point overload with its WCS equivalent. When the
    ''' prompt is cancelled, the default ObjectId is returned.
    ''' </summary>
    Private Function OOCSelectGeom_byTheme(ByRef Editor As Editor, ByVal OOCTheme As OOCTheme, ByVal MsgText As String, ByVal HighLight As Boolean, Optional ByVal SnapMode As Integer = 0) As ObjectId
        On Error Resume Next

        Dim esc As Boolean = False
        Dim pntCAD As Point3d

        getPoint(Editor, MsgText, pntCAD, esc, SnapMode, False)

        ' getPoint sets its fourth argument when a point was given (False on Enter/escape).
        If esc Then
            OOCSelectGeom_byTheme = OOCSelectGeom_byTheme(Editor, OOCTheme, MsgText, HighLight, getWcsPoint(AcadDoc, pntCAD))
        End If

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Looks up the first geometry of OOCTheme at Pnt. It returns the drawing object whose handle
    ''' is that geometry's ExternalID and, if asked, highlights that object. When nothing is found
    ''' it prints a message and returns the default ObjectId.
    ''' </summary>
    Private Function OOCSelectGeom_byTheme(ByRef Editor As Editor, ByVal OOCTheme As OOCTheme, ByVal MsgText As String, ByVal HighLight As Boolean, ByVal Pnt As Point3d) As ObjectId
        On Error Resume Next

        Dim geomPntWCS As New OOCGeomBaseXYZR(Pnt.X, Pnt.Y, Pnt.Z)
        Dim arrGeoms = Kernel_GetElementsByPoint(OOCTheme.ID, geomPntWCS)

        If Not arrGeoms Is Nothing AndAlso arrGeoms.Count > 0 Then
            OOCSelectGeom_byTheme = getObjectIDByHandle(pAcadDocDB, CType(arrGeoms(0), OOCGeomBase).ExternalID)
            ' A short transaction opens the entity only so that it can be highlighted; it is
            ' stopped right after.
            Dim pTransActionLocal As Transaction = Me.AcadDocDB_TransActionAdd(True)
            Dim obj As Entity = CType(getObjectByHandle(pTransActionLocal, AcadDocDB, CType(arrGeoms(0), OOCGeomBase).ExternalID, OpenMode.ForRead), Entity)

            If HighLight Then
                Call setObjectHighlight(obj, True)
            End If

            AcadDocDB_TransActionStop(pTransActionLocal, False, False)
        Else
            AcSendMessage("Kein Objekt selektiert", True, False, True)
        End If

        On Error GoTo 0
    End Function

End Class
End Namespace

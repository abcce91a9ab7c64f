' Provides AutoCAD document commands for moving annotation attributes with a jig, refreshing
' area-balance report blocks, creating missing annotations inside a picked window, and passing
' highlight, dissolve, island-check and drop requests to the active kernel connection. The editing
' commands share one pattern: save the kernel connection's AcadEventsActive flag and switch it
' off, lock the document, open one transaction, and in Finally dispose the transaction and lock
' and restore the saved flag, so the flag comes back even after an exception. Highlight, dissolve,
' island search and drop read shared fields of this class that must be set before they run. Errors
' are reported through MessageAdd2 and are not rethrown.
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Linq
Imports Autodesk.AutoCAD.ApplicationServices
Imports OWLTypes = TORTERIO.OOC.OOCKernel.OOCGeom.OWL.TypesCollections

Imports AcadBaseDocUserData = TORTERIO.TORTERIOAcadConn.TORTERIOAcExchange.AcadDocObjectUserData.AcadBaseDocUserData

Imports TORTERIO.OOC.OOCKernel.OOCGeom.OWL

Partial Public Class OOCDocCommands
    '______________________________________________________________________

    '______________________________________________________________________

    Public Shared Sub AttMove()
        ' Lets the user drag one attribute of a display block to a new place and stores the shift,
        ' in block units, in the related geometry info so later rebuilds keep the offset; nothing
        ' is stored unless the jig succeeds and the transaction commits.
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim acDoc_AcadEventsActive As Boolean
        Dim acDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim acBlkTblRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
        Try
            ' The old value is kept so the Finally block can put back whatever state was active
            ' before, rather than forcing it to True.
            acDoc_AcadEventsActive = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            'Lock Doc
            acDocLock = acDoc.LockDocument()
            acTrans = acDoc.Database.TransactionManager.StartTransaction

            Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            Try
                Dim acAtt As Autodesk.AutoCAD.DatabaseServices.AttributeReference
                Dim gisPoint As Double()

                gisPoint = New Double(2) {}
                ' gisPoint is a three-element buffer handed to the nested selection helper; the
                ' result is cast to AttributeReference, and a cancelled pick gives Nothing, which
                ' skips all work.
                acAtt = CType(TORTERIOAcadConn.TORTERIOAcTools.selectSingleNested_byGeomName(acTrans, acDoc, "Attribut wählen: ", GetType(Autodesk.AutoCAD.DatabaseServices.AttributeReference).ToString, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite, "", gisPoint), AttributeReference)
                If acAtt IsNot Nothing Then
                    Dim acBlk As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(acadConnDoc, acAtt.OwnerId, acTrans)
                    ' Point-theme display geometry takes this branch; annotation blocks take the
                    ' next one, and anything else only gets a message.
                    If acBlk IsNot Nothing AndAlso acBlk.IsDispGeom AndAlso acBlk.OOCThemeGeomType = OOCConfig.OOCConfigData.OOCThemeGeomType.tgtPoint Then
                        Dim acIB As BlockReference = CType(acTrans.GetObject(acAtt.OwnerId, OpenMode.ForRead), BlockReference)
                        ' For point display blocks the jig always moves the block's first
                        ' attribute, whichever attribute was picked, and only one X/Y offset pair
                        ' is stored.
                        Dim acAttID As ObjectId = acIB.AttributeCollection.Item(0)
                        Dim acAttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = CType(acTrans.GetObject(acAttID, OpenMode.ForWrite), AttributeReference)
                        Dim startPnt As Point3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(acAttRef)
                        Dim endPnt As Point3d = Point3d.Origin
                        ' If the jig is cancelled no Commit happens, so disposing the transaction
                        ' in Finally throws away any change the jig made.
                        If TORTERIOAcadConn.TORTERIOAcJig.moveEnt(acTrans, acDoc.Editor, acAttRef, "Neue Position: ", startPnt, endPnt) Then
                            Dim vectTo As Vector3d = TORTERIOAcadConn.TORTERIOAcTools.TORTERIOGetVectorTo(startPnt, endPnt)
                            ' Dividing by the X scale factor turns the world shift into
                            ' block-local units: a drag of 10 drawing units on a block scaled 2
                            ' stores 5; only X scale is used, so the two axes are assumed to share
                            ' one scale.
                            Dim insPointMoveVector As Vector3d = vectTo.DivideBy(CDbl(acIB.ScaleFactors.X))
                            ' The offset is written to the geometry info reached through
                            ' GisGeomHandle, not to the picked block, and it is added to any
                            ' earlier offset, so repeated moves add up.
                            Dim acBlk_Rel As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(acadConnDoc, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(acDoc.Database, acBlk.GisGeomHandle), acTrans)
                            With acBlk_Rel
                                .AttMoveX += insPointMoveVector.X
                                .AttMoveY += insPointMoveVector.Y
                            End With
                            acBlk_Rel.setOOCGeomInfo_OOCInfoAll(acTrans)
                            acTrans.Commit()
                        End If
                    ElseIf acBlk IsNot Nothing AndAlso acBlk.IsDispAnno Then
                        Dim acAnno_Rel As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(acadConnDoc, TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(acDoc.Database, acBlk.GisAnnoHandle), acTrans)
                        Dim acIB As BlockReference = CType(acTrans.GetObject(acAtt.OwnerId, OpenMode.ForRead), BlockReference)
                        ' The nested selection may return the attribute opened for read, and the
                        ' jig must change it, so it is upgraded first.
                        If Not acAtt.IsWriteEnabled Then
                            acAtt.UpgradeOpen()
                        End If
                        Dim startPnt As Point3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(acAtt)
                        Dim endPnt As Point3d = Point3d.Origin
                        If TORTERIOAcadConn.TORTERIOAcJig.moveEnt(acTrans, acDoc.Editor, acAtt, "Neue Position: ", startPnt, endPnt) Then
                            Dim vectTo As Vector3d = TORTERIOAcadConn.TORTERIOAcTools.TORTERIOGetVectorTo(startPnt, endPnt)
                            Dim insPointMoveVector As Vector3d = vectTo.DivideBy(CDbl(acIB.ScaleFactors.X))
                            ' Finds the picked attribute's place in the block's
                            ' AttributeCollection; this index picks which of the three stored
                            ' offset pairs grows, e.g. the third attribute gives index 2 and
                            ' updates AttMoveX2/AttMoveY2.
                            Dim attIndex As Integer = 0
                            For Each acObjID As ObjectId In acIB.AttributeCollection
                                If acAtt.ObjectId = acObjID Then Exit For
                                attIndex += 1
                            Next
                            Dim bOK As Boolean = True
                            Select Case attIndex
                                Case 0
                                    With acAnno_Rel
                                        .AttMoveX0 += insPointMoveVector.X
                                        .AttMoveY0 += insPointMoveVector.Y
                                    End With
                                Case 1
                                    With acAnno_Rel
                                        .AttMoveX1 += insPointMoveVector.X
                                        .AttMoveY1 += insPointMoveVector.Y
                                    End With
                                Case 2
                                    With acAnno_Rel
                                        .AttMoveX2 += insPointMoveVector.X
                                        .AttMoveY2 += insPointMoveVector.Y
                                    End With
                                ' Indexes above 2 have no storage slot, so bOK blocks the commit
                                ' and the jig's move is rolled back when the transaction is
                                ' disposed.
                                Case Else
                                    bOK = False
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Attribut-Schieben für diesen Block/dieses Attribut (AttIndex=" & attIndex.ToString & ", max=2) nicht unterstützt, bitte diese DWG mit diesem Hinweis an hotline@support.example senden.")
                            End Select
                            If bOK Then
                                acAnno_Rel.setOOCGeomInfo_OOCInfoAll(acTrans)
                                acTrans.Commit()
                            End If
                        End If
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Selektiertes Element ist kein OoC-Darstellungselement oder Thema ist kein Punktthema")
                    End If
                End If
            Catch ey As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Selektierten eines OoC-DispRep-Blocks", ey)
            Finally
                ' Disposing here and setting the variable to Nothing keeps the outer Finally from
                ' disposing the same transaction twice.
                If acTrans IsNot Nothing Then
                    acTrans.Dispose()
                    acTrans = Nothing
                End If
            End Try

        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Selektierten eines OoC-DispRep-Blocks", ex)
        Finally
            If acTrans IsNot Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

            ' Runs last, after the transaction and document lock are released, so the flag is
            ' restored on every path.
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDoc_AcadEventsActive
        End Try
    End Sub

    ''' <summary>
    ''' Passes the theme and object IDs held in the shared fields OOCGeom_Highlight_OOCThemeID and
    ''' OOCGeom_Highlight_OOCObjectID to the active kernel connection, so those fields must be set
    ''' before this command runs.
    ''' </summary>
    Shared Sub OOCGeom_Highlight()
        Try
            Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            acadConnDoc.OOCGeom_Highlight(OOCGeom_Highlight_OOCThemeID, OOCGeom_Highlight_OOCObjectID)
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Highlight der OOC-Basiselemente", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the theme in OOCGeom_Dissolve_ThemeID to the active kernel connection for boundary
    ''' dissolving; the field is read as it stands and not reset here.
    ''' </summary>
    Shared Sub OOCGeom_Dissolve()
        Try
            Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            acadConnDoc.OOCGeom_Dissolve(OOCGeom_Dissolve_ThemeID)
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Grenzen-Auflösen der OOC-Basiselemente", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recalculates report sum-line blocks picked by the user: each block's OOCOBJIDS attribute
    ''' lists objects whose area balances are summed, and the total, scaled and formatted from user
    ''' settings, is written into its SUMME attribute.
    ''' </summary>
    Shared Sub OOCAreaReport_Update()
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim acDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim acDoc_AcadEventsActive As Boolean
        Try
            acDoc_AcadEventsActive = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim OOCConfigData As OOCConfig.OOCConfigData = OOCAcad.OOC_UiMain.OOCConfigData

            'Lock Doc
            acDocLock = acDoc.LockDocument()
            acTrans = acDoc.Database.TransactionManager.StartTransaction

            ' Every selected entity is checked below, so the selection itself does not need to be
            ' limited to blocks.
            Dim acSelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(acDoc.Editor, "*", False, True, "Flächenbilanzblock(-blöcke) selektieren: ")
            If acSelSet IsNot Nothing AndAlso acSelSet.GetObjectIds.Length > 0 Then
                For Each selItem As Autodesk.AutoCAD.EditorInput.SelectedObject In acSelSet
                    Dim acEnt As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans.GetObject(selItem.ObjectId, OpenMode.ForRead)
                    ' Comparing type names accepts only objects whose exact runtime type is
                    ' BlockReference; a subclass of it would be skipped.
                    If CType(acEnt, Object).GetType.ToString = GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).ToString Then
                        Dim acBR As Autodesk.AutoCAD.DatabaseServices.BlockReference = acEnt
                        Dim acBRName As String = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(acTrans, acBR, True)

                        ' The block name is matched without regard to case against the
                        ' OOCReportSumLine prefix, so names like OOCREPORTSUMLINE_A also qualify.
                        If acBRName.ToUpper Like "OOCReportSumLine*".ToUpper Then
                            Dim areaBalanceFlaeche_TOTAL As Double = 0.0
                            Dim acAttCol As AttributeCollection = acBR.AttributeCollection
                            Dim strOOCObjIDs As String = ""
                            Dim strOOCObjFilter As String = ""
                            For Each attID As ObjectId In acAttCol
                                Dim acAtt As AttributeReference = acTrans.GetObject(attID, OpenMode.ForRead)
                                If acAtt.Tag.ToUpper = "OOCOBJIDS" Then
                                    strOOCObjIDs = CType(acAtt, Autodesk.AutoCAD.DatabaseServices.DBText).TextString.Trim
                                ElseIf acAtt.Tag.ToUpper = "OOCOBJFILTER" Then
                                    strOOCObjFilter = CType(acAtt, Autodesk.AutoCAD.DatabaseServices.DBText).TextString.Trim
                                End If
                                ' The scan stops as soon as both the ID list and the shared filter
                                ' have been found.
                                If strOOCObjIDs.Length > 0 AndAlso strOOCObjFilter.Length > 0 Then Exit For
                            Next
                            If strOOCObjIDs.Length > 0 Then
                                areaBalanceFlaeche_TOTAL = 0.0
                                ' OOCOBJIDS holds entries split on ';', each an object ID
                                ' optionally followed by its own filter, such as 12(A>0);15; every
                                ' entry adds one area-balance result to the total.
                                For Each oocObjID_Filtr As String In strOOCObjIDs.Split(";"c)
                                    Dim oocObjID As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(oocObjID_Filtr, 0, "(").Trim
                                    ' The filter text is what follows the ID in the trimmed entry;
                                    ' with no shared filter it is used alone.
                                    Dim filtrStr As String = Mid(oocObjID_Filtr.TrimStart, oocObjID.Length + 1).Trim
                                    If strOOCObjFilter.Length > 0 Then
                                        filtrStr = "(" & filtrStr & ") && (" & strOOCObjFilter & ")"
                                    End If
                                    ' An entry with no own filter gives "() && (F)"; Mid from
                                    ' position 6 keeps " (F)", and Trim leaves "(F)", so only the
                                    ' shared filter applies.
                                    If filtrStr.StartsWith("() && ") Then
                                        filtrStr = Mid(filtrStr, 6).Trim
                                    End If

                                    ' Val turns IDs that are not numeric into 0, so such entries,
                                    ' and IDs not found in OOCObjectColl, add nothing to the
                                    ' total.
                                    If CInt(Val(oocObjID)) > 0 Then
                                        If OOCConfigData.OOCObjectColl.Contains(oocObjID) Then
                                            Dim oocObj As OOCConfig.OOCConfigData.OOCObject = OOCConfigData.OOCObjectColl(oocObjID)
                                            areaBalanceFlaeche_TOTAL += acadConnDoc.OOCKernel.GetAreaBalance(New OOCKernel.OOCKernelMessage, _
                                                                                                    oocObj.OOCTheme.ID, _
                                                                                                    oocObj.ID, _
                                                                                                    filtrStr)
                                        End If
                                    End If
                                Next
                            End If

                            ' The attribute collection is read again, this time for write, to find
                            ' the SUMME attribute; it is updated even when no IDs were found, and
                            ' then shows 0.
                            For Each attID As ObjectId In acAttCol
                                Dim acAtt As AttributeReference = acTrans.GetObject(attID, OpenMode.ForWrite)
                                If acAtt.Tag.ToUpper = "SUMME" Then
                                    ' Builds the number format from the decimal-places setting: 2
                                    ' places gives "#0.00", 0 gives "#0", with no thousands
                                    ' grouping.
                                    Dim decPla As String = "#0"
                                    If My.Settings.AreaBal_DecPlaces > 0 Then
                                        decPla &= "." & Space(My.Settings.AreaBal_DecPlaces).Replace(" "c, "0"c)
                                    End If
                                    ' Whichever decimal sign the current culture gives is first
                                    ' made a point and then replaced by AreaBal_DecChar; e.g.
                                    ' total 1234.567, factor 1, 2 places and ',' as DecChar gives
                                    ' "1234,57".
                                    Dim strNewAreaBalance As String = Format(areaBalanceFlaeche_TOTAL * My.Settings.AreaBal_Factor, decPla).Replace(","c, "."c).Replace(".", My.Settings.AreaBal_DecChar)
                                    CType(acAtt, Autodesk.AutoCAD.DatabaseServices.DBText).TextString = My.Settings.AreaBal_Prefix & strNewAreaBalance & My.Settings.AreaBal_Suffix
                                    Exit For
                                End If
                            Next

                        End If
                    End If
                Next
            End If

            ' All selected blocks are updated inside one transaction, so an exception in any block
            ' discards the changes to all of them.
            acTrans.Commit()
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Löschen von Elementen auf Hilfslayer", ex)
        Finally
            If acTrans IsNot Nothing Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If acDocLock IsNot Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If

            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDoc_AcadEventsActive
        End Try
    End Sub

    ''' <summary>
    ''' Runs the island and overlap checks only for a theme ID above -1, then sets the field back to
    ''' -1 so a later call does nothing until a new theme is set.
    ''' </summary>
    Shared Sub OOCFindIslands()
        Try
            If OOCGeom_FindIslands_ThemeID > -1 Then
                Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
                ' A False return from either check is reported as a finding; both checks run even
                ' when the first one reports something.
                If Not acadConnDoc.OOCFindIslands(OOCGeom_FindIslands_ThemeID) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topologie-Löcher gefunden")
                End If
                If Not acadConnDoc.OOCFindDoublePolys(OOCGeom_FindIslands_ThemeID) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Topologie-Überlagerungsflächen gefunden")
                End If
                OOCGeom_FindIslands_ThemeID = -1
            End If
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Insel/Löcher-Analyse", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the last dropped object and its drop coordinates, held in shared fields, to the
    ''' kernel connection, then sets the coordinates to -1; if the kernel call throws, the reset is
    ''' skipped and the old coordinates stay.
    ''' </summary>
    Shared Sub OOCDropTarget()
        Try
            Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            acadConnDoc.OOCObjectDropped(OOCLastDropped_OOCObject, OOCLastDroppedX, OOCLastDroppedY)
            OOCLastDroppedX = -1
            OOCLastDroppedY = -1
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Drop von OOCObject", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a window and for object IDs to leave out, then creates kernel annotations for every
    ''' theme's geometry inside the window that has none, adding them all in one batch call and
    ''' reporting how many were created.
    ''' </summary>
    Shared Sub CreateAnnoByWindow()
        Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim acDoc_AcadEventsActive As Boolean
        Try
            acDoc_AcadEventsActive = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim acadConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive

            Dim acPnt3dColl As Point3dCollection = Nothing
            ' getWindow fills acPnt3dColl with the two window corners; only they are used later,
            ' as elements 0 and 1.
            If TORTERIOAcadConn.TORTERIOAcTools.getWindow(acDoc.Editor, vbCrLf & "Fenster für Annotation-Erzeugen zeigen: ", vbCrLf & "Fenster für Annotation-Erzeugen zeigen, Punkt2: ", acPnt3dColl) Then
                Dim ommitCodeStr As String = ""
                Dim ommitCodeColl As New OOCKernel.TORTERIOArray
                ' Asks again and again for IDs to leave out until the user enters an empty string
                ' or cancels.
                While True
                    Dim acPoStrRes As PromptResult = acDoc.Editor.GetString(vbCrLf & "OOCObjectID des Elementtyps, die nicht mitgerechnet werden sollen: ")
                    If acPoStrRes.Status = PromptStatus.OK AndAlso acPoStrRes.StringResult.Length > 0 Then
                        ' Wrapping both sides in ';' makes the duplicate check match whole IDs
                        ' only: after "5" and "15", entering "5" again is skipped, while "1" would
                        ' still be added.
                        If (";" & ommitCodeStr & ";").IndexOf(";" & acPoStrRes.StringResult.Trim & ";") < 0 Then ommitCodeStr &= ";" & acPoStrRes.StringResult.Trim
                    Else : Exit While
                    End If
                End While
                If ommitCodeStr.Length > 0 Then
                    ' Commas are treated like ';', so one answer of "5,6" gives two IDs; runs of
                    ' ';' are then merged and the leading and trailing ';' removed before
                    ' splitting.
                    ommitCodeStr = ommitCodeStr.Replace(",", ";")
                    While ommitCodeStr.IndexOf(";;") >= 0
                        ommitCodeStr = Replace(ommitCodeStr, ";;", ";")
                    End While
                    If ommitCodeStr.StartsWith(";") Then ommitCodeStr = Mid(ommitCodeStr, 2)
                    If ommitCodeStr.EndsWith(";") Then ommitCodeStr = Left(ommitCodeStr, ommitCodeStr.Length - 1)
                    For Each strOOCObjID As String In ommitCodeStr.Split(";"c)
                        ' Each excluded ID becomes its own collection with one OOCObjectID
                        ' attribute keyed by the attribute's Key, and these collections are passed
                        ' to the kernel as the skip list.
                        Dim attColl As New Collection
                        Dim oocObjAtt As New OOCKernel.TORTERIOAttribute("OOCObjectID", strOOCObjID.Trim)
                        attColl.Add(oocObjAtt, oocObjAtt.Key)
                        ommitCodeColl.Add(attColl)
                    Next
                End If

                ' These three arrays grow together, one item each per created annotation, so item
                ' i in each describes the same annotation when the batch is added.
                Dim OOCThemeIDColl As New OOCKernel.TORTERIOArray
                Dim OOCObjectIDColl As New OOCKernel.TORTERIOArray
                Dim OOCGeomColl As New OOCKernel.TORTERIOArray
                Dim acScaleColl As List(Of Double) = getActiveScales(acadConnDoc)

                Dim geomObjCnt As Integer = 0
                For Each acTheme As OOCConfig.OOCConfigData.OOCTheme In acadConnDoc.pOOCConfigData.OOCThemeColl
                    ' Visibility is set for the active scales before the query, so the kernel
                    ' search for each theme runs with the current scale settings.
                    setKernelAnnotationVisibleStatus(acadConnDoc, acTheme, acScaleColl)

                    Dim acAnno_GeomObjColl As OOCKernel.TORTERIOArray = acadConnDoc.Kernel_GetMissingAnnotationsCoords(acTheme.ID, acPnt3dColl(0), acPnt3dColl(1), ommitCodeColl)
                    If acAnno_GeomObjColl IsNot Nothing AndAlso acAnno_GeomObjColl.Count > 0 Then
                        For Each acAnno_GeomObj As OOCKernel.OOCGeom.OOCGeomBaseXYZR In acAnno_GeomObjColl
                            Dim acAnno As Point3d = New Point3d(acAnno_GeomObj.X, acAnno_GeomObj.Y, acAnno_GeomObj.Z)
                            ' Only annotation objects the kernel accepts with an ID above zero are
                            ' collected; others are left out of the batch and not counted.
                            Dim OOC_OOCAnnoID As Long = acadConnDoc.OOCGeomToKernel_SingleAnnotationObj(acAnno, acAnno_GeomObj.Rotation, acTheme)
                            If OOC_OOCAnnoID > 0 Then
                                OOCThemeIDColl.Add(acTheme.ID)
                                OOCObjectIDColl.Add(OOC_OOCAnnoID)
                                Dim acGeomColl As New OOCKernel.TORTERIOArray
                                acGeomColl.AddP(acAnno_GeomObj)
                                OOCGeomColl.Add(acGeomColl)
                            End If
                        Next
                    End If
                Next
                ' The batch call is made only when at least one annotation was collected;
                ' otherwise the reported count stays 0.
                If OOCThemeIDColl.Count > 0 Then
                    geomObjCnt = acadConnDoc.Kernel_GeomAnnotationAdd(OOCThemeIDColl, OOCObjectIDColl, OOCGeomColl, False, Nothing, Nothing, Nothing)
                End If

                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(geomObjCnt.ToString & " Annotations erzeugt", True, False, True)
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("ungültige Fensterposition", True, False, True)
            End If
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Annotations", ex)
        Finally
            ' The event flag is restored and the command prompt sent again whether the command
            ' finished, was refused or failed.
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = acDoc_AcadEventsActive
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
        End Try
    End Sub

End Class 'OOCDocCommands

' Three commands for the OOC AutoCAD add-in live here: exporting selected map-sheet blocks as
' raster files and/or layouts, turning picked points, texts and blocks into OOC annotations, and
' re-sorting the draw order of OOC display entities in model space. Each command saves the shared
' AcadEventsActive flag and switches it off, then locks the active document and starts a
' transaction. The Finally block disposes any transaction still open, releases the lock and
' restores the saved flag, so early exits and exceptions leave the document unlocked. Database
' reads finish and the transaction is committed before the plotting, kernel or redraw work that
' follows.
Imports TORTERIO.OOC.OOCAcad

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Application
Partial Public Class OOCDocCommands

    Public Shared Sub OOCPlot()
        Dim OOCKernelConnDocAct As OOC.OOCAcad.OOCKernelConnDoc = OOC.OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
        Dim AcadDocAct As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim AcadEventsActSTATUS As Boolean
        Dim DocLock As DocumentLock = Nothing
        Dim TransAct As Transaction = Nothing

        Try
            ' The flag is read before it is cleared so the Finally block can restore the caller's
            ' state rather than force it back on.
            AcadEventsActSTATUS = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            DocLock = AcadDocAct.LockDocument
            TransAct = AcadDocAct.Database.TransactionManager.StartTransaction

            Dim MappenBlattInfoColl As New Microsoft.VisualBasic.Collection
            Dim BlockIDColl As New ObjectIdCollection
            Dim BlockIDCollWithoutFrozenLayer As New ObjectIdCollection

            ' Exit Sub inside the Try still runs the Finally block, so the lock and the events
            ' flag are released even when preset preparation fails.
            If Not TORTERIO.OOC.OOCPlot.PrintPrepare(AcadDocAct) Then
                MessageAdd2("Fehler bei Setzen der Voreinstellungen", Nothing, MsgTypes.All, False, Nothing)
                Exit Sub
            End If

            Dim RasterBlockName As String = ""
            Dim RasterBlockLayer As String = ""
            Call TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            ' Focus is set on the editor first so the prompt receives the user's pick directly.
            Dim selSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDoc.Editor, "*", True, True, "Mappenblatt-Block/Blöcke wählen: ")
            If Not selSet Is Nothing AndAlso selSet.GetObjectIds.Length > 0 Then
                For Each SSObj As SelectedObject In selSet
                    Dim dbObj As DBObject = TransAct.GetObject(SSObj.ObjectId, OpenMode.ForRead)
                    ' Equals on the runtime type matches only exact BlockReference objects, so
                    ' derived types such as tables or multi-inserts are ignored.
                    If dbObj.GetType.Equals(GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference)) Then
                        ' Only the first selected block supplies the name and layer, which later
                        ' select every dynamic block of that name on that layer.
                        If RasterBlockName = "" Then
                            RasterBlockName = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TransAct, CType(dbObj, Autodesk.AutoCAD.DatabaseServices.BlockReference), True)
                            RasterBlockLayer = CType(dbObj, Autodesk.AutoCAD.DatabaseServices.BlockReference).Layer
                        End If
                        'Kernel-Preset
                        Dim MblInfo As TORTERIO.OOC.OOCPlot.OOCMblPlotInfo = TORTERIO.OOC.OOCPlot.OOCMblPlotInfo.getMblInfo(TransAct, CType(dbObj, BlockReference))
                        ' getMblInfo may return Nothing for a block that carries no sheet data;
                        ' such blocks still contribute their layer below.
                        If Not MblInfo Is Nothing Then MappenBlattInfoColl.Add(MblInfo)
                        'Layer, die nicht geplottet sind
                        If Not BlockIDColl.Contains(CType(dbObj, Entity).LayerId) Then
                            BlockIDCollWithoutFrozenLayer.Add(CType(dbObj, Entity).LayerId)
                        End If
                    End If
                Next
            End If
            'dynamische Mappenblattrahmen suchen und Preset auslesen
            Dim MappenBlattInfoColl2 As New Microsoft.VisualBasic.Collection
            ' MappenBlattInfoColl2 holds every matching sheet frame in the drawing, not just the
            ' picked ones, and is passed to createLayout alongside each selected sheet.
            If Not RasterBlockName Is Nothing AndAlso RasterBlockName.Length > 0 Then
                Dim DynBlkIDColl As ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, TransAct, RasterBlockName, RasterBlockLayer, True, False, "")
                If Not DynBlkIDColl Is Nothing AndAlso selSet.GetObjectIds.Length > 0 Then
                    For Each blkID As ObjectId In DynBlkIDColl
                        ' Ids returned by the search can point to erased objects, so only live ids
                        ' are opened.
                        If blkID.IsValid AndAlso Not blkID.IsErased Then
                            Dim blkRef As BlockReference = TransAct.GetObject(blkID, OpenMode.ForRead)
                            Dim MblInfo As TORTERIO.OOC.OOCPlot.OOCMblPlotInfo = TORTERIO.OOC.OOCPlot.OOCMblPlotInfo.getMblInfo(TransAct, blkRef)
                            If Not MblInfo Is Nothing Then MappenBlattInfoColl2.Add(MblInfo)
                        End If
                    Next
                End If
            End If
            'Layer
            Dim LayerTable As LayerTable = TransAct.GetObject(AcadDocAct.Database.LayerTableId, OpenMode.ForRead)
            For Each LayerTableID As ObjectId In LayerTable
                Dim LayerTableRec As LayerTableRecord = TransAct.GetObject(LayerTableID, OpenMode.ForRead)
                ' Layers that are visible (neither frozen nor off) but marked non-plottable are
                ' added to the same collection as the block layers before it goes to getImage.
                If Not LayerTableRec.IsFrozen AndAlso Not LayerTableRec.IsOff AndAlso Not LayerTableRec.IsPlottable Then
                    BlockIDCollWithoutFrozenLayer.Add(LayerTableRec.ObjectId)
                End If
            Next
            ' All reads are finished, so the transaction is committed here before any files or
            ' layouts are produced. Setting it to Nothing stops the Finally block from disposing
            ' it a second time.
            If Not TransAct Is Nothing Then
                TransAct.Commit()
                TransAct.Dispose()
                TransAct = Nothing
            End If
            'Raster Layoutvorbereitung und Erzeugung
            If Not MappenBlattInfoColl Is Nothing AndAlso MappenBlattInfoColl.Count > 0 Then
                Dim MdlSpcObjID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(AcadDoc.Database)
                Dim CntRasterOut As Integer = 0
                Dim cntLayoutOut As Integer = 0
                Dim RaisOOCInitialized As Boolean = False
                For Each MblPlotInfo As TORTERIO.OOC.OOCPlot.OOCMblPlotInfo In MappenBlattInfoColl

                    ' A sheet can be flagged for raster output, layout creation or both; the two
                    ' checks are independent.
                    If MblPlotInfo.isForRasterOut Then
                        'Raster
                        Dim AbsDir As String = System.IO.Path.GetDirectoryName(AcadDocAct.Name)
                        ' The configured directory may contain the token <DwgDir>, replaced
                        ' case-insensitively by the drawing's folder, and the directory is created
                        ' if missing.
                        AbsDir = Replace(My.Settings.OOCMBPlot_TiffOutDir, "<DwgDir>", AbsDir, , , CompareMethod.Text)
                        If Not My.Computer.FileSystem.DirectoryExists(AbsDir) Then
                            My.Computer.FileSystem.CreateDirectory(AbsDir)
                        End If

                        ' "D:\p\map.dwg" gives "map.dwg".
                        Dim FileName As String = System.IO.Path.GetFileName(AcadDocAct.Name)
                        ' The last four characters are dropped to strip the extension, then the
                        ' sheet number is appended: "map.dwg" with MblNr 12 becomes "map_12".
                        FileName = Left(FileName, FileName.Length - 4) & "_" & MblPlotInfo.MblNr

                        Dim FileNameTiff As String = My.Computer.FileSystem.CombinePath(AbsDir, FileName)

                        ' Setting value 1 sends the sheet through the plot engine via PrintFile;
                        ' any other value renders the extent as a preview image and saves it as a
                        ' TIFF.
                        If My.Settings.OOCMBPlot_TiffOutVersion = 1 Then
                            If TORTERIO.OOC.OOCPlot.PrintFile(AcadDocAct, FileNameTiff, MblPlotInfo) Then
                                CntRasterOut += 1
                            End If
                        Else

                            ' The sheet's extent minimum and maximum become the lower-left and
                            ' upper-right corners of the rendered window.
                            Dim ptLL As New Autodesk.AutoCAD.Geometry.Point3d(MblPlotInfo.ExtMin)
                            Dim ptUR As New Autodesk.AutoCAD.Geometry.Point3d(MblPlotInfo.ExtMax)
                            ' 5000 by 5000 pixels is the fallback if the page format name cannot
                            ' be parsed below.
                            Dim size As New System.Drawing.Size(5000, 5000)


                            Try
                                ' The size is read from the page format name:
                                ' "OOCTIFFOUT_2000x1500PX" is upper-cased, the prefix and "PX" are
                                ' removed, and "2000X1500" splits into 2000 and 1500. Any parse or
                                ' index failure is swallowed and the fallback size stays.
                                Dim szStr() As String = MblPlotInfo.PageFormatName.ToUpper.Replace("OOCTIFFOUT_", "").Replace("PX", "").Split("X"c)
                                size = New System.Drawing.Size(CType(szStr(0), Integer), CType(szStr(1), Integer))
                            Catch ex As Exception
                            End Try

                            Dim TORTERIOBlockImg As System.Drawing.Image = TORTERIOAcadConn.TORTERIOAcBlockPreview.getImage(AcadDoc, MdlSpcObjID, ptLL, ptUR, size, False, CType(BlockIDCollWithoutFrozenLayer, ObjectIdCollection))

                            If Not TORTERIOBlockImg Is Nothing Then
                                ' FileNameTiff has no extension yet; ".tif" is added only for the
                                ' image, while createTfwFile gets the bare name plus the actual
                                ' pixel size.
                                Dim TIFSaveFile As String = FileNameTiff & ".tif"

                                TORTERIOBlockImg.Save(TIFSaveFile, System.Drawing.Imaging.ImageFormat.Tiff)
                                TORTERIO.OOC.OOCPlot.createTfwFile(MblPlotInfo, TORTERIOBlockImg.Width, TORTERIOBlockImg.Height, FileNameTiff)
                                ' The image is disposed right after saving so each sheet's bitmap
                                ' is released before the next one is rendered.
                                TORTERIOBlockImg.Dispose()
                                CntRasterOut += 1
                            End If
                        End If

                    End If

                    If MblPlotInfo.isForLayoutCreate Then
                        'Layout anlegen
                        If TORTERIO.OOC.OOCPlot.createLayout(OOCKernelConnDocAct, AcadDocAct, MblPlotInfo, MappenBlattInfoColl2, False, True, RaisOOCInitialized) Then
                            'Layouts
                            cntLayoutOut += 1
                        End If
                    End If
                    ' The running total of files and layouts is echoed after every sheet so
                    ' progress shows on the command line.
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Dateien/Layouts erzeugt: " & (cntLayoutOut + CntRasterOut).ToString & vbCrLf, True, False, True)
                Next
                'Init Raister/OOC Settings nach Raster/Layout Erzeugung
                If RaisOOCInitialized Then
                    ' The regeneration is sent as a command string only when createLayout reported
                    ' that settings were initialized.
                    Call TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("RegenAll" & vbCr)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "RasterFiles:  " & CntRasterOut.ToString & " / " & "Layouts: " & cntLayoutOut.ToString & " erzeugt", True, False, True)
            Else
                MessageAdd2("keine ausreichenden Mappenblattinformationen", Nothing, MsgTypes.All, False, Nothing)
            End If

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellung Plotdatei", ex, MsgTypes.All, False, Nothing)
        Finally
            ' This disposes a transaction left open by an exception or an early exit; after the
            ' normal commit it is already Nothing.
            If Not TransAct Is Nothing Then
                TransAct.Dispose()
                TransAct = Nothing
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActSTATUS
        End Try


    End Sub

    ''' <summary>
    ''' Encoders are scanned in order and the first whose MIME type matches case-insensitively is
    ''' returned; Nothing comes back when none matches.
    ''' </summary>
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As System.Drawing.Imaging.ImageCodecInfo
        Dim j As Integer
        Dim encoders As System.Drawing.Imaging.ImageCodecInfo()
        encoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        Dim myImageCodec As System.Drawing.Imaging.ImageCodecInfo = Nothing
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType.ToUpper = mimeType.ToUpper Then
                myImageCodec = encoders(j)
                Exit For
            End If
        Next
        Return myImageCodec
    End Function


    ''' <summary>
    ''' Erzeuge Annotations an Geometrieposition (Bloecke, Punkt, Text, MText,Symbols)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub OOCCreateAnnoFromGeoms()
        Dim AcadDocAct As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim OOCKernelConnDocAct As OOC.OOCAcad.OOCKernelConnDoc = OOC.OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive

        Dim AcadEventsActSTATUS As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
        Dim DocLock As DocumentLock = Nothing
        Dim TransAct As Transaction = Nothing

        Try

            ' The selection is taken before any lock or transaction, so an empty pick ends with
            ' only a message.
            Dim selSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(AcadDocAct.Editor, "*", True, True, vbCr & "Punktelemente fuer Annotationbeschriftung waehlen (Punkte, Bloecke, Texte, MTexte): ")
            If selSet Is Nothing OrElse selSet.GetObjectIds.Length <= 0 Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Objekte ausgewählt", True, False, True)
            Else
                Dim myOOCThemeRes As PromptResult = AcadDocAct.Editor.GetString("ThemeID für die Annotationvergabe")
                ' Val reads a leading number, so "12abc" yields 12, while text without one yields
                ' 0 and is rejected together with cancelled prompts.
                If myOOCThemeRes Is Nothing OrElse myOOCThemeRes.Status <> PromptStatus.OK OrElse CInt(Val(myOOCThemeRes.StringResult)) <= 0 Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Kein (gültiges) Thema ausgewählt", True, False, True)
                Else

                    Dim iOOCTheme As Integer = CInt(Val(myOOCThemeRes.StringResult))
                    Dim myOOCTheme As OOCConfig.OOCConfigData.OOCTheme
                    ' Themes are keyed by the integer's string form, so an input of " 7" looks up
                    ' "7".
                    If Not OOCKernelConnDocAct.pOOCConfigData.OOCThemeColl Is Nothing AndAlso OOCKernelConnDocAct.pOOCConfigData.OOCThemeColl.Contains(iOOCTheme.ToString) Then
                        myOOCTheme = CType(OOCKernelConnDocAct.pOOCConfigData.OOCThemeColl(iOOCTheme.ToString), OOCConfig.OOCConfigData.OOCTheme)

                        ' Events are switched off and the document locked only once a valid theme
                        ' is found. The value captured at declaration means the Finally block
                        ' restores an unchanged flag on the other paths.
                        AcadEventsActSTATUS = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
                        OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
                        DocLock = AcadDocAct.LockDocument
                        TransAct = AcadDocAct.Database.TransactionManager.StartTransaction
                        Dim ptColl As New Point3dCollection
                        For Each entID As ObjectId In selSet.GetObjectIds
                            Dim insPT As New Point3d
                            Dim IsHasInsPT As Boolean = False

                            ' Objects are opened for write because each accepted entity is erased
                            ' after its position is taken.
                            Dim DBObj As DBObject = TransAct.GetObject(entID, OpenMode.ForWrite)
                            ' Matching by type name takes only the four exact types; other
                            ' entities in the selection are left untouched.
                            Select Case DBObj.GetType.ToString
                                Case GetType(DBPoint).ToString
                                    ' Entities already linked to OOC geometry are skipped and
                                    ' kept; only plain drawing objects are converted and erased.
                                    If Not checkIfEntIsOOCDefined(TransAct, OOCKernelConnDocAct, DBObj) Then
                                        ptColl.Add(CType(DBObj, DBPoint).Position)
                                        DBObj.Erase()
                                    End If
                                Case GetType(DBText).ToString
                                    If Not checkIfEntIsOOCDefined(TransAct, OOCKernelConnDocAct, DBObj) Then
                                        ' For single-line text the position comes from
                                        ' getTextPositionPoint, while MText uses its Location and
                                        ' blocks their insertion point.
                                        ptColl.Add(TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(CType(DBObj, DBText)))
                                        DBObj.Erase()
                                    End If
                                Case GetType(MText).ToString
                                    If Not checkIfEntIsOOCDefined(TransAct, OOCKernelConnDocAct, DBObj) Then
                                        ptColl.Add(CType(DBObj, MText).Location)
                                        DBObj.Erase()
                                    End If
                                Case GetType(BlockReference).ToString
                                    If Not checkIfEntIsOOCDefined(TransAct, OOCKernelConnDocAct, DBObj) Then
                                        ptColl.Add(CType(DBObj, BlockReference).Position)
                                        DBObj.Erase()
                                    End If
                            End Select
                        Next
                        'Transaction beenden
                        TransAct.Commit()
                        TransAct.Dispose()
                        TransAct = Nothing
                        DocLock.Dispose()
                        DocLock = Nothing
                        OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActSTATUS

                        Dim CntAnnos As Integer = 0
                        If ptColl.Count > 0 Then
                            ' The kernel receives all collected points at once for the chosen
                            ' theme, and its return value is reported as the number of
                            ' annotations.
                            CntAnnos = OOCKernelConnDocAct.OOCGeomToKernel_MultipleAnnotationsObjNEW(ptColl, myOOCTheme)
                        End If
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(CntAnnos.ToString & " Annotations uebernommen", True, False, True)
                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "Kein gültiges Thema ausgewählt", True, False, True)
                    End If
                End If
            End If
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellen der Annotations", ex, MsgTypes.All, False, Nothing)
        Finally
            If Not TransAct Is Nothing Then
                TransAct.Dispose()
                TransAct = Nothing
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActSTATUS
            ' The command prompt is restored on every path, including the early messages and
            ' errors.
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when getOOCGeomInfo finds OOC data for the entity. If that lookup throws, the
    ''' error is logged and False is returned, so the caller treats the entity as plain geometry.
    ''' </summary>
    Private Shared Function checkIfEntIsOOCDefined(ByRef TrAct As Transaction, ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef DBObj As DBObject) As Boolean
        checkIfEntIsOOCDefined = False
        Try
            Dim pGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, DBObj.ObjectId, TrAct)
            Return Not pGeomInfo Is Nothing
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellen der Annotations", ex, MsgTypes.All, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Die Darstellungsreihenfolge der ISHXOOC_DispRep Yhemen-Geometrieelemente
    '''  wird richtig gestellt
    ''' </summary>
    ''' <remarks>Kein Vergleich der richtigen Themendarstellung</remarks>
    Public Shared Sub DrawOrderRegen()
        ' The parameterless overload shows a message box when no display entities exist.
        DrawOrderRegen(True) 'MessageBox anzeigen
    End Sub
    Public Shared Sub DrawOrderRegen(ByVal ShowMsgBoxOnError As Boolean)
        Dim AcadDocAct As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim AcadEventsActSTATUS As Boolean
        Dim DocLock As DocumentLock = Nothing
        Dim TransAct As Transaction = Nothing
        Dim ModelBlkTblRec As BlockTableRecord = Nothing

        Dim OOCKernelConnDocAct As OOC.OOCAcad.OOCKernelConnDoc = OOC.OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
        Try

            AcadEventsActSTATUS = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            DocLock = AcadDocAct.LockDocument
            TransAct = AcadDocAct.Database.TransactionManager.StartTransaction
            ModelBlkTblRec = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TransAct, AcadDocAct.Database, OpenMode.ForWrite)

            ' Only entities carrying extended data under the application name ISHXOOC_DispRep are
            ' collected.
            Dim selSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByEEDAppName(AcadDocAct.Editor, "ISHXOOC_DispRep", False, "")
            If Not selSet Is Nothing AndAlso selSet.GetObjectIds.Length > 0 Then
                'Zuerst alle Darstellungselemente in Arraylist EntToSort
                Dim myOOCEntColl As New ArrayList
                For Each SSObj As SelectedObject In selSet
                    If SSObj.ObjectId.IsValid AndAlso Not SSObj.ObjectId.IsErased Then
                        Dim pGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(OOCKernelConnDocAct, SSObj.ObjectId, TransAct)
                        ' The final draw order is scaled by 10 to leave room for the hatch
                        ' adjustment: order 3 becomes 30, and a solid hatch of the same order
                        ' becomes 29.
                        Dim DrawSortID As Short = pGeomInfo.DispRepDrawOrderFinal * 10
                        'Hatch bei SolidHatch 1 niedriger (ansonsten von AcadDefPre in Theme verdeckt)
                        If pGeomInfo.AcadEnt.GetType.Equals(GetType(Autodesk.AutoCAD.DatabaseServices.Hatch)) AndAlso _
                            CType(pGeomInfo.AcadEnt, Autodesk.AutoCAD.DatabaseServices.Hatch).PatternName.ToUpper = "SOLID" Then

                            DrawSortID -= 1
                        End If
                        myOOCEntColl.Add(New EntToSort(DrawSortID, SSObj.ObjectId))
                        ' The geometry info is finalized right after its sort id is read; only the
                        ' sort id and object id are kept.
                        pGeomInfo.myFinalize()
                        pGeomInfo = Nothing
                    End If
                Next
                If myOOCEntColl.Count > 0 Then
                    'Sortieren
                    myOOCEntColl.Sort()
                    Dim DrawOrderTable As DrawOrderTable = TransAct.GetObject(ModelBlkTblRec.DrawOrderTableId, OpenMode.ForWrite)
                    If Not DrawOrderTable Is Nothing Then
                        Dim ids As New ObjectIdCollection
                        ' The walk starts at the last entry, and each run of equal sort ids is
                        ' gathered in ids until a smaller id appears.
                        Dim CurDrawOrderSort As Short = CType(myOOCEntColl.Item(myOOCEntColl.Count - 1), EntToSort).pSortID
                        For En As Integer = myOOCEntColl.Count - 1 To 0 Step -1
                            Dim AcadEnt As EntToSort = CType(myOOCEntColl.Item(En), EntToSort)
                            ' When a smaller id appears, the gathered run is moved to the bottom
                            ' and committed, then a fresh transaction reopens model space and the
                            ' draw order table for the next run. For a list of 10, 29, 30, 30 the
                            ' runs are {30,30}, {29} and {10}. Each is sent to the bottom after
                            ' the previous one, which leaves 10 lowest and 30 on top.
                            If AcadEnt.pSortID < CurDrawOrderSort Then
                                DrawOrderTable.MoveToBottom(ids)
                                DrawOrderTable = Nothing
                                TransAct.Commit()
                                TransAct.Dispose()
                                TransAct = Nothing
                                TransAct = AcadDocAct.Database.TransactionManager.StartTransaction
                                ModelBlkTblRec = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TransAct, AcadDocAct.Database, OpenMode.ForWrite)
                                DrawOrderTable = TransAct.GetObject(ModelBlkTblRec.DrawOrderTableId, OpenMode.ForWrite)
                                ids.Clear()
                                CurDrawOrderSort = AcadEnt.pSortID
                            End If
                            ids.Add(AcadEnt.pObjID)
                        Next
                        ' The last run is never followed by a smaller id, so it is moved here.
                        If ids.Count > 0 Then
                            DrawOrderTable.MoveToBottom(ids)
                        End If
                        DrawOrderTable = Nothing
                        ' This transaction is committed but not set to Nothing, so the Finally
                        ' block disposes it.
                        TransAct.Commit()
                    End If
                End If
            Else
                ' The flag chooses between a modal message box and a log entry that names the
                ' drawing file.
                If ShowMsgBoxOnError Then
                    MsgBox("Keine OOC-Darstellungselemente vorhanden")
                Else
                    MessageAdd2("Keine OOC-Darstellungselemente vorhanden" & vbCrLf & "Zeichnung '" & AcadDocAct.Database.Filename & "'", Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Darstellungsreihenfolge berechnen" & vbCrLf & _
                       "TIP: in AutoCAD den Befehl '_draworder' einmal starten, dann Funktion wiederholen", ex, MsgTypes.All, False, Nothing)
        Finally
            If Not TransAct Is Nothing Then
                TransAct.Dispose()
                TransAct = Nothing
            End If
            If Not DocLock Is Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActSTATUS
        End Try
    End Sub

End Class

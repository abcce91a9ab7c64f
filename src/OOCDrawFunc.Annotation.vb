' Draws GIS annotations into the AutoCAD model space within the caller's transaction, either as an
' inserted block per annotation or as a single-line DBText per annotation. Both functions walk a
' Collection of AnnoBase items and place each one at its GIS annotation position shifted by
' pMoveX/pMoveY, rotated by pAnnoRot. They apply the configured default properties and can add a
' leader line (Verweislinie) from the original to the shifted position. Each returns a Collection
' of OOCGeomInfo clones whose AcadEnt points at the created entities. Failures are caught per
' annotation and written to the message list, so one bad annotation does not stop the rest.
Imports Autodesk.AutoCAD.Interop
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports System.Data.SqlClient
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports Autodesk.AutoCAD.Ink.PenInput
Imports System.Data.OleDb
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIOFdoLink.TORTERIOGenTools.TORTERIOGeneral
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.TORTERIOGisConn
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports Autodesk.AutoCAD.Runtime
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIOFdoLink
Imports Autodesk.AutoCAD.DatabaseServices.Filters


Partial Public Class OOCDrawFunc

#Region "OOCDrawFunc_Annotation"

    ''' <summary>
    ''' For each AnnoBase this computes a scale and insert point and inserts the block through
    ''' OOCDrawObjectSingle_DynBlockInsert. It then fills attributes, optionally moves them, records
    ''' extents, optionally explodes the block, and adds a background block and a leader line. The
    ''' result is empty when BlockName is empty or every insert fails. A non-Nothing RetExtents
    ''' receives a min/max pair per inserted block, and IgnoreVerweislinie suppresses the leader
    ''' line.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AnnotationBlock(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                      ByRef TrAct As Transaction,
                                                      ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                                      ByRef AnnoBaseColl As Collection,
                                                      ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                                      ByRef DispRepInfo As OOCAcad.LstItemDispRep,
                                                      ByVal OOCSubObj As OOCConfigData.OOCObject,
                                                      Optional ByRef RetExtents As Point2dCollection = Nothing,
                                                      Optional ByVal IgnoreVerweislinie As Boolean = False) As Collection
        '------------------------------
        'Zeichnen von Elementen (Annotation-Blöcken) in AutoCAD 
        'AnnoBaseColl = Collection von "AnnoBase"-Objekten
        '------------------------------

        Dim RetCol As New Collection
        Dim MsgIDLast As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim DefaultTextHeight As Double = 2.5 'Höhe des Textes in Meter
        Try

            ' An empty BlockName skips every annotation and only logs a message in the Else branch
            ' below.
            If OOCDrawFuncPropsA.BlockName.Length > 0 Then

                Dim blModelSpace As BlockTableRecord
                ' Model space is fetched once and passed on to the insert, background block and
                ' leader line helpers.
                blModelSpace = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForRead)

                For Each AnnoBase As AnnoBase In AnnoBaseColl

                    ' GeomInfoNacht.AcadEnt is cast to BlockReference below. Any other entity type
                    ' throws in the inner Try, so DynBlockRef stays Nothing and this annotation is
                    ' skipped.
                    Dim Annotation As OOCGeomAnnotation = AnnoBase.pAnnotation
                    Dim GeomInfoNacht As OOCAcad.OOCGeomInfo = AnnoBase.pGeomInfo
                    Dim DynBlockRef As BlockReference = Nothing
                    Dim InsertPosX As Point3d
                    Try

                        Dim ScaleX As Double = 1.0
                        Dim BlockScale As Scale3d = Nothing
                        ' With a positive BlockScale the factor is DrawScale/1000 times the
                        ' existing X scale times BlockScale; for example, DrawScale 500, X scale 2
                        ' and BlockScale 1.5 give 0.5*2*1.5 = 1.5. Otherwise the existing X scale
                        ' is multiplied by the absolute BlockScale without any draw-scale factor.
                        ' Only the X factor is used, so the result is always uniform.
                        If OOCDrawFuncPropsA.BlockScale > 0.0 Then
                            ScaleX = (DispRepInfo.DrawScale / 1000.0) * DirectCast(GeomInfoNacht.AcadEnt, BlockReference).ScaleFactors.X
                            BlockScale = New Scale3d(ScaleX, ScaleX, ScaleX) * OOCDrawFuncPropsA.BlockScale
                        Else
                            ScaleX = DirectCast(GeomInfoNacht.AcadEnt, BlockReference).ScaleFactors.X
                            BlockScale = New Scale3d(ScaleX, ScaleX, ScaleX) * Math.Abs(OOCDrawFuncPropsA.BlockScale)
                        End If

                        ' The insert point is the GIS annotation position shifted in X and Y, and
                        ' Z is taken from pAnnoPosGIS. This shifted point is also the end of the
                        ' leader line, whose start is the unshifted position.
                        InsertPosX = AnnoBase.pAnnoPosGIS + New Vector3d(AnnoBase.pMoveX, AnnoBase.pMoveY, 0.0)

                        ' If this call throws, DynBlockRef remains Nothing and the If block below
                        ' skips all further work for this annotation.
                        DynBlockRef = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc,
                                                                         TrAct,
                                                                         AnnoBase.pKernelGeomObj,
                                                                         OOCDrawFuncPropsA,
                                                                         blModelSpace,
                                                                         InsertPosX,
                                                                         BlockScale,
                                                                         AnnoBase.pAnnoRot,
                                                                         DispRepInfo.DrawScale,
                                                                         Nothing)

                    Catch ex As Exception
                        ' The exception is logged and the loop continues with the next annotation.
                        TORTERIOMessaging.MessageAdd2("Fehler beim Einsetzen einer Annotation (Blockname: '" & OOCDrawFuncPropsA.BlockName & "')", ex, TORTERIOMessaging.MsgTypes.All)
                    End Try

                    If Not DynBlockRef Is Nothing Then

                        ' Default properties use the attributes of KernelGeomObj, the object
                        ' passed in by the caller, while the attribute fill below uses
                        ' AnnoBase.pKernelGeomObj.
                        OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc,
                                                                 TrAct,
                                                                 DynBlockRef,
                                                                 OOCDrawFuncPropsA,
                                                                 DispRepInfo,
                                                                 KernelGeomObj.Attributes,
                                                                 0)
                        If OOCDrawFuncPropsA.AttFill.Length > 0 Then
                            ' AndAlso binds tighter than OrElse. Attributes are therefore filled
                            ' when the block has at least one attribute, or whenever AttFill
                            ' contains HYPERLINK in any letter case, even for a block without
                            ' attributes.
                            If Not DynBlockRef.AttributeCollection Is Nothing AndAlso DynBlockRef.AttributeCollection.Count > 0 OrElse OOCDrawFuncPropsA.AttFill.ToUpper.Contains("HYPERLINK") Then
                                OOCDrawObjectSingle_AttFill(KernelConnDoc,
                                                            TrAct,
                                                            DynBlockRef,
                                                            DynBlockRef.AttributeCollection,
                                                            AnnoBase.pKernelGeomObj,
                                                            OOCDrawFuncPropsA,
                                                            OOCSubObj,
                                                            DispRepInfo.DrawScale,
                                                            Nothing)
                            End If
                        End If

                        '-------------------------
                        'HOTFIX 2510 ##########################################################################################
                        '-------------------------
                        If GeomInfoNacht.AttMoveAnnoExists = True Then
                            ' This runs after the attribute fill, so the already filled attributes
                            ' are the ones that get moved.
                            doAttMove(TrAct, DynBlockRef, GeomInfoNacht)
                        End If

                        '-------------------------
                        'Return Extents
                        '-------------------------
                        If Not RetExtents Is Nothing Then
                            Dim minp As New Point3d 'KorrPt
                            Dim maxp As New Point3d 'ExtPt
                            ' Extents are read from the block reference before any explode.
                            ' RetExtents grows by two points per inserted block and accumulates
                            ' across all annotations in AnnoBaseColl.
                            TORTERIOAcTools.getBlockRefExtents(TrAct, DynBlockRef, True, minp, maxp, False)
                            RetExtents.Add(New Point2d(minp.X, minp.Y))
                            RetExtents.Add(New Point2d(maxp.X, maxp.Y))
                        End If

                        Dim AcadEntCol As New DBObjectCollection
                        ' With EntExplode the block is replaced by its exploded entities, and each
                        ' of them gets its own geom info below. Otherwise the block reference
                        ' itself is the only entity.
                        If OOCDrawFuncPropsA.EntExplode Then
                            AcadEntCol = TORTERIOAcTools.BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, DynBlockRef)
                        Else
                            AcadEntCol.Add(DynBlockRef)
                        End If

                        If Not AcadEntCol Is Nothing AndAlso AcadEntCol.Count > 0 Then

                            Dim geomInfoX As OOCAcad.OOCGeomInfo = Nothing
                            For Each AcadEnt As DBObject In AcadEntCol
                                Dim IsModelSpaceX As Boolean = False

                                ' Each entity gets its own clone, so the returned items share no
                                ' geom info. GisAnnoHandle is the annotation's ExternalID in hex,
                                ' e.g. 255 becomes "FF". DrawOrderFinal+1 puts these entities one
                                ' step above the background block, which gets +0.
                                geomInfoX = AnnoBase.pGeomInfo.Clone
                                geomInfoX.AcadEnt = AcadEnt
                                geomInfoX.GisAnnoHandle = Hex(Annotation.ExternalID)
                                geomInfoX.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Annotation
                                geomInfoX.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal + 1

                                geomInfoX.setOOCGeomInfo_OOCInfoAll(TrAct)
                                RetCol.Add(geomInfoX)
                            Next

                            '----------------------------------------------------------
                            'Annotation-Verweislinie (Text)
                            '----------------------------------------------------------
                            Dim BackGroundBlockRef As BlockReference = Nothing
                            ' After the loop, geomInfoX holds the clone of the last entity in
                            ' AcadEntCol. The background block and the leader line both reuse it,
                            ' so with an exploded block they derive from the last exploded piece.
                            If OOCDrawFuncPropsA.BackGroundBlockName.Length > 0 Then
                                BackGroundBlockRef = OOCDrawObjectSingle_BackGroundBlock(KernelConnDoc,
                                                                                         TrAct,
                                                                                         blModelSpace,
                                                                                         DynBlockRef,
                                                                                         KernelGeomObj,
                                                                                         OOCDrawFuncPropsA,
                                                                                         DispRepInfo)
                                If Not BackGroundBlockRef Is Nothing Then

                                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc,
                                                                             TrAct,
                                                                             BackGroundBlockRef,
                                                                             OOCDrawFuncPropsA,
                                                                             DispRepInfo,
                                                                             KernelGeomObj.Attributes,
                                                                             0)
                                    ' The background entity starts from the annotation's geom info
                                    ' and only its entity, display type and draw order differ.
                                    Dim geomInfoBG As OOCAcad.OOCGeomInfo = geomInfoX.Clone
                                    geomInfoBG.AcadEnt = BackGroundBlockRef
                                    geomInfoBG.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Annotation
                                    geomInfoBG.DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal + 0
                                    RetCol.Add(geomInfoBG)
                                    If OOCDrawFuncPropsA.EntExplode = False Then
                                        ' The draw order is changed only for a non-exploded block,
                                        ' because with EntExplode the block reference is erased at
                                        ' the end of this iteration.
                                        TORTERIOAcTools.setObjectDrawOrder(KernelConnDoc.AcadDoc, DynBlockRef.ObjectId, False, True, True)
                                    End If
                                End If
                            End If

                            ' The leader line needs both AnnoLineDraw and IgnoreVerweislinie =
                            ' False. It runs from the original GIS position to the shifted insert
                            ' point, and its geom info items are appended after the annotation and
                            ' background entries.
                            If OOCDrawFuncPropsA.AnnoLineDraw Then
                                If IgnoreVerweislinie = False Then
                                    Dim Anno_SourcePt As Point3d = AnnoBase.pAnnoPosGIS
                                    Dim Anno_LinePt As Point3d = InsertPosX
                                    Dim VerweislinieColl As Collection = OOCDrawObjectSingle_AnnotationVerweislinie(KernelConnDoc,
                                                                                                                    TrAct,
                                                                                                                    blModelSpace,
                                                                                                                    geomInfoX,
                                                                                                                    KernelGeomObj,
                                                                                                                    Anno_SourcePt,
                                                                                                                    Anno_LinePt,
                                                                                                                    OOCDrawFuncPropsA,
                                                                                                                    DispRepInfo,
                                                                                                                    BackGroundBlockRef)
                                    If Not VerweislinieColl Is Nothing AndAlso VerweislinieColl.Count > 0 Then
                                        For Each geomInfoV As OOCAcad.OOCGeomInfo In VerweislinieColl
                                            RetCol.Add(geomInfoV)
                                        Next
                                    End If
                                End If
                            End If
                        End If

                        ' In the exploded case the temporary block reference is erased only here,
                        ' after the extents, the background block and the leader line have used
                        ' it. Erasing it earlier would break those calls; the exploded entities
                        ' remain in the drawing.
                        If Not DynBlockRef Is Nothing Then
                            If OOCDrawFuncPropsA.EntExplode Then
                                DynBlockRef.Erase()
                                DynBlockRef.Dispose()
                            End If
                        End If

                    End If

                Next

            Else
                ' The message names the configured OOCObject through its OOCBaseClass Name.
                TORTERIOMessaging.MessageAdd2("Blockname not found ('" & OOCDrawFuncPropsA.BlockName & "' / OOCObject: " & CType(OOCDrawFuncPropsA.OOCObjectDrawFunc.OOCObject, OOCConfigData.OOCBaseClass).Name & ")",
                                         Nothing,
                                         TORTERIOMessaging.MsgTypes.All)
            End If

        Catch ex As Exception
            ' An unexpected error ends the loop, and the items collected up to that point are
            ' still returned.
            TORTERIOMessaging.MessageAdd2("Fehler in Annotationblock setzen", ex, TORTERIOMessaging.MsgTypes.All)
        End Try

        Return RetCol

    End Function


    ''' <summary>
    ''' For each AnnoBase this creates one DBText with the configured style, height, alignment and
    ''' rotation, appends it to model space, and optionally adds a leader line. The text string is
    ''' always OOCDrawFuncPropsA.TextValue, so every annotation in the collection shows the same
    ''' text.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_AnnotationText(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                              ByRef TrAct As Transaction,
                                                              ByRef AnnoBaseColl As Collection,
                                                              ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase,
                                                              ByRef OOCDrawFuncPropsA As OOCConfigData.OOCObjectDrawFuncPropA,
                                                              ByRef DispRepInfo As OOCAcad.LstItemDispRep) As Collection
        '------------------------------
        'Zeichnen von Elementen (Annotation-Text) in AutoCAD 
        'AnnoBaseColl = Collection von "AnnoBase"-Objekten
        '------------------------------

        Dim RetCol As New Collection
        Dim MsgIDLast As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim DefaultTextHeight As Double = 2.5 'Höhe des Textes in Meter
        Dim DbText As DBText = Nothing 'Datenbank-Text
        Try
            Dim SpaceModel As BlockTableRecord
            ' Model space is opened for write because this function appends the text entities
            ' itself.
            SpaceModel = TORTERIOAcTools.getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

            For Each AnnoBase As AnnoBase In AnnoBaseColl

                Dim Annotation As OOCGeomAnnotation = AnnoBase.pAnnotation
                Dim GeomInfoNacht As OOCAcad.OOCGeomInfo = AnnoBase.pGeomInfo
                Try

                    Dim InsertPosX As Point3d = AnnoBase.pAnnoPosGIS + New Vector3d(AnnoBase.pMoveX, AnnoBase.pMoveY, 0.0)

                    ' DbText is declared outside the loop so that both Catch blocks can reach the
                    ' instance that was current when the failure happened.
                    DbText = New DBText()
                    ' The style is applied only when the returned id is valid; otherwise the text
                    ' keeps the style a new DBText gets by default.
                    Dim CreatedTextStyleObjectID As ObjectId = TORTERIOAcTools.createTextStyle(TrAct, KernelConnDoc.AcadDocDB, OOCDrawFuncPropsA.TextStyle)
                    If CreatedTextStyleObjectID.IsValid Then TORTERIOAcTools.setTextStyle(DbText, CreatedTextStyleObjectID)
                    ' The height is TextHeight, or 2.5 when TextHeight is zero or negative, scaled
                    ' by DrawScale/1000. For example, TextHeight 0 at DrawScale 500 gives 1.25,
                    ' and TextHeight 3 at DrawScale 1000 gives 3.
                    DbText.Height = IIf(OOCDrawFuncPropsA.TextHeight <= 0, DefaultTextHeight, OOCDrawFuncPropsA.TextHeight) * (DispRepInfo.DrawScale / 1000.0)
                    DbText.HorizontalMode = TextHorizontalMode.TextMid
                    DbText.VerticalMode = TextVerticalMode.TextVerticalMid
                    ' Only the first character of the trimmed, uppercased setting counts, so
                    ' "left" and "Links" both map to L. Unrecognised letters keep the middle
                    ' default set above.
                    If OOCDrawFuncPropsA.TextHorizontalAlignment.Trim.Length > 0 Then
                        Select Case OOCDrawFuncPropsA.TextHorizontalAlignment.Trim.ToUpper.Substring(0, 1)
                            Case "L"
                                DbText.HorizontalMode = TextHorizontalMode.TextLeft
                            Case "M", "C"
                                DbText.HorizontalMode = TextHorizontalMode.TextMid
                            Case "R"
                                DbText.HorizontalMode = TextHorizontalMode.TextRight
                        End Select
                    End If
                    ' O or T means top, M or C means middle, and U or B means bottom. Any other
                    ' first letter keeps the vertical middle default.
                    If OOCDrawFuncPropsA.TextVerticalAlignment.Trim.Length > 0 Then
                        Select Case OOCDrawFuncPropsA.TextVerticalAlignment.Trim.ToUpper.Substring(0, 1)
                            Case "O", "T"
                                DbText.VerticalMode = TextVerticalMode.TextTop
                            Case "M", "C"
                                DbText.VerticalMode = TextVerticalMode.TextVerticalMid
                            Case "U", "B"
                                DbText.VerticalMode = TextVerticalMode.TextBottom
                        End Select
                    End If
                    ' The justification is not left/baseline, so AutoCAD places the text by
                    ' AlignmentPoint rather than Position.
                    DbText.AlignmentPoint = InsertPosX
                    DbText.Rotation = AnnoBase.pAnnoRot
                    DbText.TextString = OOCDrawFuncPropsA.TextValue

                    OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc,
                                                             TrAct,
                                                             DbText,
                                                             OOCDrawFuncPropsA,
                                                             DispRepInfo,
                                                             KernelGeomObj.Attributes,
                                                             0)

                    ' The entity must be appended to the block table record before it is
                    ' registered with the transaction through AddNewlyCreatedDBObject.
                    SpaceModel.AppendEntity(DbText)
                    If Not DbText Is Nothing Then
                        TrAct.AddNewlyCreatedDBObject(DbText, True)
                        ' A TextLesbar value above zero is handed to TextLesbarWCS once the text
                        ' is in the database. Zero or negative values leave the rotation as set
                        ' from pAnnoRot.
                        If OOCDrawFuncPropsA.TextLesbar > 0 Then TORTERIOAcTools.TextLesbarWCS(DbText, OOCDrawFuncPropsA.TextLesbar)    'Text leserlich machen (0-360 Grad UCS read)

                        Dim GeomInfoX As OOCAcad.OOCGeomInfo
                        Dim IsModelSpaceX As Boolean = False

                        'Info: Die Annotation-Blöcke haben z.T. einen LayerName.
                        '      Benutzung des LayersName in der Annotation wäre naheliegend, ist aber ausgeschaltet
                        '      Wenn man die in der Annotation hinterlegte Layername benutzen wollte, dann muss die Zuordnung MapInfo-Layername zu AutoCAD-Layername uber eine Liste übersteuert werden (Func: setLayerFromLayerList)

                        GeomInfoX = AnnoBase.pGeomInfo.Clone
                        ' Unlike the block path, DispRepDrawOrderFinal is not set and
                        ' setOOCGeomInfo_OOCInfoAll is not called here, so those values stay as
                        ' cloned from the annotation's geom info.
                        GeomInfoX.AcadEnt = DbText
                        GeomInfoX.GisAnnoHandle = Hex(Annotation.ExternalID)
                        GeomInfoX.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Annotation

                        RetCol.Add(GeomInfoX)

                        If OOCDrawFuncPropsA.AnnoLineDraw Then
                            Dim Anno_SourcePt As Point3d = AnnoBase.pAnnoPosGIS
                            Dim Anno_LinePt As Point3d = InsertPosX
                            ' The text path has no background block, so Nothing is passed. This
                            ' function also has no IgnoreVerweislinie parameter, so AnnoLineDraw
                            ' alone decides whether the leader line is drawn.
                            Dim VerweislinieColl As Collection = OOCDrawObjectSingle_AnnotationVerweislinie(KernelConnDoc,
                                                                                                            TrAct,
                                                                                                            SpaceModel,
                                                                                                            GeomInfoX,
                                                                                                            KernelGeomObj,
                                                                                                            Anno_SourcePt,
                                                                                                            Anno_LinePt,
                                                                                                            OOCDrawFuncPropsA,
                                                                                                            DispRepInfo,
                                                                                                            Nothing)
                            If Not VerweislinieColl Is Nothing AndAlso VerweislinieColl.Count > 0 Then
                                For Each GeomInfoV As OOCAcad.OOCGeomInfo In VerweislinieColl
                                    RetCol.Add(GeomInfoV)
                                Next
                            End If
                        End If

                    Else
                        'Nichts
                    End If

                Catch ex As Exception
                    ' The current text is disposed and the failure logged, and the loop then
                    ' continues with the next annotation.
                    If Not DbText Is Nothing Then
                        DbText.Dispose()
                        DbText = Nothing
                    End If
                    TORTERIOMessaging.MessageAdd2("Annotation-Text konnte nicht erstellt werden (1)", Err(), TORTERIOMessaging.MsgTypes.All)
                End Try

            Next

        Catch ex As Exception
            ' This outer handler also covers a failure to open model space. The items collected so
            ' far are returned.
            If Not DbText Is Nothing Then
                DbText.Dispose()
                DbText = Nothing
            End If
            TORTERIOMessaging.MessageAdd2("Annotation-Text konnte nicht erstellt werden (2)", Err(), TORTERIOMessaging.MsgTypes.All)
        End Try

        Return RetCol

    End Function

#End Region

End Class

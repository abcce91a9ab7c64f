' Builds and styles the AutoCAD entities drawn for band and polyline symbols. The band hatch
' routine asks the band object for its outline and island curves, puts each curve into model space
' through the caller's transaction, and turns it into a loop of a hatch whose pattern was
' configured first. The two offset routines both go through TORTERIOAcPLine: one starts and ends
' with kernel vertex arrays, the other maps a collection of curves to a new collection of offset
' or cloned curves. The property routines apply layer, colour, linetype, linetype scale,
' lineweight, material, draw order and hatch pattern to entities opened in the caller's
' transaction. Errors are caught and sent to TORTERIOMessaging instead of being thrown, and
' callers learn of them through a Nothing, False or 1 result.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCAcad

Partial Public Class OOCDrawFunc

#Region "OOCBand - Addition - Erzeugung BreakLine / Midline-Polys sowie Polygon auf Basis der Polys"
    'SUMMARY:    Erzeugt Schraffur für normalen Bandpolygon
    'PARAMETER:  - OOCKernelConnDoc = Allgemeine Kernelverknüpfung
    '            - TrAct = globale Datenbank-Transaktion
    '            - ModSp = Branchblock/Modelspace
    '            - BandObj = Bandobjekt mit Aussen- und Innenkanten
    'RETURNS:    Schraffur
    Private Shared Function prepareOffsetBandHatchSingle(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                         ByRef TrAct As Transaction,
                                                         ByRef ModSp As BlockTableRecord,
                                                         ByRef BandObj As BandPolyObject,
                                                         ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                         ByVal DispRepScale As Double) As Hatch
        ' Stays Nothing if the band object is Nothing, its offsets are not flagged OK, no outlines
        ' or islands can be obtained, the pattern cannot be set, or an exception is caught, so
        ' callers must check the result before using it.
        Dim fnd_rc As Hatch = Nothing

        ' The two nested checks guard every later access to BandObj, including the handle read in
        ' the outer Catch.
        If Not BandObj Is Nothing Then
            If BandObj.fOffsetsOK = True Then

                Try

                    Dim col_outline As DBObjectCollection = Nothing
                    Dim col_islands As DBObjectCollection = Nothing

                    ' getOutlinesAndIslands fills both collections through their ByRef arguments;
                    ' if it returns False, no hatch object is created at all.
                    If BandObj.getOutlinesAndIslands(col_outline, col_islands) = True Then

                        'Schraffur-Muster auf schraffierende Elemente übertragen:
                        '-------------------------------
                        Dim bandHatch As Hatch = New Hatch()

                        'Assoziierung von Polylinie und Schraffur-Objekt
                        '-----------------------------------------------
                        bandHatch.Associative = False
                        ' Normal style fills nested areas alternately, so islands added as default
                        ' loops inside an outermost loop are left unfilled.
                        bandHatch.HatchStyle = HatchStyle.Normal
                        bandHatch.HatchObjectType = HatchObjectType.HatchObject

                        'Schraffurmuster
                        '---------------
                        bandHatch.PatternScale = OOCDrawFuncPropsA.HatchPatternScale * (DispRepScale / 1000)

                        ' Pattern and angle are applied before any boundary is added. If this
                        ' fails, the hatch is disposed and none of the outline or island curves
                        ' are appended to model space, so nothing enters the database.
                        If OOCDrawObjectSingle_SetHatchProperties(TrAct, bandHatch, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle) = False Then
                            bandHatch.Dispose()
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Patternname '" & OOCDrawFuncPropsA.HatchPatternName & "' nicht zuweisbar)", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                        Else
                            'Work outlines and islands into hatch
                            For Each o1 As DBObject In col_outline

                                ' Each outline is appended to model space and registered with the
                                ' transaction before AppendLoop, because the loop is built from
                                ' ObjectIds and those only exist for entities that are in the
                                ' database.
                                Dim outline As Entity = CType(o1, Entity)

                                ' A failing outline is reported and skipped while the loop
                                ' continues, so the hatch can end up with fewer boundaries than
                                ' there are outlines.
                                Try
                                    Dim j_ObjIDs As ObjectIdCollection = New ObjectIdCollection
                                    j_ObjIDs.Add(ModSp.AppendEntity(outline))

                                    'add to transaction
                                    TrAct.AddNewlyCreatedDBObject(outline, True)

                                    ' Every outline becomes its own outermost loop with a single
                                    ' boundary ID, so a band with several separate outlines
                                    ' produces one hatch with several filled regions.
                                    bandHatch.AppendLoop(HatchLoopTypes.Outermost, j_ObjIDs)
                                    j_ObjIDs.Dispose()
                                    j_ObjIDs = Nothing

                                Catch ex As Exception
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Aussenkante fehlerhaft)", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                                End Try

                            Next

                            ' Islands are optional; a Nothing or empty island collection leaves
                            ' the hatch with outer loops only.
                            If Not col_islands Is Nothing Then
                                If col_islands.Count > 0 Then

                                    For Each o2 As DBObject In col_islands

                                        Dim islnd As Entity = CType(o2, Entity)

                                        Try

                                            ' The cast to Curve throws for entities that are not
                                            ' curves, and the Catch below reports that and skips
                                            ' the island.
                                            If CType(islnd, Curve).Closed = False Then

                                                Dim ObjTypeStr As String = islnd.[GetType].ToString()

                                                ' Types are compared by their full name string, so
                                                ' only exact Polyline and Polyline2d instances are
                                                ' closed here; any other open curve type is appended
                                                ' as it is.
                                                Select Case ObjTypeStr
                                                    Case GetType(Polyline).ToString
                                                        CType(islnd, Polyline).Closed = True
                                                    Case GetType(Polyline2d).ToString
                                                        CType(islnd, Polyline2d).Closed = True
                                                End Select

                                            End If

                                            ' Islands follow the same order as outlines: append to
                                            ' model space, register with the transaction, then
                                            ' pass the new ObjectId as a loop.
                                            Dim j_ObjIDs As ObjectIdCollection = New ObjectIdCollection
                                            j_ObjIDs.Add(ModSp.AppendEntity(islnd))

                                            'add to transaction
                                            TrAct.AddNewlyCreatedDBObject(islnd, True)

                                            ' Islands use the default loop type rather than
                                            ' Outermost, which with Normal style makes them holes
                                            ' inside the outer boundaries.
                                            bandHatch.AppendLoop(HatchLoopTypes.Default, j_ObjIDs)
                                            j_ObjIDs.Dispose()
                                            j_ObjIDs = Nothing

                                        Catch ex As Exception
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Innenkante fehlerhaft)", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                                        End Try

                                    Next

                                End If
                            End If

                            ' Evaluation runs only after every loop has been added, so the pattern
                            ' geometry covers all boundaries. The hatch itself is not appended to
                            ' model space or to the transaction in this method.
                            bandHatch.EvaluateHatch(True)

                            fnd_rc = bandHatch

                        End If

                    End If

                Catch ex As Exception
                    ' The handle of the band's base polyline is written in hexadecimal so the
                    ' message identifies which band failed.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Basisobjekt: '" & Hex(BandObj.fBasePoly.Handle.Value) & "')", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                End Try

            End If
        End If

        Return fnd_rc

    End Function

    'SUMMARY:    Ermittelt Subzeichnungsfunktion mit Schraffurzeichnung
    'PARAMETER:  - OOCObject = kompletter Objektsatz
    '            * DispRepID = Identifikation der Darstellungsart
    'RETURNS:    Entsprechende Subzeichnung des Symbols
    '
    '* Pattern für Schraffur nichts auffin- / vergleichbares
    Private Shared Function OOCDrawObjectSingle_getSubDrawFuncFill(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject,
                                                                      ByRef DispRepID As Integer
                                                                      ) As OOCConfig.OOCConfigData.OOCObjectDrawFunc

        ' Returns the first draw function of the object whose display representation ID equals
        ' DispRepID and whose property subtype is a plain or segmented hatch; otherwise Nothing.
        Dim fnd_rc As OOCConfig.OOCConfigData.OOCObjectDrawFunc = Nothing

        If (Not OOCObject Is Nothing) Then
            If (Not OOCObject.OOCDrawFuncColl Is Nothing) Then
                If OOCObject.OOCDrawFuncColl.Count > 0 Then
                    ' Collection order decides the result when several draw functions match the
                    ' same display representation.
                    For Each drf As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl
                        If drf.OOCDispRep.ID = DispRepID Then
                            ' Select Case on a Type value tests exact type equality, so classes
                            ' derived from the two hatch property types are not matched.
                            Select Case drf.OOCDrawFuncPropsSubType.GetType
                                Case GetType(OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_Hatch)
                                    fnd_rc = drf
                                    Exit For
                                Case GetType(OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_HatchSegmented)
                                    fnd_rc = drf
                                    Exit For
                            End Select
                        End If
                    Next
                End If
            End If
        End If

        Return fnd_rc

    End Function

    'SUMMARY:    Erzeugt Versatz der äusseren Konturen einer AutoCAD-Polylinie im Kernel
    'PARAMETER:  - OOCKernelConnDoc = Allgemeine Kernelverknüpfung
    '            - Vertizes = TORTERIOArray mit Vertizes aufgeteilt in Variable und Werten
    '            - Offset = Offset-Abstand
    'RETURNS:    Offset-Polylinie
    Private Shared Function Kernel_GetPolyOffset(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                 ByRef Vertizes As OOCKernel.TORTERIOArray,
                                                 ByRef Offset As Double) As OOCKernel.TORTERIOArray
        ' Stays Nothing if the vertex array cannot be turned into a curve or if the offset
        ' produces no curve.
        Dim fnd_rc As OOCKernel.TORTERIOArray = Nothing

        'Poly aufbauen
        Dim acCurve As Curve = createPLineFromVertArr(Vertizes, KernelConnDoc.Tolerance)

        'Versatz erstellen
        If Not acCurve Is Nothing Then
            Dim OffsetPolys As DBObjectCollection

            ' The temporary curve is offset through PolyOffset in the active document, and the
            ' result may contain several curves.
            OffsetPolys = TORTERIOAcPLine.PolyOffset(KernelConnDoc.AcadDoc, acCurve, Offset, True)

            'Versatzpoly(s) zurückgeben
            If Not OffsetPolys Is Nothing AndAlso OffsetPolys.Count > 0 Then

                ' Only the first offset curve is turned back into vertices; any further pieces are
                ' discarded without notice.
                Dim acEnt As Autodesk.AutoCAD.DatabaseServices.Entity = OffsetPolys.Item(0)

                ' getPointsFromEntity builds the returned vertex array from the first offset curve
                ' before that curve is disposed below.
                fnd_rc = getPointsFromEntity(acEnt, 0)

                ' Removing and disposing from the front until the collection is empty releases
                ' every offset result, including the one just read, because only its vertex data
                ' is kept.
                Do While OffsetPolys.Count > 0
                    Dim o As DBObject = OffsetPolys.Item(0)
                    OffsetPolys.RemoveAt(0)
                    o.Dispose()
                Loop

            End If

            'Poly löschen
            acCurve.Dispose()

        Else
            ' Only a failure to build the temporary curve is reported; an empty offset result
            ' returns Nothing without a message.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", Nothing, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End If

        Return fnd_rc

    End Function

    'SUMMARY:    Erzeugt Versatz der äusseren Konturen einer AutoCAD-Polylinie im Kernel
    'PARAMETER:  - OOCKernelConnDoc = Allgemeine Kernelverknüpfung
    '            - BasePolys = AutoCAD-Polyliniensammlung mit Basiselementen
    '* wird als (Abstands-)Parameter übergeben, wen die berechneten abweichenden Offsetwerte 
    '  aus Dritttool-Konfiguration übernommen werden muss (bislang: nur Bandsymbol) 
    '  in diesem Fall oberen Trennzeichen-Offset aus Konf nutzen, da bel. Versatzrichtung
    '  immer via "PolyOffset" die Polygonflächensymbole generiert (vormals GetPolyOffset)
    'RETURNS:    OffsetPolys = Versatz-Polylinien
    Private Shared Function Kernel_GetPolyOffset(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                 ByRef BasePolys As DBObjectCollection,
                                                 ByRef Offset As Double,
                                                 ByRef OffsetToOuterSign As Double) As DBObjectCollection
        ' Always returns a collection and never Nothing; it is empty when BasePolys is Nothing or
        ' empty, or when every offset fails.
        Dim fnd_rc As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection

        If Not BasePolys Is Nothing AndAlso BasePolys.Count > 0 Then

            ' A zero offset skips offsetting entirely and returns clones of the input curves, so
            ' the caller gets new objects in this branch too.
            If Math.Abs(Offset) > 0 Then

                '* OffsetToOuterSign kommt aus dem Aufruf!

                Dim currOffset As Double = Offset * OffsetToOuterSign

                ' The sign supplied by the caller picks the side of the offset; for example Offset
                ' 0.5 with OffsetToOuterSign -1 gives currOffset -0.5 for every curve.
                For Each ent In BasePolys

                    ' Each item is expected to be a Curve: DirectCast sits outside the Try, so an
                    ' item of another type raises an exception to the caller.
                    Dim acCurve As Curve = DirectCast(ent, Curve)

                    If Not acCurve Is Nothing Then
                        Try
                            Dim OffsetPolys As DBObjectCollection

                            ' Unlike the vertex-array overload, every curve offsetCurve returns is
                            ' collected, so one input curve can produce several output curves.
                            OffsetPolys = TORTERIOAcPLine.offsetCurve(KernelConnDoc.AcadDoc, acCurve, currOffset, True, 0, -1)

                            'Versatzpolys übernehmen
                            If Not OffsetPolys Is Nothing AndAlso OffsetPolys.Count > 0 Then

                                For Each offs As Curve In OffsetPolys
                                    fnd_rc.Add(offs)
                                Next

                            End If

                        Catch ex As Exception
                            ' A failing curve is reported and skipped, and the other base curves
                            ' are still offset.
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                        End Try

                    End If
                Next

            Else
                ' The As Curve loop variable casts each item, so the zero-offset branch also
                ' expects curves only.
                For Each ent As Curve In BasePolys
                    fnd_rc.Add(CType(ent.Clone, Curve))
                Next
            End If

        End If

        Return fnd_rc

    End Function

    Private Shared Function OOCDrawObjectSingle_getDgmPntsAlongPolyline(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                                        ByRef TrAct As Transaction,
                                                                        ByRef Poly As Polyline,
                                                                        ByVal DgmObjID As ObjectId
                                                                        ) As Point3dCollection
        ' Returns Nothing when the terrain lookup yields no points or throws, so callers can tell
        ' that result apart from an empty collection.
        Dim fnd_rc As Point3dCollection = Nothing

        Try
            Dim pnts As New Point3dCollection

            ' Heights come from the terrain object with ID DgmObjID, sampled along the polyline;
            ' arcs are broken into chords using the chord height from the application settings.
            pnts = HMap.HMapDGM.getDGMPointsFromCurve(TrAct, KernelConnDoc.AcadDoc, DgmObjID, CType(Poly, Curve), My.Settings.OOCArcSegmentation_DGM_ChordHeight)

            If Not pnts Is Nothing AndAlso pnts.Count > 0 Then
                fnd_rc = pnts
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei Ermittlung der Höhen aus Gelände entlang Polylinie", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try

        Return fnd_rc
    End Function

    'SUMMARY:    Setzt verfügbare AutoCAD-Elementeigenschaften entsprechend Konfiguration (generische Eigenschaften)
    '            (außer Farbwahl)
    'PARAMETER:  - KernelConnDoc = Allgemeine Kernelverknüpfung
    '            - TrAct = globale Datenbank-Transaktion
    '            - DBEntity ist das Zielelement, in welches die ermittelten Elementeigenschaften eingetragen werden sollen
    '            - OOCDrawFuncPropsA beinhaltet die Zieleigenschaften
    '            - OOCObjectAttributes = Attribute
    '            - SpecialColorIndex = Dreitoolseitig verfügbare Farbdefinitionen
    '                                  (0 = primär, 1 = sekundär, 2 = tertiär, 3 = quart, 4 = five)
    'RETURNS:    0, wenn erfolgreich
    Private Shared Function OOCDrawObjectSingle_SetDefaultProperties(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc,
                                                                     ByRef TrAct As Transaction,
                                                                     ByRef DBEntity As Entity,
                                                                     ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                     ByRef DispRepInfo As LstItemDispRep,
                                                                     ByRef OOCObjectAttributes As Microsoft.VisualBasic.Collection,
                                                                     Optional ByVal SpecialColorIndex As Integer = 0
                                                                     ) As Integer

        ' Set to 1 when an exception occurs while setting properties; other failures are
        ' reported only through messages.
        Dim nError As Integer = 0
        ' Replaced by EntLineTypeScale before any use; the initial 1 is never applied.
        Dim l_LType_Scale_tmp As Double = 1

        Try

            If Not DBEntity Is Nothing AndAlso
               Not OOCDrawFuncPropsA Is Nothing Then

                ' The entity has to be open for write before any property is set, so one opened
                ' read-only in the caller's transaction is upgraded here.
                If Not DBEntity.IsWriteEnabled Then
                    DBEntity.UpgradeOpen()
                End If

                With OOCDrawFuncPropsA

                    'Ebene -- Start Layer -------------------------------------------
                    '-----------------------------------------------------------------
                    If .LayerName.Length > 0 Then

                        ' A name containing <<…>> placeholders is passed to the kernel formula
                        ' evaluator with the object attributes and draw scale; any '<' or '>' left
                        ' in the result becomes '_', for example 'A<B>' becomes 'A_B_'.
                        Dim Layername As String = .LayerName

                        'Layer (auch VBA)-Bedingung überprüft auch <<>> Klammern
                        '--------------------------------------------------------
                        If Layername.Contains("<<") AndAlso Layername.Contains(">>") Then
                            Layername = KernelConnDoc.Kernel_FormulaEval(.LayerName, OOCObjectAttributes, Nothing, DispRepInfo.DrawScale, Nothing)
                            'ggf. ungültige Zeichen eliminieren
                            If Layername.Contains("<") Then Layername = Layername.Replace("<", "_")
                            If Layername.Contains(">") Then Layername = Layername.Replace(">", "_")
                        End If

                        ' The layer is assigned together with the layer's own colour, true colour,
                        ' lineweight, linetype, plot flag and transparency from the configuration.
                        TORTERIOAcTools.setEntLayer(TrAct, KernelConnDoc.AcadDocDB, DBEntity, Layername, .LayerColor, .LayerTrueColor, .LayerLineWeightInternal, .LayerLineType, .LayerPlotable, .LayerTransparency)
                    End If
                    'Ebene -- Ende Layer --------------------------------------------
                    '-----------------------------------------------------------------

                    'Farben -- Start-----------------------------------------------------
                    OOCDrawObjectSingle_SetColorPropertiesSpecial(DBEntity, OOCDrawFuncPropsA, SpecialColorIndex)
                    'Farben -- Ende -----------------------------------------------------

                    If .EntLineType.Length > 0 Then
                        ' The linetype is tried three times: directly, then after loading it from
                        ' ISHOOC.lin, then after loading it from ACAD.lin. Only the last failure
                        ' is reported, and the entity keeps its previous linetype.
                        Try
                            DBEntity.Linetype = .EntLineType
                        Catch ex As Exception
                            Try
                                'Laden der Linientypen des CadFMs
                                KernelConnDoc.AcadDocDB.LoadLineTypeFile(.EntLineType, "ISHOOC.lin")
                                DBEntity.Linetype = .EntLineType

                            Catch ex1 As Exception
                                Try
                                    'Laden der Standard-Acad-Linientypen
                                    KernelConnDoc.AcadDocDB.LoadLineTypeFile(.EntLineType, "ACAD.lin")
                                    DBEntity.Linetype = .EntLineType
                                Catch ex2 As Exception
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Linientyp nicht geladen ('" & .EntLineType & "')", ex2, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                                End Try

                            End Try
                        End Try
                    End If

                    'nur Liniensymbole mit Abweichung vom Standardmaßstab 1:1 landen hier, also OOCObjectDrawFuncPropsL mit M1<>1
                    l_LType_Scale_tmp = .EntLineTypeScale

                    ' For a positive configured scale, an optional multiplier is evaluated from a
                    ' formula. The comma is replaced because Val only reads a point as decimal
                    ' separator, and a result of zero or less is ignored; for example scale 2 with
                    ' a multiplier of "1,5" gives 2 * 1.5 = 3.
                    If .EntLineTypeScale > 0 Then
                        'gibt es ZFaktor-Multiplikator?
                        Dim multiplierAtt As String = OOCDrawFuncPropsA.LTypeScaleMultiplierAtt.Trim()
                        If multiplierAtt.Length > 0 Then
                            Dim ll_LType_Scale_mult As Double = Val(KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.LTypeScaleMultiplierAtt, OOCObjectAttributes, Nothing, DispRepInfo.DrawScale, Nothing).Replace(",", "."))
                            If ll_LType_Scale_mult > 0 Then
                                l_LType_Scale_tmp = l_LType_Scale_tmp * ll_LType_Scale_mult
                            End If
                        End If

                        ' With recalculation on, the scale is converted from the configured base
                        ' scale M1 to the draw scale; for example 3 with M1 "500" and DrawScale
                        ' 1000 gives 3 / 500 * 1000 = 6.
                        If My.Settings.OOCLineTypeScale_RecalcByScale Then

                            ' The test compares strings, so "1000.0" against 1000 counts as
                            ' different, but the formula then yields the unchanged scale because
                            ' the two numbers are equal.
                            If DispRepInfo.M1 <> DispRepInfo.DrawScale.ToString Then
                                '*läuft mit Linientypen aus config-ini/xml
                                DBEntity.LinetypeScale = (l_LType_Scale_tmp) / Val(DispRepInfo.M1) * DispRepInfo.DrawScale
                            Else
                                '*läuft absolut
                                DBEntity.LinetypeScale = l_LType_Scale_tmp
                            End If
                        Else
                            ' With recalculation off, the configured scale, including any
                            ' multiplier, is written unchanged.
                            DBEntity.LinetypeScale = l_LType_Scale_tmp
                        End If
                    Else
                        'nutzt bislang den Linientyp Problemzone (ZFaktor 5 * Maßstab / Maßstab 1:1 der config-ini / des Objektes)
                        If My.Settings.OOCLineTypeScale_RecalcByScale Then
                            ' With no positive configured scale, only the ratio of draw scale to
                            ' M1 is used, for example 1000 / 500 = 2; otherwise the entity's
                            ' linetype scale is left untouched.
                            If DispRepInfo.M1 <> DispRepInfo.DrawScale.ToString Then
                                DBEntity.LinetypeScale = (DispRepInfo.DrawScale) / Val(DispRepInfo.M1)
                            End If
                        End If
                    End If

                    'Korrektur 5.3: Liniengewichte Vektor/Band in Anno.char. 5
                    '---------------------------------------------------------
                    If SpecialColorIndex = 5 Then
                        ' Index 5 takes the annotation lineweight, while the colour routine maps
                        ' index 5 to the secondary colour set.
                        DBEntity.LineWeight = CType(.AnnoLineWeightInternal, LineWeight)
                    Else
                        DBEntity.LineWeight = CType(.EntLineWeightInternal, LineWeight)
                    End If


                    'Material
                    If Not .MaterialName Is Nothing AndAlso .MaterialName.Length > 0 Then
                        ' The material is created or looked up by name, using a colour built from
                        ' the entity's true colour value.
                        Dim id_Material_tmp As ObjectId = TORTERIOAcMaterial.createMaterial(TrAct, KernelConnDoc.AcadDocDB, .MaterialName, System.Drawing.Color.FromArgb(.EntTrueColor), 0.5)
                        ' A material that cannot be created or assigned is only reported and does
                        ' not change the return value.
                        If id_Material_tmp.IsValid = True AndAlso id_Material_tmp.IsErased = False AndAlso TORTERIOAcMaterial.setMaterial(DBEntity, id_Material_tmp) = True Then
                            'ok
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating/assigning material '" & .MaterialName & "'", Nothing, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                        End If
                    End If

                End With

            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No entity or no properties for entity found", Nothing, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)

            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Standard-AutoCAD-Elementeigenschaften", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            nError = 1
        End Try

        Return nError

    End Function

    'SUMMARY:    Setzt AutoCAD-Elementeigenschaften des übergebenen Objektes für Farben
    '            (spezieller Aufruf mit separatem Aufrufindex wg. Band/Polygonfläche)
    'PARAMETER:  - DBEntity ist das Zielelement, in welches die ermittelten Elementeigenschaften eingetragen werden sollen
    '            - OOCDrawFuncPropsA beinhaltet die Zieleigenschaften
    '            - Index = Welche Werte zu nutzen sind (von zwei vorhandenen Farben)
    'RETURNS:    0, wenn erfolgreich
    Private Shared Function OOCDrawObjectSingle_SetColorPropertiesSpecial(ByRef DBEntity As Entity,
                                                                          ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                          ByVal Index As Integer
                                                                          ) As Integer
        ' Returns 1 only if setting colour or transparency throws; otherwise 0.
        Dim nError As Integer = 0

        Try
            Dim nColor As Short
            Dim nTrueColor As Integer
            Dim nTransparency As Short

            ' Indexes 0 and 1 share the primary set, and 2 and 5 share the secondary set. Any
            ' other index leaves all three values at 0, which gives ACI colour 0 and transparency
            ' 0.
            Select Case Index
                Case 0, 1
                    'Primärfarbe
                    nColor = OOCDrawFuncPropsA.EntColor
                    nTrueColor = OOCDrawFuncPropsA.EntTrueColor
                    nTransparency = OOCDrawFuncPropsA.EntTransparency
                Case 2, 5 '* 5.3
                    'Sekundärfarbe
                    nColor = OOCDrawFuncPropsA.EntColor2
                    nTrueColor = OOCDrawFuncPropsA.EntTrueColor2
                    nTransparency = OOCDrawFuncPropsA.EntTransparency2
                Case 3
                    'Tertiärfarbe
                    nColor = OOCDrawFuncPropsA.EntColor3
                    nTrueColor = OOCDrawFuncPropsA.EntTrueColor3
                    nTransparency = OOCDrawFuncPropsA.EntTransparency3
                Case 4
                    'Quartsfarbe
                    nColor = OOCDrawFuncPropsA.EntColor4
                    nTrueColor = OOCDrawFuncPropsA.EntTrueColor4
                    nTransparency = OOCDrawFuncPropsA.EntTransparency4
            End Select

            'Color Index: 0 - 255 (b = bylayer, d = byblock), RGB (hexadecimal) - hat Vorrang
            If nColor > -1 AndAlso nColor < 256 Then
                DBEntity.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, nColor)
            Else
                If nColor = -1 AndAlso nTrueColor > -1 Then
                    ' The channels are cut out of a packed 0xRRGGBB integer; for &H3366CC, R =
                    ' &H330000 / 256 / 256 = 51, G = &H6600 / 256 = 102 and B = &HCC = 204, and
                    ' the divisions are exact after masking.
                    Dim R As Byte = CType(((CType((nTrueColor And &HFF0000), Integer)) / 256) / 256, Byte)
                    Dim G As Byte = CType(((CType((nTrueColor And &HFF00), Integer)) / 256), Byte)
                    Dim B As Byte = CType((nTrueColor And &HFF), Byte)

                    DBEntity.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(R, G, B)
                Else
                    'Default-Wert falls nichts gefunden
                    DBEntity.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 256)
                End If
            End If
            'Transparenz
            AcadVersionSpecific.setEntTransparency(DBEntity, nTransparency)

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der AutoCAD-Farbeigenschaften", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            nError = 1
        End Try

        Return nError

    End Function

    'SUMMARY:    Setzt AutoCAD-Elementeigenschaften des übergebenen Objektes für Zeichenreihenfolge im Modellbereich
    'PARAMETER:  - AcadDoc = AutoCAD-Dokument
    '            - DBObj = AutoCAD-Objekt
    '            - OOCDrawFuncPropsA beinhaltet die Zieleigenschaften
    Private Shared Sub OOCDrawObjectSingle_SetDrawOrder(ByRef AcadDoc As Document,
                                                        ByRef DBObj As DBObject,
                                                        ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA
                                                        )
        ' Passes on the configured DispOrder to the integer overload.
        OOCDrawObjectSingle_SetDrawOrder(AcadDoc, DBObj, OOCDrawFuncPropsA.DispOrder)
    End Sub

    'SUMMARY:    Setzt AutoCAD-Elementeigenschaften des übergebenen Objektes für Zeichenreihenfolge im Modellbereich
    'PARAMETER:  - AcadDoc = AutoCAD-Dokument
    '            - DBObj = AutoCAD-Objekt
    '            - DispOrder = Zeichenreihenfolge
    Private Shared Sub OOCDrawObjectSingle_SetDrawOrder(ByRef AcadDoc As Document,
                                                        ByRef DBObj As DBObject,
                                                        ByVal DispOrder As Integer
                                                        )
        ' Negative orders, and zero for solid hatches, use the call with flags True, False, True.
        ' Positive orders use False, False, True for everything except solid hatches, and zero
        ' leaves all other objects unchanged.
        Select Case DispOrder
            Case Is < 0
                TORTERIOAcTools.setObjectDrawOrder(AcadDoc, DBObj.ObjectId, True, False, True)
            ' Zero only affects hatches whose pattern is SOLID, compared without regard to case.
            Case 0
                'vektoranschluss, immer andersfarbiger Polylinienflächenanteil ans Band
                If DBObj.GetType.Equals(GetType(Hatch)) AndAlso CType(DBObj, Autodesk.AutoCAD.DatabaseServices.Hatch).PatternName.ToUpper = "SOLID" Then
                    'alles, was kleiner 0 ist in den Hintergrund (uralte Kodierung *Anno), alles, was grösser 0 ist nach vorne
                    TORTERIOAcTools.setObjectDrawOrder(AcadDoc, DBObj.ObjectId, True, False, True)
                End If

            ' Solid hatches are left out of the positive branch, so they keep their current order
            ' while other objects are moved.
            Case Is > 0
                'objektbefehl/nutzerauswahl, immer von unten nach oben für spätere Siebung, Polylinienflächensymbol immer unten,
                'alles andere abhängig von der Tiefe (Objektsymbol vom Nutzer / config-Editor übergebener Wert)
                If Not (DBObj.GetType.Equals(GetType(Hatch)) AndAlso CType(DBObj, Autodesk.AutoCAD.DatabaseServices.Hatch).PatternName.ToUpper = "SOLID") Then
                    TORTERIOAcTools.setObjectDrawOrder(AcadDoc, DBObj.ObjectId, False, False, True)
                End If

        End Select
    End Sub

    'SUMMARY:    Setzt verfügbare AutoCAD-Elementeigenschaften einer Schraffur entsprechend Konfiguration
    '            (Besondere Eigenschaften)
    'PARAMETER:  - OOCDrawFuncPropsA beinhaltet die Zieleigenschaften
    '            - RotationDegree = Drehwinkel
    '            - UseAlternatePatternName = Alternate Pattern falls vorhanden
    'RETURNS:    True, wenn erfolgreich
    Private Shared Function OOCDrawObjectSingle_SetHatchProperties(ByRef TrAct As Transaction,
                                                                   ByRef Hatch As Hatch,
                                                                   ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA,
                                                                   ByVal RotationDegree As Double,
                                                                   Optional ByVal UseAlternatePatternName As Boolean = False
                                                                   ) As Boolean
        ' Starts True and becomes False when the hatch or properties are missing, when neither
        ' pattern type can be set, or when an outer exception occurs.
        Dim fnd_rc As Boolean = True

        Try
            If Not Hatch Is Nothing AndAlso
               Not OOCDrawFuncPropsA Is Nothing Then
                'Schraffurmuster
                '---------------

                Dim PatternName As String = OOCDrawFuncPropsA.HatchPatternName
                'zusätzliche Abfrage
                If UseAlternatePatternName Then PatternName = OOCDrawFuncPropsA.HatchPatternName2

                Try
                    ' The angle is converted from degrees to radians, for example 90 gives π / 2.
                    ' Below version 18.1 it is set before the pattern and from 18.1 on after it.
                    If TORTERIOAcConn.AcadApp_VersionDouble < 18.1 Then
                        Hatch.PatternAngle = (RotationDegree / 180 * Math.PI)
                    End If

                    ' A predefined pattern is tried first; any exception in this block falls
                    ' through to the custom-defined attempt.
                    Hatch.SetHatchPattern(HatchPatternType.PreDefined, PatternName)

                    If TORTERIOAcConn.AcadApp_VersionDouble >= 18.1 Then
                        Hatch.PatternAngle = (RotationDegree / 180 * Math.PI)
                    End If

                Catch ex As Exception
                    Try
                        ' When the custom-defined pattern succeeds, the return stays True, but
                        ' from version 18.1 on the rotation angle is not applied on this path.
                        Hatch.SetHatchPattern(HatchPatternType.CustomDefined, PatternName)
                    Catch ex2 As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen des Schraffurmusters '" & OOCDrawFuncPropsA.HatchPatternName & "'", ex2, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                        fnd_rc = False
                    End Try
                End Try
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Schraffur oder keine Zieleigenschaft für Schraffur uebergeben", Nothing, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                fnd_rc = False
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Standard-AutoCAD-Elementeigenschaften", ex, CType(255, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            fnd_rc = False
        End Try

        Return fnd_rc

    End Function

#End Region

End Class

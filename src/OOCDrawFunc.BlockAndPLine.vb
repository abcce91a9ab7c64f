' Turns one kernel geometry object and a display-representation record into AutoCAD model-space
' entities. Each routine returns a Collection of OOCGeomInfo clones pointing at the new entities.
' The block routine builds the insertion point from the first vertex, shifting it by the symbol
' offset in 2D or lifting it to terrain height plus a formula value in 3D. It then inserts the
' block, styles it, fills its attributes and optionally explodes it, adding a background block
' and, in 2D, a leader line. The polyline routine makes two passes over offset outer polygons and
' then island polygons. Both routines work inside the caller's open transaction.
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcLSet
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcBlock
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcPLine

Imports A = Autodesk.AutoCAD.ApplicationServices

Partial Public Class OOCDrawFunc

#Region "Set Block/Dyn-Block"

  ''' <summary>
  ''' Zeichnet ein Symbol(Block/Dynblock) entsprechend einer DispRep
  ''' </summary>
  Private Shared Function OOCDrawObjectSingle_SetBlock(ByRef KernelConnDoc As OOCKernelConnDoc, _
                                                       ByRef TrAct As Transaction, _
                                                       ByRef GisGeomInfo As OOCGeomInfo, _
                                                       ByRef KernelGeomObj As OOCGeomBase, _
                                                       ByRef DispRepInfo As LstItemDispRep, _
                                                       ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA, _
                                                       ByVal Is3D As Boolean) As Collection

    Dim LastMsgID As Long = MessagesLastID(MsgTypes.All)
    Dim ReturnColl As New Microsoft.VisualBasic.Collection

    ' 2D representations are always drawn, while 3D ones only when the drawing flag
    ' OOCUpdate3DDispReps converts to True. Otherwise the empty collection is returned unchanged.
    If Is3D = False OrElse CBool(KernelConnDoc.OOCDrawingInfo("OOCUpdate3DDispReps")) = True Then

      Try

        '### Block/Dyn-Block einfügen

        ' Basispunkt in CAD-Koord ermitteln/setzen
        Dim InsertPuktA As OOCGeomBaseXYZR = CType(CType(KernelGeomObj.Vertizes, ArrayList).Item(0), OOCGeomBaseXYZR)
        ' Only the first vertex is used as the anchor. Any further vertices of the geometry object
        ' are ignored for block placement.
        Dim InsertPoint As New Point3d
        ' In 2D the symbol is shifted by the stored symbol move, so vertex (100,200,0) with move
        ' (5,-3) gives (105,197,0). In 3D the raw vertex is kept and its height is adjusted
        ' further below.
        If Is3D = False Then
          InsertPoint = New Point3d(InsertPuktA.X + GisGeomInfo.SymbMoveX, _
                                    InsertPuktA.Y + GisGeomInfo.SymbMoveY, _
                                    InsertPuktA.Z)
        Else
          InsertPoint = New Point3d(InsertPuktA.X, _
                                    InsertPuktA.Y, _
                                    InsertPuktA.Z)
        End If
        ' Drehung
        Dim RotationNeu As Double = InsertPuktA.Rotation + OOCDrawFuncPropsA.RotationRad

        ' Skalierung BlockReference ermitteln
        Dim ScaleNeu As New Scale3d
        ' In 2D with a positive BlockScale, the scale is DrawScale/1000 × BlockScale × the X scale
        ' of the existing block reference. For example, DrawScale 500, BlockScale 2 and X factor 1
        ' give a uniform 1.0. GisGeomInfo.AcadEnt must be a BlockReference here, otherwise the
        ' cast throws and the Catch below logs it.
        If Is3D = False AndAlso OOCDrawFuncPropsA.BlockScale > 0 Then
          ScaleNeu = New Scale3d((DispRepInfo.DrawScale / 1000), (DispRepInfo.DrawScale / 1000), (DispRepInfo.DrawScale / 1000)) * OOCDrawFuncPropsA.BlockScale * CType(GisGeomInfo.AcadEnt, BlockReference).ScaleFactors.X
        Else
          ' In 3D, or when BlockScale is not positive, the draw scale is ignored and the absolute
          ' BlockScale is used. A BlockScale of -2 with X factor 1 therefore gives a uniform scale
          ' of 2.
          ScaleNeu = New Scale3d(Abs(OOCDrawFuncPropsA.BlockScale), Abs(OOCDrawFuncPropsA.BlockScale), Abs(OOCDrawFuncPropsA.BlockScale)) * CType(GisGeomInfo.AcadEnt, BlockReference).ScaleFactors.X
        End If

        ' BlockTableRecord für Ablage des Blocks öffnen
        ' -> enthält ModelSpace und zugehörige Inserts
        Dim AcBlkTblRec As BlockTableRecord = getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

        ' --- 3D bearbeiten ---

        '### Überhöhung nach Gelände und/oder Formel
        If Is3D = True Then
          'Geländepunkt ermitteln
          Dim DgmName As String = KernelConnDoc.OOCDrawingInfo("OOCDgmName").ToString
          ' The terrain is queried only when terrain support is enabled and a terrain name is
          ' configured. When support is disabled nothing is reported and Z stays at the vertex
          ' height.
          If KernelConnDoc.DgmEnabled = True AndAlso DgmName IsNot Nothing AndAlso DgmName.Length > 0 Then
            'vorhandetes Gelände kann verwendet werden
            Dim DgmID As ObjectId = HMap.HMapDGM.getDgmIDByName(TrAct, KernelConnDoc.AcadDoc, DgmName)
            If DgmID.IsValid = True Then
              ' The terrain is sampled at the already computed X/Y of the insertion point.
              Dim DgmInfoPnt As Point3d = HMap.HMapDGM.getDGMPointFromXY(TrAct, KernelConnDoc.AcadDoc, DgmID, InsertPoint.X, InsertPoint.Y)
              'einen gültigen Punkt bekommen
              If DgmInfoPnt.Equals(Point3d.Origin) = False Then  'Ursprung als Ersatzpunkt
                ' Only Z is taken from the terrain point, so the plan position stays exactly where
                ' it was computed.
                InsertPoint = New Point3d(InsertPoint.X, InsertPoint.Y, DgmInfoPnt.Z)
              Else
                ' The block is still inserted, just at the vertex height, so a failed lookup never
                ' stops drawing.
                MessageAdd2("Höhe konnte nicht geländebasierend ermittelt werden")
              End If
            Else
              ' A configured name that resolves to no valid terrain object only produces this
              ' message, and drawing continues.
              MessageAdd2("Extrusion konnte nicht geländebasierend erstellt werden (kein Gelände vorhanden)")
            End If
          Else
            If KernelConnDoc.DgmEnabled Then
              ' This warning fires only when terrain support is on but no terrain name is given.
              MessageAdd2("SetBlock3D konnte nicht geländebasierend erstellt werden (kein Gelände angegeben)", Nothing, MsgTypes.Warning)
            End If
          End If

          'Hinzufügen eines Faktors (Basishöhe 3D)
          If OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim.Length > 0 Then
            'Formelauswertung
            Dim TmpFormulaStr As String = OOCDrawFuncPropsA.ThreeDBaseHeightAddValueStr.Trim
            'Sonderfall / Sonderbehandlung AVB (da Beginn 'Höhe')
            If TmpFormulaStr.IndexOf(":"c) >= 0 Then _
              TmpFormulaStr = Strings.Mid(TmpFormulaStr, TmpFormulaStr.IndexOf(":"c) + 2).Trim

            ' The formula has already been cut to the text after its first colon. Strings.Mid is
            ' 1-based, so IndexOf+2 starts right after the colon: "Höhe: X+1" becomes "X+1". The
            ' formula is evaluated against the object's attributes and the draw scale.
            Dim FormulaEvalStr As String = KernelConnDoc.Kernel_FormulaEval(TmpFormulaStr, _
                                                                            KernelGeomObj.Attributes, _
                                                                            , _
                                                                            DispRepInfo.DrawScale)
            FormulaEvalStr = FormulaEvalStr.Trim
            If FormulaEvalStr.Length > 0 Then
              ' Val only accepts a period as decimal separator, so "1,5" is turned into "1.5"
              ' first and gives 1.5. Non-numeric results give 0.
              Dim dzAdd As Double = Val(FormulaEvalStr.Replace(",", "."))
              ' A zero lift, including one from an unparsable formula result, leaves the point
              ' unchanged.
              If Not dzAdd = 0.0# Then
                InsertPoint = New Point3d(InsertPoint.X, _
                                          InsertPoint.Y, _
                                          InsertPoint.Z + dzAdd)
              End If
            End If
          End If
        End If

        ' --- Dynamischer Block einfügen (auch statisch)
        Dim AcBlkRef As BlockReference = OOCDrawObjectSingle_DynBlockInsert(KernelConnDoc, _
                                                                            TrAct, _
                                                                            KernelGeomObj, _
                                                                            OOCDrawFuncPropsA, _
                                                                            AcBlkTblRec, _
                                                                            InsertPoint, _
                                                                            ScaleNeu, _
                                                                            RotationNeu, _
                                                                            DispRepInfo.DrawScale, _
                                                                            Nothing)


        ' Eigenschaften setzen
        If AcBlkRef IsNot Nothing Then
          ' Default properties are applied before the attributes are filled and before any
          ' explode, so every exploded piece inherits them.
          OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, AcBlkRef, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes)

          ' Attribute ausfüllen
          If OOCDrawFuncPropsA.AttFill.Length > 0 AndAlso _
             (AcBlkRef.AttributeCollection IsNot Nothing AndAlso _
              AcBlkRef.AttributeCollection.Count > 0 OrElse _
              OOCDrawFuncPropsA.AttFill.ToUpper.Contains("HYPERLINK")) Then
            ' Attributes are filled when AttFill is set and the block either has attributes or
            ' AttFill mentions HYPERLINK. The hyperlink case goes ahead even on a block without
            ' attribute definitions.
            OOCDrawObjectSingle_AttFill(KernelConnDoc, _
                                        TrAct, _
                                        AcBlkRef, _
                                        AcBlkRef.AttributeCollection, _
                                        KernelGeomObj, _
                                        OOCDrawFuncPropsA, , _
                                        DispRepInfo.DrawScale)
          End If

          ' Attribute positions are adjusted only after they have been filled.
          doAttMove(TrAct, AcBlkRef, GisGeomInfo)
          '  Erzeugen eines explodierten Ents oder AcBlkRef
          Dim AcEntColl As New DBObjectCollection

          ' Explodieren, wenn gewuenscht
          If OOCDrawFuncPropsA.EntExplode = True Then
            ' When exploding, the pieces replace the block reference in the result. When not
            ' exploding, the collection holds just the reference itself.
            AcEntColl = BlockRefExplode(TrAct, KernelConnDoc.AcadDocDB, AcBlkRef)
          Else
            AcEntColl.Add(AcBlkRef)
          End If

          ' DB-Info zusammenstellen (KernelConn)
          If AcEntColl IsNot Nothing AndAlso AcEntColl.Count > 0 Then
            Dim OOCGeomInfoNew As OOCGeomInfo = Nothing
            ' Each resulting entity gets its own record, cloned from the incoming one, with its
            ' draw order set first.
            For Each AcEnt As DBObject In AcEntColl

              OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, AcEnt, OOCDrawFuncPropsA)

              ' After the loop OOCGeomInfoNew refers to the last entity. The background block and
              ' the leader line below are cloned from or linked to that record.
              OOCGeomInfoNew = GisGeomInfo.Clone

              ' DB-Info aktualisieren
              With OOCGeomInfoNew
                .AcadEnt = CType(AcEnt, Entity)
                ' The display-representation ID is converted with CInt, so it must fit an Integer.
                .OOCDispRepID = CInt(DispRepInfo.ID)
                .OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                .DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
                ' The record's remaining info is filled from the database within the same
                ' transaction, after the entity fields above are set.
                .setOOCGeomInfo_OOCInfoAll(TrAct)
              End With
              ' Result records are appended in entity order. The background block and leader
              ' records, if any, follow them.
              ReturnColl.Add(OOCGeomInfoNew)
            Next

            '--- Erzeugen des Hintergrundblockes
            Dim ReturnBGrBlock As BlockReference = Nothing
            ' A background block is requested only when a name is configured, and it is placed
            ' against the original block reference.
            If OOCDrawFuncPropsA.BackGroundBlockName.Length > 0 Then
              ReturnBGrBlock = OOCDrawObjectSingle_BackGroundBlock(KernelConnDoc, _
                                                                   TrAct, _
                                                                   AcBlkTblRec, _
                                                                   AcBlkRef, _
                                                                   KernelGeomObj, _
                                                                   OOCDrawFuncPropsA, _
                                                                   DispRepInfo)
              ' If the background block cannot be created, the main entities are still returned
              ' without it.
              If ReturnBGrBlock IsNot Nothing Then
                ' Eigenschaften setzen
                OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, TrAct, ReturnBGrBlock, OOCDrawFuncPropsA, DispRepInfo, KernelGeomObj.Attributes)

                'aktualisieren und hinzufügen
                Dim OOCGeomInfoBGr As OOCGeomInfo = OOCGeomInfoNew.Clone
                OOCGeomInfoBGr.AcadEnt = ReturnBGrBlock
                OOCGeomInfoBGr.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
                ' The background record gets one draw-order step below the main symbol so it sits
                ' behind it. For example, DrawOrderFinal 10 gives 9.
                OOCGeomInfoBGr.DispRepDrawOrderFinal = CShort(OOCDrawFuncPropsA.DrawOrderFinal - 1)
                ReturnColl.Add(OOCGeomInfoBGr)

                'für die Suche im Nachgang auch den Block adressierbar machen (msp handle hat sonst vorrang)
                If Not OOCDrawFuncPropsA.EntExplode Then
                  ' Only a non-exploded block reference still exists in model space to be given
                  ' this draw order. After an explode it is erased below.
                  setObjectDrawOrder(KernelConnDoc.AcadDoc, AcBlkRef.ObjectId, False, True, True)
                End If
              End If
            End If

            ' Bei 2D Verweislinie anzeichnen, wenn gewünscht
            If Is3D = False AndAlso OOCDrawFuncPropsA.AnnoLineDraw = True Then

              ' The leader runs from the original vertex to the shifted insertion point, both
              ' flattened to Z 0. With vertex (100,200) and move (5,-3) it goes from (100,200,0)
              ' to (105,197,0).
              Dim InsertPoint_MoveFromPoint As New Point3d(InsertPuktA.X, _
                                                           InsertPuktA.Y, _
                                                           0.0R)
              Dim InsertPoint_MoveToNewPoint As New Point3d(InsertPuktA.X + GisGeomInfo.SymbMoveX, _
                                                            InsertPuktA.Y + GisGeomInfo.SymbMoveY, _
                                                            0.0R)
              Dim ReturnVWlColl As Collection = OOCDrawObjectSingle_AnnotationVerweislinie(KernelConnDoc, _
                                                                                           TrAct, _
                                                                                           AcBlkTblRec, _
                                                                                           OOCGeomInfoNew, _
                                                                                           KernelGeomObj, _
                                                                                           InsertPoint_MoveFromPoint, _
                                                                                           InsertPoint_MoveToNewPoint, _
                                                                                           OOCDrawFuncPropsA, _
                                                                                           DispRepInfo, _
                                                                                           ReturnBGrBlock)
              ' Leader records are appended after the symbol and background records, and an empty
              ' or missing collection adds nothing.
              If ReturnVWlColl IsNot Nothing AndAlso ReturnVWlColl.Count > 0 Then
                For Each kvp As OOCGeomInfo In ReturnVWlColl
                  ReturnColl.Add(kvp)
                Next
              End If
            End If
          End If

          ' explodierter Blockref löschen
          If AcBlkRef IsNot Nothing AndAlso OOCDrawFuncPropsA.EntExplode = True Then
            ' The exploded original is erased only now, because the background block and leader
            ' steps above still read from it.
            AcBlkRef.Erase()
            AcBlkRef.Dispose()
          End If

        Else
          ' Reached when insertion returned Nothing. The result collection then stays empty.
          MessageAdd2("BlockReference could not be created", Err)
        End If

        ' Standard-Block --- ENDE ---

      Catch ex As Exception
        ' Any exception ends the routine, but records already added to ReturnColl are still
        ' returned.
        MessageAdd2("Fehler in Annotationblock setzen", ex)

      End Try
    End If

    Return ReturnColl

  End Function

#End Region '  Set Block/Dyn-Block


#Region "Pline (deleted)"

  ''' <summary>
  ''' Zeichnet ein Symbol (Pline) entsprechend einer DispRep
  ''' </summary>
  Private Shared Function OOCDrawObjectSingle_PLine(ByRef KernelConnDoc As OOCKernelConnDoc, _
                                                    ByRef TrAct As Transaction, _
                                                    ByRef GisGeomInfo As OOCGeomInfo, _
                                                    ByRef KernelGeomObj As OOCGeomBase, _
                                                    ByRef DispRepInfo As LstItemDispRep, _
                                                    ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA, _
                                                    ByRef BasePolys As DBObjectCollection, _
                                                    ByRef BasePolysIslands As DBObjectCollection, _
                                                    ByRef OffSetToOuterSign As Double, _
                                                    ByRef PolyInsideStr As String) As Collection
    ' On Error Resume Next makes any failing statement be skipped silently. A polyline whose step
    ' fails is still processed further and may still be returned.
    Dim ReturnColl As New Microsoft.VisualBasic.Collection
    '### PLine erzeugen
    On Error Resume Next

    ' The outer polygons use the offset with the given sign.
    Dim OffSetDistTemp As Double = OffSetToOuterSign

    ' 2x = Einmal mit den Polys/Ringen und einmal für die Polys/Ringen der Islands(Hole)
    Dim PolyToDo As Boolean = True

    ' BlockTableRecord für Ablage des PLines öffnen
    ' -> enthält ModelSpace und zugehörige Inserts
    Dim AcBlkTblRec As BlockTableRecord = getModelSpace(TrAct, KernelConnDoc.AcadDocDB, OpenMode.ForWrite)

    'Polys in Schleife
    Do

      ' Both collections are reset on each pass so the island pass never reuses the outer pass's
      ' results.
      Dim BasePolysColl As DBObjectCollection = Nothing
      Dim OffSetPolyColl As DBObjectCollection = Nothing

      If PolyToDo = True Then
        BasePolysColl = BasePolys
      Else
        ' Island (hole) rings are offset with the opposite sign. An offset of 0.5 for the outer
        ' rings becomes -0.5 for the holes.
        BasePolysColl = BasePolysIslands
        OffSetDistTemp = (-1) * OffSetToOuterSign
      End If

      ' A Nothing or empty collection skips its pass, but the toggle below still runs, so the loop
      ' always ends after two passes.
      If BasePolysColl IsNot Nothing AndAlso BasePolysColl.Count > 0 Then
        '### Offset processing
        If prepareOffsetPolys(KernelConnDoc, _
                              BasePolysColl, _
                              KernelGeomObj, _
                              OOCDrawFuncPropsA, _
                              DispRepInfo.DrawScale, _
                              OffSetDistTemp, _
                              OffSetPolyColl, _
                              1.0R) = True Then
          ' prepareOffsetPolys fills OffSetPolyColl through its ByRef argument. Its entries are
          ' iterated only when it reports success.
          For Each APL As Polyline In OffSetPolyColl

#Region "Properties setzen"
            ' Basis-Eigenschaften setzen
            OOCDrawObjectSingle_SetDefaultProperties(KernelConnDoc, _
                                                     TrAct, _
                                                     APL, _
                                                     OOCDrawFuncPropsA, _
                                                     DispRepInfo, _
                                                     KernelGeomObj.Attributes)

            ' The linetype generation flag comes straight from the draw properties.
            APL.Plinegen = OOCDrawFuncPropsA.PolyLineGen

            ' Breite anpassen (Width wird prozentual angegeben !!!)
            If OOCDrawFuncPropsA.Width > 0.0# Then
              ' Faktor am Block, ermitteln ueber Attributwert
              Dim WidthMultiplyFormulaResult As Double = 1.0R
              ' An optional attribute formula multiplies the width. Non-numeric, zero or negative
              ' results fall back to 1.
              If OOCDrawFuncPropsA.WidthMultiplyFormula.Trim.Length > 0 Then
                Dim WidthMultiplyFormulaResultStr As String = KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.WidthMultiplyFormula, KernelGeomObj.Attributes, , DispRepInfo.DrawScale)
                WidthMultiplyFormulaResult = Val(WidthMultiplyFormulaResultStr.Replace(",", "."))
                If WidthMultiplyFormulaResult <= 0.0R Then
                  WidthMultiplyFormulaResult = 1.0R
                End If
              End If
              ' The width scales with the draw scale. Width 0.5, DrawScale 500 and multiplier 2
              ' give 0.5 × 0.5 × 2 = 0.5.
              APL.ConstantWidth = OOCDrawFuncPropsA.Width * (DispRepInfo.DrawScale / 1000) * WidthMultiplyFormulaResult
              'Universelle Korrektur bei Ausgabe für Plot
              If CBool(KernelConnDoc.OOCDrawingInfo("DocDispRepForPlot")) Then
                ' This width correction runs only when the drawing is marked as output for
                ' plotting.
                PLineWidthCorr(APL, 5.0)
              End If
            End If

            ' The polyline must be appended and registered with the transaction before its draw
            ' order can be set, because that step needs a database-resident entity.
            Dim ObjID As ObjectId = AcBlkTblRec.AppendEntity(APL)
            TrAct.AddNewlyCreatedDBObject(APL, True)
            OOCDrawObjectSingle_SetDrawOrder(KernelConnDoc.AcadDoc, _
                                             APL, _
                                             OOCDrawFuncPropsA)

#End Region '  Properties setzen --- ENDE ---

            ' DB-Info zusammenstellen (KernelConn)
            Dim OOCGeomInfoNew As OOCGeomInfo = GisGeomInfo.Clone
            ' DB-Info aktualisieren
            With OOCGeomInfoNew
              .AcadEnt = APL
              .OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.DISP_Geom
              .DispRepDrawOrderFinal = OOCDrawFuncPropsA.DrawOrderFinal
            End With
            ' When a handle string is passed in, it is stored on every record of both passes.
            If PolyInsideStr IsNot Nothing Then
              OOCGeomInfoNew.DispRepBaseHandles = PolyInsideStr
            End If
            ReturnColl.Add(OOCGeomInfoNew)
          Next
        End If
      End If

      'Den Boolean wechseln bzw. bei False aus der Schleife
      If PolyToDo = True Then
        ' After the outer pass the loop repeats once for the islands. After the island pass it
        ' exits.
        PolyToDo = False
      Else
        Exit Do
      End If

    Loop

    ' Normal error handling is restored before returning the collected records.
    On Error GoTo 0
    Return ReturnColl
  End Function

#End Region ' Pline (deleted) --- ENDE ---


End Class

' Builds a scaled background block behind a block reference or single-line text, and turns kernel
' vertex collections into lightweight polylines. It also forms replacement names for dynamic block
' display variants, offsets block attributes, and finds annotation or polyline draw functions by
' display representation ID. The background routine works in steps: it unrotates the base entity,
' measures its axis-aligned extents, inserts the configured block at the origin and measures it
' too. It then scales that block to the base extents plus a border, centres it, rotates it back,
' and restores the base entity's rotation. Every drawing routine here works inside a transaction
' passed in by the caller.
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.OOC.OOCDeclarations
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCAcad

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput



Partial Public Class OOCDrawFunc

    ''' <summary>
    ''' Returns the placed background block reference, or Nothing in several cases: the configured
    ''' name is empty, BaseEnt is Nothing, the entity type is unsupported, the extents cannot be
    ''' found, or the block cannot be inserted or measured. BaseEnt is rotated temporarily and
    ''' always rotated back before returning, so the caller sees it unchanged.
    ''' </summary>
    Private Shared Function OOCDrawObjectSingle_BackGroundBlock(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc _
                                                  , ByRef TrAct As Transaction _
                                                  , ByRef ModelSpace As BlockTableRecord _
                                                  , ByRef BaseEnt As Entity _
                                                  , ByRef KernelGeomObj As OOCGeomBase _
                                                  , ByRef OOCDrawFuncPropsA As OOCObjectDrawFuncPropA _
                                                  , ByRef DispRepInfo As LstItemDispRep) As BlockReference

        Dim RetBlRef As BlockReference = Nothing

        If OOCDrawFuncPropsA.BackGroundBlockName.Length > 0 AndAlso Not BaseEnt Is Nothing Then

            Dim retval As Boolean = True
            Dim RefEntRotAngle As Double = 0.0
            Dim RefEntNeedsRestoreRot As Boolean = False
            Dim RefEntInsPoint As Point3d
            ' Types are matched by name string, so only the exact runtime types BlockReference and
            ' DBText are accepted; any type derived from them falls into Case Else and is reported
            ' as unsupported.
            Select Case BaseEnt.GetType.Name
                Case GetType(BlockReference).Name
                    Dim BlRef = DirectCast(BaseEnt, BlockReference)
                    RefEntRotAngle = BlRef.Rotation
                    RefEntInsPoint = BlRef.Position

                Case GetType(DBText).Name
                    Dim Text = DirectCast(BaseEnt, DBText)
                    RefEntRotAngle = Text.Rotation
                    RefEntInsPoint = getTextPositionPoint(Text)

                Case Else
                    MessageAdd2("Für Objekttyp '" & BaseEnt.GetType.Name & "' ist Funktion BackGroundBlock nicht unterstützt", Nothing, MsgTypes.Standard, False, Nothing)

                    retval = False

            End Select

            ' Rotating by the negative angle about the Z axis through the insertion point makes
            ' the entity axis-aligned, so its extents hug its own outline. A text rotated by 30
            ' degrees would otherwise yield a larger diagonal bounding box. The flag ensures the
            ' same rotation is undone later.
            If retval AndAlso RefEntRotAngle <> 0.0 Then
                ' Rotation des Ref.Objekts für Ermittlung des Extents der korrekten Einbaulage
                BaseEnt.TransformBy(Matrix3d.Rotation( _
                                                    -(RefEntRotAngle), _
                                                    New Vector3d(0.0, 0.0, 1.0), _
                                                    RefEntInsPoint))

                RefEntNeedsRestoreRot = True
            End If

            Dim BaseEntMinPoint, BaseEntMaxPoint As Point3d
            Dim TmpBlockRefId As ObjectId = Nothing
            Dim TmpBlockRef As BlockReference = Nothing
            Dim BaseEntMinPointBlRef, BaseEntMaxPointBlRef As Point3d
            Dim StrBackGroundBlockNameLocal As String
            If retval Then
                Select Case BaseEnt.GetType.Name
                    Case GetType(BlockReference).Name
                        Dim AttAlignedFound As Boolean = False
                        Dim BlockRef As BlockReference = DirectCast(BaseEnt, BlockReference)

                        ' Prüfung auf ausgerichtete Attribute
                        If Not BlockRef.AttributeCollection Is Nothing AndAlso BlockRef.AttributeCollection.Count > 0 Then
                            ' An attribute counts as aligned when it is not left-justified and its
                            ' Position X matches its AlignmentPoint X within 0.00001; the first
                            ' such attribute is enough to switch to the manual extents calculation
                            ' below.
                            For Each AttRefId As ObjectId In BlockRef.AttributeCollection
                                Dim AttRef As AttributeReference = DirectCast(TrAct.GetObject(AttRefId, OpenMode.ForRead), AttributeReference)
                                AttRef.Draw()
                                If AttRef.HorizontalMode <> TextHorizontalMode.TextLeft AndAlso _
                                   Math.Abs(AttRef.Position.X - AttRef.AlignmentPoint.X) < 0.00001 Then
                                    AttAlignedFound = True
                                    Exit For
                                End If
                            Next
                        End If

                        If AttAlignedFound Then
                            ' The returned array is used as min point at index 0 and max point at
                            ' index 1. A box of exactly origin to origin is treated as empty and
                            ' replaced by a zero-size box at the insertion point, so the attribute
                            ' points added afterwards do not stretch the box back to the origin.
                            Dim BlDefExtPoints As Point3d() = BlockDefExtents(TrAct, BlockRef.BlockTableRecord, False)
                            Dim BlRefExtents As New Extents3d(BlDefExtPoints(0), BlDefExtPoints(1))
                            If BlRefExtents.MinPoint = Point3d.Origin AndAlso BlRefExtents.MaxPoint = Point3d.Origin Then
                                BlRefExtents = New Extents3d(BlockRef.Position, BlockRef.Position)
                            End If

                            For Each AttRefId As ObjectId In BlockRef.AttributeCollection
                                Dim AttRef As AttributeReference = DirectCast(TrAct.GetObject(AttRefId, OpenMode.ForRead), AttributeReference)
                                AttRef.Draw()
                                ' Blank or whitespace-only attributes are skipped, so empty
                                ' attribute text never enlarges the background.
                                If AttRef.TextString.Trim.Length > 0 Then
                                    Dim AttExtents As Extents3d = AttRef.GeometricExtents
                                    If AttRef.HorizontalMode <> TextHorizontalMode.TextLeft AndAlso _
                                       Math.Abs(AttRef.Position.X - AttRef.AlignmentPoint.X) < 0.00001 Then
                                        ' Centred attributes have their extents shifted left by
                                        ' half their width, right-aligned ones by their full
                                        ' width. Example: extents X 10..14 give a width of 4;
                                        ' centred adds 8..12, right-aligned adds 6..10. Y and Z
                                        ' are taken unchanged.
                                        Select Case AttRef.HorizontalMode
                                            Case TextHorizontalMode.TextCenter
                                                Dim AttOffsetX As Double = (AttExtents.MaxPoint.X - AttExtents.MinPoint.X) / 2
                                                BlRefExtents.AddPoint(New Point3d(AttExtents.MinPoint.X - AttOffsetX, AttExtents.MinPoint.Y, AttExtents.MinPoint.Z))
                                                BlRefExtents.AddPoint(New Point3d(AttExtents.MaxPoint.X - AttOffsetX, AttExtents.MaxPoint.Y, AttExtents.MaxPoint.Z))
                                            Case TextHorizontalMode.TextRight
                                                Dim AttOffsetX As Double = AttExtents.MaxPoint.X - AttExtents.MinPoint.X
                                                BlRefExtents.AddPoint(New Point3d(AttExtents.MinPoint.X - AttOffsetX, AttExtents.MinPoint.Y, AttExtents.MinPoint.Z))
                                                BlRefExtents.AddPoint(New Point3d(AttExtents.MaxPoint.X - AttOffsetX, AttExtents.MaxPoint.Y, AttExtents.MaxPoint.Z))
                                            Case Else
                                                BlRefExtents.AddPoint(AttExtents.MinPoint)
                                                BlRefExtents.AddPoint(AttExtents.MaxPoint)
                                        End Select
                                    Else
                                        BlRefExtents.AddPoint(AttExtents.MinPoint)
                                        BlRefExtents.AddPoint(AttExtents.MaxPoint)
                                    End If
                                End If
                            Next

                            BaseEntMinPoint = BlRefExtents.MinPoint
                            BaseEntMaxPoint = BlRefExtents.MaxPoint
                        Else
                            ' Without aligned attributes the extents come from getBlockRefExtents,
                            ' and its Boolean result decides whether the routine goes on.
                            retval = getBlockRefExtents(TrAct, BlockRef, True, BaseEntMinPoint, BaseEntMaxPoint, True)
                        End If

                        If Not retval Then
                            MessageAdd2("Fehler bei Ermittlung der Extents (Handle: &h" & Hex(BaseEnt.Handle.Value) & ")", Nothing, MsgTypes.Standard, False, Nothing)
                        End If

                    ' Single-line text uses its GeometricExtents directly; it is already unrotated
                    ' at this point, so the box is axis-aligned.
                    Case GetType(DBText).Name
                        Dim TextRef As DBText = DirectCast(BaseEnt, DBText)
                        TextRef.Draw()
                        BaseEntMinPoint = TextRef.GeometricExtents.MinPoint
                        BaseEntMaxPoint = TextRef.GeometricExtents.MaxPoint

                End Select
            End If

            If retval Then
                Try
                    StrBackGroundBlockNameLocal = OOCDrawFuncPropsA.BackGroundBlockName
                    ' A name containing "<<" is treated as a formula. It is evaluated with the
                    ' kernel object's attributes, its first vertex and the display scale, so the
                    ' object needs at least one vertex.
                    If StrBackGroundBlockNameLocal.Contains("<<") Then
                        StrBackGroundBlockNameLocal = KernelConnDoc.Kernel_FormulaEval(StrBackGroundBlockNameLocal, KernelGeomObj.Attributes _
                                                                                  , CType(KernelGeomObj.Vertizes(0), OOCGeomBaseXYZR), DispRepInfo.DrawScale, Nothing)
                    End If
                    Dim BlName As String = BlockNameToFullName(TrAct, KernelConnDoc.AcadDocDB, StrBackGroundBlockNameLocal, OOCConfig_BlockPaths, KernelConnDoc.BlInsert_SearchAllDirectories)
                    Dim LayerID As ObjectId = createLayer(TrAct, KernelConnDoc.AcadDocDB, "0", 7, -1, 0.0, "", True, True, 0)
                    ' Inserting at the origin with unit scale and zero rotation means the measured
                    ' extents describe the block definition alone; the scale and offset applied
                    ' later are derived from them.
                    TmpBlockRefId = BlockRefInsert(TrAct, ModelSpace, BlName, Point3d.Origin, LayerID, New Scale3d(1.0, 1.0, 1.0), 0.0, True, MsgTypes.Standard)
                    If TmpBlockRefId.IsValid Then
                        TmpBlockRef = DirectCast(TrAct.GetObject(TmpBlockRefId, OpenMode.ForWrite), BlockReference)
                        retval = getObjectExtents(CType(TmpBlockRef.AcadObject, Autodesk.AutoCAD.Interop.Common.AcadEntity), BaseEntMinPointBlRef, BaseEntMaxPointBlRef)
                    Else
                        MessageAdd2("Fehler bei Erstellung des Hintergrundblocks (Blockname '" & OOCDrawFuncPropsA.BackGroundBlockName & "')  nicht gefunden)", Nothing, MsgTypes.Standard, False, Nothing)
                    End If

                Catch ex As System.Exception
                    retval = False
                    MessageAdd2("Fehler bei Erstellung des Hintergrundblocks", ex, MsgTypes.Standard, False, Nothing)
                Finally
                    ' On any failure after a successful insertion the temporary reference is
                    ' erased and cleared, so the placement block below is skipped and no
                    ' half-built background is returned.
                    If Not retval AndAlso TmpBlockRefId.IsValid Then
                        Dim TmpBlockRef2 As BlockReference = DirectCast(TrAct.GetObject(TmpBlockRefId, OpenMode.ForWrite), BlockReference)
                        TmpBlockRef2.Erase()
                        TmpBlockRef = Nothing
                    End If
                End Try

            End If

            If retval AndAlso Not TmpBlockRef Is Nothing Then

                ' Mittelpunkt ermitteln (Ext. Basisobjekt)
                Dim BaseEntCenterPoint = New Point3d((BaseEntMinPoint.X + BaseEntMaxPoint.X) / 2, _
                                      (BaseEntMinPoint.Y + BaseEntMaxPoint.Y) / 2, _
                                      (BaseEntMinPoint.Z + BaseEntMaxPoint.Z) / 2)
                ' The border distance comes from the configuration. If a multiplier formula is
                ' set, its result is parsed with Val after turning commas into dots, so "1,5"
                ' gives 1.5. A result of zero, a negative value or unparseable text leaves the
                ' distance unchanged.
                Dim BaseEntBorderDist = OOCDrawFuncPropsA.BackGroundBlockDist

                ' FormulaEval für eine variable Parametrisierung des Abstands zum Hintergrundblock
                If OOCDrawFuncPropsA.TxtBorderScaleMultiplierAtt.Trim.Length > 0 Then
                    Dim StrTxtBorderScaleMultiplierAtt As String
                    StrTxtBorderScaleMultiplierAtt = KernelConnDoc.Kernel_FormulaEval(OOCDrawFuncPropsA.TxtBorderScaleMultiplierAtt, KernelGeomObj.Attributes, Nothing, 0.0, Nothing)
                    Dim TxtBorderScaleMultiplierAttValue As Double = Val(StrTxtBorderScaleMultiplierAtt.Replace(",", "."))

                    If TxtBorderScaleMultiplierAttValue > 0.0 Then
                        BaseEntBorderDist *= TxtBorderScaleMultiplierAttValue
                    End If

                End If

                ' Resultierende Ausdehnung für Hintergrundobjekt
                Dim BaseEntBorderDistX = _
                  BaseEntMaxPoint.X - BaseEntMinPoint.X + ((2 * BaseEntBorderDist) * If(TypeOf BaseEnt Is BlockReference, CType(BaseEnt, BlockReference).ScaleFactors.X, 1.0))
                ' Target width and height are the base extents plus the border on both sides. For
                ' block references the border is multiplied by the reference's X or Y scale
                ' factor; for text by 1. Example: width 20, border 2, scale 1.5 gives 20 + 4 * 1.5
                ' = 26.
                Dim BaseEntBorderDistY = _
                  BaseEntMaxPoint.Y - BaseEntMinPoint.Y + ((2 * BaseEntBorderDist) * If(TypeOf BaseEnt Is BlockReference, CType(BaseEnt, BlockReference).ScaleFactors.Y, 1.0))
                Dim BlRefCenterPoint = New Point3d((BaseEntMinPointBlRef.X + BaseEntMaxPointBlRef.X) / 2, _
                                       (BaseEntMinPointBlRef.Y + BaseEntMaxPointBlRef.Y) / 2, _
                                       (BaseEntMinPointBlRef.Z + BaseEntMaxPointBlRef.Z) / 2)
                ' The background block is scaled by target size divided by its own measured size.
                ' Example: block 10 by 5, target 24 by 9 gives scale factors 2.4 and 1.8, while Z
                ' stays 1. It is then moved by the difference between the two centres and rotated
                ' by the original angle about the base insertion point.
                Dim BlRefBorderDistX = BaseEntMaxPointBlRef.X - BaseEntMinPointBlRef.X
                Dim BlRefBorderDistY = BaseEntMaxPointBlRef.Y - BaseEntMinPointBlRef.Y

                ' Skalierung Blockdefinition
                TmpBlockRef.ScaleFactors = New Scale3d(BaseEntBorderDistX / BlRefBorderDistX,
                                                       BaseEntBorderDistY / BlRefBorderDistY,
                                                       1.0)

                ' Positionierung des Scale-Blocks
                TmpBlockRef.TransformBy(Matrix3d.Displacement(New Vector3d(
                 (BaseEntCenterPoint.X - BlRefCenterPoint.X),
                 (BaseEntCenterPoint.Y - BlRefCenterPoint.Y),
                 (BaseEntCenterPoint.Z - BlRefCenterPoint.Z))))

                ' Rotation in Ursprungslage
                TmpBlockRef.TransformBy(Matrix3d.Rotation( _
                                                    RefEntRotAngle, _
                                                    New Vector3d(0.0, 0.0, 1.0), _
                                                    RefEntInsPoint))

                ' The returned reference is still open for write in the caller's transaction and
                ' already lies in model space.
                RetBlRef = TmpBlockRef

            End If

            ' The base entity is rotated back whether or not the background succeeded, so its
            ' stored geometry is left as it was found.
            If RefEntRotAngle <> 0.0 AndAlso RefEntNeedsRestoreRot Then
                ' Rotation des Ref.Objekts rückgängig machen
                BaseEnt.TransformBy(Matrix3d.Rotation( _
                                                     RefEntRotAngle, _
                                                     New Vector3d(0.0, 0.0, 1.0), _
                                                     RefEntInsPoint))
            End If

            ' Any temporary reference still held after a failure is erased and disposed, so no
            ' stray background block stays in model space.
            If Not retval AndAlso Not TmpBlockRef Is Nothing Then
                TmpBlockRef.Erase()
                TmpBlockRef.Dispose()
                TmpBlockRef = Nothing
            End If

        End If

        Return RetBlRef

    End Function

    ''' <summary>
    ''' Erzeugen einer Polyline auf Basis einer Vertizes-Collection
    ''' </summary>
    ''' <param name="VertArr">Vertizes-Collection</param>
    ''' <param name="Tolerance">Genauigkeit bei Erkennung 1. Pkt == letzter Pkt</param>
    Friend Shared Function createPLineFromVertArr(ByRef VertArr As OOCKernel.TORTERIOArray, ByVal Tolerance As Double) As Polyline

        ' Needs at least two vertices, otherwise Nothing is returned. Only X and Y are used, and
        ' every vertex is added with zero bulge and zero widths, so all segments are straight.
        Dim RetPLine As Polyline = Nothing
        Dim PLine1stPoint As New Point2d
        Dim PLinePoint As Point2d
        Dim i As Integer = 0
        Dim j As Integer = 0

        If Not VertArr Is Nothing AndAlso VertArr.Count > 1 Then

            RetPLine = New Polyline

            For Each KernelGeomVertXyzr As OOCKernel.OOCGeom.OOCGeomBaseXYZR In VertArr

                PLinePoint = New Point2d(KernelGeomVertXyzr.X, KernelGeomVertXyzr.Y)

                If i = 0 Then   ' Punkt sichern
                    PLine1stPoint = PLinePoint
                End If

                ' All vertices except the last are appended; j equals the number of vertices added
                ' so far, so each one goes at the end of the polyline.
                If i < VertArr.Count - 1 Then ' Punkt 1 bis vor letzten Punkt
                    RetPLine.AddVertexAt(j, PLinePoint, 0, 0, 0)
                Else
                    ' When the last vertex lies within Tolerance of the first, it is dropped and
                    ' the polyline is marked closed instead. Example: a square given with 5
                    ' vertices, the last equal to the first, becomes 4 vertices and closed. A
                    ' Tolerance of 0 never closes, and two coincident vertices give a closed
                    ' single-vertex polyline.
                    If PLinePoint.GetDistanceTo(PLine1stPoint) < Tolerance Then
                        ' automatisches Schließen der Linie (bei PLine-End-Pkt. mit PLine-Start-Pkt.)
                        RetPLine.Closed = True
                    Else
                        RetPLine.AddVertexAt(j, PLinePoint, 0, 0, 0)
                    End If
                End If
                i += 1 ' lfd. gültiger Vertex-Index in Collection
                j = i ' aktueller lfd. PLine-Pkt.
            Next

        End If

        Return RetPLine

    End Function

    ''' <summary>
    ''' Strips a trailing ".DWG" in any letter case and appends a marker plus the normalized display
    ''' name. For example, "Valve.dwg" with "Sub 1" gives "Valve_TORTERIODispName_SUB_1".
    ''' </summary>
    Private Shared Function getDynBlockReplaceName(ByVal BlName As String, _
                                                   ByVal DispName As String) As String

        Dim BlNameTmp As String = BlName

        ' The extension check ignores case, and only one trailing extension is cut, so "A.dwg.DWG"
        ' becomes "A.dwg".
        If BlNameTmp.ToUpper.EndsWith(".DWG") Then
            Dim BlNameTmpLen = BlNameTmp.Length
            BlNameTmp = Left(BlNameTmp, BlNameTmpLen - 4)
        End If

        Return BlNameTmp & "_TORTERIODispName_" & getDynBlockReplaceNameChars(DispName)

    End Function

    ''' <summary>
    ''' Trims and uppercases the display name, then swaps umlauts and ß for ASCII letter pairs, and
    ''' turns hyphens, commas and spaces into underscores. Example: " a-b, c " gives "A_B__C".
    ''' Uppercasing first means only the uppercase umlaut forms need checking; other characters pass
    ''' through as they are.
    ''' </summary>
    Private Shared Function getDynBlockReplaceNameChars(ByVal DynDispName As String) As String

        Dim DispNameTmp As String = DynDispName.Trim.ToUpper

        If DispNameTmp.IndexOf("Ä") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, "Ä", "AE")
        End If
        If DispNameTmp.IndexOf("Ö") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, "Ö", "UE")
        End If
        If DispNameTmp.IndexOf("Ü") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, "Ü", "UE")
        End If
        If DispNameTmp.IndexOf("ß") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, "ß", "SS")
        End If
        If DispNameTmp.IndexOf("-") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, "-", "_")
        End If
        If DispNameTmp.IndexOf(",") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, ",", "_")
        End If
        If DispNameTmp.IndexOf(" ") >= 0 Then
            DispNameTmp = Replace(DispNameTmp, " ", "_")
        End If

        Return DispNameTmp

    End Function

    ''' <summary>
    ''' Returns False only when the transaction or the block reference is Nothing, or when moving an
    ''' attribute throws. It returns True when there is nothing to move.
    ''' </summary>
    Private Shared Function doAttMove(ByRef TrAct As Transaction, _
                                     ByRef BlRef As BlockReference, _
                                     ByRef GisGeomInfo As OOCGeomInfo) As Boolean

        Dim retval As Boolean = False

        If Not TrAct Is Nothing AndAlso _
           Not BlRef Is Nothing Then

            ' Moving happens when the reference has attributes and a global offset is set, or
            ' whenever an annotation offset is flagged, even if every offset is zero.
            If (Not CType(BlRef, BlockReference).AttributeCollection Is Nothing AndAlso _
               CType(BlRef, BlockReference).AttributeCollection.Count > 0 AndAlso _
              (GisGeomInfo.AttMoveX <> 0.0 OrElse GisGeomInfo.AttMoveY <> 0.0)) _
                OrElse _
                GisGeomInfo.AttMoveAnnoExists _
            Then
                Try
                    Dim Cnt As Integer = 0
                    Dim BlRefAttCol As AttributeCollection = CType(BlRef, BlockReference).AttributeCollection
                    Dim BlAttVec As Vector3d = New Vector3d(GisGeomInfo.AttMoveX, GisGeomInfo.AttMoveY, 0.0)
                    ' Offsets are multiplied by the reference's X scale factor for both axes.
                    ' Example: scale 2, global offset (1, 0) and AttMoveX0 = 0.5 move the first
                    ' attribute by 3 in X.
                    Dim BlAttTM As Matrix3d = Matrix3d.Displacement(BlAttVec.MultiplyBy(CType(BlRef, BlockReference).ScaleFactors.X))

                    For Each obAttRefId As ObjectId In BlRefAttCol

                        Dim AttRef As AttributeReference = CType(TrAct.GetObject(obAttRefId, OpenMode.ForWrite), AttributeReference)

                        AttRef.TransformBy(BlAttTM)
                        Dim AttRefPosX As Double = 0.0
                        Dim AttRefPosY As Double = 0.0
                        ' Only the first three attributes, in collection order, get their own
                        ' extra offset; later ones receive the global offset alone.
                        Select Case Cnt
                            Case 0
                                AttRefPosX = GisGeomInfo.AttMoveX0
                                AttRefPosY = GisGeomInfo.AttMoveY0
                            Case 1
                                AttRefPosX = GisGeomInfo.AttMoveX1
                                AttRefPosY = GisGeomInfo.AttMoveY1
                            Case 2
                                AttRefPosX = GisGeomInfo.AttMoveX2
                                AttRefPosY = GisGeomInfo.AttMoveY2
                        End Select

                        If AttRefPosX <> 0.0 OrElse AttRefPosY <> 0.0 Then
                            Dim BlAttVec1 As Vector3d = New Vector3d(AttRefPosX, AttRefPosY, 0.0)
                            Dim BlAttTM1 As Matrix3d = Matrix3d.Displacement(BlAttVec1.MultiplyBy(CType(BlRef, BlockReference).ScaleFactors.X))
                            AttRef.TransformBy(BlAttTM1)
                        End If
                        Cnt += 1
                    Next

                    retval = True
                Catch ex As System.Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Versatz der Attribute", ex, MsgTypes.Standard, False, Nothing)
                End Try
            Else
                retval = True

            End If
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Ermittelt Info, ob einer der zugeordneten Objektstile einer Annotation darstellt
    ''' </summary>
    ''' <param name="OOCObject">Geom-Objekt</param>
    ''' <param name="DispRepID">Objektstil-ID der Annotation</param>
    Private Shared Function getSubDrawFuncAnnotation(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject, ByRef DispRepID As Integer) As OOCObjectDrawFunc

        Dim retval As OOCObjectDrawFunc = Nothing

        If Not OOCObject Is Nothing AndAlso _
           Not OOCObject.OOCDrawFuncColl(False) Is Nothing AndAlso _
           OOCObject.OOCDrawFuncColl(False).Count > 0 Then

            ' The first draw function whose display representation ID matches and whose property
            ' subtype is exactly a block reference annotation or a text annotation wins; if none
            ' matches, Nothing is returned.
            For Each DrawFunc As OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                If CType(DrawFunc.OOCDispRep, OOCBaseClass).ID = DispRepID Then
                    Select Case DrawFunc.OOCDrawFuncPropsSubType.GetType
                        Case GetType(OOCObjectDrawFuncProps_BlockRefAnno) ' Blockreferenz-Annotation
                            retval = DrawFunc
                            Exit For

                        Case GetType(OOCObjectDrawFuncProps_TextAnno) ' Text-Annotation
                            retval = DrawFunc
                            Exit For

                        Case Else
                    End Select
                End If
            Next

        End If

        getSubDrawFuncAnnotation = retval

    End Function

    ''' <summary>
    ''' Ermittelt Info, ob einer der zugeordneten Objektstile eine Polyline darstellt
    ''' </summary>
    ''' <param name="OOCObject">Geom-Objekt</param>
    ''' <param name="DispRepID">Objektstil-ID der Polyline</param>
    Private Shared Function getSubDrawFuncPLine(ByRef OOCObject As OOCConfig.OOCConfigData.OOCObject, ByRef DispRepID As Integer) As OOCObjectDrawFunc

        Dim retval As OOCObjectDrawFunc = Nothing

        If Not OOCObject Is Nothing AndAlso _
           Not OOCObject.OOCDrawFuncColl(False) Is Nothing AndAlso _
           OOCObject.OOCDrawFuncColl(False).Count > 0 Then

            ' Same search as for annotations, but it accepts only the exact property types for a
            ' plain or dissolved polyline, and the first match in collection order is returned.
            For Each DrawFunc As OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                If CType(DrawFunc.OOCDispRep, OOCBaseClass).ID = DispRepID Then
                    Select Case DrawFunc.OOCDrawFuncPropsSubType.GetType
                        Case GetType(OOCObjectDrawFuncProps_PLine) ' Polyline im GIS-Modus
                            retval = DrawFunc
                            Exit For

                        Case GetType(OOCObjectDrawFuncProps_PLineDissolved) ' Polyline (aufgelöst im GIS-Modus)
                            retval = DrawFunc
                            Exit For

                        Case Else
                    End Select
                End If
            Next

        End If

        getSubDrawFuncPLine = retval

    End Function

End Class

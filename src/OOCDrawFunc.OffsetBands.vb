' Builds the geometry for offset bands along kernel line and polygon objects in an AutoCAD
' drawing. A base outline is first split into polylines, so that segments starting at vertices of
' listed neighbour objects are dropped. Each piece is then either offset by a single distance or
' turned into a hatched band lying between two offsets. Offset distances come from configured
' values or attribute formulas evaluated by the kernel, and relative values are scaled per
' thousand of the display scale. The band path runs from prepareOffsetBandHatches into
' prepareOffsetBandHatchSingle, which needs the caller's open transaction and model space because
' hatch loops are built from database-resident boundaries.
Imports TORTERIO_GIS_Conn
Imports TORTERIO.HMap.HMapDGM
Imports System.Runtime.InteropServices
Imports System.Convert
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.Oracle
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Acd = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices


Partial Public Class OOCDrawFunc


    ''' <summary>
    ''' Splits SourcePoly into the parts whose segments do not start at a vertex belonging to a
    ''' neighbour listed in OOCObjIDsNeighboursNoDispRep. A vertex may carry a neighbour's external
    ''' ID in TempStr, which is mapped to an object ID and looked up by its string form in the
    ''' hashtable. Returns SourcePoly itself when nothing is hidden, otherwise new polylines that
    ''' the caller owns.
    ''' </summary>
    Private Shared Function prepareBasePoly_splitPolybyNeighbourOOCObjectID(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef Theme As OOCKernel.cOOCTheme, _
                               ByRef SourcePoly As Curve, _
                               ByRef KernelVertizes As OOCKernel.TORTERIOArray, _
                               ByRef OOCObjIDsNeighboursNoDispRep As Hashtable) As DBObjectCollection
        Dim rColl As New DBObjectCollection
        Dim Vertex As OOCKernel.OOCGeom.OOCGeomBaseXYZR
        ' Holds one PntVisibleStart per vertex; its flag tells whether the segment beginning at
        ' that vertex is kept.
        Dim VertexPl As New Collection
        Dim fFirst As Boolean = True
        Dim fStartFree As Boolean = True
        ' The previous vertex's IDs are remembered so that a run of vertices from the same
        ' neighbour needs only one kernel lookup; -1 means there was no previous neighbour.
        Dim ExternalID_Old As Long = -1
        Dim OOCObjectID_Old As Long = -1
        Dim fDisplayVisible As Boolean = True
        Dim fDoSplit As Boolean = False
        Dim ThisExternalID As Long
        Dim ThisOOCObjectID As Long
        '#######################
        For Each Vertex In KernelVertizes
            If (Not (Vertex.TempStr Is Nothing)) AndAlso (Vertex.TempStr.Length > 0) Then
                ThisExternalID = CLng(Vertex.TempStr)
                ' The object ID is reused when the external ID repeats; otherwise the kernel is
                ' asked, and it yields -1 if the object or its ID attribute is not found.
                ThisOOCObjectID = CLng(IIf(ThisExternalID = ExternalID_Old, OOCObjectID_Old, _
                               getOOCObjectIDFromExternalID(KernelConnDoc, Theme, ThisExternalID)))
                If fFirst Then
                    ' The first vertex is hidden whenever its neighbour is in the table.
                    fStartFree = (Not OOCObjIDsNeighboursNoDispRep.ContainsKey(ThisOOCObjectID.ToString))
                    VertexPl.Add(New OOCDrawFunc.PntVisibleStart(New Point3d(Vertex.X, Vertex.Y, Vertex.Z), fStartFree))
                    fFirst = False
                    fDisplayVisible = fStartFree
                    If Not fStartFree Then fDoSplit = True
                Else
                    Dim fNextFree As Boolean
                    ' A vertex of the same object as the previous one keeps the previous flag,
                    ' which skips the hashtable lookup.
                    If ThisOOCObjectID = OOCObjectID_Old Then
                        fNextFree = fDisplayVisible
                    Else
                        fNextFree = Not OOCObjIDsNeighboursNoDispRep.ContainsKey(ThisOOCObjectID.ToString)
                    End If
                    VertexPl.Add(New OOCDrawFunc.PntVisibleStart(New Point3d(Vertex.X, Vertex.Y, Vertex.Z), fNextFree))
                    ' Any hidden vertex forces the split path below.
                    If (Not fNextFree) Then fDoSplit = True
                    fDisplayVisible = fNextFree
                End If
                ExternalID_Old = ThisExternalID
                OOCObjectID_Old = ThisOOCObjectID
            Else
                ' Vertices without a neighbour ID are always visible and clear the ID cache, so
                ' the next tagged vertex gets a fresh lookup.
                fDisplayVisible = True
                VertexPl.Add(New OOCDrawFunc.PntVisibleStart(New Point3d(Vertex.X, Vertex.Y, Vertex.Z), fDisplayVisible))
                fFirst = False
                ExternalID_Old = -1
                OOCObjectID_Old = -1
            End If
        Next

        '#######################
        If (fDoSplit) Then
            Dim OldPoly As Polyline = Nothing
            Dim Cpl1 As OOCDrawFunc.PntVisibleStart
            ' RetPolyN is the next insert index and is reset with each new polyline.
            Dim RetPolyN As Integer = 0
            ' A visible vertex starts or extends a polyline; a hidden one adds its point as the
            ' end of the current run and closes it, so the segment leaving it is dropped. Flags
            ' T,T,F,T,T on V1..V5 give [V1,V2,V3] and [V4,V5]; a second hidden vertex in a row
            ' adds nothing.
            For Each Cpl1 In VertexPl
                If (Cpl1.VisibleStart) Then
                    If (OldPoly Is Nothing) Then
                        OldPoly = New Polyline : RetPolyN = 0
                    End If
                    OldPoly.AddVertexAt(RetPolyN, New Point2d(Cpl1.Pnt.X, Cpl1.Pnt.Y), 0, 0, 0)
                    RetPolyN += 1
                Else
                    If (Not OldPoly Is Nothing) Then
                        OldPoly.AddVertexAt(RetPolyN, New Point2d(Cpl1.Pnt.X, Cpl1.Pnt.Y), 0, 0, 0)
                        rColl.Add(OldPoly)
                        OldPoly = Nothing
                    End If
                End If
            Next
            ' A trailing run with only one vertex has no segment, so it is disposed instead of
            ' returned.
            If (Not OldPoly Is Nothing) Then
                If (OldPoly.NumberOfVertices > 1) Then
                    rColl.Add(OldPoly)
                Else
                    OldPoly.Dispose()
                End If
                OldPoly = Nothing
            End If
            If (rColl.Count > 0) Then
                '#Polys untereinander verbinden
                Dim FirstPoly As Polyline = rColl.Item(0)
                Dim LastPoly As Polyline = rColl.Item(rColl.Count - 1)
                ' When the first piece starts where the last one ends, the outline was a closed
                ' ring cut open, and the pieces touching across the start vertex are merged.
                If (FirstPoly.StartPoint.DistanceTo(LastPoly.EndPoint) < KernelConnDoc.Tolerance) Then
                    If (rColl.Count > 1) Then
                        '#letzte Poly drin
                        Dim StartPointCol As New Point3dCollection
                        LastPoly.GetStretchPoints(StartPointCol)
                        ' The last piece's points, except its end point, are prepended because
                        ' that end point equals the first piece's start. Walking backwards and
                        ' inserting at 0 keeps their order: [V4,V5] merged with [V1,V2,V3] gives
                        ' [V4,V1,V2,V3] when V5 lies on V1.
                        For ii As Integer = (StartPointCol.Count - 2) To 0 Step -1
                            Dim StartP As Point3d = StartPointCol.Item(ii)
                            FirstPoly.AddVertexAt(0, New Point2d(StartP.X, StartP.Y), 0, 0, 0)
                        Next
                        LastPoly.Dispose()
                        rColl.RemoveAt(rColl.Count - 1)
                    Else
                        ' A single piece that closes on itself is kept as a closed polyline
                        ' without the doubled end vertex. With two or fewer vertices it would
                        ' collapse, so it is dropped.
                        If (FirstPoly.NumberOfVertices > 2) Then
                            '#wenn der letzte Punkt gleich dem ersten, dann diesen rauswerfen
                            FirstPoly.RemoveVertexAt(FirstPoly.NumberOfVertices - 1)
                            FirstPoly.Closed = True
                        Else
                            '#wieder löschen
                            rColl.Remove(FirstPoly)
                            FirstPoly.Dispose()
                        End If
                    End If
                End If
            End If
        Else
            ' The Visual Basic Collection is 1-based, so Item(1) is the first vertex; the source
            ' curve itself is returned, not a new polyline.
            If (CType(VertexPl.Item(1), OOCDrawFunc.PntVisibleStart).VisibleStart) Then rColl.Add(SourcePoly)
        End If
        '#######################
        Return rColl
    End Function

    ''' <summary>
    ''' Sums the trapezoid term of each edge, including the closing edge from the last point back to
    ''' the first, and reports True for a positive sum. Needs at least one point, since the closing
    ''' term reads Item(0).
    ''' </summary>
    Private Shared Function getClockWise(ByRef Vertizes As Point3dCollection) As Boolean
        Dim SumA As Double = 0.0
        For ii As Integer = 0 To Vertizes.Count - 2
            SumA += (Vertizes.Item(ii + 1).X - Vertizes.Item(ii).X) * (Vertizes.Item(ii + 1).Y + Vertizes.Item(ii).Y) / 2.0
        Next
        '#letztes Segment: erster-letzter Punkt
        SumA += (Vertizes.Item(0).X - Vertizes.Item(Vertizes.Count - 1).X) * (Vertizes.Item(0).Y + Vertizes.Item(Vertizes.Count - 1).Y) / 2.0
        ' The sum is the signed enclosed area, negative for counter-clockwise order. For
        ' (0,0),(1,0),(1,1),(0,1) the edges give 0+0-1+0 = -1, so this order returns False. A
        ' single point gives 0 and returns False.
        Return SumA > 0.0
    End Function

    ''' <summary>
    ''' Maps a theme's external ID to the value of the object's TORTERIOKey_OOCObjectID attribute.
    ''' Returns -1 when the kernel finds no object, and also when any step throws, such as a missing
    ''' attribute or a value CLng cannot convert.
    ''' </summary>
    Private Shared Function getOOCObjectIDFromExternalID(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByRef Theme As OOCKernel.cOOCTheme, _
                                                         ByVal ExternalID As Long) As Long
        Dim retOOCObjID As Long = -1
        Try
            Dim GeomBase As OOCKernel.OOCGeom.OOCGeomBase = KernelConnDoc.Kernel_GetObjectByExternalID(Theme, ExternalID)
            If (Not GeomBase Is Nothing) Then
                retOOCObjID = CLng(CType(GeomBase.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString)
            End If
        Catch ex As Exception
            retOOCObjID = -1
        End Try
        Return retOOCObjID
    End Function

    ''' <summary>
    ''' Offsets every base polyline by one distance and hands the result back through
    ''' RetPolyCollection; returns True only when that collection is non-empty. When the distance is
    ''' within tolerance of zero, RetPolyCollection becomes BasePolys itself and nothing is
    ''' disposed. Otherwise the base polylines are disposed after offsetting, so the caller must not
    ''' use them again.
    ''' </summary>
    Private Shared Function prepareOffsetPolys(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                               ByRef BasePolys As DBObjectCollection, _
                                               ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                               ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                               ByVal DispRepScale As Double, ByRef OffSetToOuterSign As Double, _
                                               ByRef RetPolyCollection As DBObjectCollection, _
                                               Optional ByVal DistMultiplicator As Double = 1.0) As Boolean
        Dim rB As Boolean = False
        Try
            If (Not BasePolys Is Nothing) AndAlso (BasePolys.Count > 0) Then
                Dim UnitOffsetDist As Double = 0.0
                Dim sb As String
                Dim sT As String
                ' A non-empty OffsetDistAttribute overrides OffsetDist. If it contains '=', the
                ' text from the '=' on is evaluated by the kernel against the object's attributes;
                ' otherwise it is read as a literal number.
                sb = OOCDrawFuncPropsA.OffsetDistAttribute
                If sb.Length > 0 Then
                    If sb.IndexOf("=") >= 0 Then
                        sT = sb.Substring(sb.IndexOf("="))
                        ' Val reads only a period as decimal separator, stops at the first
                        ' character it cannot parse and returns 0 when nothing is numeric, hence
                        ' the comma replacement.
                        UnitOffsetDist = CDbl(Val(KernelConnDoc.Kernel_FormulaEval(sT, KernelGeomObj.Attributes, Nothing, _
                                          DispRepScale, Nothing).Replace(",", ".")))
                    Else
                        UnitOffsetDist = CDbl(Val(sb.Replace(",", ".")))
                    End If
                Else
                    UnitOffsetDist = CDbl(OOCDrawFuncPropsA.OffsetDist)
                End If
                If (System.Math.Abs(UnitOffsetDist) < KernelConnDoc.Tolerance) Then
                    RetPolyCollection = BasePolys
                Else
                    UnitOffsetDist *= DistMultiplicator
                    ' Relative distances are thousandths of the display scale: 5 at scale 500
                    ' gives 5 / 1000 * 500 = 2.5 drawing units.
                    If Not OOCDrawFuncPropsA.OffsetDistIsAbsolute Then
                        UnitOffsetDist = UnitOffsetDist / 1000.0 * DispRepScale
                    End If
                    ' Type 2 themes get a plain arc offset and type 3 a polygon offset whose side
                    ' is chosen by OffSetToOuterSign. For any other type RetPolyCollection keeps
                    ' whatever the caller passed in, yet the base polylines are still disposed.
                    If (KernelGeomObj.Theme.Type = 2) Then
                        RetPolyCollection = Kernel_GetArcOffset( _
                             KernelConnDoc, BasePolys, UnitOffsetDist)
                    ElseIf (KernelGeomObj.Theme.Type = 3) Then
                        RetPolyCollection = Kernel_GetPolyOffset( _
                             KernelConnDoc, BasePolys, UnitOffsetDist, OffSetToOuterSign)
                    End If
                    '#Kosmetik
                    For Each DBObj As DBObject In BasePolys
                        DBObj.Dispose()
                    Next
                End If
                rB = Not (RetPolyCollection Is Nothing) AndAlso (RetPolyCollection.Count > 0)
            End If
        Catch ex As Exception
            ' Errors are only logged, and the function then returns False.
            MessageAdd2("Fehler bei Versatzberechnung", ex, MsgTypes.Error, False, Nothing)
        End Try
        Return rB
    End Function

    ''' <summary>
    ''' Builds one hatch per band lying between two parallel offsets of each base curve, centred on
    ''' the offset distance and as wide as Width. Hatches come back in RetHatchCollection, which is
    ''' always recreated; returns True when at least one hatch was made. A Width within tolerance of
    ''' zero produces no hatches.
    ''' </summary>
    Private Shared Function prepareOffsetBandHatches(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                                       ByRef TrAct As Transaction, _
                                                                       ByRef ModSp As BlockTableRecord, _
                                                                       ByRef BasePolys As DBObjectCollection, _
                                                                       ByRef KernelGeomObj As OOCKernel.OOCGeom.OOCGeomBase, _
                                                                       ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                                                       ByVal DispRepScale As Double,
                                                                       ByRef OffSetToOuterSign As Double, _
                                                                       ByRef RetHatchCollection As DBObjectCollection) As Boolean
        Dim rB As Boolean = False
        RetHatchCollection = New DBObjectCollection
        Try
            If (Not BasePolys Is Nothing) AndAlso (BasePolys.Count > 0) Then
                If (System.Math.Abs(CDbl(OOCDrawFuncPropsA.Width)) > KernelConnDoc.Tolerance) Then
                    Dim TempOffsetA As Double
                    Dim TempOffsetB As Double
                    Dim TempOffsetWidth As Double
                    ' The centre offset defaults to OffsetDist and is overridden by
                    ' OffsetDistAttribute, parsed the same way as in prepareOffsetPolys.
                    Dim obA As Double = OOCDrawFuncPropsA.OffsetDist
                    '#neu 20.09.12: Offset kann nun attributgesteuert sein
                    If OOCDrawFuncPropsA.OffsetDistAttribute.Trim.Length > 0 Then
                        Dim sb As String
                        Dim sT As String
                        sb = OOCDrawFuncPropsA.OffsetDistAttribute
                        If sb.Length > 0 Then
                            If sb.IndexOf("=") >= 0 Then
                                sT = sb.Substring(sb.IndexOf("="))
                                obA = CDbl(Val(KernelConnDoc.Kernel_FormulaEval(sT, KernelGeomObj.Attributes, Nothing, _
                                                  DispRepScale, Nothing).Replace(",", ".")))
                            Else
                                obA = CDbl(Val(sb.Replace(",", ".")))
                            End If
                        End If
                    End If
                    ' The two borders lie half a width either side of the centre offset. With a
                    ' relative offset of 10, a width of 4 and scale 500, A = 5 + 1 = 6, B = 5 - 1
                    ' = 4 and the width is 2.
                    If OOCDrawFuncPropsA.OffsetDistIsAbsolute Then
                        TempOffsetA = obA + OOCDrawFuncPropsA.Width / 2.0
                        TempOffsetB = obA - OOCDrawFuncPropsA.Width / 2.0
                        TempOffsetWidth = OOCDrawFuncPropsA.Width
                    Else
                        TempOffsetA = obA / 1000.0 * DispRepScale + OOCDrawFuncPropsA.Width / 1000.0 * DispRepScale / 2.0
                        TempOffsetB = obA / 1000.0 * DispRepScale - OOCDrawFuncPropsA.Width / 1000.0 * DispRepScale / 2.0
                        TempOffsetWidth = OOCDrawFuncPropsA.Width / 1000.0 * DispRepScale
                    End If
                    '#neu 30.04.17: kleine Abweichungen aufgefangen 
                    TempOffsetA = Math.Round(TempOffsetA, 8)
                    TempOffsetB = Math.Round(TempOffsetB, 8)
                    

                    ' An optional width formula may carry a label before ':'. Mid is 1-based, so
                    ' IndexOf + 2 starts just after the colon, and 'f: a*2' evaluates 'a*2'. A
                    ' non-zero result scales both offsets and the width, which moves the centre
                    ' line as well; an empty or zero result leaves them unchanged.
                    If Not OOCDrawFuncPropsA.WidthMultiplyFormula Is Nothing AndAlso OOCDrawFuncPropsA.WidthMultiplyFormula.Trim.Length > 0 Then
                        Dim sb As String
                        Dim sT As String
                        sb = OOCDrawFuncPropsA.WidthMultiplyFormula.Trim
                        If sb.IndexOf(":"c) >= 0 Then sb = Mid(sb, sb.IndexOf(":"c) + 2).Trim
                        sT = KernelConnDoc.Kernel_FormulaEval(sb, KernelGeomObj.Attributes, Nothing, _
                                              DispRepScale, Nothing).Trim
                        If sT.Length > 0 Then
                            Dim valT As Double = CDbl(Val(sT.Replace(",", ".")))
                            If valT <> 0 Then
                                TempOffsetA *= valT
                                TempOffsetB *= valT
                                TempOffsetWidth *= valT
                            End If
                        End If
                    End If
                    ' For each base curve the A and B offsets are computed in turn, and the second
                    ' is attempted only if the first succeeded. Type 2 themes offset with sign
                    ' 1.0, type 3 with OffSetToOuterSign; other types compute no offsets.
                    For Each [CObj] As Curve In BasePolys
                        Dim BandPolyObject As New BandPolyObject([CObj])
                        If (KernelGeomObj.Theme.Type = 2) Then
                            If BandPolyObject.fOffsetsOK Then BandPolyObject.fOffsetsOK = BandPolyObject.Offset(KernelConnDoc.AcadDoc, TempOffsetA, 1.0, _
                                                                                       BandPolyObject.fPolyOffsetsA)
                            If BandPolyObject.fOffsetsOK Then BandPolyObject.fOffsetsOK = BandPolyObject.Offset(KernelConnDoc.AcadDoc, TempOffsetB, 1.0, _
                                                                                BandPolyObject.fPolyOffsetsB)
                        ElseIf ((KernelGeomObj.Theme.Type = 3)) Then
                            If BandPolyObject.fOffsetsOK Then BandPolyObject.fOffsetsOK = BandPolyObject.Offset(KernelConnDoc.AcadDoc, TempOffsetA, OffSetToOuterSign, _
                                                                            BandPolyObject.fPolyOffsetsA)
                            If BandPolyObject.fOffsetsOK Then
                                BandPolyObject.fOffsetsOK = BandPolyObject.Offset(KernelConnDoc.AcadDoc, TempOffsetB, OffSetToOuterSign, _
                                                                            BandPolyObject.fPolyOffsetsB)
                            End If
                        End If
                        '#
                        Dim fKeepDebugObjects As Boolean = False
                        If (fKeepDebugObjects) Then
                            Dim polyBak As Polyline = [CObj]
                            ModSp.AppendEntity(polyBak)
                            TrAct.AddNewlyCreatedDBObject(polyBak, True)
                        End If
                        '#
                        '#alte Version
                        If BandPolyObject.fOffsetsOK Then
                            ' Closed base curves go to the overload that takes the whole band
                            ' object.
                            If BandPolyObject.fBasePoly.Closed Then
                                Dim DBOBandHatch As Hatch = prepareOffsetBandHatchSingle(KernelConnDoc, TrAct, ModSp, BandPolyObject, OOCDrawFuncPropsA, DispRepScale)
                                If (Not DBOBandHatch Is Nothing) Then
                                    RetHatchCollection.Add(DBOBandHatch)
                                Else
                                    MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Basisobjekt: '" & Hex(KernelGeomObj.ExternalID) & "')", Nothing, MsgTypes.Warning, False, Nothing)
                                End If
                            Else
                                '#neuere Version für offene Polys
                                If (BandPolyObject.fPolyOffsetsA.Count = 0) AndAlso (BandPolyObject.fPolyOffsetsB.Count > 0) AndAlso _
                                    (BandPolyObject.fPolyOffsetsSpecial.Count > 0) Then
                                    Dim PBorderA As Polyline = BandPolyObject.fPolyOffsetsSpecial(0)
                                    If PBorderA.Closed Then
                                        PBorderA.Closed = False
                                        PBorderA.AddVertexAt(PBorderA.NumberOfVertices, New Point2d(PBorderA.StartPoint.X, PBorderA.StartPoint.Y), 0, 0, 0)
                                        Dim DBOBandHatch As Hatch = prepareOffsetBandHatchSingle(KernelConnDoc, TrAct, ModSp, _
                                                                                                 PBorderA, CType(BandPolyObject.fPolyOffsetsB(0), Polyline), Nothing, _
                                                                                                 OOCDrawFuncPropsA, DispRepScale)
                                        If (Not DBOBandHatch Is Nothing) Then
                                            RetHatchCollection.Add(DBOBandHatch)
                                        End If
                                    End If
                                End If
                                '#Standardmäßige Verarbeitung der Polys
                                For Each PBorderA As Polyline In BandPolyObject.fPolyOffsetsA
                                    If fKeepDebugObjects Then
                                        Dim PolyBak As Polyline = PBorderA.Clone
                                        ModSp.AppendEntity(PolyBak)
                                        TrAct.AddNewlyCreatedDBObject(PolyBak, True)
                                    End If
                                    Dim PT1 As Point3d = PBorderA.StartPoint
                                    Dim PT2 As Point3d = PBorderA.EndPoint
                                    ' Each A offset is paired with a B offset whose start and end
                                    ' lie within the band width, plus tolerance, of A's start and
                                    ' end, so the matching pieces of a split offset are joined. A
                                    ' matched B is disposed, and the IsDisposed check keeps it
                                    ' from being paired again.
                                    For Each PBorderB As Polyline In BandPolyObject.fPolyOffsetsB
                                        If Not PBorderB.IsDisposed Then
                                            If (PT1.DistanceTo(PBorderB.StartPoint) - TempOffsetWidth < KernelConnDoc.Tolerance) AndAlso _
                                              (PT2.DistanceTo(PBorderB.EndPoint) - TempOffsetWidth < KernelConnDoc.Tolerance) Then
                                                If fKeepDebugObjects Then
                                                    Dim PolyBak As Polyline = PBorderB.Clone
                                                    ModSp.AppendEntity(PolyBak)
                                                    TrAct.AddNewlyCreatedDBObject(PolyBak, True)
                                                End If
                                                Dim DBOBandHatch As Hatch = prepareOffsetBandHatchSingle(KernelConnDoc, TrAct, ModSp, PBorderA, _
                                                                                                         PBorderB, _
                                                                                                         BandPolyObject.fPolyOffsetsSpecial, OOCDrawFuncPropsA, DispRepScale)
                                                If (Not DBOBandHatch Is Nothing) Then
                                                    RetHatchCollection.Add(DBOBandHatch)
                                                    If Not fKeepDebugObjects Then PBorderB.Dispose()
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        Else
                            MessageAdd2("Band konnte nicht vollstaendig erstellt werden (Basisobjekt: '" & Hex(KernelGeomObj.ExternalID) & "')", Nothing, MsgTypes.Warning, False, Nothing)
                        End If
                        ' Disposing the band object may fail; that only raises a warning, so the
                        ' remaining curves are still processed.
                        Try
                            If (Not fKeepDebugObjects) Then
                                BandPolyObject.myDispose()
                            End If
                        Catch ex As Exception
                            MessageAdd2("Banderstellung hat Grenzen nicht lösen können", ex, MsgTypes.Warning, False, Nothing)
                        End Try
                        BandPolyObject = Nothing
                    Next
                End If
                rB = Not (RetHatchCollection Is Nothing) AndAlso (RetHatchCollection.Count > 0)
            End If
        Catch ex As Exception
            MessageAdd2("Fehler bei Versatzberechnung", ex, MsgTypes.Error, False, Nothing)
        End Try
        Return rB
    End Function

    ''' <summary>
    ''' Makes one hatch from two borders. BorderA is extended by BorderB's vertices in reverse and
    ''' closed into a ring that becomes the outermost loop, and each entity in IslandsAdditional
    ''' becomes an inner loop. BorderA is changed in place and ends up erased. Returns Nothing when
    ''' a border is missing or any step throws; the hatch is not appended to any block here, so the
    ''' caller owns it.
    ''' </summary>
    Private Shared Function prepareOffsetBandHatchSingle(ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, _
                                                ByRef TrAct As Transaction, _
                                                ByRef ModSp As BlockTableRecord, _
                                                ByRef BorderA As Polyline, _
                                                ByRef BorderB As Polyline, _
                                                ByRef IslandsAdditional As DBObjectCollection, _
                                                ByRef OOCDrawFuncPropsA As OOCConfig.OOCConfigData.OOCObjectDrawFuncPropA, _
                                                ByVal DispRepScale As Double) As Hatch
        Dim rObj As Hatch = Nothing
        Dim HA As Hatch = Nothing
        If ((Not BorderA Is Nothing) AndAlso (Not BorderB Is Nothing)) Then
            Try
                ' A from (0,0) to (10,0) and B from (0,2) to (10,2) give the ring
                ' (0,0),(10,0),(10,2),(0,2).
                For ii As Integer = BorderB.NumberOfVertices - 1 To 0 Step -1
                    BorderA.AddVertexAt(BorderA.NumberOfVertices, BorderB.GetPoint2dAt(ii), 0, 0, 0)
                Next
                BorderA.Closed = True
                ' AppendLoop takes object IDs, so the boundary must be in the database; it is
                ' added to model space within the caller's transaction unless it is already there.
                If Not BorderA.IsTransactionResident Then
                    ModSp.AppendEntity(BorderA)
                    TrAct.AddNewlyCreatedDBObject(BorderA, True)
                End If
                HA = New Hatch
                HA.Associative = False
                HA.HatchStyle = HatchStyle.Normal
                HA.HatchObjectType = HatchObjectType.HatchObject

                ' The pattern scale follows the same per-thousand display scaling as relative
                ' offsets.
                HA.PatternScale = OOCDrawFuncPropsA.HatchPatternScale * (DispRepScale / 1000.0)
                OOCDrawObjectSingle_SetHatchProperties(TrAct, HA, OOCDrawFuncPropsA, OOCDrawFuncPropsA.HatchPatternAngle, False)
                '#1. Umgrenzung
                Dim ObjIDs As New ObjectIdCollection
                ObjIDs.Add(BorderA.ObjectId)
                HA.AppendLoop(HatchLoopTypes.Outermost, ObjIDs)
                ObjIDs.Dispose()
                ObjIDs = Nothing
                '#Zusätzliche Inseln
                If Not (IslandsAdditional Is Nothing) AndAlso (IslandsAdditional.Count > 0) Then
                    For Each obj As Entity In IslandsAdditional
                        Dim ObjIDs1 As New ObjectIdCollection
                        ' Islands are made database-resident in the same way, and they are not
                        ' erased afterwards.
                        If Not obj.IsTransactionResident Then
                            ModSp.AppendEntity(obj)
                            TrAct.AddNewlyCreatedDBObject(obj, True)
                        End If
                        ObjIDs1.Add(obj.ObjectId)
                        HA.AppendLoop(HatchLoopTypes.Default, ObjIDs1)
                    Next
                End If
                ' The hatch is non-associative, so once it is evaluated it keeps its loops, and
                ' the temporary boundary can be erased.
                HA.EvaluateHatch(True)
                rObj = HA
                BorderA.Erase(True)
            Catch ex As Exception
                ' Cleanup happens only when no hatch was finished: the unfinished hatch is
                ' disposed, and BorderA is erased if it reached the database.
                If (rObj Is Nothing) Then
                    If (Not HA Is Nothing) Then HA.Dispose()
                    If (Not BorderA.ObjectId.IsNull) AndAlso (Not BorderA.IsErased) Then BorderA.Erase(True)
                End If
                MessageAdd2("Band konnte nicht vollstaendig erstellt werden", ex, MsgTypes.Warning, False, Nothing)
            End Try

        End If
        Return rObj
    End Function


End Class

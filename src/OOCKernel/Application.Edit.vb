Imports NetTopologySuite.Geometries
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel

    Partial Public Class Application

#Region "Add / modify / remove geometry"
        ''' <summary>Adds one object. 0 = ok, -1 = ExternalID already present, 1 = unknown theme, 2 = invalid geometry.
        ''' A given GeomArea is not needed: the kernel computes areas from the vertices.</summary>
        Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Collection,
                                Optional ByVal GeomArea As Double = 0, Optional ByVal UpdateComplexDispReps As Boolean = True, Optional ByVal AutoSetAnno As Boolean = False) As Integer
            pUpdateComplexDispReps = UpdateComplexDispReps
            Dim tDrawList As New TORTERIOArray
            ' GeomAddSingle only puts the object into tDrawList on its success path. A failing add
            ' therefore leaves the list empty, and the RetVal check just skips the draw call.
            Dim RetVal As Integer = GeomAddSingle(MsgID, ThemeID, ExternalID, PointArr, Attributes, AutoSetAnno, False, Nothing, tDrawList)
            ' FlushParents runs after the add and before drawing. GeomAddSingle may have set
            ' ParentsDirty on a polygon theme, and the drawing must see the state left after that
            ' flush.
            FlushParents()
            If RetVal = 0 Then DrawObjects(MsgID, tDrawList, True)
            Return RetVal
        End Function

        ''' <summary>Adds the objects of the parallel arrays; returns the number added.</summary>
        Public Function GeomAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray,
                                Optional ByVal GeomAreaArr As TORTERIOArray = Nothing, Optional ByVal UpdateComplexDispReps As Boolean = True, Optional ByVal AutoSetAnno As Boolean = False,
                                Optional ByVal doRestoreAtts As Boolean = False, Optional ByVal OffsetArr As TORTERIOArray = Nothing) As Integer
            pUpdateComplexDispReps = UpdateComplexDispReps
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            ' Only these three arrays are required. The loop runs over ThemeIDArr.Count, so
            ' ExternalIDArr and PointArrArr need at least as many entries. AttributesArr and
            ' OffsetArr may be Nothing or shorter; missing entries become Nothing. GeomAreaArr is
            ' not read.
            If ThemeIDArr Is Nothing OrElse ExternalIDArr Is Nothing OrElse PointArrArr Is Nothing Then Return 0
            For i As Integer = 0 To ThemeIDArr.Count - 1
                Dim tAtts As Collection = If(AttributesArr IsNot Nothing AndAlso i < AttributesArr.Count, TryCast(AttributesArr(i), Collection), Nothing)
                Dim tOffset As OOCGeomBaseXYZR = If(OffsetArr IsNot Nothing AndAlso i < OffsetArr.Count, TryCast(OffsetArr(i), OOCGeomBaseXYZR), Nothing)
                ' Only a return of 0 is counted, so duplicates (-1), unknown themes (1) and
                ' invalid geometry (2) are skipped silently. For example, three entries where the
                ' second has an unknown theme give 2. A PointArrArr entry that is not a
                ' TORTERIOArray becomes Nothing through TryCast, and GeomAddSingle answers 2.
                If GeomAddSingle(MsgID, CInt(ThemeIDArr(i)), CLng(ExternalIDArr(i)), TryCast(PointArrArr(i), TORTERIOArray), tAtts, AutoSetAnno, doRestoreAtts, tOffset, tDrawList) = 0 Then tCount += 1
            Next
            FlushParents()
            ' Unlike the single-object overload, this draws unconditionally; an empty list is
            ' passed on when nothing was added.
            DrawObjects(MsgID, tDrawList, True)
            Return tCount
        End Function

        ''' <summary>
        ''' The checks run in this order: theme, vertices, polygon closure, duplicate ID. An open
        ''' polygon with an existing ID therefore returns 2, not -1. Neither FlushParents nor
        ''' DrawObjects is called here; callers do that once for a whole batch through DrawList.
        ''' </summary>
        Private Function GeomAddSingle(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Collection,
                                       ByVal AutoSetAnno As Boolean, ByVal doRestoreAtts As Boolean, ByVal Offset As OOCGeomBaseXYZR, ByVal DrawList As TORTERIOArray) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing Then Return 1
            ' Only the first entry is type-checked. A point array that is Nothing, empty, or
            ' starts with something other than an OOCGeomBaseXYZR is rejected.
            If PointArr Is Nothing OrElse PointArr.Count = 0 OrElse Not TypeOf PointArr(0) Is OOCGeomBaseXYZR Then
                MessageAdd2("Kernel: Objekt ohne Stützpunkte (Thema " & ThemeID & ", '" & Hex(ExternalID) & "')", Nothing, MsgTypes.Kernel)
                Return 2
            End If
            ' Closure is tested only for polygon themes, within tolerance Tol; lines and points
            ' may be open.
            If tTheme.IsPoly AndAlso Not KernelGeom.IsClosed(PointArr, Tol) Then
                MessageAdd2("Kernel: Polygon nicht geschlossen (Thema " & ThemeID & ", '" & Hex(ExternalID) & "')", Nothing, MsgTypes.Kernel Or MsgTypes.Warning Or MsgTypes.MsgLine)
                Return 2
            End If
            If ExternalID >= 0 AndAlso FindObj(ExternalID) IsNot Nothing Then Return -1

            Dim tObj As OOCGeomBase = CreateGeomObj(tTheme)
            tObj.Theme = tTheme
            tObj.Vertizes = CloneVerts(PointArr)
            tObj.Attributes = CloneAtts(Attributes)
            ' Backed-up attributes are merged over the given ones only on request. The lookup uses
            ' the caller's ExternalID, before any temporary ID replaces it.
            If doRestoreAtts AndAlso pBackupAtts.ContainsKey(ExternalID) Then MergeAtts(tObj, pBackupAtts(ExternalID))
            ' New temporary objects are always IsNew. Objects with a given handle are IsNew only
            ' while GeomModifyEnable is set.
            If ExternalID < 0 Then
                tObj.ExternalID = NewTempID()
                tObj.IsNew = True
            Else
                tObj.ExternalID = ExternalID
                tObj.IsNew = GeomModifyEnable
            End If
            ' Only nodes take an offset, and only its X and Y; Z and R of Offset are ignored.
            If TypeOf tObj Is OOCGeomNode AndAlso Offset IsNot Nothing Then
                DirectCast(tObj, OOCGeomNode).OffsetX = Offset.X
                DirectCast(tObj, OOCGeomNode).OffsetY = Offset.Y
            End If
            tTheme.GeomObjects.Add(tObj)
            ' Adding a polygon marks the theme's parent relations as needing recalculation. The
            ' callers' FlushParents and Draw_All's CalcParents check act on this flag.
            If tTheme.IsPoly Then tTheme.ParentsDirty = True
            'annotation placed automatically on new objects
            If AutoSetAnno AndAlso GeomModifyEnable AndAlso tObj.LabelObjects.Count = 0 Then
                Dim tPos As OOCGeomBaseXYZR = LabelPoint(tObj)
                If tPos IsNot Nothing Then AnnotationAttach(tTheme, NewTempID(), tPos, True, Nothing, Nothing, Nothing)
            End If
            AddDraw(DrawList, tObj)
            Return 0
        End Function

        ''' <summary>New vertices and attributes for an object; doCutting cuts the overlapped polygons of the theme.</summary>
        Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Collection, Optional ByVal doCutting As Boolean = False) As Integer
            ' Same pattern as GeomAdd: collect, FlushParents, draw. A failure returns before
            ' AddDraw, so the list stays empty then.
            Dim tDrawList As New TORTERIOArray
            Dim RetVal As Integer = GeomModifiedSingle(MsgID, ThemeID, ExternalID, PointArr, Attributes, doCutting, tDrawList)
            FlushParents()
            DrawObjects(MsgID, tDrawList, True)
            Return RetVal
        End Function

        ''' <summary>
        ''' ThemeIDArr drives the loop and must not be Nothing. A missing PointArrArr entry yields
        ''' Nothing, which keeps the object's current vertices and changes attributes only.
        ''' </summary>
        Public Function GeomModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, Optional ByVal doCutting As Boolean = False) As Integer
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            For i As Integer = 0 To ThemeIDArr.Count - 1
                Dim tAtts As Collection = If(AttributesArr IsNot Nothing AndAlso i < AttributesArr.Count, TryCast(AttributesArr(i), Collection), Nothing)
                Dim tPts As TORTERIOArray = If(PointArrArr IsNot Nothing AndAlso i < PointArrArr.Count, TryCast(PointArrArr(i), TORTERIOArray), Nothing)
                If GeomModifiedSingle(MsgID, CInt(ThemeIDArr(i)), CLng(ExternalIDArr(i)), tPts, tAtts, doCutting, tDrawList) = 0 Then tCount += 1
            Next
            FlushParents()
            DrawObjects(MsgID, tDrawList, True)
            Return tCount
        End Function

        ''' <summary>
        ''' Returns 1 for an unknown theme or object and 2 for an open polygon. An empty or Nothing
        ''' PointArr is not an error: the old vertices stay and only attributes are merged.
        ''' </summary>
        Private Function GeomModifiedSingle(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Collection, ByVal doCutting As Boolean, ByVal DrawList As TORTERIOArray) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing Then Return 1
            Dim tObj As OOCGeomBase = FindObjOrMsg(tTheme, ExternalID)
            If tObj Is Nothing Then Return 1
            If PointArr IsNot Nothing AndAlso PointArr.Count > 0 Then
                If tTheme.IsPoly AndAlso Not KernelGeom.IsClosed(PointArr, Tol) Then
                    MessageAdd2("Kernel: Polygon nicht geschlossen ('" & Hex(ExternalID) & "')", Nothing, MsgTypes.Kernel)
                    Return 2
                End If
                tObj.Vertizes = CloneVerts(PointArr)
            End If
            ' Attributes are merged, not replaced. This runs even when PointArr was empty.
            MergeAtts(tObj, Attributes)
            tObj.IsChanged = True
            AddDraw(DrawList, tObj)
            'overlapped polygons of the theme lose the overlapping part
            If doCutting AndAlso GeomModifyEnable AndAlso tTheme.IsPoly Then
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                If g IsNot Nothing Then
                    For Each tOther As OOCGeomBase In tTheme.GeomObjects.ToArray
                        If tOther Is tObj OrElse IsAncestor(tObj, tOther) OrElse IsAncestor(tOther, tObj) Then Continue For
                        Dim g2 As Geometry = KernelGeom.ToGeometry(tOther)
                        If g2 Is Nothing OrElse Not g2.Intersects(g) Then Continue For
                        ' Overlaps whose area is at most Tol squared count as touching, not
                        ' overlapping. With Tol = 0.001, anything up to 0.000001 square units is
                        ' ignored.
                        If g2.Intersection(g).Area <= Tol * Tol Then Continue For
                        ' The other polygon keeps only the part outside the modified one. If it
                        ' lies fully inside, the difference has no rings and it is left unchanged.
                        Dim tRings As List(Of TORTERIOArray) = RingsOf(g2.Difference(g))
                        If tRings.Count > 0 Then ApplyPieces(MsgID, tOther, tRings, DrawList)
                    Next
                End If
            End If
            ' The flag is set even without cutting, because new vertices alone can change which
            ' polygon contains which.
            If tTheme.IsPoly Then tTheme.ParentsDirty = True
            Return 0
        End Function

        ''' <summary>The object (new or of another handle) gets the CAD handle ExternalID_NEW.</summary>
        Public Function GeomModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID_NEW As Long, ByVal ExternalID_OLD As Long) As Integer
            ' The object is searched first in the given theme without a message, then across all
            ' themes through FindObjOrMsg. A wrong ThemeID still finds the object. Backup
            ' attributes stored under the old handle are dropped.
            Dim tObj As OOCGeomBase = FindObj(pThemes.Theme_GetByID(ThemeID), ExternalID_OLD)
            If tObj Is Nothing Then tObj = FindObjOrMsg(Nothing, ExternalID_OLD)
            If tObj Is Nothing Then Return 1
            tObj.ExternalID = ExternalID_NEW
            If pBackupAtts.ContainsKey(ExternalID_OLD) Then pBackupAtts.Remove(ExternalID_OLD)
            Return 0
        End Function

        ''' <summary>Inserts the point as vertex into the nearest segment of a line or polygon.</summary>
        Public Function AddVertexToPoly(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal NewPoint As OOCGeomBaseXYZR) As Integer
            ' Returns 1 for an unknown object or a missing point, and 2 for nodes or objects with
            ' fewer than two vertices. The nearest segment is measured as a straight chord, even
            ' when it is an arc. The strict "<" keeps the first segment on ties. Example: vertices
            ' (0,0),(10,0),(10,10) and point (5,1) give distances 1 and 5, so the point is
            ' inserted at index 1.
            Dim tObj As OOCGeomBase = FindObjOrMsg(ThemeOrMsg(ThemeID), ExternalID)
            If tObj Is Nothing OrElse NewPoint Is Nothing Then Return 1
            If TypeOf tObj Is OOCGeomNode OrElse tObj.Vertizes.Count < 2 Then Return 2
            Dim tBest As Integer = -1, tBestDist As Double = Double.MaxValue
            For i As Integer = 0 To tObj.Vertizes.Count - 2
                Dim tSeg As New LineSegment(New Coordinate(tObj.Vertizes(i).X, tObj.Vertizes(i).Y), New Coordinate(tObj.Vertizes(i + 1).X, tObj.Vertizes(i + 1).Y))
                Dim d As Double = tSeg.Distance(New Coordinate(NewPoint.X, NewPoint.Y))
                If d < tBestDist Then tBestDist = d : tBest = i
            Next
            Dim P1 As OOCGeomBaseXYZR = tObj.Vertizes(tBest)
            ' The new vertex is a clone of NewPoint, so the caller's object is not inserted
            ' itself.
            Dim tNew As OOCGeomBaseXYZR = NewPoint.Clone
            'an arc is split into two arcs of the same circle; the new point is put onto the arc
            If P1.Buldge <> 0 Then
                Dim Cx, Cy, R, A1 As Double
                Dim tSweep As Double = KernelGeom.ArcOf(P1, tObj.Vertizes(tBest + 1), Cx, Cy, R, A1)
                If tSweep <> 0 Then
                    Dim tAn As Double = Math.Atan2(tNew.Y - Cy, tNew.X - Cx)
                    Dim tS1 As Double = (tAn - A1) Mod (2 * Math.PI)
                    If tSweep > 0 AndAlso tS1 < 0 Then tS1 += 2 * Math.PI
                    If tSweep < 0 AndAlso tS1 > 0 Then tS1 -= 2 * Math.PI
                    tNew.X = Cx + R * Math.Cos(tAn) : tNew.Y = Cy + R * Math.Sin(tAn)
                    ' P1 is the stored vertex itself, so its bulge changes in the object directly.
                    P1.Buldge = Math.Tan(tS1 / 4)
                    tNew.Buldge = Math.Tan((tSweep - tS1) / 4)
                End If
            End If
            tObj.Vertizes.Insert(tBest + 1, tNew)
            tObj.IsChanged = True
            ' Only this object is redrawn. ParentsDirty is not set and FlushParents is not called
            ' here.
            Dim tDrawList As New TORTERIOArray From {tObj}
            DrawObjects(MsgID, tDrawList, True)
            Return 0
        End Function

        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Collection, Optional ByVal UpdateComplexDispReps As Boolean = True) As Integer
            Dim tIDs As New TORTERIOArray From {ExternalID}
            ' The count from the array overload is turned into a status: exactly one object
            ' changed gives 0, anything else gives 1.
            Return If(GeomModified_Attributes(MsgID, ThemeID, tIDs, Attributes, UpdateComplexDispReps) = 1, 0, 1)
        End Function

        ''' <summary>The same attributes for several objects; returns the number changed.</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal Attributes As Collection, Optional ByVal UpdateComplexDispReps As Boolean = True) As Integer
            ' The same Collection reference is repeated for every ID, so each object merges the
            ' same attribute set.
            Dim tAttArr As New TORTERIOArray
            For i As Integer = 0 To ExternalIDs.Count - 1
                tAttArr.Add(Attributes)
            Next
            Return GeomModified_Attributes(MsgID, ThemeID, ExternalIDs, tAttArr, UpdateComplexDispReps)
        End Function

        ''' <summary>Attributes per object (parallel arrays); returns the number changed.</summary>
        Public Function GeomModified_Attributes(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalIDs As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, Optional ByVal UpdateComplexDispReps As Boolean = True) As Integer
            pUpdateComplexDispReps = UpdateComplexDispReps
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            ' An unknown theme or a Nothing ID list returns 0 without drawing. IDs with no
            ' matching attribute entry are skipped.
            If tTheme Is Nothing OrElse ExternalIDs Is Nothing Then Return 0
            Dim tDrawList As New TORTERIOArray
            For i As Integer = 0 To ExternalIDs.Count - 1
                Dim tObj As OOCGeomBase = FindObjOrMsg(tTheme, CLng(ExternalIDs(i)))
                If tObj Is Nothing OrElse AttributesArr Is Nothing OrElse i >= AttributesArr.Count Then Continue For
                MergeAtts(tObj, TryCast(AttributesArr(i), Collection), True)
                tObj.IsChanged = True
                AddDraw(tDrawList, tObj)
            Next
            DrawObjects(MsgID, tDrawList, True)
            ' The result is the size of the draw list, not a separate loop counter.
            Return tDrawList.Count
        End Function

        ''' <summary>Removes an object (its CAD entity is already gone); neighbours/parent are redrawn when Redraw.</summary>
        Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long, Optional ByVal Redraw As Boolean = True) As Integer
            ' The count is inverted into a status, as in GeomModified_Attributes: one removed
            ' gives 0, otherwise 1.
            Return If(GeomRemoved(MsgID, New TORTERIOArray From {ExternalID}, Redraw) = 1, 0, 1)
        End Function

        Public Function GeomRemoved(ByVal MsgID As OOCKernelMessage, ByVal ExternalIDs As TORTERIOArray, Optional ByVal Redraw As Boolean = True) As Integer
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            If ExternalIDs Is Nothing Then Return 0
            For Each tID As Object In ExternalIDs
                ' The object is searched across all themes by handle alone; unknown handles are
                ' skipped without a message.
                Dim tObj As OOCGeomBase = FindObj(CLng(tID))
                If tObj Is Nothing Then Continue For
                ' Neighbours and the parent are redrawn only when the shared
                ' pUpdateComplexDispReps is set. Neighbours are tagged "isNeighbour" through
                ' TempStr before drawing.
                If Redraw AndAlso pUpdateComplexDispReps Then
                    For Each tN As OOCGeomBase In Neighbours(tObj)
                        tN.TempStr = "isNeighbour"
                        AddDraw(tDrawList, tN)
                    Next
                    AddDraw(tDrawList, tObj.ParentObject)
                End If
                ' When several objects are removed, one may already be in the list as a neighbour
                ' of an earlier one. It must be taken out again so a removed object is never
                ' drawn.
                tDrawList.Remove(tObj)
                RemoveObj(tObj)
                tCount += 1
            Next
            FlushParents()
            ' FlushParents always runs. Drawing happens only with Redraw and GeomModifyEnable, and
            ' with False instead of True as in the add and modify paths.
            If Redraw AndAlso GeomModifyEnable Then DrawObjects(MsgID, tDrawList, False)
            Return tCount
        End Function

        ''' <summary>Reverses the direction of a line or polygon (bulges follow).</summary>
        Public Function GeomReverseDirection(ByVal MsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
            ' The object is searched in all themes; bulges are carried over by ReverseVerts. Only
            ' this object is redrawn.
            Dim tObj As OOCGeomBase = FindObjOrMsg(Nothing, ExternalID)
            If tObj Is Nothing Then Return 1
            tObj.Vertizes = ReverseVerts(tObj.Vertizes)
            tObj.IsChanged = True
            DrawObjects(MsgID, New TORTERIOArray From {tObj}, False)
            Return 0
        End Function

        ''' <summary>
        ''' A bulge stored on vertex i belongs to segment i→i+1. Reversed, old vertex i starts the
        ''' segment to old i-1, which is old segment i-1 run backwards, so it takes that bulge
        ''' negated; old vertex 0 ends the line and gets 0. Example: A(0.5),B(0),C(0) becomes
        ''' C(0),B(-0.5),A(0), so B→A is the same arc bent the other way. TempStr is carried over.
        ''' </summary>
        Friend Shared Function ReverseVerts(ByVal Verts As TORTERIOArray) As TORTERIOArray
            Dim RetArr As New TORTERIOArray
            Dim n As Integer = Verts.Count
            For i As Integer = n - 1 To 0 Step -1
                Dim tP As OOCGeomBaseXYZR = DirectCast(Verts(i), OOCGeomBaseXYZR).Clone
                tP.Buldge = If(i > 0, -DirectCast(Verts(i - 1), OOCGeomBaseXYZR).Buldge, 0)
                RetArr.Add(tP)
            Next
            RetArr.TempStr = Verts.TempStr
            Return RetArr
        End Function

        ''' <summary>
        ''' FDO polygon assignment: the polygons of the temporary theme with one of the attribute sets of
        ''' AttributeList (the others are islands there) become objects of the destination theme with Attributes.
        ''' Returns the number of objects created.
        ''' </summary>
        Public Function TmpThemeSplit(ByVal TempThemeID As Integer, ByVal AttributeList As TORTERIOArray, ByVal DestThemeID As Integer, ByVal Attributes As Collection) As Integer
            ' An empty or Nothing AttributeList lets every temporary object through. Each copy
            ' gets ID -1 and so a temporary ID and IsNew. Attributes Nothing keeps the object's
            ' own attributes. A fresh message object is used, and the temporary theme's objects
            ' are left in place.
            Dim tTemp As cOOCTheme = ThemeOrMsg(TempThemeID)
            Dim tDest As cOOCTheme = ThemeOrMsg(DestThemeID)
            If tTemp Is Nothing OrElse tDest Is Nothing Then Return 0
            Dim tMsg As New OOCKernelMessage
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            For Each tObj As OOCGeomBase In tTemp.GeomObjects.ToArray
                If AttributeList IsNot Nothing AndAlso AttributeList.Count > 0 AndAlso Not AttsMatchAny(tObj.Attributes, AttributeList) Then Continue For
                If GeomAddSingle(tMsg, DestThemeID, -1, tObj.Vertizes, If(Attributes, tObj.Attributes), False, False, Nothing, tDrawList) = 0 Then tCount += 1
            Next
            DrawObjects(tMsg, tDrawList, True)
            Return tCount
        End Function
#End Region

#Region "Annotations"
        'position of an annotation for a new object: interior point, middle of a line, the point itself
        Private Function LabelPoint(ByVal GeomObj As OOCGeomBase) As OOCGeomBaseXYZR
            ' Returns Nothing when the object yields no geometry.
            Dim g As Geometry = KernelGeom.ToGeometry(GeomObj)
            If g Is Nothing Then Return Nothing
            ' For a line, the label sits at half its length. Its angle comes from the points Tol
            ' before and after the middle, clamped to the line's ends. Example: (0,0)–(10,0) with
            ' Tol 0.01 gives (5,0) and angle 0.
            If TypeOf g Is LineString Then
                Dim tLine As New NetTopologySuite.LinearReferencing.LengthIndexedLine(g)
                Dim c As Coordinate = tLine.ExtractPoint(g.Length / 2)
                Dim c2 As Coordinate = tLine.ExtractPoint(Math.Min(g.Length, g.Length / 2 + Tol))
                Dim c1 As Coordinate = tLine.ExtractPoint(Math.Max(0, g.Length / 2 - Tol))
                Return New OOCGeomBaseXYZR(c.X, c.Y, 0, Math.Atan2(c2.Y - c1.Y, c2.X - c1.X))
            End If
            ' Polygons and points use the geometry's interior point and get no rotation.
            Dim ip As Point = g.InteriorPoint
            Return New OOCGeomBaseXYZR(ip.X, ip.Y, 0)
        End Function

        'creates an annotation of the theme at the position and attaches it to the object found there
        Private Function AnnotationAttach(ByVal Theme As cOOCTheme, ByVal ExternalID As Long, ByVal Pos As Object, ByVal IsNew As Boolean,
                                          ByVal Offset As OOCGeomBaseXYZR, ByVal DisplayScaleFilter As Object, ByVal ScaleFactor As Object) As OOCGeomAnnotation
            ' Pos may be a single point or an array; entries that are not points are dropped. With
            ' no usable vertex, Nothing is returned and nothing is added to the theme.
            Dim tVerts As New TORTERIOArray
            If TypeOf Pos Is TORTERIOArray Then
                For Each tP As Object In DirectCast(Pos, TORTERIOArray)
                    If TypeOf tP Is OOCGeomBaseXYZR Then tVerts.Add(DirectCast(tP, OOCGeomBaseXYZR).Clone)
                Next
            ElseIf TypeOf Pos Is OOCGeomBaseXYZR Then
                tVerts.Add(DirectCast(Pos, OOCGeomBaseXYZR).Clone)
            End If
            If tVerts.Count = 0 Then Return Nothing
            ' TempStr is set to "V" on every annotation created here.
            Dim tAnno As New OOCGeomAnnotation With {.Theme = Theme, .Vertizes = tVerts, .ExternalID = ExternalID, .IsNew = IsNew, .TempStr = "V"}
            If Offset IsNot Nothing Then
                tAnno.OffsetX = Offset.X : tAnno.OffsetY = Offset.Y : tAnno.OffsetZ = Offset.Z
            End If
            ' DisplayScaleFilter is stored as text. ScaleFactor is taken only when IsNumeric
            ' accepts it, otherwise the default stays.
            If DisplayScaleFilter IsNot Nothing Then tAnno.DisplayScaleFilter = DisplayScaleFilter.ToString
            If ScaleFactor IsNot Nothing AndAlso IsNumeric(ScaleFactor) Then tAnno.ScaleFactor = CDbl(ScaleFactor)
            ' The annotation joins the theme before binding, so it exists even when no object is
            ' found for it.
            Theme.AnnotationObjects.Add(tAnno)
            AnnotationBind(tAnno)
            Return tAnno
        End Function

        'binds the annotation to the object of its theme at its position
        Private Sub AnnotationBind(ByVal Anno As OOCGeomAnnotation)
            ' Detaching from the previous object first keeps an annotation in only one
            ' LabelObjects list when it is rebound after a move.
            If Anno.GeomObject IsNot Nothing Then Anno.GeomObject.LabelObjects.Remove(Anno)
            Anno.GeomObject = Nothing
            ' Only the first vertex decides the binding, even for annotations with several points.
            Dim tFound As TORTERIOArray = GetElementsByPoint(Anno.Theme.ID, Anno.Vertizes(0))
            'labels of lines and points may stand off their object: the nearest one
            If tFound.Count = 0 AndAlso Not Anno.Theme.IsPoly Then
                Dim P As Point = KernelGeom.ToPoint(Anno.Vertizes(0))
                Dim tNearest As OOCGeomBase = Anno.Theme.GeomObjects.Cast(Of OOCGeomBase).Where(Function(o) KernelGeom.ToGeometry(o) IsNot Nothing).OrderBy(Function(o) KernelGeom.ToGeometry(o).Distance(P)).FirstOrDefault
                If tNearest IsNot Nothing Then tFound.Add(tNearest)
            End If
            If tFound.Count > 0 Then
                Anno.GeomObject = tFound(0)
                Anno.GeomObject.LabelObjects.Add(Anno)
                ' The annotation takes its attributes from the object it is bound to. An unbound
                ' annotation keeps whatever attributes it had.
                Anno.Attributes = Anno.GeomObject.Attributes
            End If
        End Sub

        ''' <summary>Adds one annotation; returns the number added (1; 0 for an unknown theme, an ExternalID already present or no object at the points).</summary>
        Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Points As TORTERIOArray) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing Then Return 0
            ' This overload rejects an existing ID even when it is negative, unlike the array
            ' overload. A negative ID is kept as given and only marks the annotation IsNew.
            If FindAnno(tTheme, ExternalID) IsNot Nothing Then Return 0
            Dim tAnno As OOCGeomAnnotation = AnnotationAttach(tTheme, ExternalID, Points, ExternalID < 0, Nothing, Nothing, Nothing)
            If tAnno Is Nothing Then Return 0
            ' 1 is returned whenever at least one point was given, bound or not. Only the bound
            ' object is redrawn.
            If tAnno.GeomObject IsNot Nothing Then DrawObjects(MsgID, New TORTERIOArray From {tAnno.GeomObject}, False)
            Return 1
        End Function

        ''' <summary>Annotations from parallel arrays; IsNew: their objects are drawn, with OffsetArr (ExternalID = a source entity) the drawing
        ''' makes their blocks, without it the caller has made them (ExternalID = the block). Returns the number added.</summary>
        Public Function GeomAnnotationAdd(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal VertizesArr As TORTERIOArray, ByVal IsNew As Boolean,
                                          Optional ByVal OffsetArr As TORTERIOArray = Nothing, Optional ByVal DisplayScaleFilterArr As TORTERIOArray = Nothing, Optional ByVal ScaleFactorArr As TORTERIOArray = Nothing) As Integer
            Dim tCount As Integer = 0
            Dim tDrawList As New TORTERIOArray
            For i As Integer = 0 To ThemeIDArr.Count - 1
                Dim tTheme As cOOCTheme = ThemeOrMsg(CInt(ThemeIDArr(i)))
                If tTheme Is Nothing Then Continue For
                Dim tID As Long = CLng(ExternalIDArr(i))
                ' Duplicates are checked only for non-negative IDs; negative ones are always
                ' added.
                If tID >= 0 AndAlso FindAnno(tTheme, tID) IsNot Nothing Then Continue For
                ' The annotation is IsNew when IsNew and OffsetArr are both given, or when its ID
                ' is negative. Example: IsNew = True, no OffsetArr and ID 42 give IsNew = False.
                Dim tAnno As OOCGeomAnnotation = AnnotationAttach(tTheme, tID, VertizesArr(i), (IsNew AndAlso OffsetArr IsNot Nothing) OrElse tID < 0,
                                                                  If(OffsetArr IsNot Nothing AndAlso i < OffsetArr.Count, TryCast(OffsetArr(i), OOCGeomBaseXYZR), Nothing),
                                                                  If(DisplayScaleFilterArr IsNot Nothing AndAlso i < DisplayScaleFilterArr.Count, DisplayScaleFilterArr(i), Nothing),
                                                                  If(ScaleFactorArr IsNot Nothing AndAlso i < ScaleFactorArr.Count, ScaleFactorArr(i), Nothing))
                If tAnno Is Nothing Then Continue For
                tCount += 1
                ' Objects are drawn only for new annotations; otherwise the count still rises but
                ' nothing is redrawn.
                If IsNew AndAlso tAnno.GeomObject IsNot Nothing Then AddDraw(tDrawList, tAnno.GeomObject)
            Next
            DrawObjects(MsgID, tDrawList, False)
            Return tCount
        End Function

        ''' <summary>Moved annotations (PointArr: one point per annotation); rebinds and redraws their objects.</summary>
        Public Function GeomAnnotationModified(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArr As TORTERIOArray) As Integer
            Dim tDrawList As New TORTERIOArray
            Dim tCount As Integer = 0
            For i As Integer = 0 To ThemeIDArr.Count - 1
                Dim tAnno As OOCGeomAnnotation = FindAnno(pThemes.Theme_GetByID(CInt(ThemeIDArr(i))), CLng(ExternalIDArr(i)))
                If tAnno Is Nothing Then
                    MessageAdd2("Kernel: Annotation '" & Hex(CLng(ExternalIDArr(i))) & "' nicht vorhanden", Nothing, MsgTypes.Kernel)
                    Continue For
                End If
                Dim tPos As Object = PointArr(i)
                ' From an array only its first point is used. If the entry is no point at all, the
                ' vertices stay, but the annotation is still rebound and counted.
                If TypeOf tPos Is TORTERIOArray AndAlso DirectCast(tPos, TORTERIOArray).Count > 0 Then tPos = DirectCast(tPos, TORTERIOArray)(0)
                If TypeOf tPos Is OOCGeomBaseXYZR Then tAnno.Vertizes = New TORTERIOArray From {DirectCast(tPos, OOCGeomBaseXYZR).Clone}
                ' The object before and after rebinding both enter the draw list, so the label
                ' disappears from its old owner and appears on the new one.
                AddDraw(tDrawList, tAnno.GeomObject)
                AnnotationBind(tAnno)
                AddDraw(tDrawList, tAnno.GeomObject)
                tAnno.IsChanged = True
                tCount += 1
            Next
            DrawObjects(MsgID, tDrawList, False)
            Return tCount
        End Function

        Public Function GeomAnnotationModified_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID_NEW As Long, ByVal ExternalID_OLD As Long) As Integer
            ' The theme is looked up without a message. Getting a real handle means the annotation
            ' is no longer new.
            Dim tAnno As OOCGeomAnnotation = FindAnno(pThemes.Theme_GetByID(ThemeID), ExternalID_OLD)
            If tAnno Is Nothing Then
                MessageAdd2("Kernel: Annotation '" & Hex(ExternalID_OLD) & "' nicht vorhanden", Nothing, MsgTypes.Kernel)
                Return 1
            End If
            tAnno.ExternalID = ExternalID_NEW
            tAnno.IsNew = False
            Return 0
        End Function

        ''' <summary>Removes the annotation of the theme nearest to the point (within the pick distance).</summary>
        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal Pnt As OOCGeomBaseXYZR) As Integer
            Dim tTheme As cOOCTheme = ThemeOrMsg(ThemeID)
            If tTheme Is Nothing OrElse Pnt Is Nothing Then Return 1
            Dim tBest As OOCGeomAnnotation = Nothing
            For Each tAnno As OOCGeomAnnotation In tTheme.AnnotationObjects
                ' Only annotations within PickDist of their first vertex are considered, and the
                ' nearest wins. On equal distance the earlier one in the list is kept.
                If tAnno.Vertizes.Count > 0 AndAlso Pnt.DistanceTo(tAnno.Vertizes(0)) <= PickDist AndAlso (tBest Is Nothing OrElse Pnt.DistanceTo(tAnno.Vertizes(0)) < Pnt.DistanceTo(tBest.Vertizes(0))) Then tBest = tAnno
            Next
            If tBest Is Nothing Then Return 1
            ' Nothing is redrawn after the removal.
            AnnotationRemove(tBest)
            Return 0
        End Function

        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
            Dim tAnno As OOCGeomAnnotation = FindAnno(pThemes.Theme_GetByID(ThemeID), ExternalID)
            If tAnno Is Nothing Then Return 1
            AnnotationRemove(tAnno)
            Return 0
        End Function

        Public Function GeomAnnotationRemoved(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray) As Integer
            Dim tCount As Integer = 0
            For i As Integer = 0 To ThemeIDArr.Count - 1
                ' Each pair is removed by handle, and only successes are counted.
                If GeomAnnotationRemoved(MsgID, CInt(ThemeIDArr(i)), CLng(ExternalIDArr(i))) = 0 Then tCount += 1
            Next
            Return tCount
        End Function

        ''' <summary>
        ''' The annotation is taken out of its theme and out of its object's label list, so no
        ''' reference to it remains in either.
        ''' </summary>
        Private Sub AnnotationRemove(ByVal Anno As OOCGeomAnnotation)
            Anno.Theme.AnnotationObjects.Remove(Anno)
            If Anno.GeomObject IsNot Nothing Then Anno.GeomObject.LabelObjects.Remove(Anno)
            Anno.GeomObject = Nothing
        End Sub
#End Region

#Region "Drawing"
        ''' <summary>Sets the flags of all objects (of the theme, matching the attribute filter) and draws them; returns the number drawn.</summary>
        Public Function Draw_All(ByVal MsgID As OOCKernelMessage, ByVal SetIsChanged As Boolean, ByVal SetIsNew As Boolean, Optional ByVal ThemeID As Integer = -1, Optional ByVal AttributeFilter As Collection = Nothing) As Long
            ' ThemeID -1 selects every theme. Dirty parent relations are recalculated before
            ' collecting, so the drawing sees current parents.
            Dim tDrawList As New TORTERIOArray
            For Each tTheme As cOOCTheme In pThemes
                If ThemeID <> -1 AndAlso tTheme.ID <> ThemeID Then Continue For
                If tTheme.ParentsDirty Then CalcParents(tTheme)
                For Each tObj As OOCGeomBase In tTheme.GeomObjects
                    If Not AttsMatch(tObj.Attributes, AttributeFilter) Then Continue For
                    ' Both flags are overwritten on every matching object, not just set to True.
                    tObj.IsChanged = SetIsChanged
                    tObj.IsNew = SetIsNew
                    tDrawList.Add(tObj)
                Next
            Next
            ' Returns what DrawObjects returns.
            Return DrawObjects(MsgID, tDrawList, False)
        End Function

        ''' <summary>Draws the objects with the given IDs (ThemeIDs parallel or Nothing); returns the number drawn.</summary>
        Public Function Draw_ID(ByVal MsgID As OOCKernelMessage, ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
            Dim tDrawList As New TORTERIOArray
            If ExternalIDs Is Nothing Then Return 0
            For i As Integer = 0 To ExternalIDs.Count - 1
                ' Without a matching theme entry, Nothing is passed on to FindObjOrMsg.
                Dim tTheme As cOOCTheme = If(ThemeIDs IsNot Nothing AndAlso i < ThemeIDs.Count, pThemes.Theme_GetByID(CInt(ThemeIDs(i))), Nothing)
                Dim tObj As OOCGeomBase = FindObjOrMsg(tTheme, CLng(ExternalIDs(i)))
                If tObj Is Nothing Then Continue For
                ' The flags are set from the parameters, which default to False, so drawing by ID
                ' clears them unless asked otherwise.
                tObj.IsChanged = IsChanged
                tObj.IsNew = IsNew
                AddDraw(tDrawList, tObj)
            Next
            Return DrawObjects(MsgID, tDrawList, False)
        End Function
#End Region

    End Class

End Namespace

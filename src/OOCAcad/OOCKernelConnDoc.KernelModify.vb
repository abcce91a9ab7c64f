' Forwards geometry edits, annotation changes, spatial queries, split and connect operations and
' dissolved-outline requests to the kernel object pKernel, and handles kernel draw and delete
' events by writing into the AutoCAD drawing. Most wrappers first call Kernel_BeforeStartFunction
' and, when it returns False, return 0, Nothing or False without touching the kernel; each kernel
' call gets a fresh OOCKernelMessage. Several pass the drawing setting "OOCUpdateComlexDispReps"
' from pDrawingInfo, converted with CBool. The draw handler registers a CommandEnded handler once
' per command, which resets pOOCEntRegenCounter, so that counter accumulates across all draw
' events of one command. Both event handlers switch AcadEventsActive off while they work and
' restore the earlier value.
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.OOC.OOCKernel
Imports Autodesk.AutoCAD.DatabaseServices


Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "members"

    'Just for Test

    'Just for Draw Acad  Objects (DrawOrder)

#End Region

#Region "Wrapping Kernel-Events"

    ''' <summary>
    ''' When dissolved outlines are calculated, any stored base handle keyed by the old ID is
    ''' re-keyed to the new ID before the kernel is told. Keys are "TORTERIOKey_" plus the ID in hex
    ''' without leading zeros, so ID 255 is stored as "TORTERIOKey_FF". If a collection already
    ''' holds the new key, Add raises an error after the old key is gone.
    ''' </summary>
    Private Function Kernel_GeomModified_ID(ByVal KernelMsgID As OOCKernel.OOCKernelMessage, ByVal ThemeID As Integer, ByVal ExternalID_NEW As Long, ByVal ExternalID_OLD As Long) As Integer

        Dim tOOCGeomInfo As OOCGeomInfo
        ' When the start check fails, nothing is re-keyed and the kernel is not told about the ID
        ' change.
        If Kernel_BeforeStartFunction() = True Then
            'Falls herausgelöste Dissolved Outline vorhanden z.B. Flur, muss
            'die Liste der die töst habenden Poly aktualisiert werden.
            If pCalcDissolvedOutline = True Then
                ' Re-keying needs both pCalcDissolvedOutline and the drawing setting to be true;
                ' otherwise the kernel still receives the new ID, but the stored handle
                ' collections keep the old key.
                If CBool(pDrawingInfo("OOCUpdateComlexDispReps")) = True Then
                    If Not pCalcedDissolvedBaseHandles Is Nothing Then
                        ' Every collection is checked, so an old ID held in several collections is
                        ' re-keyed in each of them.
                        For Each tColl As Microsoft.VisualBasic.Collection In pCalcedDissolvedBaseHandles
                            If tColl.Contains("TORTERIOKey_" & Hex(ExternalID_OLD)) = True Then
                                tColl.Remove("TORTERIOKey_" & Hex(ExternalID_OLD))
                                ' Item and key are the same string, so the stored value is the key
                                ' itself and not the numeric ID.
                                tColl.Add(Item:="TORTERIOKey_" & Hex(ExternalID_NEW), Key:="TORTERIOKey_" & Hex(ExternalID_NEW))
                                tOOCGeomInfo = New OOCGeomInfo(ExternalID_NEW)
                            End If
                        Next
                    End If
                End If
            End If
            ' The kernel is called whether or not any collection held the old key, and its result
            ' is passed back unchanged.
            Return pKernel.GeomModified_ID(KernelMsgID, ThemeID, ExternalID_NEW, ExternalID_OLD)
        Else
            ' Callers cannot tell a skipped call from a kernel result of 0.
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Public entry point that appends one point to the polygon with the given external ID and
    ''' returns the kernel's result.
    ''' </summary>
    Public Function Kernel_GeomModified_AddVertexToPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal tNewPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As Integer

        If Kernel_BeforeStartFunction() = True Then

            Return pKernel.AddVertexToPoly(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalID, tNewPoint)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Single-object overload; the overload below takes an array of external IDs with the same
    ''' attribute collection.
    ''' </summary>
    Private Function Kernel_GeomModified_Attributes(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Attributes As Microsoft.VisualBasic.Collection) As Integer

        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GeomModified_Attributes(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalID, Attributes, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))
        Else
            Return 0
        End If
    End Function

    Private Function Kernel_GeomModified_Attributes(ByVal ThemeID As Integer, ByVal ExternalIDs As OOCKernel.TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection) As Integer

        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GeomModified_Attributes(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalIDs, Attributes, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))
        Else
            Return 0
        End If
    End Function

    'Return 0 (OK) or Errornumber
    Friend Function Kernel_GeomModified_Attributes(ByVal GeomInfo As OOCGeomInfo) As Integer
        ' A missing GeomInfo or a GeomInfo without attributes also gives 0, just like a failed
        ' start check, so no kernel call happens in either case.
        If Kernel_BeforeStartFunction() = True AndAlso Not GeomInfo Is Nothing AndAlso Not GeomInfo.OOCAttributes Is Nothing Then
            Return pKernel.GeomModified_Attributes(New OOCKernel.OOCKernelMessage(), GeomInfo.OOCThemeID, GeomInfo.ExternalID, _
                                                   GeomInfo.OOCAttributes, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))
        Else
            Return 0

        End If
    End Function


    'Return 0 (OK) or Errornumber
    Friend Function Kernel_GeomModified_Attributes(ByVal ThemeID As Integer, ByVal ExternalIDs As OOCKernel.TORTERIOArray, ByVal Attributes As OOCKernel.TORTERIOArray) As Integer
        ' Both arrays must be present; a Nothing for either one skips the kernel call and returns
        ' 0.
        If Kernel_BeforeStartFunction() = True AndAlso Not ExternalIDs Is Nothing AndAlso Not Attributes Is Nothing Then
            Return pKernel.GeomModified_Attributes(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalIDs, Attributes, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))
        Else
            Return 0

        End If
    End Function


    ''' <summary>
    ''' The parameters are ByRef, but none of them is changed here.
    ''' </summary>
    Private Sub Kernel_DissolvePolys(ByRef OOCThemeID As Integer, ByRef MatchAttNames() As String, ByRef AllAttributes As Boolean, ByRef ExcludeObjectsArr As OOCKernel.TORTERIOArray)

        If Kernel_BeforeStartFunction() = True Then

            ' A theme ID of 0 or below is ignored silently.
            If OOCThemeID > 0 Then
                ' An empty exclusion array is passed as Nothing, so the kernel sees the same "no
                ' exclusions" value whether the caller gave Nothing or an empty array.
                If Not ExcludeObjectsArr Is Nothing AndAlso ExcludeObjectsArr.Count > 0 Then
                    pKernel.DissolvePolys(New OOCKernel.OOCKernelMessage(), OOCThemeID, MatchAttNames, AllAttributes, ExcludeObjectsArr)
                Else
                    pKernel.DissolvePolys(New OOCKernel.OOCKernelMessage(), OOCThemeID, MatchAttNames, AllAttributes, Nothing)
                End If
            End If
        End If
    End Sub


    Private Function Kernel_GeomAnnotationAdd(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Vertex As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As Integer
        If Kernel_BeforeStartFunction() = True Then
            ' The single vertex is wrapped in a one-element array because the kernel call takes an
            ' array of points.
            Dim tPoints As New OOCKernel.TORTERIOArray
            tPoints.Add(Vertex)
            Return pKernel.GeomAnnotationAdd(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalID, tPoints)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Batch form: the three required arrays and any optional ones the caller leaves out (passed as
    ''' Nothing) go to the kernel unchanged.
    ''' </summary>
    Public Function Kernel_GeomAnnotationAdd(ByVal ThemeIDArr As OOCKernel.TORTERIOArray,
                                             ByVal ExternalIDArr As OOCKernel.TORTERIOArray, ByVal VertizesArr As OOCKernel.TORTERIOArray,
                                             ByVal IsNew As Boolean, Optional ByVal OffsetArr As OOCKernel.TORTERIOArray = Nothing,
                                             Optional ByVal DisplayScaleFilterArr As OOCKernel.TORTERIOArray = Nothing,
                                             Optional ByVal ScaleFactorArr As OOCKernel.TORTERIOArray = Nothing) As Integer
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GeomAnnotationAdd(New OOCKernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr, VertizesArr, IsNew, OffsetArr, DisplayScaleFilterArr, ScaleFactorArr)
        Else
            Return 0
        End If
    End Function

    Private Function Kernel_GeomAnnotationModified(ByVal ThemeIDArr As OOCKernel.TORTERIOArray, ByVal ExternalIDArr As OOCKernel.TORTERIOArray, _
                                              ByVal PointArr As OOCKernel.TORTERIOArray) As Integer
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GeomAnnotationModified(New OOCKernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr, PointArr)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Moves the annotations of an object from its old external ID to its new one, in the same way
    ''' Kernel_GeomModified_ID does for geometry.
    ''' </summary>
    Private Function Kernel_GeomAnnotationModifiedID(ByVal ThemeID As Integer, _
                                            ByVal ExternalID As Long, ByVal OldExternelID As Long) As Integer
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GeomAnnotationModified_ID(New OOCKernel.OOCKernelMessage, ThemeID, ExternalID, OldExternelID)
        Else
            Return 0
        End If
    End Function

    Private Function Kernel_GeomAnnotationRemoved(ByVal ThemeID As Integer, ByVal Pnt As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As Integer
        ' res starts at 0, so a failed start check returns 0.
        Dim res As Integer = 0
        If Kernel_BeforeStartFunction() = True Then
            res = pKernel.GeomAnnotationRemoved(New OOCKernel.OOCKernelMessage, ThemeID, Pnt)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Removes annotations by object ID instead of by position.
    ''' </summary>
    Private Function Kernel_GeomAnnotationRemoved(ByVal ThemeID As Integer, ByVal ExternalID As Long) As Integer
        Dim res As Integer = 0
        If Kernel_BeforeStartFunction() = True Then
            res = pKernel.GeomAnnotationRemoved(New OOCKernel.OOCKernelMessage, ThemeID, ExternalID)
        End If
        Return res
    End Function


    ''' <summary>
    ''' Array form; the theme and external ID arrays are passed as given.
    ''' </summary>
    Private Function Kernel_GeomAnnotationRemoved(ByVal ThemeIDArr As OOCKernel.TORTERIOArray, ByVal ExternalIDArr As OOCKernel.TORTERIOArray) As Integer
        Dim res As Integer = 0
        If Kernel_BeforeStartFunction() = True Then
            res = pKernel.GeomAnnotationRemoved(New OOCKernel.OOCKernelMessage, ThemeIDArr, ExternalIDArr)
        End If
        Return res
    End Function


    ''' <summary>
    ''' Passes False as the second argument; the ALL variant below is identical but passes True.
    ''' </summary>
    Friend Function Kernel_GetElementsByPoint(ByVal Point As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As OOCKernel.TORTERIOArray
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GetElementsByPoint(Point, False)
        Else
            Return Nothing
        End If
    End Function

    Friend Function Kernel_GetElementsByPointALL(ByVal Point As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As OOCKernel.TORTERIOArray
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GetElementsByPoint(Point, True)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Overload limited to one theme by its ID.
    ''' </summary>
    Friend Function Kernel_GetElementsByPoint(ByVal ThemeID As Integer, ByVal Point As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As OOCKernel.TORTERIOArray
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GetElementsByPoint(ThemeID, Point)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Returns Nothing when the start check fails, so callers must handle Nothing as well as an
    ''' empty result.
    ''' </summary>
    Friend Function Kernel_GetArcsInPolygon(ByRef Poly As OOCKernel.OOCGeom.OOCGeomPoly, ByVal ArcThemeID As Integer, ByVal CheckAllArcVertizes As Boolean) As OOCKernel.TORTERIOArray
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GetArcsInPolygon(Poly, ArcThemeID, CheckAllArcVertizes)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Finds the configured object type by PointObjectID, queries the kernel for elements of that
    ''' type's theme within the polygon's vertices, and keeps only elements whose
    ''' "TORTERIOKey_OOCObjectID" attribute equals the ID. For example, PointObjectID 12 looks up
    ''' key "12" and keeps only elements with attribute value "12".
    ''' </summary>
    Public Function Kernel_GetPointsInPolygon(ByRef Poly As OOCKernel.OOCGeom.OOCGeomPoly, ByRef PointObjectID As Integer) As OOCKernel.TORTERIOArray
        Dim tResults As OOCKernel.TORTERIOArray = Nothing

        Dim tTheme As OOCKernel.cOOCTheme
        Dim tPoints As OOCKernel.TORTERIOArray
        If Kernel_BeforeStartFunction() = True Then
            ' The config collection is keyed by the ID as a string; an unknown ID returns Nothing
            ' without querying the kernel.
            If pOOCConfigData.OOCObjectColl.Contains(PointObjectID.ToString) = True Then
                Dim tOOCObject As OOCConfig.OOCConfigData.OOCObject = pOOCConfigData.OOCObjectColl.Item(PointObjectID.ToString)

                ' The theme is resolved through the configured theme's name, not an ID.
                tTheme = pKernel.Themes.Theme_GetByName(tOOCObject.OOCTheme.Name)
                tPoints = pKernel.GetElementsByPoly(Poly.Vertizes, tTheme, False)

                If Not tPoints Is Nothing AndAlso tPoints.Count > 0 Then
                    For Each tPnt As OOCKernel.OOCGeom.OOCGeomBase In tPoints
                        If CType(tPnt.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString = PointObjectID.ToString Then
                            ' The result array is created only on the first match, so no matches
                            ' give Nothing rather than an empty array.
                            If tResults Is Nothing = True Then tResults = New OOCKernel.TORTERIOArray
                            tResults.Add(tPnt)
                        End If
                    Next
                End If
            End If
        End If
        Return tResults
    End Function


    ''' <summary>
    ''' Theme-scoped lookup; the overload below searches by external ID alone.
    ''' </summary>
    Friend Function Kernel_GetObjectByExternalID(ByRef Theme As OOCKernel.cOOCTheme, ByVal ExternalID As Long) As Object
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GetObjectByExternalID(Theme, ExternalID)
        Else
            Return Nothing
        End If
    End Function

    Private Function Kernel_GetObjectByExternalID(ByVal ExternalID As Long) As Object
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GetObjectByExternalID(ExternalID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' ObjColl is passed ByRef straight to the kernel.
    ''' </summary>
    Private Function Kernel_GISPolyConnect(ByVal ThemeID As Integer, ByRef ObjColl As OOCKernel.TORTERIOArray) As Integer
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GISPolyConnect(New OOCKernel.OOCKernelMessage(), ThemeID, ObjColl)
        Else
            Return 0
        End If
    End Function


    Private Function Kernel_GISPolyCut(ByVal ThemeID As Integer, ByVal ObjColl As OOCKernel.TORTERIOArray, ByVal PointArr As OOCKernel.TORTERIOArray) As Integer

        If Kernel_BeforeStartFunction() = True Then
            ' The fixed False is the last kernel argument; this Integer overload cuts polygons
            ' along the given points.
            Return pKernel.GISPolyCut(New OOCKernel.OOCKernelMessage(), ThemeID, ObjColl, PointArr, False)
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Unlike the Integer wrappers, this overload reports success as a Boolean: False if the start
    ''' check fails or SplitPolys throws any exception, True otherwise.
    ''' </summary>
    Private Function Kernel_GISPolyCut(ByVal ThemeID As Integer, ByVal PolyArr As OOCKernel.TORTERIOArray) As Boolean
        Dim res As Boolean = True
        If Kernel_BeforeStartFunction() = True Then
            Try
                ' The kernel's return value is discarded; only an exception counts as failure.
                pKernel.SplitPolys(New OOCKernel.OOCKernelMessage(), ThemeID, PolyArr, Nothing, False)
            Catch ex As System.Exception
                res = False
            End Try
        Else
            res = False
        End If

        Return res
    End Function

    Private Function Kernel_GISArcCut(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal Pnt1 As OOCKernel.OOCGeom.OOCGeomBaseXYZR, ByVal Pnt2 As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As Integer
        If Kernel_BeforeStartFunction() = True Then
            Return pKernel.GISArcCut(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalID, Pnt1, Pnt2)
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Same pattern as the Boolean polygon cut: exceptions from SplitArcs and a failed start check
    ''' both give False.
    ''' </summary>
    Private Function Kernel_GISArcCut(ByVal ThemeID As Integer, ByVal PolyArr As OOCKernel.TORTERIOArray) As Boolean
        Dim res As Boolean = True
        If Kernel_BeforeStartFunction() = True Then
            Try
                pKernel.SplitArcs(New OOCKernel.OOCKernelMessage(), ThemeID, PolyArr)
            Catch ex As System.Exception
                res = False

            End Try
        Else
            res = False
        End If

        Return res
    End Function

    Private Function Kernel_GISArcConnect(ByVal ThemeID As Integer, ByVal ExternalIDs As OOCKernel.TORTERIOArray) As Integer
        If Kernel_BeforeStartFunction() = True Then
            ' The connection's own Tolerance value is passed as the kernel's tolerance argument.
            Return pKernel.GISArcConnect(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalIDs, Tolerance)
        Else
            Return 0
        End If
    End Function

    Public Function Kernel_GISPolyReverse(ByVal ExternalID As Long) As Integer
        If Kernel_BeforeStartFunction() = True Then
            ' Works by external ID alone; no theme is given.
            Return pKernel.GeomReverseDirection(New OOCKernel.OOCKernelMessage(), ExternalID)
        Else
            Return 0
        End If
    End Function

    Friend Function Kernel_GetAnnotations(ByVal ThemeID As Integer, ByVal ExternalID As Long) As OOCKernel.TORTERIOArray
        ' From here the wrappers call the kernel directly, without Kernel_BeforeStartFunction.
        Return pKernel.GetAnnotations(New OOCKernel.OOCKernelMessage, ThemeID, ExternalID)
    End Function


    Friend Function Kernel_GetAnnotationsInPoly(ByVal ThemeID As Integer, ByVal ExternalID As Long) As OOCKernel.TORTERIOArray
        Return pKernel.GetAnnotationsInPoly(ThemeID, ExternalID)
    End Function


    Public Function Kernel_DrawAll(ByVal SetIsChanged As Boolean, ByVal SetIsNew As Boolean, Optional ByVal ThemeID As Integer = -1, Optional ByVal ObjArr As Microsoft.VisualBasic.Collection = Nothing) As Long
        'Anzahl der gezeichneten Objekte.
        Return pKernel.Draw_All(New OOCKernel.OOCKernelMessage, SetIsChanged, SetIsNew, ThemeID, ObjArr)
    End Function


    Friend Function Kernel_GetArcDividePositions(ByVal ExternalID As Long, ByRef Distances As OOCKernel.TORTERIOArray, ByVal DivideType As Integer) As OOCKernel.TORTERIOArray
        ' Works on a stored object found by external ID; the overload below works on a vertex
        ' array directly.
        Return pKernel.GetArcDividePositions(New OOCKernel.OOCKernelMessage(), ExternalID, Distances, DivideType)
    End Function


    Friend Function Kernel_GetArcDividePositions(ByRef Vertizes As OOCKernel.TORTERIOArray, ByRef Distances As OOCKernel.TORTERIOArray, _
                                                 ByVal DivideType As Integer) As OOCKernel.TORTERIOArray
        Return pKernel.GetArcDividePositions(New OOCKernel.OOCKernelMessage(), Vertizes, Distances, DivideType)
    End Function

    ''' <summary>
    ''' Return DissolvedOutlines (with Attributes)
    ''' </summary>
    Friend Function Kernel_GetDissolvedOutline(ByVal ThemeID As Integer, ByVal ExternalID As Long, _
                                               ByRef Attributes As Microsoft.VisualBasic.Collection, _
                                               ByVal IncludeIslands As Boolean, _
                                               ByVal ExactChildCheck As Boolean) As OOCKernel.TORTERIOArray

        ' The sixth kernel argument is always False here.
        Return pKernel.GetDisolvedOutline(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalID, Attributes, IncludeIslands, False, ExactChildCheck)

    End Function


    Private Function Kernel_GetDissolvedOutlineIslands(ByVal ThemeID As Integer, ByVal ExternalID As Long, _
                                                       ByRef Attributes As Microsoft.VisualBasic.Collection) As OOCKernel.TORTERIOArray

        ' Returns only the island outlines inside the object's dissolved outline; the last kernel
        ' argument is always False.
        Return pKernel.GetChildDisolvedOutline(New OOCKernel.OOCKernelMessage(), ThemeID, ExternalID, Attributes, False)

    End Function

    Public Function Kernel_GetCenterLine(ByRef PolyVertizes As OOCKernel.TORTERIOArray, ByRef StartPnt As OOCKernel.OOCGeom.OOCGeomBaseXYZR, _
                                         ByRef EndPnt As OOCKernel.OOCGeom.OOCGeomBaseXYZR) As OOCKernel.TORTERIOArray

        Return pKernel.getCenterLine(New OOCKernel.OOCKernelMessage, PolyVertizes, StartPnt, EndPnt)

    End Function

    Friend Function Kernel_GetSegmentetPoly(ByRef ThemeID_Polygon As Integer, ByRef ThemeID_CenterLine As Integer, _
                                         ByVal ExternalID As Long, ByVal SegDist As Double, Optional ByVal SegDist2 As Double = -1) As OOCKernel.TORTERIOArray
        ' Always builds a two-element distance array. If SegDist2 is not positive, SegDist is used
        ' twice. For example, SegDist 5 with the default -1 gives [5, 5], and SegDist 5 with
        ' SegDist2 3 gives [5, 3].
        Dim tSegDists As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
        tSegDists.Add(SegDist)
        If SegDist2 > 0 Then
            tSegDists.Add(SegDist2)
        Else
            tSegDists.Add(SegDist)
        End If

        ' The kernel takes the centre-line theme before the polygon theme, which is the reverse of
        ' this method's parameter order.
        Return pKernel.GetSegmentetPoly(New OOCKernel.OOCKernelMessage(), ThemeID_CenterLine, ThemeID_Polygon, ExternalID, tSegDists)
    End Function

    Friend Function Kernel_GetAngleSegmentedPoly(ByRef OOCThemeID As Integer, ByRef ExternalID As Long, _
                                                 ByRef Dists As OOCKernel.TORTERIOArray, ByRef Angle As Double) As OOCKernel.TORTERIOArray

        Return pKernel.GetAngleSegmentedPoly(New OOCKernel.OOCKernelMessage(), OOCThemeID, ExternalID, Dists, Angle)
    End Function


    Friend Function Kernel_GetNeighboursAlongPoly(ByRef Theme As OOCKernel.cOOCTheme, ByRef Vertizes As OOCKernel.TORTERIOArray, _
                                                  ByRef InSideExternalIDs As String) As OOCKernel.TORTERIOArray
        ' The search is limited to one theme and to the given vertices.
        Return pKernel.getNeighboursIs2Poly(Theme, Vertizes, InSideExternalIDs)
    End Function


    Friend Function Kernel_SplitPolybyNeighbour(ByRef Curve As Autodesk.AutoCAD.DatabaseServices.Curve, ByRef DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc, ByVal ExternalID_StrList As String) As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
        Dim tResults As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection
        ' The curve is split only when the draw function lists neighbour entries; otherwise the
        ' original curve is returned unchanged as the only element.
        If DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2 Is Nothing = False AndAlso DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2.Count > 0 Then

            Dim tSplitterVertizes As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
            Dim tSplitterAttributes As OOCKernel.TORTERIOArray = New OOCKernel.TORTERIOArray
            Dim tEntity As Autodesk.AutoCAD.DatabaseServices.Entity = Curve
            ' Vertices are read with the kernel's GeomTolerance, while the new polylines below are
            ' built with this class's Tolerance.
            Dim tPolyVerts As OOCKernel.TORTERIOArray = OOCDrawFunc.getPointsFromEntity(tEntity, pKernel.GeomTolerance)
            If Not tPolyVerts Is Nothing AndAlso tPolyVerts.Count > 0 Then
                Dim tSplitterAttInfos() As String
                Dim tSplitterAttInfo As Microsoft.VisualBasic.Collection
                Dim tSplittedPolys As OOCKernel.TORTERIOArray
                For Each tDictEntry As DictionaryEntry In DrawFunc.OOCDrawFuncPropsA.OOCObjIDsNeighboursNoDispRep_AsHashtable2
                    ' Each entry value is split at '@': part 0 becomes the OOCObjectID attribute
                    ' and part 1 is read as an integer. For example, "7@3" gives attribute "7" and
                    ' value 3.
                    tSplitterAttInfos = tDictEntry.Value.ToString.Split("@"c)
                    tSplitterAttInfo = New Microsoft.VisualBasic.Collection
                    ' The attribute is added without a key.
                    tSplitterAttInfo.Add(New OOCKernel.TORTERIOAttribute("OOCObjectID", tSplitterAttInfos(0)), Nothing)
                    If tSplitterAttributes.Contains(tSplitterAttInfo) = False Then tSplitterAttributes.Add(tSplitterAttInfo)

                    ' Duplicate integer values are skipped, so each one is sent to the kernel only
                    ' once.
                    If tSplitterVertizes.Contains(CInt(tSplitterAttInfos(1))) = False Then tSplitterVertizes.Add(CInt(tSplitterAttInfos(1)))
                Next tDictEntry

                ' Returns one vertex array per resulting piece.
                tSplittedPolys = pKernel.SplitPolyByNeighbourV02(tPolyVerts, tSplitterVertizes, tSplitterAttributes, ExternalID_StrList)

                If Not tSplittedPolys Is Nothing AndAlso tSplittedPolys.Count > 0 Then
                    For Each tSplitVertizes As OOCKernel.TORTERIOArray In tSplittedPolys
                        ' Each piece becomes a new polyline entity in the result collection.
                        tResults.Add(OOCDrawFunc.createPLineFromVertArr(tSplitVertizes, Tolerance))
                    Next
                End If

            End If

            ' The input curve is disposed whenever it is not transaction-resident, even if no
            ' pieces came back. In that case the result is empty and callers must not use Curve
            ' afterwards.
            If Curve.IsTransactionResident = False Then Curve.Dispose()
        Else
            ' The curve is not disposed in this branch because it is handed back to the caller.
            tResults.Add(Curve)
        End If

        Return tResults
    End Function

    Friend Function Kernel_GetDisolvedOutlineAttributeAr(ByRef OOCThemeID As Integer, ByRef ExternalID As Long, _
                                                         ByRef OOCObjIDArray As OOCKernel.TORTERIOArray, _
                                                         ByRef WithoutIslandOutlines As Boolean, ByRef ExactChildCheck As Boolean) As OOCKernel.TORTERIOArray
        ' The sixth kernel argument is always False.
        Return pKernel.GetDisolvedOutlineAttributeAr(New OOCKernel.OOCKernelMessage(), OOCThemeID, ExternalID, OOCObjIDArray, WithoutIslandOutlines, False, ExactChildCheck)

    End Function

    Friend Function Kernel_GetChildDissolvedOutline(ByVal GeomPoly As OOCKernel.OOCGeom.OOCGeomPoly, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal AllChildsDissolved As Boolean) As OOCKernel.TORTERIOArray

        Return pKernel.GetChildDisolvedOutline(New OOCKernel.OOCKernelMessage, GeomPoly, Attributes, AllChildsDissolved)

    End Function


    Private Function Kernel_GetIslandPoints(ByRef ThemeIDs As OOCKernel.TORTERIOArray, ByRef WithOutOutlinePoints As Boolean) As OOCKernel.TORTERIOArray

        ' Passes the theme list and the outline-point flag straight to the kernel.
        Return pKernel.GetIslandPoints(New OOCKernel.OOCKernelMessage, ThemeIDs, WithOutOutlinePoints)

    End Function

    Private Function Kernel_GetDoublePolys(ByRef ThemeID As Integer) As OOCKernel.TORTERIOArray

        ' Does not use a kernel message or the start check.
        Return pKernel.FindDoublePolys(ThemeID)

    End Function


    Public Function Kernel_GetMissingAnnotationsCoords(ByVal ThemeID As Integer, ByVal LowerLeft As Autodesk.AutoCAD.Geometry.Point3d, _
                                                       ByVal UpperRight As Autodesk.AutoCAD.Geometry.Point3d, ByRef ExcludeObjectsArr As OOCKernel.TORTERIOArray) As OOCKernel.TORTERIOArray

        Dim tLowerLeft() As Double = LowerLeft.ToArray
        Dim tUpperRight() As Double = UpperRight.ToArray

        ' X and Y are ordered separately so the kernel always gets minimum then maximum. For
        ' example, LowerLeft (10,0) and UpperRight (2,5) become (2,0) and (10,5); Z is left as
        ' given.
        If tLowerLeft(0) > tUpperRight(0) Then
            Dim tTemp As Double = tLowerLeft(0)
            tLowerLeft(0) = tUpperRight(0)
            tUpperRight(0) = tTemp
        End If
        If tLowerLeft(1) > tUpperRight(1) Then
            Dim tTemp As Double = tLowerLeft(1)
            tLowerLeft(1) = tUpperRight(1)
            tUpperRight(1) = tTemp
        End If

        Return pKernel.getMissingAnnotationsCoords(ThemeID, tLowerLeft, tUpperRight, ExcludeObjectsArr)

    End Function

#End Region

#Region "Methods"

    Public Sub EventHandler_CommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs)
        ' Unhooked from the sending drawing: a connection released meanwhile (configuration re-read, closing) no longer holds it.
        RemoveHandler CType(sender, Document).CommandEnded, AddressOf EventHandler_CommandEnded
        ' The next command's first draw starts counting at 0 again.
        pOOCEntRegenCounter = 0
        ' Clearing the flag makes the next GeomDraw register this handler again.
        pEventHandlerSet_CommandEnded = False
    End Sub

    Public Sub EventHandler_GeomDraw(ByVal MsgID As OOCKernelMessage,
                ByVal GeomObjects As TORTERIOArray, _
                ByVal DrawDispRep As Integer)

        ' Errors are skipped and execution continues, so the lines that close the transaction and
        ' restore AcadEventsActive are still reached after a failing draw step.
        On Error Resume Next

        ' Returns before registering the CommandEnded handler, so an empty event leaves the
        ' counter untouched.
        If GeomObjects Is Nothing = True OrElse GeomObjects.Count <= 0 OrElse GeomObjects.Item(0) Is Nothing = True Then
            Exit Sub
        Else
            ' The handler is added only once per command because the flag stays set until
            ' CommandEnded clears it.
            If pEventHandlerSet_CommandEnded = False Then
                AddHandler AcadDoc.CommandEnded, AddressOf EventHandler_CommandEnded
                pEventHandlerSet_CommandEnded = True
            End If
            Dim tStartDate As Date = Now
            If Kernel_BeforeStartFunction() = True Then
                ' Only errors logged after this ID count toward the message at the end.
                Dim tLastMessageID As Long = MessagesLastID()

                Const usedForCad As Boolean = True
                Dim tDrawedCollObj As Collection
                Dim tOldAcadEventActive As Boolean = AcadEventsActive
                AcadEventsActive = False 'Ignore Event
                Dim tTimeDraw As Date = Now
                Dim tTimeTransAction As Date = Now

                ' One transaction is shared by both drawing passes.
                Dim tTrans As Transaction = AcadDocDB_TransActionAdd(usedForCad)
                If Not tTrans Is Nothing Then
                    ' Outline-only runs a single pass with pDispRepDraw False. Draw-and-outline
                    ' runs a False pass, then a True pass. Every other level runs a single True
                    ' pass.
                    If DrawDispRep = OOCDrawDetailLevel.DispRep_Only_Outline Or DrawDispRep = OOCDrawDetailLevel.DispRep_Draw_and_Outline Then
                        pDispRepDraw = False
                    Else
                        pDispRepDraw = True
                    End If

                    tTimeDraw = Now
                    ' The running counter goes into each pass and grows by the number of objects
                    ' drawn, so later passes and later events in the same command continue from
                    ' the total.
                    tDrawedCollObj = OOCDrawObjects(tTrans, MsgID, GeomObjects, pOOCEntRegenCounter)
                    If Not tDrawedCollObj Is Nothing Then pOOCEntRegenCounter += tDrawedCollObj.Count

                    ' Only the first pass is timed into pTimeDraw.
                    pTimeDraw = pTimeDraw + (Now - tTimeDraw).TotalSeconds

                    ' pDispRepDraw is left True after every event.
                    pDispRepDraw = True
                    If DrawDispRep = OOCDrawDetailLevel.DispRep_Draw_and_Outline Then
                        tDrawedCollObj = OOCDrawObjects(tTrans, MsgID, GeomObjects, pOOCEntRegenCounter)
                        If Not tDrawedCollObj Is Nothing Then pOOCEntRegenCounter += tDrawedCollObj.Count
                    End If

                End If

                tTimeTransAction = Now
                ' The transaction is closed after both passes, and its closing time is added to
                ' pTimeTransAction.
                AcadDocDB_TransActionStop(tTrans, usedForCad, False)

                pTimeTransAction = pTimeTransAction + (Now - tTimeTransAction).TotalSeconds

                'Haken setzen
                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.DrawOrder_DoNow(Nothing, Nothing)

                'Objekte aus lokalen Variablen aufräumen
                GeomObjects.Clear()
                ' Clear empties the array object the kernel passed in; setting the parameter to
                ' Nothing affects only this local reference.
                GeomObjects = Nothing
                ' A full garbage collection is forced after every draw event.
                GC.Collect()
                GC.WaitForPendingFinalizers()

                ' Restored only inside the start-check branch, which is also the only place it was
                ' switched off.
                AcadEventsActive = tOldAcadEventActive 'reset

                'Errors?
                If MessagesErrOccured(tLastMessageID) = True Then
                    ' At most one message per event, however many errors were logged.
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & "Fehler in 'GeomDraw' aufgetreten, siehe FehlerLog", True, False, True)
                    tLastMessageID = MessagesLastID()
                End If
            End If

        End If

        On Error GoTo 0
    End Sub


    Public Sub EventHandler_GeomDelete(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray)

        On Error Resume Next


        ' When the start check fails, nothing is removed and AcadEventsActive is not touched.
        If Kernel_BeforeStartFunction() = True Then
            Dim tOldAcadEventActive As Boolean = AcadEventsActive
            AcadEventsActive = False 'Ignore Event


            If Not GeomObjects Is Nothing AndAlso GeomObjects.Count > 0 Then
                Dim tObjID As ObjectId

                ' True marks the transaction as used for CAD, as in GeomDraw.
                Dim tTrans As Transaction = AcadDocDB_TransActionAdd(True) 'usedForCad = True
                If Not tTrans Is Nothing Then

                    ' Entities carrying extended data under "ISHXOOC_DispRep" are selected once
                    ' per event, and that set is reused for every removal instead of being
                    ' selected per object.
                    Dim tExistingDispRepObjIDs As ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep")

                    For Each tGeomBase As OOCKernel.OOCGeom.OOCGeomBase In GeomObjects

                        ' Each object's drawn entities are removed by external ID inside the
                        ' shared transaction, with the kernel's message passed along.
                        OOCModify_Remove(tTrans, tGeomBase.ExternalID, tExistingDispRepObjIDs, MsgID)
                    Next

                    ' All removals of this event are closed in a single transaction stop.
                    AcadDocDB_TransActionStop(tTrans, True, False)
                End If
            End If

            ' Restored even when GeomObjects was empty and nothing was removed.
            AcadEventsActive = tOldAcadEventActive 'reset
        End If

        On Error GoTo 0 'stschliessen
    End Sub


#End Region

End Class
End Namespace

Imports NetTopologySuite.Geometries
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Namespace OOCKernel

    ''' <summary>
    ''' The geometry kernel of one drawing: keeps the themes of the configuration and the GIS
    ''' geometry objects (ExternalID = CAD handle), answers the queries of the connection and draws
    ''' through the handlers it was given (draw, delete, debug draw).
    ''' Return values of the modifying calls: 0 = ok, -1 = duplicate/not possible, 1 = unknown theme or ID,
    ''' 2 = invalid geometry (e.g. open polygon); array calls return the number of objects processed.
    ''' </summary>
    Partial Public Class Application
        Implements IDisposable

        ''' <summary>
        ''' DrawObjects always passes OOCDrawDetailLevel.DispRep_Draw as DrawDispRep, and it reads
        ''' the count before the call because the handler may change the array.
        ''' </summary>
        Public Delegate Sub DelegateGeomDrawObjects(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal DrawDispRep As Integer)
        Public Delegate Sub DelegateGeomDeleteObjects(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray)
        ''' <summary>
        ''' DebugDraw hands whole line and polygon objects to the polyline handler but vertex
        ''' entries, not objects, to the points handler; ColorInd is passed as 1 and 3 respectively.
        ''' </summary>
        Public Delegate Sub DelegateDebugDrawPline(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal ColorInd As Short)
        Public Delegate Sub DelegateDebugDrawPoints(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal ColorInd As Short)

        ''' <summary>
        ''' A handler left at Nothing makes the matching step a silent no-op; Dispose sets all four
        ''' back to Nothing.
        ''' </summary>
        Public Property GeomDrawHandlerAdress As DelegateGeomDrawObjects
        Public Property GeomDeleteHandlerAdress As DelegateGeomDeleteObjects
        Public Property DebugDrawPlineHandlerAdress As DelegateDebugDrawPline
        Public Property DebugDrawPointsHandlerAdress As DelegateDebugDrawPoints

        ''' <summary>
        ''' Also gates the delete handler: while this is False, DeleteObjects only collects removed
        ''' objects in pPendingDeletes, and DrawObjects returns 0 without handing anything over.
        ''' </summary>
        Public Property GeomDrawEnable As Boolean = True          'objects are handed to the draw handler
        ''' <summary>
        ''' In this part of the class it only decides whether DrawObjects adds neighbours and
        ''' parents to the objects it draws.
        ''' </summary>
        Public Property GeomModifyEnable As Boolean = True        'the kernel may change objects (new IDs, cutting, neighbours, auto annotations)
        Public Property DebugDrawEnable As Boolean = False        'debug handlers are called
        Public Property SegmentPolyAngleSpeed As Double = 0.7     'share (0..1] of the direction change a segment cut follows per station

        ''' <summary>
        ''' Replaced by the constructor's array only when it has at least four entries; the array is
        ''' kept by reference, so later changes by the caller show here.
        ''' </summary>
        Private pExtents As Double() = {0, 0, 0, 0}
        ''' <summary>
        ''' Each cOOCTheme owns its GeomObjects and AnnotationObjects lists; themes are found by
        ''' Theme_GetByID.
        ''' </summary>
        Private pThemes As New TORTERIOArray
        Private pIsInitialized As Boolean = False
        ''' <summary>
        ''' IDs for objects the kernel creates itself: NewTempID hands out -1, -2, -3 and so on, and
        ''' InitializeValues starts again at -1.
        ''' </summary>
        Private pNextTempID As Long = -1
        ''' <summary>
        ''' Keyed by ExternalID; filled by Empty_All with doBackup and cleared at the start of every
        ''' Empty_All.
        ''' </summary>
        Private pBackupAtts As New Dictionary(Of Long, Collection)
        ''' <summary>
        ''' Emptied either by DeleteObjects once drawing is on and a delete handler exists, or by
        ''' Empty_All, which drops them unsent.
        ''' </summary>
        Private pPendingDeletes As New TORTERIOArray              'removed by the kernel while drawing was off
        ''' <summary>
        ''' Read by DrawObjects together with GeomModifyEnable; InitializeValues sets it back to
        ''' True.
        ''' </summary>
        Private pUpdateComplexDispReps As Boolean = True
        Private pCalcParentEnable As Boolean = True
        ''' <summary>
        ''' Never set below or equal to zero through GeomTolerance; Tol and PickDist are derived
        ''' from it.
        ''' </summary>
        Private pGeomTolerance As Double = 0.001
        ''' <summary>
        ''' This and pMinCircleSegments only take effect once Activate copies them to KernelGeom.
        ''' </summary>
        Private pMaxBulgeDist As Double = 0
        Private pMinCircleSegments As Integer = 0

        ''' <summary>
        ''' IsInitialized becomes True only when ConfigData is given and every theme was added
        ''' without an exception; a failure part way keeps the themes added so far. The constructor
        ''' does not call Activate, so the segmentation settings stay as they are until Activate,
        ''' InitializeValues or one of the tolerance setters runs.
        ''' </summary>
        Public Sub New(ByVal ConfigData As OOCConfig.OOCConfigData, ByVal Extents As Double())
            Try
                If Extents IsNot Nothing AndAlso Extents.Length >= 4 Then pExtents = Extents
                If ConfigData Is Nothing Then
                    MessageAdd2("Kernel: keine Konfiguration übergeben", Nothing, MsgTypes.Kernel)
                Else
                    If ConfigData.OOCThemeColl IsNot Nothing Then
                        For Each tConfTheme As OOCConfig.OOCConfigData.OOCTheme In ConfigData.OOCThemeColl
                            ' Duplicate theme IDs in the configuration keep the first entry,
                            ' because ThemeAddFromConfig returns the existing theme.
                            ThemeAddFromConfig(tConfTheme)
                        Next
                    End If
                    pIsInitialized = True
                End If
            Catch ex As Exception
                MessageAdd2("Kernel konnte nicht initialisiert werden", ex, MsgTypes.Kernel)
            End Try
        End Sub

        ''' <summary>
        ''' Get-or-create by ID: an existing theme is returned unchanged, so a later config entry
        ''' with the same ID cannot change its name, type or description.
        ''' </summary>
        Private Function ThemeAddFromConfig(ByVal ConfTheme As OOCConfig.OOCConfigData.OOCTheme) As cOOCTheme
            If ConfTheme Is Nothing Then Return Nothing
            Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ConfTheme.ID)
            If tTheme Is Nothing Then
                'geometry type: 1 point, 2 line, 3 area (FDO polygon and further area types are areas)
                tTheme = New cOOCTheme(ConfTheme.ID, ConfTheme.Name, Math.Min(ConfTheme.DefThemeTypeVID, cOOCTheme.ThemeTypes.OOCPoly)) With {.Description = ConfTheme.Description}
                pThemes.Add(tTheme)
            End If
            Return tTheme
        End Function

        'the temporary themes of the configuration (FDO polygon assignment) are not in OOCThemeColl
        Private Function ThemeFromConfigTemp(ByVal ThemeID As Integer) As cOOCTheme
            ' Either temp object may be Nothing; the ?. turns that into a Nothing entry in the
            ' array below, which the IsNot Nothing check skips. The same holds for TempThemePoly.
            Dim tIsland As OOCConfig.OOCConfigData.OOCObject = OOCConfig.OOCConfigData.OOCObject.TempObjectIsland
            Dim tAssigned As OOCConfig.OOCConfigData.OOCObject = OOCConfig.OOCConfigData.OOCObject.TempObjectPolyAssigned
            For Each tConfTheme As OOCConfig.OOCConfigData.OOCTheme In {OOCConfig.OOCConfigData.OOCTheme.TempThemePoly, tIsland?.OOCTheme, tAssigned?.OOCTheme}
                ' A match is registered in pThemes, so the next lookup for this ID finds it
                ' directly without reaching this function.
                If tConfTheme IsNot Nothing AndAlso tConfTheme.ID = ThemeID Then Return ThemeAddFromConfig(tConfTheme)
            Next
            Return Nothing
        End Function

#Region "Properties"
        ''' <summary>
        ''' Returns the kernel's own list, not a copy; adding or removing through it changes the
        ''' themes the kernel works on.
        ''' </summary>
        Public ReadOnly Property Themes As TORTERIOArray
            Get
                Return pThemes
            End Get
        End Property

        Public ReadOnly Property IsInitialized As Boolean
            Get
                Return pIsInitialized
            End Get
        End Property

        'parents (islands/children) are calculated immediately on adding; switching on recalculates what was left out
        Public Property GeomAdd_CalcParentEnable As Boolean
            Get
                Return pCalcParentEnable
            End Get
            Set(value As Boolean)
                pCalcParentEnable = value
                ' FlushParents exits at once when the flag is False, so switching off is free.
                ' DrawObjects still recalculates dirty themes regardless of this flag.
                FlushParents()
            End Set
        End Property

        Public Property GeomTolerance As Double
            Get
                Return pGeomTolerance
            End Get
            Set(value As Double)
                ' A value of zero or below is ignored, but Activate still runs and pushes the
                ' current values.
                If value > 0 Then pGeomTolerance = value
                Activate()
            End Set
        End Property

        Public Property MaxBulgeDist As Double
            Get
                Return pMaxBulgeDist
            End Get
            Set(value As Double)
                ' Negative distances are clamped to 0, and the result is pushed to KernelGeom at
                ' once.
                pMaxBulgeDist = Math.Max(0, value)
                Activate()
            End Set
        End Property

        Public Property MinCircleSegments As Integer
            Get
                Return pMinCircleSegments
            End Get
            Set(value As Integer)
                pMinCircleSegments = Math.Max(0, value)
                Activate()
            End Set
        End Property

        ''' <summary>
        ''' Lower bound 1e-6 on the buffer and envelope-shrink distance used by Neighbours and
        ''' CalcParents; with the default tolerance of 0.001, Tol is 0.001.
        ''' </summary>
        Private ReadOnly Property Tol As Double
            Get
                Return Math.Max(pGeomTolerance, 0.000001)
            End Get
        End Property

        'search radius for lines and points at a picked point
        Private ReadOnly Property PickDist As Double
            Get
                ' Ten times the tolerance, but at least 0.5: a tolerance of 0.001 gives 0.5, and a
                ' tolerance of 0.1 gives 1.0.
                Return Math.Max(10 * pGeomTolerance, 0.5)
            End Get
        End Property
#End Region

#Region "Life cycle"
        ''' <summary>
        ''' Leaves the geometry objects and themes in place; only the temp ID counter, the
        ''' display-representation flag and the KernelGeom settings are reset.
        ''' </summary>
        Public Sub InitializeValues()
            pNextTempID = -1
            pUpdateComplexDispReps = True
            Activate()
        End Sub

        'this kernel's tolerances become the ones used for segmenting bulges
        Public Sub Activate()
            ' These are set on KernelGeom itself rather than on this instance, so with several
            ' Application objects the values of the one activated last apply.
            KernelGeom.SegTolerance = pGeomTolerance
            KernelGeom.SegMaxBulgeDist = pMaxBulgeDist
            KernelGeom.SegMinCircleSegments = pMinCircleSegments
        End Sub

        'removes all geometry and annotation objects; with doBackup their attributes are kept for GeomAdd(doRestoreAtts)
        Public Sub Empty_All(ByVal MsgID As OOCKernelMessage, Optional ByVal doBackup As Boolean = False)
            ' The previous backup is discarded even without doBackup, so only attributes from the
            ' latest Empty_All call can be restored.
            pBackupAtts.Clear()
            ' Objects still waiting for the delete handler are dropped without being handed over.
            pPendingDeletes.Clear()
            For Each tTheme As cOOCTheme In pThemes
                If doBackup Then
                    For Each tObj As OOCGeomBase In tTheme.GeomObjects
                        ' CloneAtts copies the attributes, so the backup outlives the cleared
                        ' objects. If the same ExternalID occurs in two themes, the later theme's
                        ' attributes win.
                        pBackupAtts(tObj.ExternalID) = CloneAtts(tObj.Attributes)
                    Next
                End If
                tTheme.GeomObjects.Clear()
                tTheme.AnnotationObjects.Clear()
                ' No objects remain, so there is nothing left to recalculate.
                tTheme.ParentsDirty = False
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Empty_All calls no handler, so clearing the handlers afterwards loses no
            ' notification.
            Empty_All(New OOCKernelMessage, False)
            pThemes.Clear()
            GeomDrawHandlerAdress = Nothing
            GeomDeleteHandlerAdress = Nothing
            DebugDrawPlineHandlerAdress = Nothing
            DebugDrawPointsHandlerAdress = Nothing
            pIsInitialized = False
        End Sub
#End Region

#Region "Helpers"
        ''' <summary>
        ''' Post-decrement: the value before the decrement is returned, so the first call gives -1
        ''' and leaves -2 for the next.
        ''' </summary>
        Private Function NewTempID() As Long
            pNextTempID -= 1
            Return pNextTempID + 1
        End Function

        ''' <summary>
        ''' Lookup order is the kernel's themes, then the configuration's temp themes, which get
        ''' registered on a match. Only when both fail is a message logged and Nothing returned.
        ''' </summary>
        Private Function ThemeOrMsg(ByVal ThemeID As Integer) As cOOCTheme
            Dim tTheme As cOOCTheme = pThemes.Theme_GetByID(ThemeID)
            If tTheme Is Nothing Then tTheme = ThemeFromConfigTemp(ThemeID)
            If tTheme Is Nothing Then MessageAdd2("Kernel: Thema " & ThemeID & " nicht vorhanden", Nothing, MsgTypes.Kernel)
            Return tTheme
        End Function

        ''' <summary>
        ''' With Theme Nothing it searches every theme; in either case it scans linearly and returns
        ''' the first object whose ExternalID matches.
        ''' </summary>
        Private Function FindObj(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As OOCGeomBase
            If Theme Is Nothing Then Return FindObj(ExternalID)
            For Each tObj As OOCGeomBase In Theme.GeomObjects
                If tObj.ExternalID = ExternalID Then Return tObj
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Searches themes in list order, so with duplicate IDs the object in the earliest theme is
        ''' found.
        ''' </summary>
        Private Function FindObj(ByVal ExternalID As Long) As OOCGeomBase
            For Each tTheme As cOOCTheme In pThemes
                For Each tObj As OOCGeomBase In tTheme.GeomObjects
                    If tObj.ExternalID = ExternalID Then Return tObj
                Next
            Next
            Return Nothing
        End Function

        Private Function FindObjOrMsg(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As OOCGeomBase
            Dim tObj As OOCGeomBase = FindObj(Theme, ExternalID)
            ' The ID is shown in hexadecimal in the message.
            If tObj Is Nothing Then MessageAdd2("Kernel: Objekt '" & Hex(ExternalID) & "' nicht vorhanden", Nothing, MsgTypes.Kernel)
            Return tObj
        End Function

        Private Function FindAnno(ByVal Theme As cOOCTheme, ByVal ExternalID As Long) As OOCGeomAnnotation
            ' A single theme is wrapped in a new array so both cases share one loop.
            For Each tTheme As cOOCTheme In If(Theme Is Nothing, pThemes, New TORTERIOArray From {Theme})
                For Each tAnno As OOCGeomAnnotation In tTheme.AnnotationObjects
                    If tAnno.ExternalID = ExternalID Then Return tAnno
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Nothing gives an empty collection. Entries that are not TORTERIOAttribute are dropped,
        ''' and with repeated keys the first clone is kept.
        ''' </summary>
        Private Shared Function CloneAtts(ByVal Atts As Collection) As Collection
            Dim RetColl As New Collection
            If Atts IsNot Nothing Then
                For Each tAtt As Object In Atts
                    If TypeOf tAtt Is TORTERIOAttribute Then
                        Dim tA As TORTERIOAttribute = DirectCast(tAtt, TORTERIOAttribute).Clone
                        If Not RetColl.Contains(tA.Key) Then RetColl.Add(tA, tA.Key)
                    End If
                Next
            End If
            Return RetColl
        End Function

        'sets the given attributes (by name) on the object, adding missing ones; with Replace the object keeps no others
        Private Shared Sub MergeAtts(ByVal GeomObj As OOCGeomBase, ByVal Atts As Collection, Optional ByVal Replace As Boolean = False)
            ' The identity check matters with Replace: clearing GeomObj.Attributes would otherwise
            ' also empty the source being merged.
            If Atts Is Nothing OrElse Atts Is GeomObj.Attributes Then Exit Sub
            If GeomObj.Attributes Is Nothing Then GeomObj.Attributes = New Collection
            If Replace Then GeomObj.Attributes.Clear()
            For Each tAtt As Object In Atts
                If TypeOf tAtt Is TORTERIOAttribute Then
                    Dim tA As TORTERIOAttribute = tAtt
                    If GeomObj.Attributes.Contains(tA.Key) Then
                        ' Same instance already stored: skipped. Otherwise the old entry is
                        ' removed and a clone appended, so replaced attributes move to the end of
                        ' the collection.
                        If GeomObj.Attributes(tA.Key) Is tA Then Continue For
                        GeomObj.Attributes.Remove(tA.Key)
                    End If
                    ' Storing a clone keeps the object from sharing attribute instances with the
                    ' caller's collection.
                    GeomObj.Attributes.Add(tA.Clone, tA.Key)
                End If
            Next
        End Sub

        'True when every attribute of Filter has the same value (as text, case-insensitive) on the object
        Private Shared Function AttsMatch(ByVal Atts As Collection, ByVal Filter As Collection) As Boolean
            ' A Nothing or empty filter matches every object; filter entries that are not
            ' TORTERIOAttribute are ignored.
            If Filter Is Nothing Then Return True
            For Each tF As Object In Filter
                If Not TypeOf tF Is TORTERIOAttribute Then Continue For
                Dim tFA As TORTERIOAttribute = tF
                If Atts Is Nothing OrElse Not Atts.Contains(tFA.Key) Then Return False
                Dim tVal As Object = DirectCast(Atts(tFA.Key), TORTERIOAttribute).Value
                ' Both sides are compared as trimmed text, with Nothing read as an empty string.
                ' For example, " Abc" matches "abc", the number 1 matches "1", and a Nothing value
                ' matches a filter value of "".
                If Not String.Equals(If(tVal, "").ToString.Trim, If(tFA.Value, "").ToString.Trim, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        End Function

        Private Shared Function AttsMatchAny(ByVal Atts As Collection, ByVal FilterArr As TORTERIOArray) As Boolean
            ' Unlike AttsMatch, empty filter collections are skipped here, so an array holding
            ' only empty filters matches nothing.
            If FilterArr Is Nothing Then Return False
            For Each tF As Object In FilterArr
                If TypeOf tF Is Collection AndAlso DirectCast(tF, Collection).Count > 0 AndAlso AttsMatch(Atts, tF) Then Return True
            Next
            Return False
        End Function

        Private Shared Function CreateGeomObj(ByVal Theme As cOOCTheme) As OOCGeomBase
            ' Types at or above OOCPoly become polygons and OOCLine becomes an arc; every other
            ' value, including zero or negative ones, becomes a node.
            Select Case Theme.Type
                Case Is >= cOOCTheme.ThemeTypes.OOCPoly : Return New OOCGeomPoly
                Case cOOCTheme.ThemeTypes.OOCLine : Return New OOCGeomArc
                Case Else : Return New OOCGeomNode
            End Select
        End Function

        Private Shared Function CloneVerts(ByVal Verts As TORTERIOArray) As TORTERIOArray
            ' Nothing yields a new empty array; otherwise the result of ClonePAr is returned.
            If Verts Is Nothing Then Return New TORTERIOArray
            Return Verts.ClonePAr
        End Function

        'polygon pieces as new objects of the theme with the attributes of Source (first piece keeps Source)
        Private Function ApplyPieces(ByVal MsgID As OOCKernelMessage, ByVal Source As OOCGeomBase, ByVal Pieces As IEnumerable(Of TORTERIOArray), ByVal DrawList As TORTERIOArray) As Integer
            Dim tList As List(Of TORTERIOArray) = Pieces.ToList
            If tList.Count = 0 Then Return 0
            ' Source keeps its ExternalID and attributes, so the first piece updates the existing
            ' object rather than creating one.
            Source.Vertizes = tList(0)
            Source.IsChanged = True
            AddDraw(DrawList, Source)
            For i As Integer = 1 To tList.Count - 1
                Dim tNew As OOCGeomBase = CreateGeomObj(Source.Theme)
                tNew.Theme = Source.Theme
                tNew.Vertizes = tList(i)
                tNew.Attributes = CloneAtts(Source.Attributes)
                tNew.ExternalID = NewTempID()
                tNew.IsNew = True
                ' The new objects get their own cloned attributes and IsNew, and only become
                ' visible to the handler through DrawList.
                Source.Theme.GeomObjects.Add(tNew)
                AddDraw(DrawList, tNew)
            Next
            Return tList.Count - 1
        End Function

        'vertex array of a polygon ring, largest pieces first
        Private Shared Function RingsOf(ByVal Geom As Geometry) As List(Of TORTERIOArray)
            ' Only exterior rings are kept, so holes are lost. Sorting by area means that, passed
            ' to ApplyPieces, the largest piece stays on the source object.
            Return KernelGeom.Polygons(Geom).OrderByDescending(Function(p) p.Area).Select(Function(p) KernelGeom.FromCoords(p.ExteriorRing.Coordinates)).ToList
        End Function

        Private Shared Sub AddDraw(ByVal DrawList As TORTERIOArray, ByVal GeomObj As OOCGeomBase)
            ' Prevents an object from being handed to the draw handler twice in one call.
            If GeomObj IsNot Nothing AndAlso Not DrawList.Contains(GeomObj) Then DrawList.Add(GeomObj)
        End Sub

        'polygons of the same theme sharing a boundary (or overlapping) with GeomObj
        Private Function Neighbours(ByVal GeomObj As OOCGeomBase) As List(Of OOCGeomBase)
            Dim RetList As New List(Of OOCGeomBase)
            If GeomObj Is Nothing OrElse GeomObj.Theme Is Nothing OrElse Not GeomObj.Theme.IsPoly Then Return RetList
            Dim g As Geometry = KernelGeom.ToGeometry(GeomObj)
            If g Is Nothing Then Return RetList
            ' The outline is widened by Tol so that boundaries which only nearly coincide still
            ' count as shared.
            Dim gB As Geometry = g.Buffer(Tol)
            For Each tObj As OOCGeomBase In GeomObj.Theme.GeomObjects
                If tObj Is GeomObj Then Continue For
                Dim g2 As Geometry = KernelGeom.ToGeometry(tObj)
                ' Intersects is the cheaper prefilter. The length check drops candidates whose
                ' boundary enters the buffer over at most Tol, and a polygon that surrounds
                ' GeomObj without running along its outline is excluded because its boundary stays
                ' outside the buffer.
                If g2 IsNot Nothing AndAlso gB.Intersects(g2) AndAlso gB.Intersection(g2.Boundary).Length > Tol Then RetList.Add(tObj)
            Next
            Return RetList
        End Function

        'hands the objects to the draw handler (when enabled); neighbours/parents added when complex display representations are updated
        Private Function DrawObjects(ByVal MsgID As OOCKernelMessage, ByVal DrawList As TORTERIOArray, Optional ByVal WithNeighbours As Boolean = False) As Long
            If Not GeomDrawEnable Then Return 0
            ' Pending deletes are sent before the empty-list check, so even a call with nothing to
            ' draw flushes them; the empty array only triggers that flush.
            If pPendingDeletes.Count > 0 Then DeleteObjects(MsgID, New TORTERIOArray)
            If DrawList Is Nothing OrElse DrawList.Count = 0 OrElse GeomDrawHandlerAdress Is Nothing Then Return 0
            For Each tTheme As cOOCTheme In pThemes
                ' Parents are recalculated here so the ParentObject links used below are current;
                ' this ignores GeomAdd_CalcParentEnable.
                If tTheme.ParentsDirty Then CalcParents(tTheme)
            Next
            Dim tToDraw As New TORTERIOArray
            For Each tObj As OOCGeomBase In DrawList
                ' Objects no longer in their theme's list are skipped. RemoveObj does not clear
                ' GeomObj.Theme, so this membership test is what filters removed objects out.
                If tObj.Theme IsNot Nothing AndAlso tObj.Theme.GeomObjects.Contains(tObj) Then AddDraw(tToDraw, tObj)
            Next
            If WithNeighbours AndAlso pUpdateComplexDispReps AndAlso GeomModifyEnable Then
                ' The loop runs over a snapshot because tToDraw grows inside it. Only the
                ' requested objects are expanded, so the neighbours and parents added here get no
                ' neighbours or parents of their own.
                For Each tObj As OOCGeomBase In tToDraw.ToArray
                    For Each tN As OOCGeomBase In Neighbours(tObj)
                        If Not tToDraw.Contains(tN) Then
                            ' The marker is set here but not reset in this method.
                            tN.TempStr = "isNeighbour"
                            tToDraw.Add(tN)
                        End If
                    Next
                    If tObj.ParentObject IsNot Nothing AndAlso Not tToDraw.Contains(tObj.ParentObject) Then tToDraw.Add(tObj.ParentObject)
                Next
            End If
            If tToDraw.Count = 0 Then Return 0
            ' Counted before the call because the handler may empty the array. For example, two
            ' requested objects, one already removed and the other with one neighbour and a
            ' parent, return 3.
            Dim tCount As Long = tToDraw.Count
            ' Runs before the draw handler, which may empty tToDraw.
            DebugDraw(MsgID, tToDraw)
            'the handler empties the array it gets
            GeomDrawHandlerAdress.Invoke(MsgID, tToDraw, OOCDrawDetailLevel.DispRep_Draw)
            Return tCount
        End Function

        'debug handlers: outlines of lines/polygons (red), vertices of points (green)
        Private Sub DebugDraw(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray)
            If Not DebugDrawEnable Then Exit Sub
            Dim tLines As New TORTERIOArray, tPoints As New TORTERIOArray
            For Each tObj As OOCGeomBase In GeomObjects
                ' Nodes and annotations add their vertices to the point list; every other object
                ' is added whole to the line list.
                If TypeOf tObj Is OOCGeomNode OrElse TypeOf tObj Is OOCGeomAnnotation Then tPoints.AddRange(tObj.Vertizes) Else tLines.Add(tObj)
            Next
            If tLines.Count > 0 AndAlso DebugDrawPlineHandlerAdress IsNot Nothing Then DebugDrawPlineHandlerAdress.Invoke(MsgID, tLines, 1)
            If tPoints.Count > 0 AndAlso DebugDrawPointsHandlerAdress IsNot Nothing Then DebugDrawPointsHandlerAdress.Invoke(MsgID, tPoints, 3)
        End Sub

        'objects removed by the kernel itself are handed to the delete handler
        'while drawing is off they are kept and handed over with the next drawing
        Private Sub DeleteObjects(ByVal MsgID As OOCKernelMessage, ByVal Removed As TORTERIOArray)
            ' Removed must not be Nothing. Objects already pending are not added again, so
            ' repeated removals are reported once.
            pPendingDeletes.AddRange(Removed.Cast(Of Object).Where(Function(o) Not pPendingDeletes.Contains(o)).ToArray)
            If Not GeomDrawEnable OrElse pPendingDeletes.Count = 0 OrElse GeomDeleteHandlerAdress Is Nothing Then Exit Sub
            ' The handler gets its own copy, and the pending list is cleared before the call, so a
            ' draw started from inside the handler finds nothing pending.
            Dim tToDelete As New TORTERIOArray(pPendingDeletes)
            pPendingDeletes.Clear()
            GeomDeleteHandlerAdress.Invoke(MsgID, tToDelete)
        End Sub

        Private Sub RemoveObj(ByVal GeomObj As OOCGeomBase)
            ' Does not notify the delete handler; callers pass removed objects to DeleteObjects
            ' for that.
            Dim tTheme As cOOCTheme = GeomObj.Theme
            If tTheme Is Nothing Then Exit Sub
            tTheme.GeomObjects.Remove(GeomObj)
            For Each tAnno As OOCGeomAnnotation In GeomObj.LabelObjects
                ' The annotations stay in the theme's AnnotationObjects and only lose the link to
                ' their object.
                tAnno.GeomObject = Nothing
            Next
            If GeomObj.ParentObject IsNot Nothing Then GeomObj.ParentObject.ChildObjects.Remove(GeomObj)
            For Each tChild As OOCGeomBase In GeomObj.ChildObjects
                tChild.ParentObject = Nothing
            Next
            ' Children left without a parent get a new one at the next CalcParents run for this
            ' dirty theme.
            If tTheme.IsPoly Then tTheme.ParentsDirty = True
        End Sub

        Private Sub FlushParents()
            If Not pCalcParentEnable Then Exit Sub
            For Each tTheme As cOOCTheme In pThemes
                If tTheme.ParentsDirty Then CalcParents(tTheme)
            Next
        End Sub

        'children of a polygon: the polygons of the theme lying inside it with no smaller polygon in between
        Friend Sub CalcParents(ByVal Theme As cOOCTheme)
            ' Cleared first, so non-polygon themes also stop being reported as dirty.
            Theme.ParentsDirty = False
            If Not Theme.IsPoly Then Exit Sub
            Dim tIndex As New NetTopologySuite.Index.Strtree.STRtree(Of OOCGeomBase)
            Dim tGeoms As New Dictionary(Of OOCGeomBase, Geometry)
            For Each tObj As OOCGeomBase In Theme.GeomObjects
                ' All links are rebuilt from scratch; objects without usable geometry end up with
                ' neither parent nor children.
                tObj.ChildObjects.Clear()
                tObj.ParentObject = Nothing
                Dim g As Geometry = KernelGeom.ToGeometry(tObj)
                If g Is Nothing Then Continue For
                tGeoms(tObj) = g
                tIndex.Insert(g.EnvelopeInternal, tObj)
            Next
            For Each tObj As OOCGeomBase In tGeoms.Keys
                Dim tEnv As New Envelope(tGeoms(tObj).EnvelopeInternal)
                ' Shrinking by Tol keeps shapes that merely touch from being treated as enclosing.
                ' If the object is not wider than 2 × Tol in some direction, for example 0.0015
                ' wide with Tol 0.001, the envelope becomes null and the object gets no parent.
                tEnv.ExpandBy(-Tol)
                If tEnv.IsNull Then Continue For
                Dim gIn As Geometry = Nothing
                Dim tBest As OOCGeomBase = Nothing
                For Each tCand As OOCGeomBase In tIndex.Query(tEnv)
                    ' A candidate must be strictly larger in area and its envelope must cover the
                    ' shrunk envelope; with equal areas, identical duplicates never nest in each
                    ' other.
                    If tCand Is tObj OrElse tGeoms(tCand).Area <= tGeoms(tObj).Area OrElse Not tGeoms(tCand).EnvelopeInternal.Covers(tEnv) Then Continue For
                    ' The inward buffer is computed lazily, at most once per object, and only when
                    ' a candidate survives the cheap checks.
                    If gIn Is Nothing Then gIn = tGeoms(tObj).Buffer(-Tol)
                    ' A slim object whose inward buffer vanishes cannot be covered in a meaningful
                    ' way, so it keeps no parent.
                    If gIn.IsEmpty Then Exit For
                    ' The smallest covering candidate wins. For example, if A (area 100) holds B
                    ' (40), which holds C (10), then C's candidates are A and B and B becomes C's
                    ' parent, while B's parent is A.
                    If tGeoms(tCand).Covers(gIn) AndAlso (tBest Is Nothing OrElse tGeoms(tCand).Area < tGeoms(tBest).Area) Then tBest = tCand
                Next
                If tBest IsNot Nothing Then
                    tObj.ParentObject = tBest
                    tBest.ChildObjects.Add(tObj)
                End If
            Next
        End Sub
#End Region

    End Class

End Namespace

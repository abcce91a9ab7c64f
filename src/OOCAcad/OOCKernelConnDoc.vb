' Connects one AutoCAD document to its own geometry kernel instance. The constructor computes the
' drawing's extents and builds the kernel from them. It then wires the kernel's draw, delete and
' debug callbacks, creates the drawing info and the document event observer, pushes tolerance
' settings into the kernel, loads the drawing's geometry and registers the instance with the
' application-level connector. myFinalize tears this down again: it switches events off, clears
' the change-tracking collections and disposes the kernel. The Kernel_ wrappers forward to the
' kernel with a fresh OOCKernelMessage and return 0 while Kernel_setKernelActive has switched the
' kernel off. Errors are detected by comparing message IDs taken before and after a step, not by
' exceptions.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc
    'This document handles ALLL objects of the drawing

#Region "declarations"
    ''' <summary>
    ''' A compile-time constant, so any code guarded by it stays off unless this value is changed
    ''' here.
    ''' </summary>
    Private Const BricsCAD_DebugPrint As Boolean = False

    Friend BlInsert_SearchAllDirectories As Boolean = True 'new to make sure name of macro is allways "OOController"

    Private pKernelConnApp As OOCKernelConnApp 'To connect Applications (Kernel - Acad)
    ''' <summary>
    ''' One kernel per document. It is created in the constructor and disposed in FinalizeKernel,
    ''' and every Kernel_ wrapper reaches the kernel through this field.
    ''' </summary>
    Private pKernel As OOCKernel.Application 'Kernel Application with Drawing Objects

    Private pAcadDoc As Document
    Private pAcadDocDB As Database
    ''' <summary>
    ''' Created in InitializeAcadDoc. AcadEventsActive reads and writes its
    ''' DatabaseEventHandlingActive flag.
    ''' </summary>
    Private WithEvents pAcadDocEvents As OOCAcadDocEvents = Nothing
    Private pAcadDocLock As DocumentLock

    Private pAcadTransActionAlwaysCommit As Boolean = False 'flag if Actions will be commited or aborted

    'local Window Coord System Transformation
    Private WithEvents pDrawingInfo As OOCDrawingInfo
    ''' <summary>
    ''' Shared by all instances. The constructor increments it and copies it into pID, so the first
    ''' document built gets 1 and the next gets 2, even when construction then fails.
    ''' </summary>
    Private Shared pLastUsedID As Integer  'for id of Docs
    Private pID As Integer 'id of this document
    Private pUIListID As Integer 'id chosen by user
    ''' <summary>
    ''' Read by Kernel_BeforeStartFunction. While False, the guarded wrappers return 0 without
    ''' calling the kernel.
    ''' </summary>
    Private pOOCKernelActive As Boolean = True 'Flag if OOC is active
    Private pEnableEvents_DebugWrite As Boolean = False
    Private pEnableEvents_DebugAcadWrite As Boolean = False
    Private pShowRegenTime As Boolean = False
    ''' <summary>
    ''' These four collections are created in the constructor and are cleared and set to Nothing in
    ''' myFinalize.
    ''' </summary>
    Private pAcadModified_OOCObjInfoColl As Collection
    Private pAcadAdded_OOCObjInfoColl As Collection
    Private pAcadErased_OOCObjInfoColl As Collection
    Private pAcadPickFirst_OOCObjInfoColl As Collection
    Private pKernelSendGeomModifiedWhenGripped As Boolean = False 'Flag if OOC is sending grip-modified geoms to kernel
    Friend pCalcDissolvedOutline As Boolean = True
    Private pDispRepDraw As Boolean = True 'Flag if ooc should show disprep
    Friend pGeomIsInRepair As Boolean = False
    Friend pCalcedDissolvedBaseHandles As Collection
    Friend pGeomDrawDoneHandles As Collection
    Friend pDispRepCreateFilter As Integer()
    Friend pDispRepSearchDisabled As Boolean = False 'this is to prevent Switching off of OOC twice (double buttonclicks)
    ''' <summary>
    ''' Counts transactions opened through this class. The property setter clamps it at 0, and
    ''' myFinalize warns when it is still above 0.
    ''' </summary>
    Private pAcadDocDB_NumberOfActiveTrAct_OoC As Integer = 0 'Flag for open transactions trough OOC
    Friend pTimeDraw As Double = 0
    Friend pTimeTransAction As Double = 0
    Private pOOCEntRegenCounter As Integer = 0
    Private pEventHandlerSet_CommandEnded As Boolean = False

#End Region


#Region "Initialize Functions for Classes"
    ''' <summary>
    ''' On Error Resume Next lets every step run even after a failure. Success is judged at the end:
    ''' MessagesErrOccured compares the message log with the ID remembered on entry. A failed
    ''' construction calls myFinalize, so the caller gets an object that is neither registered nor
    ''' listening to events.
    ''' </summary>
    Public Sub New(ByRef KernelConnApp As OOCKernelConnApp, ByRef AcadDoc As Document, Optional RepairGeom As Boolean = False)
        On Error Resume Next
        Dim LastError As Long = MessagesLastID() 'remember last Messages in Collection
        ' The ID is assigned before the null check, so a failed construction still uses up a
        ' number.
        pLastUsedID += 1
        pID = pLastUsedID

        ' The missing document is recorded as a message. The check near the end of the constructor
        ' decides from the message log whether it counts as an error.
        If AcadDoc Is Nothing Then
            Call MessageAdd2("No AcadDocument to initialize OOCKernelConnDoc", Nothing, MsgTypes.Internal)
        Else
            'doclevel
            pAcadDoc = AcadDoc
            ' This must be set before the kernel is created: getOoCGeomExtents runs as the
            ' constructor argument and opens a transaction on pAcadDocDB and pAcadDoc.
            pAcadDocDB = AcadDoc.Database
            pKernelConnApp = KernelConnApp

            'create activedoc - must be executed first
            pKernel = New OOCKernel.Application(pOOCConfigData, getOoCGeomExtents)
            pAcadModified_OOCObjInfoColl = New Collection
            pAcadAdded_OOCObjInfoColl = New Collection
            pAcadErased_OOCObjInfoColl = New Collection
            pAcadPickFirst_OOCObjInfoColl = New Collection
            ' An empty array rather than Nothing, so code that reads its length sees 0.
            pDispRepCreateFilter = New Integer() {}

            'create local Classes and Collections
            Call Kernel_InitializeValues()
            If pKernel IsNot Nothing Then
                If pKernel.IsInitialized = True Then
                    ' The order matters. Callbacks and flags are set first. InitializeAcadDoc then
                    ' creates pDrawingInfo, which InitializeKernel2 needs to read the tolerances.
                    ' Only after that is the existing geometry loaded, with the RepairGeom flag
                    ' passed through.
                    Call InitializeKernel()
                    Call InitializeAcadDoc()
                    Call InitializeKernel2()
                    Call OOCGeomToKernel("", RepairGeom, False)
                End If
            End If

            'Error Handling
            If MessagesErrOccured(LastError) Then Call MessageAdd2("Kernel.Application could not be initialized", , MsgTypes.Internal)

        End If
        ' Registration in the application's document collection and event activation happen only
        ' if no new error message was logged since entry.
        If Not MessagesErrOccured(LastError) Then
            'to DocColl OOCKernelConnApp
            pKernelConnApp.DocColl_AddDoc(Me)

            ' Database event handling is switched on only after the geometry has been loaded into
            ' the kernel.
            AcadEventsActive = True
        Else
            Call myFinalize()
        End If

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Also handles a partly built instance from a failed constructor. Resume Next lets every
    ''' release step be attempted even when an earlier one fails.
    ''' </summary>
    Public Sub myFinalize()
        On Error Resume Next

        ' Events are switched off first, so no database handler runs against objects that are
        ' being released.
        AcadEventsActive = False

        'from DocColl OOCKernelConnApp
        pKernelConnApp.DocColl_RemoveDoc(Me)
        ' Err is tested right after the collection removal so the message refers to that call. It
        ' is then cleared so the removal's error is not carried into the steps that follow.
        If Err.Number <> 0 Then
            Call MessageAdd2("Document could not be released from KernelConnDoc-Collection", Err, MsgTypes.Internal)
        End If
        Err.Clear()

        ' These message boxes only warn when the database or the class counter still reports open
        ' transactions. Teardown continues either way.
        If pAcadDocDB.TransactionManager.NumberOfActiveTransactions > 0 Then MsgBox("da sind noch transactions offen")
        If pAcadDocDB_NumberOfActiveTrAct_OoC > 0 Then MsgBox("da sind noch transactions offen (OOC)")

        'finalize local Classes and Collections
        If pAcadDocEvents IsNot Nothing Then
            Call pAcadDocEvents.myFinalize()
            pAcadDocEvents = Nothing
        End If

        If (pAcadModified_OOCObjInfoColl IsNot Nothing) Then
            pAcadModified_OOCObjInfoColl.Clear()
            pAcadModified_OOCObjInfoColl = Nothing
        End If
        If (pAcadAdded_OOCObjInfoColl IsNot Nothing) Then
            pAcadAdded_OOCObjInfoColl.Clear()
            pAcadAdded_OOCObjInfoColl = Nothing
        End If
        If (pAcadErased_OOCObjInfoColl IsNot Nothing) Then
            pAcadErased_OOCObjInfoColl.Clear()
            pAcadErased_OOCObjInfoColl = Nothing
        End If
        If (pAcadPickFirst_OOCObjInfoColl IsNot Nothing) Then
            pAcadPickFirst_OOCObjInfoColl.Clear()
            pAcadPickFirst_OOCObjInfoColl = Nothing
        End If

        If pDrawingInfo IsNot Nothing Then
            pDrawingInfo.myFinalize()
            pDrawingInfo = Nothing
        End If

        'finalize doc-Classes and Collections

        pAcadDocDB = Nothing
        ' The document references are dropped before FinalizeKernel, which disposes the kernel and
        ' also clears pKernelConnApp.
        pAcadDoc = Nothing

        'finalize Kernel
        FinalizeKernel()

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns {minX, minY, maxX, maxY} over the relevant entities. For example, extents
    ''' (0,0)-(10,5) and (-2,3)-(4,8) give {-2, 0, 10, 8}. If an exception escapes, the database
    ''' extents from TORTERIOAcTools.getExtents are used instead. The transaction is closed without
    ''' committing on every path, because it is only read.
    ''' </summary>
    Private Function getOoCGeomExtents() As Double()

        Dim RetValue(3) As Double
        Dim pActiveTrAct As Transaction = Nothing

        Try
            Dim tCalcTime As DateTime = Now
            'jetzt alle ooc-geoms in zeichnung suchen
            Dim BlOk As Boolean = True

            'get all elements with ID-EED per Search
            Dim colIDs As ObjectIdCollection = Nothing

            pActiveTrAct = AcadDocDB_TransActionAdd(True)
            BlOk = (pActiveTrAct IsNot Nothing)
            ' Selection through the Editor is used only for the active document. Other documents
            ' fall back to scanning model space.
            If BlOk AndAlso pAcadDoc.IsActive Then
                ' The EED application names are registered before the selection by application
                ' name runs.
                If BlOk Then BlOk = OOCGeomInfo.RegisterEEDAppNames(pActiveTrAct, pAcadDocDB) ' register (all) Eed-App-names

                'elemente mit EED kommen als reguläre elemente mit oder als elemente innerhalb von ACAD-BookMarkeintraegen. Darum in Zeichnung per Search und nicht per transaction_get_object zugreifen.
                If BlOk Then
                    colIDs = TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_GISGeom")
                    ' An empty or failed selection leaves BlOk False, so the extents are not
                    ' computed.
                    BlOk = colIDs IsNot Nothing AndAlso colIDs.Count > 0
                End If

            ElseIf BlOk Then

                'blok nutzen
                Dim pModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(pActiveTrAct, pAcadDocDB, OpenMode.ForRead)
                colIDs = New ObjectIdCollection

                'all entities
                For Each pID As ObjectId In pModelSpace
                    ' Like is used with a wildcard pattern, so any DXF class name containing LINE
                    ' matches, such as LINE, LWPOLYLINE or SPLINE.
                    If pID.ObjectClass.DxfName Like "*LINE*" Then
                        colIDs.Add(pID)
                    End If
                Next

                BlOk = colIDs IsNot Nothing AndAlso colIDs.Count > 0
            End If

            If BlOk Then
                'Init Parameter
                RetValue(0) = Double.MaxValue
                RetValue(1) = Double.MaxValue
                RetValue(2) = Double.MinValue
                RetValue(3) = Double.MinValue

                'alle elements
                Dim EntExtents As Extents3d
                For Each tmpObjID As ObjectId In colIDs
                    If tmpObjID.IsValid AndAlso Not tmpObjID.IsErased Then
                        'bei allen elements die Passenden Kerneldrawinfos draufsetzen
                        Dim ActEnt As Entity = CType(pActiveTrAct.GetObject(tmpObjID, OpenMode.ForRead), Entity)

                        ' Block references are skipped. The inner Try means an entity whose
                        ' extents cannot be read is left out without aborting the loop.
                        If Not (TypeOf (ActEnt) Is BlockReference) Then
                            Try
                                'nur echte entities als exisitern verarbeiten
                                EntExtents = TORTERIOAcTools.getAcadOrigExtents3D(ActEnt)
                                ' Every coordinate is taken into account, including 0. If no
                                ' entity contributes, the minima stay Double.MaxValue and the
                                ' maxima stay Double.MinValue. If nothing is found at all, the
                                ' array stays {0, 0, 0, 0}.
                                If EntExtents.MinPoint.X < RetValue(0) Then RetValue(0) = EntExtents.MinPoint.X
                                If EntExtents.MinPoint.Y < RetValue(1) Then RetValue(1) = EntExtents.MinPoint.Y
                                If EntExtents.MaxPoint.X > RetValue(2) Then RetValue(2) = EntExtents.MaxPoint.X
                                If EntExtents.MaxPoint.Y > RetValue(3) Then RetValue(3) = EntExtents.MaxPoint.Y
                            Catch ex As Exception
                            End Try
                        End If
                        ActEnt = Nothing
                    End If
                Next
            End If

        Catch ex As Exception
            Call MessageAdd2("Fehler bei Ermittlung der GeomExtents", ex, MsgTypes.Kernel)

            'Kernel-App mit AcadDoc-Extents initialisieren
            RetValue = TORTERIOAcTools.getExtents(AcadDocDB, False)
        Finally
            ' The False commit flag closes the read-only transaction without saving, including
            ' after an exception.
            AcadDocDB_TransActionStop(pActiveTrAct, False, False)
        End Try
        Return RetValue
    End Function

    ''' <summary>
    ''' Registers delegates so the kernel calls back into this class to draw and delete geometry and
    ''' to draw debug output. Resume Next lets all assignments run, and one Err check afterwards
    ''' reports any failure among them.
    ''' </summary>
    Private Sub InitializeKernel()
        On Error Resume Next

        'initialize Kernel- Properties and Drawhandler
        pKernel.GeomDrawHandlerAdress = New OOCKernel.Application.DelegateGeomDrawObjects(AddressOf EventHandler_GeomDraw)
        pKernel.GeomDeleteHandlerAdress = New OOCKernel.Application.DelegateGeomDeleteObjects(AddressOf EventHandler_GeomDelete)
        pKernel.DebugDrawPlineHandlerAdress = New OOCKernel.Application.DelegateDebugDrawPline(AddressOf EventHandler_DebugDrawPline) : pKernel.DebugDrawPointsHandlerAdress = New OOCKernel.Application.DelegateDebugDrawPoints(AddressOf EventHandler_DebugDrawPoints) 'DebugDrawing

        pKernel.GeomModifyEnable = True           'flag if aActDrawIDs can be modified
        pKernel.GeomDrawEnable = True              'flag if objects should be drawn
        pKernel.GeomAdd_CalcParentEnable = True      'flag if parent-objs should immediately be calculated
        pKernel.DebugDrawEnable = False        'flag if DebugSubs should be called by Kernel

        If Err.Number <> 0 Then Call MessageAdd2("Error initializig Eventhandling with Kernel", Err, MsgTypes.Internal)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Needs pDrawingInfo, which InitializeAcadDoc creates, so it must be called after that method.
    ''' The values are read from the drawing info by fixed keys and pushed into the kernel.
    ''' </summary>
    Private Sub InitializeKernel2()
        If pDrawingInfo IsNot Nothing AndAlso pKernel IsNot Nothing Then
            'set Properties which need Initialized Kernel
            Call Kernel_setGeomTolerance(Tolerance)
            Call Kernel_setGeomTol_MaxBulgeDist(pDrawingInfo.Item("DocSegment_MaxBulgeDist"))
            Call Kernel_setGeomTol_MinCircleSegments(pDrawingInfo.Item("DocSegment_MinCircleSegments"))
            Call Kernel_setSegmentPolyAngleSpeed(pDrawingInfo.Item("DocSegmentedAngleSpeed"))
        End If
    End Sub

    ''' <summary>
    ''' Disposes the kernel and clears both kernel references. An error from Dispose is reported,
    ''' not raised.
    ''' </summary>
    Private Sub FinalizeKernel()
        On Error Resume Next

        pKernel.Dispose()
        pKernel = Nothing
        pKernelConnApp = Nothing

        If Err.Number <> 0 Then Call MessageAdd2("Error initializig Eventhandling with Kernel", Err, MsgTypes.Kernel)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Drawing info creation and EED application name registration share one transaction. That
    ''' transaction is committed only if both succeeded, because blOk is passed as the commit flag.
    ''' The event observer is created afterwards in either case, and only if none exists yet.
    ''' </summary>
    Private Sub InitializeAcadDoc()
        On Error Resume Next

        Dim blOk As Boolean = True
        Dim pActiveTrAct As Transaction = AcadDocDB_TransActionAdd(True)
        blOk = (pActiveTrAct IsNot Nothing)

        'initialize Document relevant infos
        If blOk Then blOk = InitializeDrawingInfo()

        If blOk Then blOk = OOCGeomInfo.RegisterEEDAppNames(pActiveTrAct, pAcadDocDB) ' register (all) Eed-App-names

        AcadDocDB_TransActionStop(pActiveTrAct, blOk, False)

        'set Observers
        If pAcadDocEvents Is Nothing Then
            pAcadDocEvents = New OOCAcadDocEvents(pAcadDoc, False)
        End If


        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns True when constructing OOCDrawingInfo logged no new error message.
    ''' </summary>
    Private Function InitializeDrawingInfo() As Boolean
        'Workingvariables
        On Error Resume Next
        Dim RetValue As Boolean
        Dim LastError As Long = MessagesLastID() 'remember last Messages in Collection

        pDrawingInfo = New OOCDrawingInfo(Me)

        RetValue = Not MessagesErrOccured(LastError)

        On Error GoTo 0
        Return RetValue
    End Function
#End Region


#Region "Properties of Class"
    'unique ID for application
    Public ReadOnly Property ID() As Integer
        Get
            Return pID
        End Get
    End Property

    ''' <summary>
    ''' The ID as text, so ID 3 gives "3".
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Return pID.ToString
        End Get
    End Property

    'unique ID for application
    Public Property UIListID() As Integer
        Get
            Return pUIListID
        End Get
        Set(ByVal vNewValue As Integer)
            pUIListID = vNewValue
        End Set
    End Property

    'Access to Configuration Data
    Friend ReadOnly Property pOOCConfigData() As OOCConfig.OOCConfigData
        Get 'Connecting with MainOOC-Class pOOCConfigData
            Return OOC_UiMain.OOCConfigData
        End Get
    End Property

    Public ReadOnly Property OOCDrawingInfo() As OOCDrawingInfo
        Get
            Return pDrawingInfo
        End Get
    End Property
    'Docproperties - there are no document properties within this dll

    Public ReadOnly Property OOCScalesToShow_DispRepShowAll() As Boolean
        Get
            Return pDrawingInfo.Item("OOCScalesToShow_DispRepShowAll")
        End Get
    End Property

    Public ReadOnly Property OOCKernel() As OOCKernel.Application
        Get
            Return pKernel
        End Get
    End Property
    Public ReadOnly Property OOCKernelConnApp() As OOCKernelConnApp
        Get
            Return pKernelConnApp
        End Get
    End Property
    Public ReadOnly Property DgmEnabled() As Boolean
        Get
            Return pKernelConnApp.DgmEnabled
        End Get
    End Property
    'Dateiname mit Pfad
    Public ReadOnly Property Name() As String
        Get
            ' Obtained from the document through DocName_FromDocDB.
            Return DocName_FromDocDB(pAcadDoc)
        End Get
    End Property
    'Dokumentname ohne Pfad
    Public ReadOnly Property NameShort() As String
        Get
            Dim RetValue As String = Name
            ' The check is >= 0, so a leading backslash also counts. A name with no backslash is
            ' returned whole. Example: "C:\plans\a.dwg" gives "a.dwg".
            If RetValue.IndexOf("\") >= 0 Then
                RetValue = RetValue.Substring(RetValue.LastIndexOf("\") + 1)
            End If
            Return RetValue
        End Get
    End Property
    Public ReadOnly Property AcadDoc() As Document
        Get
            Return pAcadDoc
        End Get
    End Property
    Public ReadOnly Property AcadDocDB() As Database
        Get
            Return pAcadDocDB
        End Get
    End Property
    Public ReadOnly Property AcadDocED() As Editor
        Get
            If pAcadDoc IsNot Nothing Then
                Return pAcadDoc.Editor
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Negative values are refused: setting -1 logs a message and stores 0, so the counter cannot
    ''' go below zero.
    ''' </summary>
    Public Property AcadDocDB_NumberOfActiveTrAct_OoC() As Integer
        ' Flag for open transactions trough OOC
        Set(value As Integer)
            If value >= 0 Then
                pAcadDocDB_NumberOfActiveTrAct_OoC = value
            Else
                Call MessageAdd2("Fehler bei TransAction-OoC, Wert für pAcadDocDB_NumberOfActiveTrAct_OoC wäre kleiner 0.", Nothing, MsgTypes.Internal)
                pAcadDocDB_NumberOfActiveTrAct_OoC = 0
            End If
        End Set
        Get
            Return pAcadDocDB_NumberOfActiveTrAct_OoC
        End Get
    End Property
    ''' <summary>
    ''' Without an event observer, setting has no effect and reading returns False.
    ''' </summary>
    Public Property AcadEventsActive() As Boolean
        Set(value As Boolean)
            If pAcadDocEvents IsNot Nothing Then pAcadDocEvents.DatabaseEventHandlingActive = value
        End Set
        Get
            If pAcadDocEvents IsNot Nothing Then
                Return pAcadDocEvents.DatabaseEventHandlingActive
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 while no drawing info exists; otherwise it reads the "DocTolerance" entry.
    ''' </summary>
    Public ReadOnly Property Tolerance() As Double
        Get
            Dim dRetValue As Double = 0
            If pDrawingInfo IsNot Nothing Then dRetValue = pDrawingInfo.Item("DocTolerance")
            Return dRetValue
        End Get
    End Property
#End Region


#Region "Interface Functions for Class"
    ''' <summary>
    ''' Central gate for the guarded wrappers. It only reflects the flag set by
    ''' Kernel_setKernelActive.
    ''' </summary>
    Private Function Kernel_BeforeStartFunction() As Boolean
        'Tasks before every Kernel-Function is executed to check for Errors
        If pOOCKernelActive Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Calls the kernel without a null check, unlike most other wrappers.
    ''' </summary>
    Public Sub Kernel_InitializeValues()
        pKernel.InitializeValues()
    End Sub
    ''' <summary>
    ''' The doBackup flag is passed unchanged to Empty_All.
    ''' </summary>
    Public Sub Kernel_ClearAll(ByVal doBackup As Boolean)
        pKernel.Empty_All(New OOCKernelMessage, doBackup)
    End Sub
    Public Sub Kernel_FormShow()
        Dim LastError As Long = MessagesLastID() 'remember last Messages in Collection
        If pKernel IsNot Nothing Then
            pKernel.KernelFormShow()
        Else
            Call MessageAdd2("Kernel not initialized", , MsgTypes.Internal)
        End If
    End Sub
    Public Sub Kernel_setActive()
        If pKernel IsNot Nothing Then pKernel.Activate()
    End Sub
    ''' <summary>
    ''' Resume Next means a rejected value is dropped silently, with no message. The same holds for
    ''' the three setters below.
    ''' </summary>
    Public Sub Kernel_setGeomTolerance(ByVal Value As Double) 'setzt in Koordinaten
        On Error Resume Next
        If pKernel IsNot Nothing Then pKernel.GeomTolerance = Value
        On Error GoTo 0
    End Sub

    Public Sub Kernel_setGeomTol_MinCircleSegments(ByVal Value As Integer)
        'GeomTol_SectPolYCR --> Minimale Segment Länge beim Kreis (Voreinstellung 2)
        On Error Resume Next
        If pKernel IsNot Nothing Then pKernel.MinCircleSegments = Value
        On Error GoTo 0
    End Sub

    Public Sub Kernel_setGeomTol_MaxBulgeDist(ByVal Value As Double)
        'GeomTol_SectPolUmfangABS --> Maximale Segmentlaenge nach Segmentierung
        On Error Resume Next
        If pKernel IsNot Nothing Then pKernel.MaxBulgeDist = Value
        On Error GoTo 0
    End Sub

    Public Sub Kernel_setSegmentPolyAngleSpeed(ByVal Value As Double)
        'GeomTol_SectPolAngleSpeed --> Winkel dem aufgeweitet wird (Voreinstellung 0.00001)
        On Error Resume Next
        If pKernel IsNot Nothing Then pKernel.SegmentPolyAngleSpeed = Value
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Only changes the flag. Wrappers guarded by Kernel_BeforeStartFunction return 0 from then on,
    ''' while unguarded calls still reach the kernel.
    ''' </summary>
    Public Sub Kernel_setKernelActive(ByVal Value As Boolean)
        pOOCKernelActive = Value
    End Sub
    Public Sub Kernel_setDebugDrawEnable(ByVal Value As Boolean)
        If pKernel IsNot Nothing Then
            pKernel.DebugDrawEnable = Value
        Else
            Call MessageAdd2("No Kernel active for current Drawing", Nothing, MsgTypes.Internal)
        End If
    End Sub

    ''' <summary>
    ''' Returns the kernel's result, or 0 when the kernel is switched off.
    ''' </summary>
    Public Function Kernel_DrawIDs(ByVal ThemeIDs As TORTERIOArray, ByVal ExternalIDs As TORTERIOArray, Optional ByVal IsChanged As Boolean = False, Optional ByVal IsNew As Boolean = False) As Long
        If Kernel_BeforeStartFunction() Then
            Return pKernel.Draw_ID(New OOCKernelMessage, ThemeIDs, ExternalIDs, IsChanged, IsNew)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Evaluates a formula through the kernel's JS evaluator and returns the trimmed result. The
    ''' test uses GetType.Equals, so only objects of exactly OOCGeomPoly or OOCGeomArc get extra
    ''' attributes; derived types take the plain path. Polygons temporarily get area and length,
    ''' arcs get length, and these are added to the geometry's own attribute collection for the
    ''' duration of the call.
    ''' </summary>
    Friend Function Kernel_FormulaEval(ByVal FormulaStr As String, ByRef OOCAttributes As Microsoft.VisualBasic.Collection, Optional ByVal Pnt As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing, Optional ByVal OOCDispRepScale As Double = 0, Optional ByRef OOCGeomObj As OOCKernel.OOCGeom.OOCGeomBase = Nothing) As String
        Dim RetValue As String = ""

        'Attribute hinzufügen für Länge und Fläche
        If OOCGeomObj IsNot Nothing AndAlso OOCGeomObj.GetType.Equals(GetType(OOCKernel.OOCGeom.OOCGeomPoly)) Then
            'Area Attribut überschreiben
            Dim tmpAttr = New OOCKernel.TORTERIOAttribute("OOCEntArea", OOCGeomObj.AreaNetto)
            ' Any existing entry with the same key is removed first, because Collection.Add raises
            ' an error for a duplicate key.
            If OOCGeomObj.Attributes.Contains(tmpAttr.Key) Then OOCGeomObj.Attributes.Remove(tmpAttr.Key)
            OOCGeomObj.Attributes.Add(tmpAttr, tmpAttr.Key)
            'Länge hinzufügen
            tmpAttr = New OOCKernel.TORTERIOAttribute("OOCEntLength", OOCGeomObj.Length2D)
            If OOCGeomObj.Attributes.Contains(tmpAttr.Key) Then OOCGeomObj.Attributes.Remove(tmpAttr.Key)
            OOCGeomObj.Attributes.Add(tmpAttr, tmpAttr.Key)

            ' Afterwards the temporary attributes are removed by fixed keys. This only takes
            ' effect when TORTERIOAttribute.Key yields "TORTERIOKey_OOCEntArea" and
            ' "TORTERIOKey_OOCEntLength" for these names.
            RetValue = Trim(pKernel.OOCFormulaEvalJS(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale))

            'Attributes Area und Length wieder löschen
            If OOCGeomObj.Attributes.Contains("TORTERIOKey_OOCEntArea") Then OOCGeomObj.Attributes.Remove("TORTERIOKey_OOCEntArea")
            If OOCGeomObj.Attributes.Contains("TORTERIOKey_OOCEntLength") Then OOCGeomObj.Attributes.Remove("TORTERIOKey_OOCEntLength")

        ElseIf OOCGeomObj IsNot Nothing AndAlso OOCGeomObj.GetType.Equals(GetType(OOCKernel.OOCGeom.OOCGeomArc)) Then

            'Länge hinzufügen
            Dim tmpAttr = New OOCKernel.TORTERIOAttribute("OOCEntLength", OOCGeomObj.Length2D)
            OOCGeomObj.Attributes.Add(tmpAttr, tmpAttr.Key)

            RetValue = Trim(pKernel.OOCFormulaEvalJS(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale))

            If OOCGeomObj.Attributes.Contains("TORTERIOKey_OOCEntLength") Then OOCGeomObj.Attributes.Remove("TORTERIOKey_OOCEntLength")
        Else
            ' Other geometry types, or no geometry at all, are evaluated without extra attributes.
            RetValue = Trim(pKernel.OOCFormulaEvalJS(FormulaStr, OOCAttributes, Pnt, OOCDispRepScale))
        End If

        Return RetValue
    End Function

    ''' <summary>
    ''' The setting for updating complex display representations and the annotation setting are read
    ''' anew on each call, so changes to them apply to the next add.
    ''' </summary>
    Private Function Kernel_GeomAdd(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, Optional ByVal GeomArea As Double = 0) As Integer
        If Kernel_BeforeStartFunction() Then
            Dim BlUpdateComplexDispReps As Boolean = pDrawingInfo.Item("OOCUpdateComlexDispReps")
            Return pKernel.GeomAdd(New OOCKernelMessage, ThemeID, ExternalID, PointArr, Attributes, GeomArea, BlUpdateComplexDispReps, My.Settings.GeomAdd_AutoSetAnno)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The arrays are parallel: entry i of each array describes the same geometry. The flag for
    ''' restoring attributes and the offsets are passed through to the kernel.
    ''' </summary>
    Public Function Kernel_GeomAdd(ByRef ThemeIDArr As TORTERIOArray, ByRef ExternalIDArr As TORTERIOArray, ByRef PointArrArr As TORTERIOArray, ByRef AttributesArr As TORTERIOArray, Optional ByRef GeomAreaArr As TORTERIOArray = Nothing, Optional ByVal OffsetArr As TORTERIOArray = Nothing, Optional ByVal doRestoreAtts As Boolean = False) As Integer
        If Kernel_BeforeStartFunction() Then
            Dim BlUpdateComplexDispReps As Boolean = pDrawingInfo.Item("OOCUpdateComlexDispReps")
            Return pKernel.GeomAdd(New OOCKernelMessage, ThemeIDArr, ExternalIDArr, PointArrArr, AttributesArr, GeomAreaArr, BlUpdateComplexDispReps, My.Settings.GeomAdd_AutoSetAnno, doRestoreAtts, OffsetArr)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Every removal overload passes True as the last argument to GeomRemoved.
    ''' </summary>
    Private Function Kernel_GeomRemoved(ByVal ExternalID As Long) As Integer
        If Kernel_BeforeStartFunction() Then
            Return pKernel.GeomRemoved(New OOCKernelMessage, ExternalID, True)
        Else
            Return 0
        End If
    End Function

    Private Function Kernel_GeomRemoved(ByVal ExternalIDs As TORTERIOArray) As Integer
        If Kernel_BeforeStartFunction() Then
            Return pKernel.GeomRemoved(New OOCKernelMessage, ExternalIDs, True)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Reuses the caller's kernel message when one is given, otherwise creates a new one. IIf
    ''' evaluates both branches, so a new message is built either way.
    ''' </summary>
    Private Function Kernel_GeomRemoved(ByRef KernelMsgID As OOCKernelMessage, ByVal ExternalID As Long) As Integer
        If Kernel_BeforeStartFunction() Then
            Return pKernel.GeomRemoved(IIf(KernelMsgID Is Nothing, New OOCKernelMessage, KernelMsgID), ExternalID, True)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' doCutting is passed through unchanged to the kernel.
    ''' </summary>
    Public Function Kernel_GeomModified(ByVal ThemeID As Integer, ByVal ExternalID As Long, ByVal PointArr As TORTERIOArray, ByVal Attributes As Microsoft.VisualBasic.Collection, ByVal doCutting As Boolean) As Integer
        If Kernel_BeforeStartFunction() Then
            Return pKernel.GeomModified(New OOCKernelMessage, ThemeID, ExternalID, PointArr, Attributes, doCutting)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Array form of the method above, with parallel arrays and one doCutting flag for the whole
    ''' batch.
    ''' </summary>
    Public Function Kernel_GeomModified(ByVal ThemeIDArr As TORTERIOArray, ByVal ExternalIDArr As TORTERIOArray, ByVal PointArrArr As TORTERIOArray, ByVal AttributesArr As TORTERIOArray, ByVal doCutting As Boolean) As Integer
        If Kernel_BeforeStartFunction() Then
            Return pKernel.GeomModified(New OOCKernelMessage, ThemeIDArr, ExternalIDArr, PointArrArr, AttributesArr, doCutting)
        Else
            Return 0
        End If
    End Function
#End Region

End Class
End Namespace

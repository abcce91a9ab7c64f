' Assigns AutoCAD drawing geometry to kernel objects of a configured theme after a configuration
' object is dropped onto the drawing. OOCObjectDropped first lets the user confirm or edit the
' object's attributes in a dialog. It then dispatches on the current UI action type to the assign,
' split, join or multiple-assign routines; OOCModify_Assign and OOCModify_AssignByLinkTemplate
' both end in OOCGeomToKernel_SingleGeomObject. Point annotations are built as blocks in one
' model-space transaction and handed to the kernel only after that transaction is stopped.
' AcadEventsActive is switched off while drawing objects are changed and restored from a saved
' copy afterwards.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports OOC = TORTERIO.OOC
Imports TORTERIOTools = TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.Windows
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOAcadConn
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Data.OleDb

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region " OOCModify"


        ''' <summary>
        ''' Labels each point with an annotation block for the kernel element found there in the
        ''' theme, then registers all new annotations with the kernel in one call. Returns the
        ''' result of Kernel_GeomAnnotationAdd, or 0 in these cases: the collection is null or
        ''' empty, the theme is null, no point hits a kernel element, or an exception is swallowed
        ''' by the empty Catch.
        ''' </summary>
        Friend Function OOCGeomToKernel_MultipleAnnotationsObjNEW(ByRef PntColl As Point3dCollection, ByRef OOCTheme As OOCConfigData.OOCTheme) As Integer
            OOCGeomToKernel_MultipleAnnotationsObjNEW = 0
            If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then
                If Not OOCTheme Is Nothing Then
                    '--- Transaction ---
                    Dim TrAct As Transaction = Nothing
                    Dim TrActBlock As BlockTableRecord = Nothing
                    Try
                        ' The three arrays below grow together, one entry each per created
                        ' annotation, so index i in each describes the same annotation: theme ID,
                        ' entity handle, and a list holding the lookup point. They are passed to
                        ' Kernel_GeomAnnotationAdd as a set.
                        Dim pKernelElGeomToAdd As New OOCKernel.TORTERIOArray  'Hier soll der Kernelobjekten an das Kernel übergeben werden
                        Dim CadAnnotationObjHandles As New OOCKernel.TORTERIOArray 'Hier werden die Handles der AnnotationsObjekte hineingeschreiben
                        Dim OOCGeomBaseColl As New OOCKernel.TORTERIOArray  'Hier soll der OOCGeomBase Objekte an das Kernel übergeben werden
                        TrAct = AcadDocDB_TransActionAdd(True) 'nötig, da später die geschriebenen Werte wieder gefunden werden müssen; 
                        ' Model space is opened for write once and reused for every block inserted
                        ' in the loop.
                        TrActBlock = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
                        '---alle CAD-Geometrien nacheinander beschriften nach Abgleich mit Kernel---
                        For Each OOCGeomPoint As Point3d In PntColl
                            Dim OOCGeomBase As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(OOCGeomPoint.X, OOCGeomPoint.Y, OOCGeomPoint.Z)  'Wenn Annotation abgerufen wird, soll etwas größerer Area-Punkt erreicht werden.
                            Dim ElementsOOCGeomBaseColl As OOCKernel.TORTERIOArray = Kernel_GetElementsByPoint(OOCTheme.ID, OOCGeomBase)
                            If Not ElementsOOCGeomBaseColl Is Nothing AndAlso ElementsOOCGeomBaseColl.Count > 0 Then 'Der Kernelpolygon muss bereits existieren, z.B. weil das Datum der vorherigen Geomübernahme genommen wird
                                ' Only the first kernel element found at the point is used; its
                                ' ExternalID goes to the block creation with rotation 0 and a zero
                                ' vector. A point with no element, or whose block creation returns
                                ' Nothing, adds nothing to any of the three arrays.
                                Dim OOCGeomInfo As OOCGeomInfo = OOCAnnotation_BlockCreate(TrAct, TrActBlock, CType(ElementsOOCGeomBaseColl(0), OOCKernel.OOCGeom.OOCGeomBase).ExternalID, OOCGeomPoint, 0, OOCTheme, New Autodesk.AutoCAD.Geometry.Vector3d(0, 0, 0), "notDefined", -1)
                                'Annotation selbst erzeugen
                                If Not OOCGeomInfo Is Nothing Then
                                    pKernelElGeomToAdd.Add(OOCTheme.ID)
                                    CadAnnotationObjHandles.Add(OOCGeomInfo.AcadEnt.Handle.Value)
                                    ' Each point is wrapped in its own single-item list, so
                                    ' OOCGeomBaseColl holds one list per annotation rather than a
                                    ' flat list of points.
                                    Dim GeomPointHolderList As New OOCKernel.TORTERIOArray
                                    GeomPointHolderList.AddP(OOCGeomBase)
                                    OOCGeomBaseColl.Add(GeomPointHolderList)
                                End If
                            End If
                        Next
                        If Not TrAct Is Nothing Then
                            AcadDocDB_TransActionStop(TrAct, True, False)
                        End If
                        'nötig, da folgende sich auf Objekte beziehen müssen, die vorher im Kerne geschrieben wurden
                        '---Kernelobjekte erzeugen: Objekte dem Kernel übergeben---
                        If pKernelElGeomToAdd.Count > 0 Then
                            OOCGeomToKernel_MultipleAnnotationsObjNEW = Kernel_GeomAnnotationAdd(pKernelElGeomToAdd, CadAnnotationObjHandles, OOCGeomBaseColl, True, Nothing, Nothing, Nothing)
                        End If
                    Catch ex As Exception

                    Finally
                        ' Whenever a transaction was started, the Finally block calls
                        ' AcadDocDB_TransActionStop with False arguments. An exception thrown
                        ' inside the loop therefore still ends the transaction; the exception
                        ' itself is discarded.
                        If Not TrAct Is Nothing Then
                            AcadDocDB_TransActionStop(TrAct, False, False)
                        End If
                    End Try
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns True in every case, including a missing entity or an error, so the result cannot
        ''' tell a caller whether anything was erased. Example: an application name "ooc_link"
        ''' uppercases to "OOC_LINK", which matches "*OOC*", so the entity is kept; an entity
        ''' without XData is erased.
        ''' </summary>
        Private Function OOCGeomToKernel_deleteCadObject(ByRef TrAct As Transaction, ByRef ObjID As ObjectId) As Boolean
            OOCGeomToKernel_deleteCadObject = True
            Dim bAcadEvents_save As Boolean
            Try
                '----Cad Ereignisse verbergen---
                bAcadEvents_save = AcadEventsActive
                ' AcadEventsActive stays cleared while the entity is opened and erased. The
                ' Finally block restores the saved value, also after an error.
                AcadEventsActive = False
                Dim Ent As Entity = TORTERIOAcadConn.TORTERIOAcTools.getEntityByObjectID(TrAct, ObjID, OpenMode.ForWrite)
                If Not Ent Is Nothing Then
                    Dim bCadGeomDelete As Boolean = True
                    If Not Ent.XData Is Nothing Then
                        Dim xData() As TypedValue = Ent.XData.AsArray
                        For Each Item1 As TypedValue In xData
                            '---nur Objekte löschen, die nicht bereits vorher mit der Config erzeugt worden sind---
                            If Item1.TypeCode = DxfCode.ExtendedDataRegAppName _
                                AndAlso Item1.Value.ToString.ToUpper Like "*OOC*" Then
                                bCadGeomDelete = False
                                Exit For
                            End If
                        Next
                    End If
                    If bCadGeomDelete = True Then
                        Ent.Erase(True)
                    End If
                End If
            Catch ex As Exception

            Finally
                AcadEventsActive = bAcadEvents_save
            End Try
        End Function

        ''' <summary>
        ''' Wraps the erase in its own transaction, which Finally stops with True, True. Like the
        ''' other overload it always returns True and ignores the inner result.
        ''' </summary>
        Private Function OOCGeomToKernel_deleteCadObject(ByRef ObjID As ObjectId) As Boolean
            OOCGeomToKernel_deleteCadObject = True
            Dim TrAct As Transaction = Nothing
            Try
                TrAct = AcadDocDB_TransActionAdd(True)
                OOCGeomToKernel_deleteCadObject(TrAct, ObjID)
            Catch ex As Exception

            Finally
                AcadDocDB_TransActionStop(TrAct, True, True)
            End Try
        End Function

        ''' <summary>
        ''' Die fertige ObjLL ist angedockt wurden und soll jetzt verarbeitet werden 
        ''' </summary>
        ''' <param name="OOCObject"></param>
        ''' <param name="DropX"></param>
        ''' <param name="DropY"></param>
        ''' <remarks></remarks>

        Public Sub OOCObjectDropped(ByRef OOCObject As OOCConfigData.OOCObject, ByVal DropX As Integer, ByVal DropY As Integer)
            ' On Error Resume Next continues with the next statement after any runtime error. The
            ' events flag at the end is therefore restored even when a dialog or a dispatch call
            ' fails.
            On Error Resume Next
            Dim lMsgCount As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
            Dim bMultipleOOCObjsOk As Boolean = True 'Bestimmt, ob geöffnet worden ist und die OOCObjects zu übernehmen sind
            ' Both kernel switches are turned on before any dialog, and this routine does not turn
            ' them back off.
            pKernel.GeomDrawEnable = True
            pKernel.GeomAdd_CalcParentEnable = True
            '---Call IUBR_Ereignisse verbergen---
            Dim bAcadEvents_save As Boolean = AcadEventsActive
            AcadEventsActive = False
            'etwaige Zusatzdaten übergeben, damit außerhalb dieser Funktion keine Attributwerte abgefragt werden müssen
            '---multiple Objects---
            If OOC_UiMain.OOCMainUI.ActionType <> OOCActionType.Join _
                    AndAlso OOC_UiMain.OOCMainUI.ActionType <> OOCActionType.SplitMultipleByLayer _
                    AndAlso OOC_UiMain.OOCMainUI.ActionType <> OOCActionType.SplitMultipleBySelect _
                    AndAlso Not OOCObject Is Nothing AndAlso Not OOCObject.OOCTheme Is Nothing _
                    AndAlso Not OOCObject.OOCAttributeColl(False) Is Nothing AndAlso OOCObject.OOCAttributeColl(False).Count > 0 Then
                ' Objects holding sub-objects of the same or other themes get the multiple-objects
                ' dialog. On OK its object replaces the caller's object, since OOCObject is ByRef;
                ' Cancel clears bMultipleOOCObjsOk, so nothing is dispatched.
                If OOCObject.HoldsSubObjectsSameTheme OrElse OOCObject.HoldsSubObjectsOtherThemes Then
                    Dim F_OOCMultipleObjs As New F_OOCMultipleObjects
                    F_OOCMultipleObjs.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                    F_OOCMultipleObjs.OOCObject = OOCObject
                    F_OOCMultipleObjs.myShowAsDialog(Nothing)
                    ' If the form is already disposed when the dialog returns, the flag keeps its
                    ' True default and the unchanged object is dispatched.
                    If Not F_OOCMultipleObjs Is Nothing AndAlso F_OOCMultipleObjs.IsDisposed = False Then
                        If F_OOCMultipleObjs.ButtonPressed_OK AndAlso Not F_OOCMultipleObjs.OOCObject Is Nothing Then
                            OOCObject = F_OOCMultipleObjs.OOCObject 'F_OOCMultipleObjs.OOCObject wird übergeben, um anschließend die OOCObject zu steuern
                            bMultipleOOCObjsOk = True
                        Else
                            bMultipleOOCObjsOk = False
                        End If
                        F_OOCMultipleObjs.Dispose()
                    End If
                    If Not F_OOCMultipleObjs Is Nothing Then
                        F_OOCMultipleObjs = Nothing
                    End If
                Else
                    '---nur einfache Attribute---
                    If My.Settings.OOCAttReq = True _
                            AndAlso OOC_UiMain.OOCMainUI.ActionType <> OOCActionType.AssignOOCFromConfig _
                            AndAlso (OOCObject.OOCAttributeColl(False).Count > OOCObject.OOCAttributesGlobalCount(False) _
                            OrElse My.Settings.OOCAttReq_IfOnlyGlobalAtts = True) Then  'möglichst mit OOCAttributeForm arbeiten, da es die geöffnete Objekte bereits voll enthält und daher nichts mehr gemacht werden muss
                        Dim F_OOCAttributes As New F_OOCAttributes
                        F_OOCAttributes.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                        F_OOCAttributes.setSize(My.Settings.OOCAttForm_Size)
                        F_OOCAttributes.UC_OOCAttributes.restorePropGridColWidthPercent() 'Spaltengrößen im Attributes-Detail restaurieren
                        F_OOCAttributes.OOCObject = OOCObject
                        F_OOCAttributes.ShowAsFilter = OOCUiAssetConfigData.OOCUiAssetConfig.EnumOOCUiAssetFilter.NotVisible
                        F_OOCAttributes.CMDVisible_getDataFromExistingObject = True
                        F_OOCAttributes.ShowDialog()
                        If Not F_OOCAttributes Is Nothing AndAlso F_OOCAttributes.IsDisposed = False Then
                            If F_OOCAttributes.ButtonPressed_OK Then
                                OOCObject = F_OOCAttributes.OOCObject
                                bMultipleOOCObjsOk = True
                            Else
                                bMultipleOOCObjsOk = False
                            End If
                            ' Form size and property-grid column widths are saved whether OK or
                            ' Cancel was pressed, so the next opening restores them.
                            My.Settings.OOCAttForm_Size = F_OOCAttributes.Size
                            My.Settings.Save()
                            F_OOCAttributes.UC_OOCAttributes.savePropGidColWidthPercent()
                            F_OOCAttributes.Dispose()
                        End If
                        If Not F_OOCAttributes Is Nothing Then
                            F_OOCAttributes = Nothing
                        End If
                    Else
                        OOCObject.resetAttValues()
                    End If
                End If
            End If
            ' Dispatches on the current action type. Action types not listed fall through with no
            ' effect, and a cancelled dialog skips dispatch without any message.
            If bMultipleOOCObjsOk = True AndAlso Not OOCObject Is Nothing Then
                Select Case OOC_UiMain.OOCMainUI.ActionType
                    Case OOCActionType.AssignCAD, OOCActionType.AssignOOC
                        OOCModify_Assign(OOCObject, OOC_UiMain.OOCMainUI.ActionType, DropX, DropY)
                    Case OOCActionType.AssignOOCFromConfig
                        OOCModify_AssignFromConfig(OOCObject)
                    Case OOCActionType.AssignCADmultipleByLayer, OOCActionType.AssignCADmultipleBySelect
                        OOCModify_AssignMultiple(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                    Case OOCActionType.AssignFDOmultipleBySelect
                        ' FDO multiple selection is split by theme type: polygon themes go to
                        ' OOCModify_AssignMultiple_FDOPolygon, and all other theme types share the
                        ' generic multiple assign.
                        If OOCObject.OOCTheme.DefThemeTypeVID <> OOCConfigData.OOCDynamic.DefThemeTypeVIDEnum.FDO_POLYGON Then
                            OOCModify_AssignMultiple(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                        Else
                            OOCModify_AssignMultiple_FDOPolygon(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                        End If 'OOCTheme.DefThemeTypeVIDEnum
                    Case OOCActionType.Split
                        OOCModify_Split(OOCObject, Nothing, Nothing)
                    Case OOCActionType.SplitMultipleByLayer, OOCActionType.SplitMultipleBySelect
                        OOCModify_SplitMultiple(OOCObject, OOC_UiMain.OOCMainUI.ActionType)
                    Case OOCActionType.Join
                        OOCModify_Join(OOCObject, DropX, DropY)
                End Select
            ElseIf OOCObject Is Nothing Then
                ' Reached only when the object is Nothing. Err is passed along, so an error
                ' skipped by On Error Resume Next becomes part of the message.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObject not correct transmitted with DragDrop", Err, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            AcadEventsActive = bAcadEvents_save
            On Error GoTo 0
        End Sub

        ''' <summary>
        ''' Übernahme neues Geometrie-Objekt in den Kernel mit eigenem OOCObject
        ''' </summary>
        ''' <param name="OOCObject"></param>
        ''' <remarks></remarks>

        Public Sub OOCModify_Assign(ByRef OOCObject As OOCConfigData.OOCObject, ByVal ActionType As OOCKernelConnDoc.OOCActionType, ByVal DropX As Integer, ByVal DropY As Integer)
            ' Repeats selection and assignment until a pick comes back empty, so several objects
            ' can be assigned in one run. AssignOOC on a non-Annotation theme uses the theme-based
            ' picker; every other case first builds or selects geometry by theme type.
            If Not OOCObject Is Nothing Then
                Dim bObjOk As Boolean = False
                Do While bObjOk = False
                    If ActionType = OOCKernelConnDoc.OOCActionType.AssignOOC _
                            AndAlso OOCObject.OOCTheme.DefThemeTypeVID <> OOCConfigData.OOCDynamic.DefThemeTypeVIDEnum.Annotation Then
                        '---mehrere Geometrien---
                        Dim bUseDropPoint As Boolean = DropX > 0 AndAlso DropY > 0 'falls gezeichnet wird, die Koordinaten anzeigen, da oft nicht der zuletzt gesetzte Knopf angeklickt wird, sondern es nachträglich getan wird.
                        Do While bObjOk = False
                            Dim OOCGeomID As ObjectId
                            ' The drop point is used only for the first pick. Example: DropX=150,
                            ' DropY=90 makes the first pick at the world point converted from
                            ' those screen coordinates; after that bUseDropPoint is False and
                            ' every further pick prompts the user. A failed pick at the drop point
                            ' does not end the loop; only a failed manual pick does.
                            If bUseDropPoint Then
                                OOCGeomID = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl zeigen: ", False, TORTERIOAcadConn.TORTERIOAcConn.getWorldCoordsFromScreenCoords(DropX, DropY))
                            Else
                                OOCGeomID = OOCSelectGeom_byTheme(AcadDocED, OOCObject.OOCTheme, "Punkt für Objektwahl zeigen: ", False, 0)
                            End If
                            If OOCGeomID.IsValid = True Then
                                OOCGeomToKernel_SingleGeomObject(OOCGeomID, False, OOCObject, False, "")
                            Else
                                If Not bUseDropPoint Then
                                    ' Setting bObjOk here ends both the inner and the outer loop.
                                    bObjOk = True
                                End If
                            End If
                            If bUseDropPoint Then
                                bUseDropPoint = False
                            End If
                        Loop
                    Else
                        ' These variables are declared with initializers inside the loop, so the
                        ' count, block flag and selected ID start fresh on each pass. The
                        ' command-line message therefore reports one pass.
                        Dim iObjectsAssignedToKernelCount As Integer = 0
                        Dim bOOCConfig_insertBlocks As Boolean = False
                        Dim OOCGeomID As ObjectId = ObjectId.Null
                        Dim OOCGeomIDColl As DBObjectCollection = Nothing
                        Select Case OOCObject.OOCTheme.DefThemeTypeVID
                            Case OOCConfigData.OOCDynamic.DefThemeTypeVIDEnum.Annotation
                                Dim OOCGeomInsertPoint As Point3d
                                Dim OOCGeomRot As Double = 0
                                ' Annotation themes get a picked insertion point and an inserted
                                ' OOCPoint block. A rotation is asked for only when the drawing
                                ' info item DocRotateReq is true. Cancelling the point leaves
                                ' OOCGeomID Null, which ends the loop below.
                                If TORTERIOAcTools.getPoint(AcadDocED, Space(79) & vbCr & "Position zeigen: ", OOCGeomInsertPoint) = True Then
                                    If CBool(pDrawingInfo.Item("DocRotateReq")) Then
                                        OOCGeomRot = TORTERIOAcTools.getRotAngle(AcadDocED, "Drehung: ", OOCGeomInsertPoint, True, -1)
                                    End If
                                    Dim BlNameFullPath As String = TORTERIOAcTools.BlockNameToFullName(Nothing, AcadDocDB, OOCDeclarations.OOCPoint_BlockName, OOCDeclarations.OOCConfig_BlockPaths, BlInsert_SearchAllDirectories)
                                    ' The block flag is set before the insert. A failed insert
                                    ' therefore leaves an invalid ID with the flag True, and the
                                    ' loop ends in the block branch's Else.
                                    bOOCConfig_insertBlocks = True
                                    Dim BlockRefID As ObjectId = TORTERIOAcTools.BlockRefInsert(Nothing, AcadDoc, Nothing, BlNameFullPath, OOCGeomInsertPoint, Nothing, OOCDeclarations.OOCPoint_BlockScale, OOCGeomRot, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                                    If BlockRefID.IsValid = True Then
                                        OOCGeomID = BlockRefID
                                    Else
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block konnte nicht eingefuegt werden ('" & BlNameFullPath & "," & OOCDeclarations.OOCPoint_BlockName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    End If
                                End If
                            Case OOCConfigData.OOCDynamic.DefThemeTypeVIDEnum.Line1D
                                '---mehrere Geometrien erzeugen---
                                Dim TrAct As Transaction = Nothing
                                Try
                                    ' This transaction serves only to pick a polyline, 2D polyline
                                    ' or circle and is stopped with False arguments right after.
                                    ' Line1D and Area use the same types and differ only in the
                                    ' prompt.
                                    TrAct = AcadDocDB_TransActionAdd(False)
                                    OOCGeomID = TORTERIOAcTools.selectSingle_byGeomName_asID(TrAct, AcadDoc, "Polylinie/Kreis wählen", {GetType(Polyline).ToString, GetType(Polyline2d).ToString, GetType(Autodesk.AutoCAD.DatabaseServices.Circle).ToString})
                                Catch ex As Exception

                                Finally
                                    If Not TrAct Is Nothing Then
                                        AcadDocDB_TransActionStop(TrAct, False, False)
                                    End If
                                End Try
                            Case OOCConfigData.OOCDynamic.DefThemeTypeVIDEnum.Area
                                '---mehrere Geometrien erzeugen---
                                Dim TrAct As Transaction = Nothing
                                Try
                                    TrAct = AcadDocDB_TransActionAdd(False)
                                    OOCGeomID = TORTERIOAcTools.selectSingle_byGeomName_asID(TrAct, AcadDoc, "Polylinie (geschlossen)/Kreis wählen", {GetType(Polyline).ToString, GetType(Polyline2d).ToString, GetType(Autodesk.AutoCAD.DatabaseServices.Circle).ToString})
                                Catch ex As Exception

                                Finally
                                    If Not TrAct Is Nothing Then
                                        AcadDocDB_TransActionStop(TrAct, False, False)
                                    End If
                                End Try
                        End Select
                        If OOCGeomID.IsValid = True AndAlso OOCGeomID.IsErased = False AndAlso bOOCConfig_insertBlocks = False Then 'Prüfen, da nicht unbedingt bereits kontrolliert worden ist.
                            ' The message ID is taken before assignment, so MessagesErrOccured can
                            ' tell whether this pick added an error. If it did, Exit Do leaves the
                            ' outer loop and stops further picking.
                            Dim lMsgCount1 As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
                            '---CAD-Geom lesen---
                            Dim OOCGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, OOCGeomID, Nothing)
                            ' Geometry already in this theme as GIS geometry is passed with False.
                            ' A display geometry of a CAD-type theme is exchanged for the CAD
                            ' object whose handle is its ExternalID. Anything else is passed with
                            ' True and the CadGeom_Delete setting as the fourth argument.
                            If Not (OOCGeomInfo Is Nothing) AndAlso OOCGeomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString _
                                    AndAlso OOCGeomInfo.IsGisGeom = True Then
                                iObjectsAssignedToKernelCount = iObjectsAssignedToKernelCount + OOCGeomToKernel_SingleGeomObject(OOCGeomID, False, OOCObject, False, "") 'oder NEW oder OLD: alte Methode nur noch bei Nicht-FDO
                            Else
                                If Not (OOCGeomInfo Is Nothing) AndAlso OOCGeomInfo.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString _
                                        AndAlso OOCGeomInfo.OOCThemeGeomType = OOCDeclarations.ObjGeomType.CAD _
                                        AndAlso OOCGeomInfo.IsDispGeom Then
                                    Dim CADGeomID As ObjectId = AcadDocDB.GetObjectId(False, New Handle(OOCGeomInfo.ExternalID), 0)
                                    ' If the handle lookup gives no valid ID, the selected display
                                    ' geometry itself is passed with True and the CadGeom_Delete
                                    ' setting.
                                    If CADGeomID.IsValid = True Then
                                        iObjectsAssignedToKernelCount = iObjectsAssignedToKernelCount + OOCGeomToKernel_SingleGeomObject(CADGeomID, False, OOCObject, False, "")
                                    Else
                                        iObjectsAssignedToKernelCount = iObjectsAssignedToKernelCount + OOCGeomToKernel_SingleGeomObject(OOCGeomID, True, OOCObject, My.Settings.CadGeom_Delete, "")
                                    End If
                                Else
                                    iObjectsAssignedToKernelCount = iObjectsAssignedToKernelCount + OOCGeomToKernel_SingleGeomObject(OOCGeomID, True, OOCObject, My.Settings.CadGeom_Delete, "")
                                End If
                            End If
                            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(lMsgCount1) Then Exit Do
                        Else
                            If OOCGeomID.IsValid = True AndAlso OOCGeomID.IsErased = False AndAlso bOOCConfig_insertBlocks = True Then '---Block---
                                ' An inserted block is always passed with True as both the second
                                ' and the fourth argument, whatever the CadGeom_Delete setting
                                ' says.
                                iObjectsAssignedToKernelCount = iObjectsAssignedToKernelCount + OOCGeomToKernel_SingleGeomObject(OOCGeomID, True, OOCObject, True, "")
                            Else
                                bObjOk = True
                            End If
                        End If

                        ' Only a non-zero count is reported on the command line.
                        If iObjectsAssignedToKernelCount > 0 Then
                            TORTERIOAcConn.AcSendMessage(iObjectsAssignedToKernelCount & " Element(e) an Kernel übergeben", True, False, True)
                        End If
                    End If
                Loop
            End If
        End Sub

        ''' <summary>
        ''' Assigns one CAD object to the configuration object with the given ID, passing OOCAttsStr
        ''' through and False as the fourth argument in both branches. Returns the count from
        ''' OOCGeomToKernel_SingleGeomObject. It returns 0 with a message when the ID's string form,
        ''' e.g. "42" for 42, is not a key of OOCObjectColl.
        ''' </summary>
        Public Function OOCModify_AssignByLinkTemplate(ByVal OOCObjectID As Long, ByRef ObjID As ObjectId, Optional ByVal OOCAttsStr As String = "") As Integer
            OOCModify_AssignByLinkTemplate = 0
            If pOOCConfigData.OOCObjectColl.Contains(OOCObjectID.ToString) = True Then
                Dim OOCObject As OOCConfigData.OOCObject = CType(pOOCConfigData.OOCObjectColl.Item(OOCObjectID.ToString), OOCConfigData.OOCObject)
                Dim OOCGeomInfodb As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, ObjID, Nothing)
                ' A CAD object already in this theme is passed with False as the second argument.
                ' Otherwise it is passed with True, also when no geometry info is found.
                If Not (OOCGeomInfodb Is Nothing) AndAlso OOCGeomInfodb.OOCThemeID.ToString = OOCObject.OOCTheme.ID.ToString Then
                    OOCModify_AssignByLinkTemplate += OOCGeomToKernel_SingleGeomObject(ObjID, False, OOCObject, False, OOCAttsStr) 'oder NEW oder OLD: alte Methode nur noch bei Nicht-FDO
                Else
                    Dim cout As Integer = OOCObject.OOCAttributeColl(False).Count
                    OOCModify_AssignByLinkTemplate += OOCGeomToKernel_SingleGeomObject(ObjID, True, OOCObject, False, OOCAttsStr)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCObjectID (" & OOCObjectID.ToString & ") nicht gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End Function

#End Region

End Class
End Namespace

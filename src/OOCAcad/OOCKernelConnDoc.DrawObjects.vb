' Brings kernel geometry objects into the AutoCAD drawing within the caller's transaction.
' OOCDrawObjects walks the given array. It creates a GIS graphic through
' OOCDrawObjectSingle_CreateGISGraphic when an object is new or its handle no longer resolves, or
' updates the graphic when the object is changed, then stores attribute and display info on the
' entity. For each object that succeeds it creates or refreshes its annotation blocks and, when
' display-rep drawing is on, draws display representations and collects the returned infos. Before
' the loop, OOCDispRepObjectsRemove receives the keyed objects and a display-rep selection set;
' connected texts it leaves in a collection are redrawn after the loop. OFFSETGAPTYPE and two
' per-pass handle collections are set at the start and restored or released at the end, with
' errors suppressed throughout.
Imports TORTERIO.OOC.OOCConfig


Imports System.Math
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports Microsoft.VisualBasic
Imports TORTERIO.OOC.OOCAcad
Imports Autodesk

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "Objects and Graphics"

    ''' <summary>
    ''' Returns the OOCGeomInfo objects produced by display-rep drawing. StartCounter is only added
    ''' to the progress count, so a caller drawing in batches can show a running total. A Nothing or
    ''' empty array returns an empty collection, and the drawing is left untouched.
    ''' </summary>
    Private Function OOCDrawObjects(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                    ByRef MsgID As OOCKernelMessage, _
                                    ByRef GeomObjects As OOCKernel.TORTERIOArray, _
                                    ByVal StartCounter As Integer _
                                    ) As Collection

        ' Receives every OOCGeomInfo returned by OOCDrawFunc.OOCDrawObjectSingle in both drawing
        ' passes. It stays empty when pDispRepDraw is off or the geometry is in repair.
        Dim CountObjInfosOut As New Collection

        Dim mLastMsg As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim TimerStart As Date = Now()

        Dim AcadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
        ' The current OFFSETGAPTYPE value is captured before the handler below is set, so it can
        ' be restored at the end of the pass.
        Dim currOFFSETGAPTYPE As Integer = CInt(AcadDocCOM.GetVariable("OFFSETGAPTYPE"))

        ' From here on any failing statement is skipped and execution continues with the next one.
        ' Several decisions below depend on that, for example a failed lookup leaving a variable
        ' at its earlier value.
        On Error Resume Next

        If Not GeomObjects Is Nothing AndAlso GeomObjects.Count > 0 Then

            ' Switches the system variable to the configured gap type only for this pass. It is
            ' reset to currOFFSETGAPTYPE after all objects are drawn.
            If CInt(AcadDocCOM.GetVariable("OFFSETGAPTYPE")) <> My.Settings.OOCOffsetGapType Then
                AcadDocCOM.SetVariable("OFFSETGAPTYPE", My.Settings.OOCOffsetGapType)
            End If

            Dim OOCGeomChangedColl As New Collection
            Dim OOCGeomChangedConnectedTextsColl As New Collection
            ' Display-rep removal is skipped when the search is disabled or the geometry is being
            ' repaired. In that case the connected-texts collection stays empty and the second
            ' drawing pass does not run.
            If Not Me.pDispRepSearchDisabled AndAlso Not Me.pGeomIsInRepair Then
                For Each OOCGeomObj As OOCKernel.OOCGeom.OOCGeomBase In GeomObjects
                    ' Keyed by ExternalID as a string. A second object with the same ID makes Add
                    ' fail, and under Resume Next that duplicate is simply left out.
                    OOCGeomChangedColl.Add(OOCGeomObj, OOCGeomObj.ExternalID.ToString)
                Next OOCGeomObj

                Dim selSetDispRep As AutoCAD.EditorInput.SelectionSet = _
                    TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep", False, "")


                ' The connected-texts collection starts empty and is handed to this call. Within
                ' this method nothing else adds to it, so whatever the second pass redraws comes
                ' from here.
                OOCDispRepObjectsRemove(TrAct, OOCGeomChangedColl, OOCGeomChangedConnectedTextsColl, selSetDispRep, CBool(pDrawingInfo("OOCUpdateComlexDispReps")))

            End If


            ' Both handle collections exist only for the length of this pass. They are created
            ' fresh here and cleared and set to Nothing after the loops.
            pCalcedDissolvedBaseHandles = New Collection
            pGeomDrawDoneHandles = New Collection

            ' Debug output is printed only when this switch is set to True.
            Dim bTimeCheck As Boolean = False

            If bTimeCheck Then
                Debug.Print("Gesamt: " & CInt(GeomObjects.Count).ToString)
            End If
            For Each OOCGeomObjBase As OOCKernel.OOCGeom.OOCGeomBase In GeomObjects

                If Not OOCGeomObjBase Is Nothing Then

                    Dim bSuccess As Boolean = False
                    If bTimeCheck Then
                        Debug.Print("   Handle: " & OOCGeomObjBase.ExternalID.ToString)
                    End If
                    Dim CreateNewGIS As Boolean = False
                    ' A new object, or one with a negative ExternalID, has no drawing entity yet,
                    ' so a graphic must be created.
                    If OOCGeomObjBase.IsNew OrElse OOCGeomObjBase.ExternalID < 0 Then
                        CreateNewGIS = True
                    Else
                        ' The True set first is the fallback. If the handle lookup or GetObject
                        ' fails, Resume Next skips the assignment on the next line and a new
                        ' graphic is still created. ExternalID is used as a hex handle, so 255
                        ' becomes "FF".
                        CreateNewGIS = True
                        CreateNewGIS = TrAct.GetObject(TORTERIOAcadConn.TORTERIOAcTools.getObjectIDByHandle(AcadDocDB, Hex(OOCGeomObjBase.ExternalID)), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) Is Nothing
                    End If

                    If CreateNewGIS Then
                        ' Returns a default, invalid ObjectId when nothing could be drawn, which
                        ' the IsValid check below catches.
                        Dim newObjectID As AutoCAD.DatabaseServices.ObjectId = OOCDrawObjectSingle_CreateGISGraphic(TrAct, OOCGeomObjBase)

                        If newObjectID.IsValid Then

                            Dim AcadEntNewGIS As AutoCAD.DatabaseServices.Entity = _
                            CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, newObjectID, AutoCAD.DatabaseServices.OpenMode.ForWrite), AutoCAD.DatabaseServices.Entity)

                            If Not AcadEntNewGIS Is Nothing Then

                                ' Passes the new entity's handle value and the object's previous
                                ' ExternalID to the kernel under the object's theme ID.
                                Me.Kernel_GeomModified_ID(MsgID, OOCGeomObjBase.Theme.ID, newObjectID.Handle.Value, OOCGeomObjBase.ExternalID)

                                ' The OOCObjectID attribute links the geometry to its
                                ' configuration object. Without it, or without a matching config
                                ' entry, no info is written and bSuccess stays False.
                                Dim OOCObjectAttrib As OOCKernel.TORTERIOAttribute = CType(OOCGeomObjBase.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute)
                                If Not OOCObjectAttrib Is Nothing Then
                                    Dim OOCObject As OOCConfigData.OOCObject = CType(pOOCConfigData.OOCObjectColl.Item(OOCObjectAttrib.Value.ToString), OOCConfigData.OOCObject)

                                    If Not OOCObject Is Nothing Then

                                        Dim OOCGeomInfoobj As New OOCGeomInfo(Me)

                                        OOCGeomInfoobj.AcadEnt = AcadEntNewGIS
                                        OOCGeomInfoobj.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Geom
                                        OOCGeomInfoobj.OOCObject = OOCObject


                                        ' The config's attribute count plus one, for the object-ID
                                        ' attribute, is compared with the geometry's count, and
                                        ' extra attributes trigger filtering. For example, a
                                        ' config with 5 attributes and a geometry with 7 gives 6 <
                                        ' 7, so the list is rebuilt.
                                        If OOCObject.OOCAttributeColl(False).Count + 1 < OOCGeomObjBase.Attributes.Count Then
                                            Dim AttrToSetColl As New Collection
                                            For Each OOCATtribGeom As OOCKernel.TORTERIOAttribute In OOCGeomObjBase.Attributes
                                                ' Keeps the object-ID attribute and every attribute
                                                ' whose key exists in the configuration.
                                                If OOCATtribGeom.Name = "OOCObjectID" OrElse OOCGeomInfoobj.OOCObject.OOCAttributeColl(False).Contains(OOCATtribGeom.Key) Then
                                                    AttrToSetColl.Add(OOCATtribGeom, OOCATtribGeom.Key)
                                                Else
                                                    ' Keys containing "||||" are added through
                                                    ' OOCDeclarations.addAttributeToCollection rather
                                                    ' than keyed directly. All other unknown attributes
                                                    ' are dropped and reported as an exception message.
                                                    If OOCATtribGeom.Key.Contains("||||") Then

                                                        OOCDeclarations.addAttributeToCollection(AttrToSetColl, OOCATtribGeom)

                                                    Else
                                                        TORTERIOMessaging.MessageAdd2("Attribut vorhanden, welches in Config-DB nicht vorhanden war, im Zuge der Bereinigung entfernt (Attributname: '" & OOCATtribGeom.Name & "' / Handle: '&h" & Hex(OOCGeomInfoobj.ExternalID) & "')", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
                                                    End If
                                                End If
                                            Next OOCATtribGeom
                                            OOCGeomInfoobj.OOCAttributes = AttrToSetColl
                                        Else
                                            OOCGeomInfoobj.OOCAttributes = OOCGeomObjBase.Attributes
                                        End If

                                        ' For point themes, the default scales are applied only
                                        ' when that setting is non-empty. The symbol offsets are
                                        ' read from the object cast to OOCGeomNode.
                                        If OOCGeomInfoobj.OOCThemeGeomType = OOCConfigData.OOCTheme.OOCGeomType.OOCPoint Then
                                            If My.Settings.OOCScalesToShowDefault.Length > 0 Then OOCGeomInfoobj.ScalesToShow = My.Settings.OOCScalesToShowDefault
                                            OOCGeomInfoobj.SymbMoveX = CType(OOCGeomObjBase, OOCKernel.OOCGeom.OOCGeomNode).OffsetX
                                            OOCGeomInfoobj.SymbMoveY = CType(OOCGeomObjBase, OOCKernel.OOCGeom.OOCGeomNode).OffsetY
                                        End If


                                        ' For a newly created graphic, success depends only on
                                        ' whether writing the info to the entity succeeds.
                                        If OOCGeomInfoobj.setOOCGeomInfo_OOCInfoAll(TrAct) Then
                                            bSuccess = True
                                        End If

                                    End If
                                End If
                            Else
                                ' Reached when the newly created object cannot be opened for write
                                ' as an Entity.
                                TORTERIOMessaging.MessageAdd2("Kernel-ObjectInfo had no Attributes", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd2("Kernel-Object (new GeomObj) could not be created", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    Else
                        ' An existing entity that is unchanged skips straight to success below, so
                        ' its annotations and display reps are still processed.
                        If OOCGeomObjBase.IsChanged Then
                            Dim AcadEnt As AutoCAD.DatabaseServices.DBObject = _
                                        TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TrAct, AcadDocDB, Hex(OOCGeomObjBase.ExternalID), AutoCAD.DatabaseServices.OpenMode.ForRead)
                            ' The info already stored on the existing entity is read before the
                            ' graphic is updated. Its symbol, attribute and annotation-scale
                            ' values are then copied into the rebuilt info.
                            Dim OOCGeomInfoobj As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadEnt.ObjectId, TrAct)

                            ' Only entities that carry XData are updated. Without XData the object
                            ' is left with bSuccess False.
                            If Not AcadEnt.XData Is Nothing Then
                                Dim newObjectID As AutoCAD.DatabaseServices.Entity = OOCDrawObjectSingle_UpdateGISGraphic(TrAct, OOCGeomObjBase)
                                If Not newObjectID Is Nothing Then

                                    Dim OOCObjectAttrib As OOCKernel.TORTERIOAttribute = CType(OOCGeomObjBase.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute)
                                    If Not OOCObjectAttrib Is Nothing Then
                                        Dim OOCObject As OOCConfigData.OOCObject = CType(pOOCConfigData.OOCObjectColl.Item(OOCObjectAttrib.Value.ToString), OOCConfigData.OOCObject)

                                        If Not OOCObject Is Nothing Then

                                            Dim OOCGeomInfoobj_Node As New OOCGeomInfo(Me)

                                            OOCGeomInfoobj_Node.AcadEnt = newObjectID
                                            OOCGeomInfoobj_Node.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Geom
                                            OOCGeomInfoobj_Node.OOCObject = OOCObject
                                            OOCGeomInfoobj_Node.OOCAttributes = OOCGeomObjBase.Attributes
                                            If Not OOCGeomInfoobj Is Nothing Then
                                                OOCGeomInfoobj_Node.SymbMoveX = OOCGeomInfoobj.SymbMoveX
                                                OOCGeomInfoobj_Node.SymbMoveY = OOCGeomInfoobj.SymbMoveY
                                                OOCGeomInfoobj_Node.AttMoveX = OOCGeomInfoobj.AttMoveX
                                                OOCGeomInfoobj_Node.AttMoveY = OOCGeomInfoobj.AttMoveY
                                                OOCGeomInfoobj_Node.AttMoveX0 = OOCGeomInfoobj.AttMoveX0
                                                OOCGeomInfoobj_Node.AttMoveY0 = OOCGeomInfoobj.AttMoveY0
                                                OOCGeomInfoobj_Node.AttMoveX1 = OOCGeomInfoobj.AttMoveX1
                                                OOCGeomInfoobj_Node.AttMoveY1 = OOCGeomInfoobj.AttMoveY1
                                                OOCGeomInfoobj_Node.AttMoveX2 = OOCGeomInfoobj.AttMoveX2
                                                OOCGeomInfoobj_Node.AttMoveY2 = OOCGeomInfoobj.AttMoveY2
                                                OOCGeomInfoobj_Node.ScalesToShow = OOCGeomInfoobj.ScalesToShow
                                            End If

                                            If OOCGeomInfoobj_Node.setOOCGeomInfo_OOCInfoAll(TrAct) Then
                                                bSuccess = True
                                            End If

                                        End If
                                    End If

                                    ' Once the update returned an entity, the object counts as
                                    ' successful even if writing the info failed or no config
                                    ' object was found.
                                    bSuccess = True

                                End If
                            End If
                        Else
                            bSuccess = True
                        End If
                    End If


                    ' Annotations are handled only for objects that succeeded above. They are
                    ' looked up by theme ID and the object's ExternalID, which may have just been
                    ' replaced on the create path.
                    If bSuccess Then
                        Dim BlockTableRecs As AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        Dim AnnotationsFromAccess As OOCKernel.TORTERIOArray = Kernel_GetAnnotations(OOCGeomObjBase.Theme.ID, OOCGeomObjBase.ExternalID)
                        If Not AnnotationsFromAccess Is Nothing AndAlso AnnotationsFromAccess.Count > 0 Then

                            ' Resolved at most once per geometry object, on the first changed
                            ' annotation, then reused for its remaining annotations.
                            Dim OOCObject As OOCConfigData.OOCObject = Nothing

                            For Each OOCGeomAnnotation As OOCKernel.OOCGeom.OOCGeomAnnotation In AnnotationsFromAccess

                                ' Only a new annotation with exactly one vertex gets a block
                                ' created. A new annotation with no vertex or several vertices
                                ' falls to the changed branch instead.
                                If OOCGeomAnnotation.IsNew AndAlso Not OOCGeomAnnotation.Vertizes Is Nothing AndAlso OOCGeomAnnotation.Vertizes.Count = 1 Then

                                    Dim OOCGeomBaseXYZR As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(OOCGeomAnnotation.Vertizes.Item(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)

                                    Dim AnnoInsertPoint As New Autodesk.AutoCAD.Geometry.Point3d(OOCGeomBaseXYZR.X, OOCGeomBaseXYZR.Y, OOCGeomBaseXYZR.Z)
                                    Dim OffsetVector As New Autodesk.AutoCAD.Geometry.Vector3d(OOCGeomAnnotation.OffsetX, OOCGeomAnnotation.OffsetY, OOCGeomAnnotation.OffsetZ)

                                    Dim sDisplayScaleFilter As String = OOCGeomAnnotation.DisplayScaleFilter
                                    Dim dScaleFactor As Double = OOCGeomAnnotation.ScaleFactor

                                    ' The block is inserted at the vertex position with the vertex
                                    ' rotation, the annotation's offset vector, scale filter and
                                    ' scale factor, using the theme's configuration.
                                    Dim newAnnotationInfo As OOCGeomInfo = _
                                         OOCAnnotation_BlockCreate(TrAct, BlockTableRecs, OOCGeomObjBase.ExternalID, AnnoInsertPoint, OOCGeomBaseXYZR.Rotation, CType(pOOCConfigData.OOCThemeColl.Item(OOCGeomObjBase.Theme.ID.ToString), OOCConfigData.OOCTheme), OffsetVector, sDisplayScaleFilter, dScaleFactor)

                                    ' Sends the new block's handle back under the annotation's
                                    ' ExternalID, and clearing IsNew keeps the block from being
                                    ' created again on a later pass.
                                    Me.Kernel_GeomAnnotationModifiedID(OOCGeomObjBase.Theme.ID, newAnnotationInfo.AcadEnt.Handle.Value, OOCGeomAnnotation.ExternalID)

                                    OOCGeomAnnotation.IsNew = False

                                Else

                                    If OOCGeomAnnotation.IsChanged Then

                                        If OOCObject Is Nothing Then

                                            Dim OOCObjectAttrib As OOCKernel.TORTERIOAttribute = CType(OOCGeomObjBase.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute)
                                            If Not OOCObjectAttrib Is Nothing Then
                                                OOCObject = CType(pOOCConfigData.OOCObjectColl.Item(OOCObjectAttrib.Value.ToString), OOCConfigData.OOCObject)
                                            End If
                                        End If

                                        If Not OOCObject Is Nothing Then


                                            Dim AcadEnt As AutoCAD.DatabaseServices.Entity = _
                                              CType(TORTERIOAcadConn.TORTERIOAcTools.getObjectByHandle(TrAct, AcadDocDB, Hex(OOCGeomAnnotation.ExternalID), AutoCAD.DatabaseServices.OpenMode.ForWrite), AutoCAD.DatabaseServices.Entity)

                                            ' Offsets and scales stored on the existing annotation
                                            ' entity are carried into the rebuilt annotation info
                                            ' when that info can be read.
                                            Dim OOCGeomInfoobj As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcadEnt.ObjectId, TrAct)

                                            Dim OOCGeomInfoobj_Annotation As New OOCGeomInfo(Me)

                                            OOCGeomInfoobj_Annotation.AcadEnt = AcadEnt
                                            OOCGeomInfoobj_Annotation.OOCGisDispType = OOCGeomInfo.OOCGisDispTypes.GIS_Annotation
                                            OOCGeomInfoobj_Annotation.OOCObject = OOCObject
                                            OOCGeomInfoobj_Annotation.OOCAttributes = OOCGeomObjBase.Attributes

                                            If Not OOCGeomInfoobj Is Nothing Then

                                                OOCGeomInfoobj_Annotation.AnnoMoveX = OOCGeomInfoobj.AnnoMoveX
                                                OOCGeomInfoobj_Annotation.AnnoMoveY = OOCGeomInfoobj.AnnoMoveY
                                                OOCGeomInfoobj_Annotation.AttMoveX0 = OOCGeomInfoobj.AttMoveX0
                                                OOCGeomInfoobj_Annotation.AttMoveY0 = OOCGeomInfoobj.AttMoveY0
                                                OOCGeomInfoobj_Annotation.AttMoveX1 = OOCGeomInfoobj.AttMoveX1
                                                OOCGeomInfoobj_Annotation.AttMoveY1 = OOCGeomInfoobj.AttMoveY1
                                                OOCGeomInfoobj_Annotation.AttMoveX2 = OOCGeomInfoobj.AttMoveX2
                                                OOCGeomInfoobj_Annotation.AttMoveY2 = OOCGeomInfoobj.AttMoveY2
                                                OOCGeomInfoobj_Annotation.ScalesToShow = OOCGeomInfoobj.ScalesToShow
                                            End If

                                            If OOCGeomInfoobj_Annotation.setOOCGeomInfo_OOCInfoAll(TrAct) Then
                                                bSuccess = True
                                            End If
                                        End If

                                        ' The changed flag is cleared even when no config object
                                        ' was found and nothing was rewritten.
                                        OOCGeomAnnotation.IsChanged = False
                                    End If
                                End If

                            Next OOCGeomAnnotation
                        End If
                    End If

                    If bSuccess Then

                        ' Restarting the timer per object means the progress line refreshes at
                        ' most about every 100 ms or every 50 infos.
                        TimerStart = Now()

                        ' Display reps are drawn only when drawing is enabled and no repair is
                        ' running. The final False argument separates this first pass from the
                        ' connected-text pass below.
                        If Me.pDispRepDraw AndAlso Not Me.pGeomIsInRepair Then
                            Dim DrawObjReturnColl As Collection = OOCDrawFunc.OOCDrawObjectSingle(Me, TrAct, MsgID, OOCGeomObjBase, False)
                            If Not DrawObjReturnColl Is Nothing Then
                                For Each OOCDrawObjReturn As OOCGeomInfo In DrawObjReturnColl
                                    CountObjInfosOut.Add(OOCDrawObjReturn)
                                    ' AndAlso binds tighter than OrElse, so the message is sent on
                                    ' each 50th info or once 100 ms have passed. With 100 infos
                                    ' and StartCounter 20 the text starts "120". The text gets a
                                    ' leading carriage return and is padded or cut to exactly 79
                                    ' characters.
                                    If CountObjInfosOut.Count > 0 AndAlso CountObjInfosOut.Count Mod 50 = 0 OrElse Now.Subtract(TimerStart).Duration.TotalMilliseconds > 100 Then
                                        TORTERIOAcConn.AcSendMessage(vbCr & Left((CountObjInfosOut.Count() + StartCounter).ToString & " Objekte regeneriert" & Space(79), 79), False, False, False)
                                        TimerStart = Now()
                                    End If
                                Next
                            End If
                        End If

                        ' Flags are cleared only for objects that succeeded, so failed objects
                        ' keep IsNew or IsChanged and are handled again on a later pass.
                        OOCGeomObjBase.IsNew = False
                        OOCGeomObjBase.IsChanged = False
                    End If
                    ' The "isNeighbour" marker is cleared whether or not the object succeeded.
                    If Not OOCGeomObjBase.TempStr Is Nothing AndAlso OOCGeomObjBase.TempStr = "isNeighbour" Then OOCGeomObjBase.TempStr = ""

                End If
            Next OOCGeomObjBase

            ' The second pass redraws the texts collected by OOCDispRepObjectsRemove, passing
            ' True. It applies the same enable and repair conditions as the first pass.
            If Me.pDispRepDraw AndAlso Not Me.pGeomIsInRepair AndAlso Not OOCGeomChangedConnectedTextsColl Is Nothing AndAlso OOCGeomChangedConnectedTextsColl.Count > 0 Then
                TimerStart = Now()

                For Each OOCGeomObjBase As OOCKernel.OOCGeom.OOCGeomBase In OOCGeomChangedConnectedTextsColl
                    Dim OOCDisReps As Collection = OOCDrawFunc.OOCDrawObjectSingle(Me, TrAct, MsgID, OOCGeomObjBase, True)
                    If Not OOCDisReps Is Nothing Then
                        For Each OOCDrawObjReturn As OOCGeomInfo In OOCDisReps
                            CountObjInfosOut.Add(OOCDrawObjReturn)
                            If CountObjInfosOut.Count > 0 AndAlso CountObjInfosOut.Count Mod 50 = 0 OrElse Now.Subtract(TimerStart).Duration.TotalMilliseconds > 100 Then
                                TORTERIOAcConn.AcSendMessage(vbCr & Left((CountObjInfosOut.Count() + StartCounter).ToString & " Objekte regeneriert" & Space(79), 79), False, False, False)
                                TimerStart = Now()
                            End If
                        Next
                    End If

                    If Not OOCGeomObjBase.TempStr Is Nothing AndAlso OOCGeomObjBase.TempStr = "isNeighbour" Then OOCGeomObjBase.TempStr = ""
                Next
            End If

            ' The final progress line is sent with a different flag from the interim ones and only
            ' when at least one info was produced.
            If CountObjInfosOut.Count > 0 Then TORTERIOAcConn.AcSendMessage(vbCr & Left((CountObjInfosOut.Count() + StartCounter).ToString & " Objekte regeneriert" & Space(79), 79), False, True, False)

            If Not Me.pCalcedDissolvedBaseHandles Is Nothing Then
                Me.pCalcedDissolvedBaseHandles.Clear()
                Me.pCalcedDissolvedBaseHandles = Nothing
            End If
            If Not Me.pGeomDrawDoneHandles Is Nothing Then
                Me.pGeomDrawDoneHandles.Clear()
                Me.pGeomDrawDoneHandles = Nothing
            End If

            ' Restores the value the drawing had before this call, and only writes it when it
            ' differs.
            If CInt(AcadDocCOM.GetVariable("OFFSETGAPTYPE")) <> currOFFSETGAPTYPE Then
                AcadDocCOM.SetVariable("OFFSETGAPTYPE", currOFFSETGAPTYPE)
            End If

        End If
        ' Turns the error handler off before returning to the caller.
        On Error GoTo 0

        Return CountObjInfosOut
    End Function

    ''' <summary>
    ''' Creates the GIS graphic for one geometry object in model space and returns its ObjectId. The
    ''' default, invalid ObjectId comes back when the theme or model space is missing, for node
    ''' themes (whose case is empty), or when a step fails under Resume Next.
    ''' </summary>
    Private Function OOCDrawObjectSingle_CreateGISGraphic(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                                          ByRef GeomObject As OOCKernel.OOCGeom.OOCGeomBase _
                                                          ) As Autodesk.AutoCAD.DatabaseServices.ObjectId

        Dim retObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId

        On Error Resume Next

        Dim OOCTheme As OOCConfigData.OOCTheme = CType(pOOCConfigData.OOCThemeColl.Item(GeomObject.Theme.ID.ToString), OOCConfigData.OOCTheme)
        Dim BlockTableRecs As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, AutoCAD.DatabaseServices.OpenMode.ForWrite)

        If Not OOCTheme Is Nothing AndAlso Not BlockTableRecs Is Nothing Then
            Select Case GeomObject.Theme.Type
                Case OOCConfigData.OOCTheme.OOCGeomType.OOCNode
                Case OOCConfigData.OOCTheme.OOCGeomType.OOCPoint
                    ' The always-true If only gives the point branch its own block for its local
                    ' declarations.
                    If True Then
                        ' A point uses only the first vertex. Its X, Y, Z and Rotation become the
                        ' block's insertion point and angle.
                        Dim GeomObjectPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(GeomObject.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                        If Not GeomObjectPoint Is Nothing Then
                            Dim InsertionPoint As New Autodesk.AutoCAD.Geometry.Point3d(GeomObjectPoint.X, GeomObjectPoint.Y, GeomObjectPoint.Z)
                            Dim newObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                            ' The theme's layer is obtained through createLayer and passed to the
                            ' block insertion as the layer for the new reference.
                            newObjID = TORTERIOAcadConn.TORTERIOAcTools. _
                                    createLayer(TrAct, AcadDocDB, OOCTheme.OOCLayerName, 7, -1, 0, "", False, True, 0)
                            Dim Rotation As Double = GeomObjectPoint.Rotation

                            ' The block name is resolved to a full name through the configured
                            ' block paths, and the block is inserted at OOCPoint_BlockScale.
                            retObjID = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, AcadDoc, _
                                                                           BlockTableRecs, TORTERIOAcadConn.TORTERIOAcTools. _
                                                                                BlockNameToFullName(TrAct, AcadDocDB, OOCDeclarations.OOCPoint_BlockName, OOCDeclarations.OOCConfig_BlockPaths(), BlInsert_SearchAllDirectories), _
                                                                           InsertionPoint, newObjID, OOCDeclarations.OOCPoint_BlockScale, Rotation, True, TORTERIOMessaging.MsgTypes.All)

                            GeomObjectPoint = Nothing
                        Else
                            TORTERIOMessaging.MessageAdd2("Point to add not defined", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    End If
                Case OOCConfigData.OOCTheme.OOCGeomType.OOCPolyLine, _
                     OOCConfigData.OOCTheme.OOCGeomType.OOCPolygon

                    ' Vertices are turned into a polyline using the document tolerance. Both
                    ' polyline and polygon themes share this branch.
                    Dim DBPline As Autodesk.AutoCAD.DatabaseServices.Polyline = _
                        OOCDrawFunc.createPLineFromVertArr(GeomObject.Vertizes, Me.Tolerance)

                    If Not DBPline Is Nothing Then

                        ' Only polygon themes close the polyline, so the last vertex joins back to
                        ' the first.
                        If GeomObject.Theme.Type = OOCConfigData.OOCTheme.OOCGeomType.OOCPolygon Then DBPline.Closed = True

                        With DBPline
                            .LayerId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, OOCTheme.OOCLayerName, 7, -1, 0, "", False, True, 0)
                        End With

                        ' The polyline is appended to model space and then registered with the
                        ' transaction. Without that registration the new object would not be
                        ' committed with it.
                        retObjID = BlockTableRecs.AppendEntity(DBPline)
                        TrAct.AddNewlyCreatedDBObject(DBPline, True)

                        DBPline = Nothing
                    End If
            End Select
        End If
        ' retObjID is still the default ObjectId here unless the point or polyline branch assigned
        ' it.
        OOCDrawObjectSingle_CreateGISGraphic = retObjID
        On Error GoTo 0

    End Function

#End Region

End Class
End Namespace

' Connects AutoCAD database events for one document to the OOC kernel. The ObjectModified and
' ObjectErased handlers only sort the affected OOC entities and queue their OOCGeomInfo in the
' shared collections pAcadModified_OOCObjInfoColl and pAcadErased_OOCObjInfoColl, keyed by Key so
' each object is queued once. The GeomObjects_Handle* methods later empty those collections and
' pAcadAdded_OOCObjInfoColl in batches into the Kernel_* calls. Each step works inside a
' transaction opened by AcadDocDB_TransActionAdd and closed by AcadDocDB_TransActionStop. The
' DispRep methods build display-representation objects through Kernel_DrawAll, or erase objects
' tagged with the ISHXOOC_DispRep application name, filtered by DispRep ID, theme and OOC object.
Imports TORTERIOMapConn.TORTERIOMpTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIOStringLib.ISHsl_Tools
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIOTypeDescriptor
Imports TORTERIOAcFollowLine.TORTERIOAcFollowLine
Imports Autodesk.AutoCAD


Namespace OOCAcad

Partial Public Class OOCKernelConnDoc

    'Events from AutoCAD - Modified / Append / Erased
    Private Sub pNEW_ObjectModified(ByVal DBObject As Autodesk.AutoCAD.DatabaseServices.DBObject) Handles pAcadDocEvents.ObjectModified

        ' The event can pass a null object, which is skipped.
        If DBObject IsNot Nothing Then ' Das Objekt ist entweder neu aufgenommen oder verändert worden
            ' Only Entities are examined; other database objects such as dictionaries or xrecords
            ' leave at once.
            If TypeOf DBObject Is Autodesk.AutoCAD.DatabaseServices.Entity Then
                Dim _TranAction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim _TransActionCreated As Boolean = False
                Try
                    ' The event is skipped only when AutoCAD has an active transaction and this
                    ' class's own transaction counter is also above zero; either count at zero
                    ' lets processing continue.
                    If (pAcadDoc.TransactionManager.NumberOfActiveTransactions > 0 AndAlso Me.AcadDocDB_NumberOfActiveTrAct_OoC > 0) Then
                        Exit Sub
                    End If

                    ' The transaction is opened only after that check; _TransActionCreated records
                    ' that this method owns it, so only then is it stopped below.
                    _TranAction = Me.AcadDocDB_TransActionAdd(True)
                    _TransActionCreated = True

                    Dim Handle As Boolean = False

                    ' Reads the entity's OOC metadata by ObjectId inside the transaction; a
                    ' Nothing result goes straight to stopping the transaction.
                    Dim _OOCGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, DBObject.ObjectId, _TranAction)
                    If _OOCGeomInfo IsNot Nothing Then

                        ' The first half reads "not all three flags false", so it accepts a GIS
                        ' geometry, GIS annotation or display annotation; the second half accepts
                        ' display geometry of a theme whose DefThemeTypeVID is 1. All other
                        ' entities fall to the ElseIf branch.
                        If (_OOCGeomInfo.IsGisGeom = False AndAlso _OOCGeomInfo.IsGisAnno = False AndAlso _OOCGeomInfo.IsDispAnno = False) = False OrElse (_OOCGeomInfo.OOCTheme.DefThemeTypeVID = 1 AndAlso _OOCGeomInfo.IsDispGeom = True) Then

                            ' pAcadCommandActive holds the running command name wrapped in
                            ' semicolons, so each case matches a whole name; the GRIP_ names cover
                            ' the grip-edit forms of the same commands.
                            Select Case pAcadDocEvents.pAcadCommandActive
                                Case ";ROTATE;", ";GRIP_ROTATE;"
                                    ' Rotation is mirrored only for display geometry of theme type
                                    ' 1; a rotated display annotation is just queued.
                                    If _OOCGeomInfo.OOCTheme.DefThemeTypeVID = 1 AndAlso _OOCGeomInfo.IsDispGeom = True Then
                                        Try
                                            Dim AcDbObj As Autodesk.AutoCAD.DatabaseServices.BlockReference
                                            ' The linked GIS block is looked up by GisGeomHandle
                                            ' and opened for write so that its Rotation can take
                                            ' the value of the object just rotated.
                                            AcDbObj = getObjectByHandle(_TranAction, AcadDocDB, _OOCGeomInfo.GisGeomHandle, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                            If AcDbObj IsNot Nothing Then
                                                Dim TypeString As String = DBObject.GetType.ToString
                                                ' Full type names are compared, so only an exact
                                                ' BlockReference or DBText source is copied and any
                                                ' other type leaves the block unchanged. Example: a
                                                ' text turned from 0 to 90 degrees gives the block a
                                                ' Rotation of about 1.5708 radians.
                                                If TypeString = GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).ToString Then
                                                    AcDbObj.Rotation = CType(DBObject, Autodesk.AutoCAD.DatabaseServices.BlockReference).Rotation
                                                ElseIf TypeString = GetType(Autodesk.AutoCAD.DatabaseServices.DBText).ToString Then
                                                    AcDbObj.Rotation = CType(DBObject, Autodesk.AutoCAD.DatabaseServices.DBText).Rotation
                                                End If
                                            End If
                                        Catch ex As System.Exception

                                        End Try
                                    ElseIf _OOCGeomInfo.IsDispAnno = True Then
                                    End If
                                    ' Key prevents duplicates, so a second event for the same
                                    ' object during one command adds nothing.
                                    If pAcadModified_OOCObjInfoColl.Contains(_OOCGeomInfo.Key) = False Then
                                        pAcadModified_OOCObjInfoColl.Add(_OOCGeomInfo, _OOCGeomInfo.Key)
                                    End If

                                ' For these geometry-changing commands the object is only queued;
                                ' the kernel update is done later in GeomObjects_HandleModified.
                                Case ";MOVE;", ";GRIP_MOVE;", ";STRETCH;", ";GRIP_STRETCH;", ";SCALE;", ";GRIP_SCALE;", ";MIRROR;", ";GRIP_MIRROR;", ";CHAMFER;"
                                    If pAcadModified_OOCObjInfoColl.Contains(_OOCGeomInfo.Key) = False Then
                                        pAcadModified_OOCObjInfoColl.Add(_OOCGeomInfo, _OOCGeomInfo.Key)
                                    End If

                                ' No running command adds nothing to the queue.
                                Case ""
                                    ' Das ist Kommando erst THEN Objekt o.ä - also ein ObjektProperty-Change
                                    ' diese Änderung braucht daher zunächst keine Berechnung

                            End Select
                        ElseIf _OOCGeomInfo.IsDispGeom = True AndAlso _OOCGeomInfo.OOCThemeGeomType = 1 Then
                            ' Display geometry of geometry type 1 that failed the first test is
                            ' handled only on rotation, and it is the linked GIS block, not the
                            ' modified object, that gets the new rotation and is queued.
                            Select Case pAcadDocEvents.pAcadCommandActive
                                Case ";ROTATE;", ";GRIP_ROTATE;"
                                    Try
                                        Dim AcDbObj As Autodesk.AutoCAD.DatabaseServices.BlockReference = getObjectByHandle(_TranAction, AcadDocDB, _OOCGeomInfo.GisGeomHandle, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                        If AcDbObj IsNot Nothing Then
                                            ' The linked block's own info is read so that its Key
                                            ' and data are queued instead of the display object's.
                                            Dim _OOCGeomInfo2 As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, AcDbObj.ObjectId, _TranAction)
                                            Dim TypeString As String = DBObject.GetType.ToString
                                            If TypeString = GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).ToString Then
                                                AcDbObj.Rotation = CType(DBObject, Autodesk.AutoCAD.DatabaseServices.BlockReference).Rotation
                                            ElseIf TypeString = GetType(Autodesk.AutoCAD.DatabaseServices.DBText).ToString Then
                                                AcDbObj.Rotation = CType(DBObject, Autodesk.AutoCAD.DatabaseServices.DBText).Rotation
                                            End If

                                            If pAcadModified_OOCObjInfoColl.Contains(_OOCGeomInfo2.Key) = False Then
                                                pAcadModified_OOCObjInfoColl.Add(_OOCGeomInfo2, _OOCGeomInfo2.Key)
                                            End If

                                        End If
                                    Catch ex As System.Exception

                                    End Try
                            End Select

                        End If
                    End If

                    ' On the normal path the transaction is stopped with True as second argument.
                    If _TransActionCreated = True Then
                        AcadDocDB_TransActionStop(_TranAction, True, False)
                    End If


                Catch ex As System.Exception
                    ' Any failure is only reported through the messaging call, so the event
                    ' handler returns normally to AutoCAD.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler während Objektmodifiaktion", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
                Finally
                    ' Runs on every exit, including the exception path, whenever this method
                    ' opened the transaction, then passing False as second argument.
                    If _TransActionCreated = True AndAlso _TranAction IsNot Nothing Then
                        AcadDocDB_TransActionStop(_TranAction, False, False)
                    End If
                End Try
            End If
        End If

    End Sub

    Private Sub pNEW_ObjectErased(ByVal DBObject As Autodesk.AutoCAD.DatabaseServices.DBObject) Handles pAcadDocEvents.ObjectErased
        If DBObject IsNot Nothing Then
            ' The Using block disposes the XData buffer; an object without XData carries no OOC
            ' tag and is skipped.
            Using XDataRB As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = DBObject.XData
            If XDataRB Is Nothing Then Exit Sub
            Dim Handle As Boolean = False
            Dim HandleDispRep As Boolean = False
            For Each XDataTypedValue As Autodesk.AutoCAD.DatabaseServices.TypedValue In XDataRB.AsArray
                ' Only application-name entries (group code 1001) whose name contains OOC in any
                ' letter case are examined; data values under other codes are passed over.
                If (XDataTypedValue.TypeCode = 1001 AndAlso XDataTypedValue.Value.ToString.ToUpper Like "*OOC*") = True Then
                    If XDataTypedValue.TypeCode = 1001 Then
                        ' Names are compared exactly and case-sensitively; any other OOC name sets
                        ' neither flag and the loop moves to the next entry.
                        Select Case XDataTypedValue.Value.ToString
                            Case "ISHXOOC_GISGeom"
                                Handle = True
                            Case "ISHXOOC_GISAnno"
                                Handle = True
                            Case "ISHXOOC_DispRep"
                                HandleDispRep = True
                            Case "ISHXOOC_DispRepAnno"
                                HandleDispRep = True
                        End Select
                    End If
                    If Handle = True Then
                        Dim _TranAction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                        Try
                            ' Each erased GIS object gets its own transaction, stopped in the
                            ' Finally block.
                            _TranAction = Me.AcadDocDB_TransActionAdd(True)

                            ' The info of the erased object is read and queued for
                            ' GeomObjects_HandleErased, which does the kernel work.
                            Dim _OOCGeomInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(Me, DBObject.ObjectId, _TranAction)
                            If _OOCGeomInfo IsNot Nothing Then
                                If _OOCGeomInfo.IsGisGeom = True OrElse _OOCGeomInfo.IsGisAnno = True Then
                                    If pAcadErased_OOCObjInfoColl.Contains(_OOCGeomInfo.Key) = False Then
                                        pAcadErased_OOCObjInfoColl.Add(_OOCGeomInfo, _OOCGeomInfo.Key)
                                    End If
                                    _OOCGeomInfo = Nothing
                                End If
                            End If

                        Catch ex As System.Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler während Objektlösch-Vorgang", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
                        Finally
                            If _TranAction IsNot Nothing Then
                                AcadDocDB_TransActionStop(_TranAction, False, False)
                            End If
                        End Try
                        ' Stops after the first recognised GIS name, so an object is queued at
                        ' most once per event even if it carries several OOC names.
                        Exit For
                    ElseIf HandleDispRep = True Then
                        ' Display-representation objects stop the scan without being queued, so
                        ' their erasure triggers no kernel update.
                        Exit For
                    End If
                End If
            Next
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Splits queued modified objects into three groups held in parallel arrays, where element i of
    ''' each array in a group belongs to the same object, and sends each group to the kernel in one
    ''' call.
    ''' </summary>
    Private Sub GeomObjects_HandleModified()

        If pAcadModified_OOCObjInfoColl.Count > 0 Then
            Dim ThemeIDArr As New TORTERIOArray
            Dim ExternalIDArr As New TORTERIOArray
            Dim KernelPointCollArr As New TORTERIOArray
            Dim OOCAttributesArr As New TORTERIOArray

            Dim ThemeIDArrFol As New TORTERIOArray
            Dim ExternalIDArrFol As New TORTERIOArray
            Dim KernelPointCollArrFol As New TORTERIOArray
            Dim OOCAttributesArrFol As New TORTERIOArray

            Dim ThemeIDAnnoArr As New TORTERIOArray
            Dim ExternalIDAnnoArr As New TORTERIOArray
            Dim PoingCollAnnoArr As New TORTERIOArray

            Dim _CountKoll As Integer = pAcadModified_OOCObjInfoColl.Count
            Dim _idx As Integer
            ' Walks from Count down to 1 because a VB Collection is 1-based and Remove shifts
            ' later items down; going backwards keeps unvisited indices valid. Example: with 3
            ' items, removing item 3 and then 2 leaves item 1 at index 1.
            For _idx2 As Integer = _CountKoll To 1 Step -1
                _idx = _idx2

                Dim _OOCGeomInfo As OOCGeomInfo = pAcadModified_OOCObjInfoColl(_idx)
                If _OOCGeomInfo.IsGisGeom = True Then
                    ' Geometry type 3 objects also in the pick-first set are not removed, so they
                    ' stay queued after this pass; they reach the kernel, with the False flag,
                    ' only when pKernelSendGeomModifiedWhenGripped is set.
                    If _OOCGeomInfo.OOCThemeGeomType = 3 AndAlso pAcadPickFirst_OOCObjInfoColl.Contains(_OOCGeomInfo.Key) = True Then

                        If pKernelSendGeomModifiedWhenGripped = True Then
                            ThemeIDArrFol.Add(_OOCGeomInfo.OOCThemeID)
                            ExternalIDArrFol.Add(_OOCGeomInfo.ExternalID)
                            KernelPointCollArrFol.Add(_OOCGeomInfo.KernelPointColl)
                            OOCAttributesArrFol.Add(_OOCGeomInfo.OOCAttributes)
                        End If

                    Else
                        ' All other GIS geometries form the group sent last with True.
                        ThemeIDArr.Add(_OOCGeomInfo.OOCThemeID)
                        ExternalIDArr.Add(_OOCGeomInfo.ExternalID)
                        KernelPointCollArr.Add(_OOCGeomInfo.KernelPointColl)
                        OOCAttributesArr.Add(_OOCGeomInfo.OOCAttributes)
                        pAcadModified_OOCObjInfoColl.Remove(_idx)
                    End If

                ElseIf _OOCGeomInfo.IsGisAnno = True Then
                    ThemeIDAnnoArr.Add(_OOCGeomInfo.OOCThemeID)
                    ExternalIDAnnoArr.Add(_OOCGeomInfo.ExternalID)
                    ' An annotation contributes only its first point, index 0 of KernelPointColl,
                    ' as its position.
                    PoingCollAnnoArr.Add(_OOCGeomInfo.KernelPointColl.Item(0))
                    pAcadModified_OOCObjInfoColl.Remove(_idx)

                ElseIf _OOCGeomInfo.IsDispAnno = True Then
                    ' saveAnnoMoveVector returns a second info whose ExternalID and first point
                    ' are sent, while the theme ID still comes from the modified display
                    ' annotation.
                    Dim _OOCGeomInfo2 As OOCGeomInfo = _OOCGeomInfo.saveAnnoMoveVector


                    ThemeIDAnnoArr.Add(_OOCGeomInfo.OOCThemeID)
                    ExternalIDAnnoArr.Add(_OOCGeomInfo2.ExternalID)
                    PoingCollAnnoArr.Add(_OOCGeomInfo2.KernelPointColl.Item(0))
                    pAcadModified_OOCObjInfoColl.Remove(_idx)

                ElseIf _OOCGeomInfo.IsDispGeom = True AndAlso _OOCGeomInfo.OOCTheme IsNot Nothing AndAlso _OOCGeomInfo.OOCTheme.DefThemeTypeVID = 1 Then
                    ' Display geometry of a theme with DefThemeTypeVID 1 sends the data of the
                    ' info returned by saveGeomMoveVector in the False group; objects that match
                    ' none of the branches stay in the collection.
                    Dim _OOCGeomInfo2 As OOCGeomInfo = _OOCGeomInfo.saveGeomMoveVector

                    ThemeIDArrFol.Add(_OOCGeomInfo.OOCThemeID)
                    ExternalIDArrFol.Add(_OOCGeomInfo2.ExternalID)
                    KernelPointCollArrFol.Add(_OOCGeomInfo2.KernelPointColl)
                    OOCAttributesArrFol.Add(_OOCGeomInfo2.OOCAttributes)

                    pAcadModified_OOCObjInfoColl.Remove(_idx)

                End If
            Next

            ' Kernel calls run in a fixed order: annotations first, then the False group, then the
            ' True group; empty groups are not sent.
            If ThemeIDAnnoArr.Count > 0 Then
                Kernel_GeomAnnotationModified(ThemeIDAnnoArr, ExternalIDAnnoArr, PoingCollAnnoArr)
            End If
            If ThemeIDArrFol.Count > 0 Then
                Kernel_GeomModified(ThemeIDArrFol, ExternalIDArrFol, KernelPointCollArrFol, OOCAttributesArrFol, False)
            End If

            If ThemeIDArr.Count > 0 Then
                Kernel_GeomModified(ThemeIDArr, ExternalIDArr, KernelPointCollArr, OOCAttributesArr, True)
            End If

        End If


    End Sub
    ''' <summary>
    ''' Collects the queued new objects into parallel arrays, erases their AutoCAD entities and
    ''' passes the whole batch to Kernel_GeomAdd.
    ''' </summary>
    Private Sub GeomObjects_HandleCreated()
        If pAcadAdded_OOCObjInfoColl.Count > 0 Then

            Dim _TranAction As Autodesk.AutoCAD.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)
            Dim ThemeIDArr As New TORTERIOArray
            Dim ExternalIDArr As New TORTERIOArray
            Dim KernelPointCollArr As New TORTERIOArray
            Dim OOCAttributesArr As New TORTERIOArray
            ' Always takes item 1 and removes it after use, so the loop ends when the collection
            ' is empty.
            While pAcadAdded_OOCObjInfoColl.Count > 0
                Dim _OOCGeomInfo As OOCGeomInfo = pAcadAdded_OOCObjInfoColl.Item(1)
                ThemeIDArr.Add(_OOCGeomInfo.OOCThemeID)
                ExternalIDArr.Add(_OOCGeomInfo.ExternalID)
                KernelPointCollArr.Add(_OOCGeomInfo.KernelPointColl)
                OOCAttributesArr.Add(_OOCGeomInfo.OOCAttributes)

                Try
                    ' The entity is erased only after its data has been captured; a failure is
                    ' only printed to debug output, and the item is still removed and stays in the
                    ' batch.
                    Dim _Entity As Autodesk.AutoCAD.DatabaseServices.Entity = getEntityByObjectID(_TranAction, _OOCGeomInfo.AcadEnt.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    If _Entity IsNot Nothing Then
                        _Entity.Erase()
                    End If
                Catch ex As System.Exception
                    Debug.Print("Xxxx " & ex.Message)
                End Try
                pAcadAdded_OOCObjInfoColl.Remove(1)
            End While

            ' The transaction is stopped before Kernel_GeomAdd runs, so the kernel call is made
            ' outside it.
            AcadDocDB_TransActionStop(_TranAction, True, False)

            ' All objects go to the kernel in one call, with Nothing, Nothing and False for the
            ' remaining parameters.
            Kernel_GeomAdd(ThemeIDArr, ExternalIDArr, KernelPointCollArr, OOCAttributesArr, Nothing, Nothing, False)

        End If

    End Sub
    Private Sub GeomObjects_HandleErased()
        If pAcadErased_OOCObjInfoColl.Count > 0 Then

            ' The DispRep objects are selected once by their application name and reused for every
            ' erased object, instead of one selection per object.
            Dim TORTERIOObjIDs_DispRep As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep")

            Dim GeomRemovedArr As New TORTERIOArray
            Dim GeomToRedrawArr As New TORTERIOArray

            Dim _TranAction As Autodesk.AutoCAD.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)

            While pAcadErased_OOCObjInfoColl.Count > 0
                Dim _OOCGeomInfo As OOCGeomInfo = pAcadErased_OOCObjInfoColl.Item(1)
                ' Only infos with an AcadEnt get their display-representation objects removed,
                ' matched by ExternalID within the pre-selected set.
                If _OOCGeomInfo IsNot Nothing AndAlso _OOCGeomInfo.AcadEnt IsNot Nothing Then
                    OOCDispRepObjectsRemoveSingle2(_TranAction, _OOCGeomInfo.ExternalID, TORTERIOObjIDs_DispRep)
                End If
                ' GIS geometries are gathered for one Kernel_GeomRemoved call after the
                ' transaction, while each GIS annotation is reported to the kernel at once.
                If _OOCGeomInfo.IsGisGeom = True Then
                    GeomRemovedArr.Add(_OOCGeomInfo.ExternalID)
                ElseIf _OOCGeomInfo.IsGisAnno = True Then
                    GeomObjects_HandleErased_AnnotionsRemovedAdd(_OOCGeomInfo, GeomToRedrawArr)
                    Kernel_GeomAnnotationRemoved(_OOCGeomInfo.OOCThemeID, _OOCGeomInfo.ExternalID)
                End If
                _OOCGeomInfo = Nothing
                pAcadErased_OOCObjInfoColl.Remove(1)
            End While

            ' Stops the transaction before the batched removal call below.
            AcadDocDB_TransActionStop(_TranAction, True, False)

            If GeomRemovedArr.Count > 0 Then
                Kernel_GeomRemoved(GeomRemovedArr)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Asks the kernel for the elements of the annotation's theme at its first point and adds the
    ''' first hit; nothing is added when the point list is Nothing or nothing is found, and
    ''' exceptions are dropped.
    ''' </summary>
    Private Sub GeomObjects_HandleErased_AnnotionsRemovedAdd(ByRef AnnoRemoved As OOCGeomInfo, ByRef GeomToRedrawArr As TORTERIOArray)
        Try
            If AnnoRemoved.KernelPointColl IsNot Nothing Then
                Dim _PointAnno As OOCGeom.OOCGeomBaseXYZR = AnnoRemoved.KernelPointColl.Item(0)
                Dim _FoundGeoms As TORTERIOArray = Kernel_GetElementsByPoint(AnnoRemoved.OOCThemeID, _PointAnno)
                If _FoundGeoms IsNot Nothing AndAlso _FoundGeoms.Count > 0 Then
                    ' Only the first found element is used, cast to OOCGeomBase.
                    GeomToRedrawArr.Add(CType(_FoundGeoms.Item(0), OOCGeom.OOCGeomBase))
                End If
            End If
        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes the ISHXOOC application XData from an appended object, with AcadEventsActive
    ''' switched off meanwhile and its earlier value restored at the end.
    ''' </summary>
    Private Sub pAcadDoc_ObjectAppended_RemoveXData(ByRef DBObj As Autodesk.AutoCAD.DatabaseServices.DBObject)
        '--> Videoplot heraus entfernen --> AcadEnts werden NICHT neu erstellt

        Dim AcadEventsActive2 As Boolean = Me.AcadEventsActive

        Me.AcadEventsActive = False

        ' The object's XData is read as an array of typed values.
        Dim tvArray() As Autodesk.AutoCAD.DatabaseServices.TypedValue = DBObj.XData.AsArray

        ' An upper bound of 0 or more means at least one entry.
        If tvArray IsNot Nothing AndAlso tvArray.GetUpperBound(0) >= 0 Then
            Dim IsOOCObject As Boolean = False
            For Each TypeValue As Autodesk.AutoCAD.DatabaseServices.TypedValue In tvArray
                ' The object counts as OOC when any application name contains OOC, in any letter
                ' case.
                If TypeValue.TypeCode = 1001 AndAlso TypeValue.Value.ToString.ToUpper Like "*OOC*" = True Then
                    IsOOCObject = True
                    Exit For
                End If
            Next

            If IsOOCObject = True Then
                Dim XDataStringArr As New ArrayList
                For Each TypeValue As Autodesk.AutoCAD.DatabaseServices.TypedValue In tvArray
                    ' Because the name is upper-cased before Like, this keeps every name starting
                    ' with ISHXOOC in any case, stored in its original spelling.
                    If TypeValue.TypeCode = 1001 AndAlso TypeValue.Value.ToString.ToUpper Like "ISHXOOC*" = True Then
                        XDataStringArr.Add(TypeValue.Value.ToString)
                    End If
                Next


                Dim _TranAction As Autodesk.AutoCAD.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)

                ' Allocate Array's
                Dim xDataType(0) As Short
                ' One-element arrays reused for each name: one group code 1001 with one
                ' application name.
                Dim xDataValues(0) As Object

                Dim _AcadEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity

                Dim AcDbObj As Autodesk.AutoCAD.DatabaseServices.DBObject = getObjectByObjectID(_TranAction, DBObj.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                ' The COM AcadEntity wrapper is fetched to use its ActiveX SetXData method.
                _AcadEnt = CType(AcDbObj.AcadObject, Autodesk.AutoCAD.Interop.Common.AcadEntity)

                For Each XDataString As String In XDataStringArr
                    xDataType(0) = 1001
                    xDataValues(0) = XDataString
                    Try
                        ' XData made of only an application name with no following values removes
                        ' that application's XData from the entity in AutoCAD; a failure for one
                        ' name is printed and the remaining names are still processed.
                        _AcadEnt.SetXData(xDataType, xDataValues)
                    Catch ex As System.Exception
                        Debug.Print(ex.Message)
                    End Try

                Next


                AcadDocDB_TransActionStop(_TranAction, True, False)
            End If

        End If

        ' Restores the events flag saved at the start of the method.
        Me.AcadEventsActive = AcadEventsActive2
    End Sub

    'DispRep create
    ''' <summary>
    ''' Erstellt zu vorhandenen Ketten-Objekten den DisplayRepresentation-Layer
    ''' </summary>
    ''' <param name="DispRepIDs">Array mit den InternIDs für die Filterung - bei einem Leerstring wird ohne Filter vorgegangen</param>
    ''' <param name="OOCThemeID">Interner Thema-Alias</param>
    ''' <param name="OOCObjectID">InternityIF</param>
    Public Sub OOCDispRepObjectsCreate(ByVal DispRepIDs() As Integer, Optional ByVal OOCThemeID As Integer = -1, Optional ByVal OOCObjectID As Integer = -1)
        ' Three timestamps: start, after setup and after drawing.
        Dim _RunTimeArr(2) As Date
        If pShowRegenTime = True Then
            _RunTimeArr(0) = Now()
        End If

        ' The DispRep filter is kept in a field for the duration of the draw and reset to an empty
        ' array afterwards.
        pDispRepCreateFilter = DispRepIDs

        Dim _OOCAttFilterColl As Collection = Nothing
        ' OOCObjectID -1 means no object filter; otherwise one attribute "OOCObjectID" with the ID
        ' as text is the filter, keyed by the attribute's Key.
        If OOCObjectID <> -1 Then
            _OOCAttFilterColl = New Collection
            Dim _Attribut As New OOCKernel.TORTERIOAttribute("OOCObjectID", OOCObjectID.ToString)
            _OOCAttFilterColl.Add(_Attribut, _Attribut.Key)
        End If

        ' Kernel drawing is switched on and DispRep search is switched off for the draw, then
        ' switched back on after Kernel_DrawAll.
        pKernel.GeomDrawEnable = True
        pDispRepSearchDisabled = True
        If pShowRegenTime = True Then
            _RunTimeArr(1) = Now()
        End If
        ' The timers are reset so that the reported draw and transaction times cover this run
        ' only.
        pTimeDraw = 0
        pTimeTransAction = 0

        ' OOCThemeID is passed through unchanged, including -1.
        Kernel_DrawAll(False, False, OOCThemeID, _OOCAttFilterColl)

        If pShowRegenTime = True Then
            _RunTimeArr(2) = Now()
        End If

        pDispRepSearchDisabled = False
        pDispRepCreateFilter = New Integer() {}
        If pShowRegenTime = True Then
            ' Seconds are formatted to two decimals. Example: stamps at 0 s, 0.4 s and 3.25 s give
            ' 0.40 for delete and 2.85 for create.
            MsgBox("Time measured for DispRep Delete: " & Format((_RunTimeArr(1) - _RunTimeArr(0)).TotalSeconds, "0.00") & vbNewLine &
                   "Time measured for DispRep Create: " & Format((_RunTimeArr(2) - _RunTimeArr(1)).TotalSeconds, "0.00") & vbNewLine &
                   "Time for Draw: " & Format(pTimeDraw, "0.00") & vbNewLine &
                   "Time for Transaction: " & Format(pTimeTransAction, "0.00"))
        End If

    End Sub

    ''' <summary>
    ''' Erases display-representation objects matching the given DispRep IDs, theme and OOC object,
    ''' with AcadEventsActive switched off meanwhile; a Nothing or empty ID array does nothing.
    ''' </summary>
    Public Sub OOCDispRepObjectsRemove(ByVal DispRepIDs() As Integer, Optional ByVal OOCThemeID As Integer = -1, Optional ByVal OOCObjectID As Integer = -1)
        'Ein vorhandene DispRep_Objekte löschen
        If DispRepIDs Is Nothing OrElse DispRepIDs.GetUpperBound(0) < 0 Then
            Exit Sub
        End If

        ' The events flag is saved here and restored at the end of the method.
        Dim AcadEventsActive2 As Boolean = Me.AcadEventsActive
        Me.AcadEventsActive = False


        Dim _TranAction As Autodesk.AutoCAD.DatabaseServices.Transaction = Me.AcadDocDB_TransActionAdd(True)

        ' Candidates are all objects carrying the ISHXOOC_DispRep application name, found through
        ' a selection on the document's editor.
        Dim IDList As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = getSelectionObjIDs_ByEEDAppName(pAcadDoc.Editor, "ISHXOOC_DispRep")
        If IDList IsNot Nothing AndAlso IDList.Count > 0 Then
            For Each _Id As Autodesk.AutoCAD.DatabaseServices.ObjectId In IDList
                ' Invalid or already erased IDs are skipped.
                If _Id.IsValid = True AndAlso _Id.IsErased = False Then
                    Dim AcDbObj As Autodesk.AutoCAD.DatabaseServices.DBObject = getObjectByObjectID(_TranAction, _Id, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    ' With all three filters at -1 every candidate is erased; only element 0 of
                    ' DispRepIDs is checked for -1.
                    If AcDbObj IsNot Nothing AndAlso DispRepIDs(0) = -1 AndAlso OOCThemeID = -1 AndAlso OOCObjectID = -1 Then
                        AcDbObj.Erase()
                    Else
                        If AcDbObj Is Nothing OrElse AcDbObj.XData Is Nothing Then
                            Continue For
                        Else
                            Try
                                Dim tvArray As Autodesk.AutoCAD.DatabaseServices.TypedValue() = AcDbObj.XData.AsArray

                                If tvArray IsNot Nothing AndAlso tvArray.GetLength(0) > 0 Then
                                    ' Each flag starts True when its filter is -1 and can only
                                    ' change from False to True during the scan, never back.
                                    Dim _OK2 As Boolean = OOCThemeID = -1
                                    Dim _OK3 As Boolean = OOCObjectID = -1
                                    Dim _OK4 As Boolean = DispRepIDs(0) = -1

                                    For MyIdx As Integer = 0 To tvArray.GetLength(0) - 1
                                        If tvArray(MyIdx).TypeCode = 1001 Then
                                            Dim My_DispRepID As Integer = -1

                                            If tvArray(MyIdx).Value.ToString = "ISHXOOC_DispRep" Then
                                                ' The DispRep ID sits two entries after its
                                                ' application name; for ISHXOOC_OOCInfo the object
                                                ' ID sits one entry after.
                                                My_DispRepID = CInt(tvArray(MyIdx + 2).Value)
                                            ElseIf tvArray(MyIdx).Value.ToString = "ISHXOOC_DispRepAnno" Then
                                                My_DispRepID = CInt(tvArray(MyIdx + 2).Value)
                                            ElseIf tvArray(MyIdx).Value.ToString = "ISHXOOC_OOCInfo" Then
                                                Dim My_OOCObjectID As Integer = CInt(tvArray(MyIdx + 1).Value)
                                                If _OK3 = False Then
                                                    _OK3 = OOCObjectID = My_OOCObjectID
                                                End If
                                                If _OK2 = False Then
                                                    ' The theme is found through the configured object
                                                    ' keyed by the object ID as text; an unknown object
                                                    ' leaves _OK2 False.
                                                    Dim _OOCObject As OOCConfig.OOCConfigData.OOCObject = TryCast(pOOCConfigData.OOCObjectColl(My_OOCObjectID.ToString), OOCConfig.OOCConfigData.OOCObject)
                                                    If _OOCObject IsNot Nothing Then
                                                        _OK2 = OOCThemeID = _OOCObject.ThemeVID
                                                    End If
                                                End If
                                            End If

                                            ' DispRepIDs is searched in order for the object's
                                            ' DispRep ID.
                                            If My_DispRepID >= 0 Then
                                                For _Idx2 As Integer = 0 To DispRepIDs.GetUpperBound(0)
                                                    If DispRepIDs(_Idx2) = My_DispRepID Then
                                                        _OK4 = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        End If
                                        ' The scan stops as soon as all three filters hold.
                                        If _OK2 = True AndAlso _OK3 = True AndAlso _OK4 = True Then
                                            Exit For
                                        End If
                                    Next
                                    ' Erased only when all three hold. Example: DispRepIDs {3,5},
                                    ' theme -1, object 12: _OK2 starts True, ISHXOOC_DispRep with
                                    ' value 5 sets _OK4, ISHXOOC_OOCInfo with 12 sets _OK3, so the
                                    ' object is erased; with 13 it is kept.
                                    If _OK2 = True AndAlso _OK3 = True AndAlso _OK4 = True Then
                                        AcDbObj.Erase()
                                    End If
                                End If
                            Catch ex As System.Exception
                                ' A failed read, such as a missing entry after an application name
                                ' or a non-numeric value, is reported and leaves that object in
                                ' place while the loop continues.
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei OOCEntityData von übergeordneten DispRep-Elementen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
                            End Try

                        End If
                        AcDbObj = Nothing
                    End If
                End If
            Next
        End If

        ' Stops the transaction with True as second argument after all candidates are checked.
        If _TranAction IsNot Nothing Then
            AcadDocDB_TransActionStop(_TranAction, True, False)
        End If

        ' Restores the events flag saved at the start.
        Me.AcadEventsActive = AcadEventsActive2

    End Sub

End Class

End Namespace

' Matches drawing objects against configured patterns for object type, layer, block name,
' attribute values and extended data, and returns an insertion point and rotation on a match. It
' also runs two topology audits for a theme, which draw marker geometry into model space on a
' configured audit layer. Both audits open their transaction through AcadDocDB_TransActionAdd,
' which takes one shared document lock and counts open transactions. They close it through
' AcadDocDB_TransActionStop, which disposes the transaction, lowers the count and releases the
' lock once a count reaches zero. Each Add must therefore be paired with exactly one Stop.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Interop.Common

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

#Region "OOCAutoAssignMatch-class"

    Partial Private Class OOCAutoAssignMatch
        Friend pOOCObj As OOCConfig.OOCConfigData.OOCObject
        Private pAcLayerName As String
        Private pAcObjectName As String
        Private pTextString As String
        Private pAcBlockName As String
        ''' <summary>
        ''' Holds AttMatchValue patterns, all of which must be satisfied before a block reference
        ''' matches; when empty, the block name alone decides.
        ''' </summary>
        Private pAcAttValues As Collection
        ''' <summary>
        ''' Holds EEDMatchValue patterns, checked only after the type-specific test has passed;
        ''' every one must pass.
        ''' </summary>
        Private pAcEEDValues As Collection
        Private pTextAllignmentCentered As Boolean
        Friend pOOCAttDef As String
        Friend pCreateAsAnnotation As Boolean

        ''' <summary>
        ''' Layer, type and text default to "*", which the matcher treats as match-anything. The
        ''' block name defaults to empty, and under Like an empty pattern only accepts an empty
        ''' name.
        ''' </summary>
        Public Sub New()
            pAcLayerName = "*"
            pAcObjectName = "*"
            pTextString = "*"
            pAcBlockName = ""
            pAcAttValues = New Collection
            pAcEEDValues = New Collection
            pTextAllignmentCentered = False
            pOOCAttDef = ""
            pCreateAsAnnotation = False
        End Sub

        ''' <summary>
        ''' The checks run in this order: type, layer, a type-specific test, then extended data.
        ''' Insertion point and rotation are written only for matching block references and texts;
        ''' for points they keep the values the caller passed in.
        ''' </summary>
        Friend Function MatchingInfo(ByRef TrAct As Transaction, ByRef DBObj As DBObject,
                                     ByRef RetOOCObject As OOCConfig.OOCConfigData.OOCObject,
                                     ByRef RetInsPnt As Point3d, ByRef RetRotation As Double) As Boolean

            MatchingInfo = False

            ' The full .NET type name is upper-cased, e.g.
            ' AUTODESK.AUTOCAD.DATABASESERVICES.DBTEXT, so pAcObjectName must be a full upper-case
            ' name or a Like pattern over it.
            Dim pAcObjectType As String = DBObj.GetType.ToString.ToUpper
            Dim pAcLayerNameDBObj As String, pAcBlockNameDBObj As String

            'MATCH ObjektTYP
            If pAcObjectName = "*" OrElse pAcObjectType = pAcObjectName OrElse pAcObjectType Like pAcObjectName Then

                'MATCH ACLAYER
                pAcLayerNameDBObj = DirectCast(DBObj.AcadObject, AcadEntity).Layer.ToUpper
                ' The layer name is read through the COM entity and upper-cased before the Like
                ' test.
                If pAcLayerName = "*" OrElse pAcLayerNameDBObj Like pAcLayerName Then

                    Select Case pAcObjectType
                        ' The case labels are upper-cased at runtime so they compare equal to
                        ' pAcObjectType.
                        Case "Autodesk.AutoCAD.DatabaseServices.BlockReference".ToUpper 'Blockobjekte

                            'MATCH ACBLOCK
                            pAcBlockNameDBObj = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, DirectCast(DBObj, BlockReference), True).ToUpper
                            ' The resolved block name is upper-cased, so block patterns are tested
                            ' against upper-case text.
                            If pAcBlockName = "*" OrElse pAcBlockNameDBObj Like pAcBlockName Then

                                '-> Text-Check (Text.Text)... check every VAV<->Value in the array until one value matches
                                If pAcAttValues.Count = 0 Then
                                    ' With no attribute patterns, a block name match is enough.
                                    MatchingInfo = True
                                Else

                                    'MATCH ACATTVALUES
                                    Dim bori As AttributeCollection = DirectCast(DBObj, BlockReference).AttributeCollection
                                    ' A block without attributes never satisfies a non-empty
                                    ' pattern list, so the result stays False.
                                    If Not bori Is Nothing AndAlso bori.Count > 0 Then
                                        'Loop 1: Lese AttWert
                                        Dim tempCount As Integer = 0
                                        For Each ObjID As ObjectId In bori
                                            Dim Att As AttributeReference = DirectCast(TrAct.GetObject(ObjID, OpenMode.ForRead), AttributeReference)
                                            Dim AttName As String = Att.Tag.ToUpper
                                            Dim AttText As String = Att.TextString.ToUpper
                                            For Each tmpAttValue As AttMatchValue In pAcAttValues
                                                'Loop 2: Vergleiche AttWert mit Referenz-Array.AttValues
                                                If tmpAttValue.pAttTagString = "*" OrElse AttName = tmpAttValue.pAttTagString OrElse AttName Like tmpAttValue.pAttTagString Then
                                                    ' Attribute text is upper-cased before the test, but
                                                    ' the pattern is used as stored.
                                                    If AttText = tmpAttValue.pAttTextString OrElse AttText Like tmpAttValue.pAttTextString Then
                                                        tempCount += 1
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                        Next
                                        ' The count must equal the number of patterns exactly; a
                                        ' lower or higher count rejects the block.
                                        If tempCount = pAcAttValues.Count Then
                                            MatchingInfo = True
                                        End If

                                    End If
                                End If
                            End If
                            If MatchingInfo Then
                                ' The block's own insertion point and rotation angle are returned.
                                RetInsPnt = DirectCast(DBObj, BlockReference).Position
                                RetRotation = DirectCast(DBObj, BlockReference).Rotation
                            End If


                        Case "Autodesk.AutoCAD.DatabaseServices.DBText".ToUpper 'Textobjekte
                            Dim DBText As DBText = DirectCast(DBObj, DBText)
                            ' Unlike attribute text, the text string is not upper-cased here.
                            If pTextString = "*" OrElse DBText.TextString Like pTextString Then
                                MatchingInfo = True
                            End If

                            If MatchingInfo Then
                                ' In centred mode the point is the middle of the text's extents,
                                ' e.g. extents (0,0,0)-(10,2,0) give (5,1,0).
                                If pTextAllignmentCentered Then
                                    Dim ext As Extents3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(DirectCast(DBText, Entity))
                                    RetInsPnt = New Point3d((ext.MinPoint.X + ext.MaxPoint.X) / 2.0, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2.0, (ext.MinPoint.Z + ext.MaxPoint.Z) / 2.0)
                                Else
                                    ' Otherwise the position comes from the text helper, not from
                                    ' the extents.
                                    RetInsPnt = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(DBText)
                                End If
                                RetRotation = DBText.Rotation
                            End If

                        ' Points match on type and layer alone, and no point or rotation is
                        ' returned.
                        Case "Autodesk.AutoCAD.DatabaseServices.DBPoint".ToUpper 'Punktobjekte
                            MatchingInfo = True

                        ' Any other type leaves the result False. The extended-data check below is
                        ' then skipped, so such objects never match.
                        Case Else 'Alle anderen Objektarten (SOLID, 3DSOLID, SURFACE, REGION, BODY, RAY, XLINE, MLINE, DIMENSION, LEADER, MLEADER, 
                        'HATCH, KEEPOUT, TABLE, NUM_PROXIES)

                    End Select

                    '-> EEDs
                    If MatchingInfo AndAlso pAcEEDValues.Count > 0 Then
                        ' From here the result depends only on the extended data; an object
                        ' without XData is rejected.
                        MatchingInfo = False
                        If Not DBObj.XData Is Nothing Then

                            'Get pool of existing EED-information
                            Dim tmpEEDArray As TypedValue() = DBObj.XData.AsArray()
                            ' Holds the index of the current element and is advanced for every
                            ' element, so offset plus pEEDValIndex addresses a value counted from
                            ' the application-name entry. In [1001 APP, 1000 X, 1070 5], with APP
                            ' at offset 0 and index 2, the compared value is 5.
                            Dim tmpEEDValIndexArrOffset As Integer = 0
                            Dim tmpEEDValuePassedCount As Integer = 0
                            Dim tmpEEDAppStartString As String

                            For Each tmpEEDInfo As TypedValue In tmpEEDArray
                                ' Group code 1001 marks a registered application name, which
                                ' starts that application's block of extended data.
                                If tmpEEDInfo.TypeCode = 1001 Then 'AppStartString
                                    tmpEEDAppStartString = tmpEEDInfo.Value.ToString
                                    For Each tmpEEDValMatch As EEDMatchValue In pAcEEDValues
                                        'COMPARE AppStartString
                                        If tmpEEDValMatch.pEEDAppName = "*" OrElse tmpEEDAppStartString = tmpEEDValMatch.pEEDAppName OrElse tmpEEDAppStartString Like tmpEEDValMatch.pEEDAppName Then
                                            ' An index past the end of the array is skipped
                                            ' without counting a pass.
                                            If tmpEEDArray.GetUpperBound(0) >= tmpEEDValIndexArrOffset + tmpEEDValMatch.pEEDValIndex Then
                                                'COMPARE EEDValue
                                                Dim tmpEEDValue As String = tmpEEDArray(tmpEEDValIndexArrOffset + tmpEEDValMatch.pEEDValIndex).Value.ToString
                                                ' Values of any type are compared through their
                                                ' ToString text; a pattern value of * passes any
                                                ' value.
                                                If tmpEEDValMatch.pEEDValue.ToString = "*" OrElse tmpEEDValue = tmpEEDValMatch.pEEDValue.ToString OrElse tmpEEDValue Like tmpEEDValMatch.pEEDValue.ToString Then
                                                    tmpEEDValuePassedCount += 1
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                tmpEEDValIndexArrOffset += 1
                            Next
                            ' Passes are summed over all application blocks, and the total must
                            ' equal the pattern count. A pattern whose application name matches
                            ' several blocks can therefore count more than once.
                            If tmpEEDValuePassedCount = pAcEEDValues.Count Then
                                MatchingInfo = True
                            End If
                        End If
                    End If

                End If

            End If

        End Function
    End Class

#End Region


    'Stellt fest, ob in einem Thema Topologie-Löcher vorliegen
    Public Function OOCFindIslands(ByVal ThemeID As Integer) As Boolean
        ' Returns True when the kernel reports no gap pair, or when every reported gap is already
        ' marked by an existing line. Returns False if a new marker line is drawn or an outer
        ' error occurs.
        OOCFindIslands = False
        Try

            ' The kernel call takes an array of theme IDs, so the single ID is wrapped.
            Dim ThemeIDArr As New TORTERIO.OOC.OOCKernel.TORTERIOArray
            ThemeIDArr.Add(ThemeID)
            Dim IslandPoints As TORTERIO.OOC.OOCKernel.TORTERIOArray = Kernel_GetIslandPoints(ThemeIDArr, False)
            ' The result must be a pair of parallel arrays, start points then end points; any
            ' other shape is treated as no gaps.
            If Not IslandPoints Is Nothing AndAlso IslandPoints.Count = 2 Then 'Es ist mehr als ein Segment zu visualisieren
                Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim BTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                OOCFindIslands = True
                Try

                    ' Requests a locked transaction. The Finally block always hands it back so it
                    ' is disposed and the lock count is released.
                    TrAct = AcadDocDB_TransActionAdd(True)
                    BTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)

                    Dim OOCTheme As OOCConfig.OOCConfigData.OOCTheme = DirectCast(pOOCConfigData.OOCThemeColl.Item(ThemeID.ToString), OOCConfig.OOCConfigData.OOCTheme)
                    ' Lines on the theme layer name plus the configured suffix are treated as
                    ' existing gap markers and are not drawn again.
                    Dim sourceLevelLayer As String = OOCTheme.OOCLayerName & My.Settings.GeomAudit_CheckIgnoreSuffixLayerName

                    Dim pLineObjColl As New DBObjectCollection 'pLines, die nicht berücksichtigt werden sollen (Clip-Linien)
                    Dim pSelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(Me.AcadDoc.Editor, "LINE", sourceLevelLayer, True, False, "")
                    If Not pSelSet Is Nothing AndAlso pSelSet.GetObjectIds.Length > 0 Then
                        For Each ObjID As ObjectId In pSelSet.GetObjectIds
                            ' Invalid or erased IDs from the selection are skipped.
                            If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                pLineObjColl.Add(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjID, OpenMode.ForRead))
                            End If
                        Next
                    End If

                    Dim pLineLayerID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, My.Settings.GeomAudit_LayerName, 7, -1, 0, "", True, True, 0)
                    Dim StartPointArr As TORTERIO.OOC.OOCKernel.TORTERIOArray = DirectCast(IslandPoints.Item(0), TORTERIO.OOC.OOCKernel.TORTERIOArray) 'StartPunkte
                    Dim EndPointArr As TORTERIO.OOC.OOCKernel.TORTERIOArray = DirectCast(IslandPoints.Item(1), TORTERIO.OOC.OOCKernel.TORTERIOArray) 'EndPunkte

                    ' Start and end arrays are read by the same index, so entry i of both forms
                    ' one gap segment.
                    For i As Integer = 0 To StartPointArr.Count - 1
                        Dim tmpStartPoint As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR = DirectCast(StartPointArr.Item(i), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                        Dim tmpEndPoint As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR = DirectCast(EndPointArr.Item(i), TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                        ' Kernel points are flattened to Z = 0 before comparison and drawing.
                        Dim tmpStartPointAc As Point3d = New Point3d(tmpStartPoint.X, tmpStartPoint.Y, 0)
                        Dim tmpEndPointAc As Point3d = New Point3d(tmpEndPoint.X, tmpEndPoint.Y, 0)

                        Dim DoCreate As Boolean = True
                        For Each Line As Line In pLineObjColl
                            ' A segment counts as already marked when an existing line matches it
                            ' within Tolerance in either direction. The matched line is removed so
                            ' it cannot also cover a second, identical segment.
                            If Line.StartPoint.DistanceTo(tmpStartPointAc) <= Tolerance AndAlso Line.EndPoint.DistanceTo(tmpEndPointAc) <= Tolerance Then
                                DoCreate = False
                            ElseIf Line.StartPoint.DistanceTo(tmpEndPointAc) <= Tolerance AndAlso Line.EndPoint.DistanceTo(tmpStartPointAc) <= Tolerance Then
                                DoCreate = False
                            End If
                            If Not DoCreate Then
                                pLineObjColl.Remove(Line)
                                Exit For
                            End If
                        Next

                        ' An unmarked gap is drawn on the audit layer and turns the result to
                        ' False.
                        If DoCreate Then
                            OOCFindIslands = False
                            Dim tmpLine As New Line(tmpStartPointAc, tmpEndPointAc)
                            tmpLine.LayerId = pLineLayerID
                            BTR.AppendEntity(tmpLine)
                            TrAct.AddNewlyCreatedDBObject(tmpLine, True)
                        End If
                    Next
                    ' Committed directly. The later Stop call is made with Commit False and only
                    ' disposes the transaction and releases the lock.
                    TrAct.Commit()

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Darstellung der Fehlerlinien", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Finally
                    If Not TrAct Is Nothing Then
                        AcadDocDB_TransActionStop(TrAct, False, False)
                    End If
                End Try
            Else
                ' No gap pair from the kernel means the theme passes.
                OOCFindIslands = True
            End If

        Catch ex As Exception
            ' On an outer error the result stays False and the error is reported.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Topologie-Löcher-Analyse", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally
        End Try
    End Function

    'Stellt fest, ob in einem Thema Flächenüberlagerungen vorliegen
    Public Function OOCFindDoublePolys(ByVal ThemeID As Integer) As Boolean
        ' Returns True only when the kernel reports no overlap groups; any reported group leaves
        ' the result False.
        OOCFindDoublePolys = False
        Try

            ' Each element is a group of overlapping polygons for the theme.
            Dim DoublePolyArrArr As TORTERIO.OOC.OOCKernel.TORTERIOArray = Kernel_GetDoublePolys(ThemeID)
            If Not DoublePolyArrArr Is Nothing AndAlso DoublePolyArrArr.Count > 0 Then 'Es sind mehr als eine sich überlagernde Gruppen vorhanden
                Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim BTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                Try

                    TrAct = AcadDocDB_TransActionAdd(True)
                    BTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)

                    Dim pLineLayerID As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, My.Settings.GeomAudit_LayerName, 7, -1, 0, "", True, True, 0)
                    For Each tmpArr As TORTERIO.OOC.OOCKernel.TORTERIOArray In DoublePolyArrArr
                        If Not tmpArr Is Nothing AndAlso tmpArr.Count > 0 Then
                            If Not tmpArr.Item(0) Is Nothing Then
                                ' Only the first polygon of each group is drawn, as a polyline
                                ' built from its vertices using Tolerance.
                                Dim tmpPLine As Polyline = OOCDrawFunc.createPLineFromVertArr(DirectCast(tmpArr.Item(0), OOC.OOCKernel.OOCGeom.OOCGeomPoly).Vertizes, Tolerance)
                                tmpPLine.LayerId = pLineLayerID

                                BTR.AppendEntity(tmpPLine)
                                TrAct.AddNewlyCreatedDBObject(tmpPLine, True)
                            End If
                        End If
                    Next
                    ' Commits through Stop, which sets TrAct to Nothing by reference, so the
                    ' Finally block does not stop it a second time.
                    AcadDocDB_TransActionStop(TrAct, True, False)

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Topologie-Flächenüberlagerungs-Analyse", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Finally
                    ' Reached with a live transaction only after an exception, which rolls it back
                    ' by disposing it uncommitted.
                    If Not TrAct Is Nothing Then
                        AcadDocDB_TransActionStop(TrAct, False, False)
                    End If
                End Try
            Else
                OOCFindDoublePolys = True
            End If

        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Topologie-Flächenüberlagerungs-Analyse", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Errors do not throw here. Failure returns Nothing, after a message to the log and debug
    ''' channels.
    ''' </summary>
    Public Function AcadDocDB_TransActionAdd(Optional ByVal LockDocument As Boolean = True) As Transaction
        On Error Resume Next
        Dim TrAct As Transaction = Nothing
        ' The lock is shared, so nested transactions reuse an existing lock instead of locking
        ' again.
        If LockDocument AndAlso pAcadDocLock Is Nothing Then
            AcadDocDB_DocumentLockAdd()
        End If
        ' If a lock was requested but could not be taken, no transaction is started and Nothing is
        ' returned.
        If Not LockDocument OrElse pAcadDocLock IsNot Nothing Then
            TrAct = AcadDocDB.TransactionManager.StartTransaction()
            If TrAct Is Nothing Or Err.Number <> 0 Then
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Starting TransAction failed ('" & NameShort & "')", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.LogFile Or TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            Else
                ' Only transactions that started successfully are counted, which keeps the count
                ' in step with Stop.
                AcadDocDB_NumberOfActiveTrAct_OoC += 1
            End If
        End If
        If pEnableEvents_DebugAcadWrite Then
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("TransActionAdd (Acad/OoC):  " & AcadDocDB.TransactionManager.NumberOfActiveTransactions.ToString & "/" & pAcadDocDB_NumberOfActiveTrAct_OoC.ToString & " Transactions active, DocumentLocked: " & CStr(pAcadDocLock IsNot Nothing) & vbCrLf, True, False, True)
        End If
        AcadDocDB_TransActionAdd = TrAct
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' TrAct is ByRef and set to Nothing at the end, so a repeated Stop on the same variable is
    ''' reported and returns False.
    ''' </summary>
    Public Function AcadDocDB_TransActionStop(ByRef TrAct As Transaction, Optional ByVal Commit As Boolean = False, Optional ByVal SuppressRegen As Boolean = False) As Boolean
        On Error Resume Next
        AcadDocDB_TransActionStop = True
        If TrAct IsNot Nothing AndAlso Not TrAct.IsDisposed Then
            ' Commits when the caller asks, or when the class-wide always-commit flag is set.
            If Commit Or pAcadTransActionAlwaysCommit Then
                TrAct.Commit()
            End If
            TrAct.Dispose()
            ' Err here covers both commit and dispose. On an error the counter is not lowered and
            ' the result is False.
            If Err.Number <> 0 Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Stopping TransAction failed ('" & NameShort & "')", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                AcadDocDB_TransActionStop = False
            Else
                AcadDocDB_NumberOfActiveTrAct_OoC -= 1
            End If
        Else
            ' A Nothing or already disposed transaction is reported and counts as a failed stop.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Stopping TransAction failed, no active Transaction ('" & NameShort & "')", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            AcadDocDB_TransActionStop = False
        End If
        ' Runs on every path, so the document lock is released as soon as either the database's
        ' active count or the own count reaches zero.
        If AcadDocDB.TransactionManager.NumberOfActiveTransactions = 0 OrElse AcadDocDB_NumberOfActiveTrAct_OoC = 0 Then
            AcadDocDB_DocumentLockStop()
        End If
        ' The screen is refreshed only after a requested commit, when not suppressed and when the
        ' document is active.
        If Commit AndAlso Not SuppressRegen AndAlso AcadDocED.Document.IsActive Then
            AcadDocED.UpdateScreen()
        End If
        If pEnableEvents_DebugAcadWrite Then
            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("TransActionStop (Acad/OoC): " & AcadDocDB.TransactionManager.NumberOfActiveTransactions.ToString & "/" & AcadDocDB_NumberOfActiveTrAct_OoC.ToString & " Transactions active, DocumentLocked: " & CStr(pAcadDocLock IsNot Nothing) & vbCrLf, True, False, True)
        End If
        TrAct = Nothing
    End Function

    ''' <summary>
    ''' Gets the Document that owns the database and locks it once, keeping the lock in
    ''' pAcadDocLock. If GetDocument yields Nothing, the failing call is swallowed, the lock stays
    ''' Nothing and the failure is reported.
    ''' </summary>
    Private Function AcadDocDB_DocumentLockAdd() As Boolean
        On Error Resume Next
        Dim Success As Boolean = True
        If pAcadDocLock Is Nothing Then
            Dim AcDoc As Document = Nothing
            AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(AcadDocDB)
            pAcadDocLock = AcDoc.LockDocument()
        End If
        If pAcadDocLock Is Nothing Or Err.Number <> 0 Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Locking Document failed ('" & NameShort & "')", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Success = False
        End If
        AcadDocDB_DocumentLockAdd = Success
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Disposing the stored lock releases the document, and clearing the field lets the next Add
    ''' lock it again. Nothing to release still returns True.
    ''' </summary>
    Private Function AcadDocDB_DocumentLockStop() As Boolean
        AcadDocDB_DocumentLockStop = True
        If pAcadDocLock IsNot Nothing Then
            Try
                pAcadDocLock.Dispose()
                pAcadDocLock = Nothing
                AcadDocDB_DocumentLockStop = True
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unlocking Document failed ('" & NameShort & "')", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                AcadDocDB_DocumentLockStop = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the document's Name, or an empty string with a reported message when it cannot be
    ''' read or is empty.
    ''' </summary>
    Public Shared Function DocName_FromDocDB(ByRef AcadDoc As Document) As String
        On Error Resume Next
        Dim DocName As String = ""
        DocName = AcadDoc.Name
        If Err.Number <> 0 Or DocName = "" Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Name of AcadDoc not retreivable", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        DocName_FromDocDB = DocName
        On Error GoTo 0
    End Function

End Class
End Namespace

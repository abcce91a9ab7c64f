' Stores per-drawing settings and the lists of display representations and themes inside the
' drawing database, under a dictionary path below the named objects dictionary that is created on
' demand. Properties go into one Xrecord as a fixed sequence of typed values, while each list item
' becomes its own Xrecord in a sub-dictionary keyed by item ID. Reads are cached in private
' collections guarded by pIsInitialized flags, which the write methods and Lists_Reload reset; the
' list writers then refresh the object tree through UpdateOOCObjectTree. A nested shared cache
' records which objects and draw functions depend on neighbours for active display
' representations, and it is rebuilt on every tree update.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor
Imports TORTERIO.TORTERIOStringLib.TORTERIOString
Imports System.Windows.Forms
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Namespace OOCAcad
Partial Public Class OOCDrawingInfo
    Inherits TORTERIOTypeDesc

    ''' <summary>
    ''' Releases the cached lists and tree nodes, clears the shared neighbour cache and disposes the
    ''' base; On Error Resume Next lets each step run even when an earlier one fails. Because the
    ''' neighbour cache is shared, clearing it affects every instance, and getCacheData or
    ''' myInitShared must run again before hasToBeUpdated is called.
    ''' </summary>
    Public Overloads Sub myFinalize()
        On Error Resume Next
        pKernelConnDoc = Nothing

        If Not IsNothing(pLstItemsDispRepColl) Then
            pLstItemsDispRepColl.Clear()
            pLstItemsDispRepColl = Nothing
        End If
        If Not IsNothing(pLstItemsThemesColl) Then
            pLstItemsThemesColl.Clear()
            pLstItemsThemesColl = Nothing
        End If
        If Not (pMainTreeNodes Is Nothing) Then
            pMainTreeNodes = Nothing
        End If

        cNeighbourDependingDrawFunction.myFinalizeShared()
        MyBase.Dispose()
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns the cached collection without loading it, so it is Nothing or out of date until
    ''' getLstItemsDispRep_FromDwg or setLstItemsDispRep_ToDwg has filled it.
    ''' </summary>
    ReadOnly Property OOCDispRepColl As Microsoft.VisualBasic.Collection
        Get
            Return pLstItemsDispRepColl
        End Get
    End Property

    ''' <summary>
    ''' Loads the drawing properties from the DocDescription Xrecord into the property bag by field
    ''' position, and writes a new record from the current values when the drawing has none. Runs
    ''' only while pIsInitialized_DwgProp is False. Under On Error Resume Next, a field that fails
    ''' to convert is skipped and that property keeps its previous value.
    ''' </summary>
    Public Sub getProperties_FromDwg()
        On Error Resume Next
        Dim lastMsgID As Long
        lastMsgID = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        If (Not (pIsInitialized_DwgProp)) Then
            Dim tr As Transaction
            tr = pKernelConnDoc.AcadDocDB_TransActionAdd(True)
            If Not IsNothing(tr) Then
                Dim DictRoot As DBDictionary
                DictRoot = getDocInfoDictionary(tr, OpenMode.ForWrite)
                Dim ExtDict As Xrecord = Nothing
                ' When the lookup gives no valid id, ExtDict stays Nothing and the record is
                ' written below instead of read.
                Dim newID As ObjectId = getDBDictSubelement(DictRoot, "DocDescription")
                If newID.IsValid Then ExtDict = tr.GetObject(newID, OpenMode.ForRead)

                If IsNothing(ExtDict) Then
                    ' A drawing without stored properties gets the current in-memory values, so
                    ' the next read finds a record.
                    setDocInfosProperties_ToDwg()
                Else
                    Dim rbStartpoint As ResultBuffer
                    rbStartpoint = ExtDict.Data
                    Dim lineInfo() As Autodesk.AutoCAD.DatabaseServices.TypedValue = rbStartpoint.AsArray()

                    If Not (lineInfo Is Nothing) Then
                        If lineInfo.GetLength(0) > 0 Then
                            ' Field positions must match the write order in
                            ' setDocInfosProperties_ToDwg. Fields 0 to 7 keep the current value
                            ' when the record is shorter; fields 8 to 14 fall back to fixed
                            ' defaults, so records written with fewer fields still load. Example:
                            ' a 9-entry record sets DocDispRepForPlot from field 8,
                            ' OOCUpdateComlexDispReps to True and DocSegmentedAngleSpeed to 0.7.
                            If lineInfo.GetLength(0) > 0 Then Me("DocName") = lineInfo(0).Value.ToString
                            If lineInfo.GetLength(0) > 1 Then Me("DocVersionMjr") = CInt(lineInfo(1).Value.ToString)
                            If lineInfo.GetLength(0) > 2 Then Me("DocVersionMnr") = CInt(lineInfo(2).Value.ToString)
                            If lineInfo.GetLength(0) > 3 Then Me("DocDescription") = lineInfo(3).Value.ToString
                            If lineInfo.GetLength(0) > 4 Then Me("DocTolerance") = CDbl(lineInfo(4).Value.ToString)
                            If lineInfo.GetLength(0) > 5 Then Me("DocSegment_MaxBulgeDist") = CDbl(lineInfo(5).Value.ToString)
                            If lineInfo.GetLength(0) > 6 Then Me("DocSegment_MinCircleSegments") = CDbl(lineInfo(6).Value.ToString)
                            ' Flags are stored as 0 or 1; only 1 reads as True.
                            If lineInfo.GetLength(0) > 7 Then Me("DocRotateReq") = (CInt(lineInfo(7).Value) = 1)
                            If lineInfo.GetLength(0) > 8 Then Me("DocDispRepForPlot") = (CInt(lineInfo(8).Value) = 1) Else Me("DocDispRepForPlot") = True
                            If lineInfo.GetLength(0) > 9 Then Me("OOCUpdateComlexDispReps") = (CInt(lineInfo(9).Value) = 1) Else Me("OOCUpdateComlexDispReps") = True
                            If lineInfo.GetLength(0) > 10 Then Me("OOCUpdate3DDispReps") = (CInt(lineInfo(10).Value) = 1) Else Me("OOCUpdate3DDispReps") = False
                            If lineInfo.GetLength(0) > 11 Then Me("OOCDgmName") = lineInfo(11).Value.ToString Else Me("OOCDgmName") = ""
                            If lineInfo.GetLength(0) > 12 Then Me("DocSegmentedAngleSpeed") = CDbl(lineInfo(12).Value.ToString) Else Me("DocSegmentedAngleSpeed") = 0.7
                            If lineInfo.GetLength(0) > 13 Then Me("OOCCalcNeighbourDependingDispReps") = (CInt(lineInfo(13).Value) = 1) Else Me("OOCCalcNeighbourDependingDispReps") = True
                            If lineInfo.GetLength(0) > 14 Then Me("OOCScalesToShow_DispRepShowAll") = (CInt(lineInfo(14).Value) = 1) Else Me("OOCScalesToShow_DispRepShowAll") = False
                        End If
                    End If
                    lineInfo = Nothing

                    ' Out-of-range geometry values are corrected in memory only; the record keeps
                    ' its stored value until the next write. Example: a stored MinCircleSegments
                    ' of 3 becomes 16, a MaxBulgeDist of 0 becomes 0.001.
                    If CDbl(Me("DocSegment_MaxBulgeDist")) <= 0 Then Me("DocSegment_MaxBulgeDist") = 0.001
                    If CDbl(Me("DocSegment_MinCircleSegments")) < 4 Then Me("DocSegment_MinCircleSegments") = 16
                End If
                If Not (ExtDict Is Nothing) Then ExtDict.Dispose() : ExtDict = Nothing
                If Not (DictRoot Is Nothing) Then DictRoot.Dispose()

                pKernelConnDoc.AcadDocDB_TransActionStop(tr, True, False)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not get Transaction for reading DrawingInfo", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns the display representation list, from the cache when pIsInitialized_DispReps is set,
    ''' otherwise by reading each Xrecord under the DispReps dictionary and then adding every
    ''' configured representation not yet present. The collection is keyed by ID string, so a second
    ''' item with an existing ID makes Add fail, and On Error Resume Next skips it.
    ''' </summary>
    Public Function getLstItemsDispRep_FromDwg() As Microsoft.VisualBasic.Collection
        On Error Resume Next
        Dim RetColl As Microsoft.VisualBasic.Collection = Nothing
        If pIsInitialized_DispReps Then
            RetColl = pLstItemsDispRepColl
        Else
            RetColl = New Microsoft.VisualBasic.Collection
            Dim tr As Transaction
            tr = pKernelConnDoc.AcadDocDB_TransActionAdd(True)
            If Not IsNothing(tr) Then
                Dim DictRoot As DBDictionary
                DictRoot = getDocInfoDictionary(tr, OpenMode.ForRead)
                Dim ExtDict As DBDictionary = Nothing
                Dim newID As ObjectId = getDBDictSubelement(DictRoot, "DispReps")
                If newID.IsValid Then ExtDict = tr.GetObject(newID, OpenMode.ForRead)

                If Not IsNothing(ExtDict) Then
                    If ExtDict.Count > 0 Then
                        Dim newIterator As DBDictionaryEnumerator = ExtDict.GetEnumerator()
                        If Not (newIterator Is Nothing) Then
                            Do While newIterator.MoveNext()
                                Dim DgmXrecord As Xrecord = tr.GetObject(newIterator.Current.Value, OpenMode.ForRead)
                                ' Record layout per item: 0 ID, 1 Name, 2 M1, 3 M2, 4 Active, as
                                ' written by setLstItemsDispRep_ToDwg.
                                Dim arrXRecValues As TypedValue() = DgmXrecord.Data.AsArray()
                                If Not (arrXRecValues Is Nothing) Then
                                    If arrXRecValues.GetLength(0) > 0 Then
                                        Dim tmpDispRepItem As LstItemDispRep = New LstItemDispRep
                                        Dim tmpDispRepCfg As OOCDispRep = Nothing

                                        If arrXRecValues.GetLength(0) > 0 Then tmpDispRepItem.ID = arrXRecValues(0).Value.ToString

                                        ' For a positive ID known to the configuration, Name, M1
                                        ' (the configured DispScale) and IsForExchange come from
                                        ' the configuration, so configuration changes override the
                                        ' stored text; other IDs keep the stored Name and M1. M2
                                        ' and Active come from the record in both cases.
                                        If CInt(tmpDispRepItem.ID) > 0 AndAlso Not pKernelConnDoc Is Nothing AndAlso Not pKernelConnDoc.pOOCConfigData Is Nothing AndAlso Not pKernelConnDoc.pOOCConfigData.OOCDispRepColl Is Nothing AndAlso pKernelConnDoc.pOOCConfigData.OOCDispRepColl.Contains(tmpDispRepItem.ID) Then
                                            tmpDispRepCfg = pKernelConnDoc.pOOCConfigData.OOCDispRepColl.Item(tmpDispRepItem.ID)
                                            tmpDispRepItem.Name = tmpDispRepCfg.Name
                                            tmpDispRepItem.M1 = tmpDispRepCfg.OOCDispScale.Item("DispScale").ToString
                                            tmpDispRepItem.IsForExchange = tmpDispRepCfg.IsForExchange
                                        Else
                                            If arrXRecValues.GetLength(0) > 1 Then tmpDispRepItem.Name = arrXRecValues(1).Value.ToString
                                            If arrXRecValues.GetLength(0) > 2 Then tmpDispRepItem.M1 = arrXRecValues(2).Value.ToString
                                        End If

                                        If arrXRecValues.GetLength(0) > 3 Then tmpDispRepItem.M2 = CInt(arrXRecValues(3).Value.ToString)
                                        If arrXRecValues.GetLength(0) > 4 Then tmpDispRepItem.Active = CInt(arrXRecValues(4).Value.ToString)

                                        RetColl.Add(tmpDispRepItem, tmpDispRepItem.ID)
                                        tmpDispRepItem = Nothing
                                    End If
                                End If
                                arrXRecValues = Nothing
                                DgmXrecord.Dispose()
                            Loop
                        End If
                        If Not (ExtDict Is Nothing) Then ExtDict.Dispose() : ExtDict = Nothing
                    End If
                End If

                If Not (DictRoot Is Nothing) Then DictRoot.Dispose()

                'Default DispReps erzeugen, falls nicht bereits vorhanden
                Dim tmpDispRepColl As Microsoft.VisualBasic.Collection = OOC_UiMain.OOCConfigData.OOCDispRepColl
                ' Configured representations missing from the drawing are added with their
                ' configured values; those read from the drawing stay as they are. Example: the
                ' drawing holds IDs 1 and 3 and the configuration defines 1, 2 and 3, so only 2 is
                ' added.
                If Not tmpDispRepColl Is Nothing AndAlso tmpDispRepColl.Count > 0 Then

                    For Each tmpDispRepCfg As OOCDispRep In tmpDispRepColl
                        Dim tmpDispRepItem As LstItemDispRep = New LstItemDispRep(tmpDispRepCfg.ID.ToString, tmpDispRepCfg.Name, tmpDispRepCfg.Description, tmpDispRepCfg.OOCDispScale.Item("DispScale").ToString, tmpDispRepCfg.IsForExchange)  'mit Name, Description
                        If Not tmpDispRepItem Is Nothing AndAlso Not RetColl.Contains(tmpDispRepItem.ID) Then RetColl.Add(tmpDispRepItem, tmpDispRepItem.ID)
                        tmpDispRepItem = Nothing
                    Next

                    tmpDispRepColl = Nothing
                End If

                pLstItemsDispRepColl = RetColl
                ' The cache counts as loaded only when non-empty, so an empty result is read from
                ' the drawing again on every call.
                pIsInitialized_DispReps = Not (pLstItemsDispRepColl Is Nothing) AndAlso pLstItemsDispRepColl.Count > 0

                pKernelConnDoc.AcadDocDB_TransActionStop(tr, True, False)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not get Transaction for reading DrawingInfo", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If
        On Error GoTo 0
        Return RetColl
    End Function

    ''' <summary>
    ''' Builds the theme list in two passes: themes stored in the drawing are keyed by their ID, and
    ''' the themes of each configured display representation are then added under the key
    ''' ID|||DispRepID.
    ''' </summary>
    Public Function getLstItemsTheme_FromDwg() As Microsoft.VisualBasic.Collection
        On Error Resume Next
        Dim RetColl As Microsoft.VisualBasic.Collection = Nothing
        If pIsInitialized_Themes Then
            RetColl = pLstItemsThemesColl
        Else
            RetColl = New Microsoft.VisualBasic.Collection
            Dim tr As Transaction
            tr = pKernelConnDoc.AcadDocDB_TransActionAdd(True)
            If Not IsNothing(tr) Then
                Dim DictRoot As DBDictionary
                DictRoot = getDocInfoDictionary(tr, OpenMode.ForRead)
                Dim ExtDict As DBDictionary = Nothing
                Dim newID As ObjectId = getDBDictSubelement(DictRoot, "Themes")
                If newID.IsValid Then ExtDict = tr.GetObject(newID, OpenMode.ForRead)

                If Not (ExtDict Is Nothing) AndAlso ExtDict.Count > 0 Then
                    Dim newIterator As DBDictionaryEnumerator = ExtDict.GetEnumerator()
                    If Not (newIterator Is Nothing) Then
                        Do While newIterator.MoveNext()
                            Dim DgmXrecord As Xrecord = tr.GetObject(newIterator.Current.Value, OpenMode.ForRead)
                            Dim arrXRecValues As TypedValue() = DgmXrecord.Data.AsArray()
                            If Not (arrXRecValues Is Nothing) Then
                                If arrXRecValues.GetLength(0) > 0 Then
                                    Dim tmpThemeItem As LstItemTheme = New LstItemTheme

                                    ' Record layout per item: 0 ID, 1 DispRepVID, 2 Name, 3
                                    ' Status, matching setLstItemsThemes_ToDwg.
                                    If arrXRecValues.GetLength(0) > 0 Then tmpThemeItem.ID = CStr(arrXRecValues(0).Value.ToString)
                                    If arrXRecValues.GetLength(0) > 1 Then tmpThemeItem.DispRepVID = CStr(arrXRecValues(1).Value.ToString)
                                    If arrXRecValues.GetLength(0) > 2 Then tmpThemeItem.Name = CStr(arrXRecValues(2).Value.ToString)
                                    If arrXRecValues.GetLength(0) > 3 Then tmpThemeItem.Status = CInt(arrXRecValues(3).Value.ToString)

                                    If Not RetColl.Contains(tmpThemeItem.ID) Then RetColl.Add(tmpThemeItem, tmpThemeItem.ID)
                                    tmpThemeItem = Nothing
                                End If
                            End If
                            arrXRecValues = Nothing
                            DgmXrecord.Dispose()
                        Loop
                    End If
                    ExtDict.Dispose() : ExtDict = Nothing
                End If

                'Default Themes erzeugen, falls nicht bereits vorhanden
                Dim tmpDispRepCfg As OOCDispRep
                Dim tmpThemeCfg As OOCTheme
                Dim tmpDispRepColl As Microsoft.VisualBasic.Collection = OOC_UiMain.OOCConfigData.OOCDispRepColl

                If Not (tmpDispRepColl Is Nothing) AndAlso (tmpDispRepColl.Count > 0) Then
                    For Each tmpDispRepCfg In tmpDispRepColl
                        If (Not (tmpDispRepCfg.OOCThemesColl(False) Is Nothing) AndAlso tmpDispRepCfg.OOCThemesColl(False).Count > 0) Then
                            For Each tmpThemeCfg In tmpDispRepCfg.OOCThemesColl(False)
                                Dim tmpThemeItem As LstItemTheme = New LstItemTheme(tmpThemeCfg.ID.ToString, tmpThemeCfg.Name, tmpThemeCfg.Description, tmpDispRepCfg.ID.ToString, 0)
                                If Not IsNothing(tmpThemeItem) Then
                                    Dim tmpKey As String = tmpThemeItem.ID.ToString & "|||" & tmpDispRepCfg.ID.ToString
                                    If Not RetColl.Contains(tmpKey) Then
                                        ' When a stored theme with this ID already belongs to the
                                        ' same display representation, that stored item is also
                                        ' registered under the composite key and keeps its stored
                                        ' Name and Status; otherwise a new item with Status 0 is
                                        ' added. Example: stored theme 5 with DispRepVID 2 and
                                        ' configured theme 5 under representation 2 give one
                                        ' object under keys 5 and 5|||2, while under
                                        ' representation 4 a fresh item is added as 5|||4.
                                        If RetColl.Contains(tmpThemeItem.ID.ToString) AndAlso CType(RetColl.Item(tmpThemeItem.ID.ToString), LstItemTheme).DispRepVID = tmpDispRepCfg.ID.ToString Then
                                            RetColl.Add(RetColl.Item(tmpThemeItem.ID.ToString), tmpKey)
                                        Else
                                            RetColl.Add(tmpThemeItem, tmpKey)
                                        End If
                                    End If
                                End If
                                tmpThemeItem = Nothing
                            Next
                        End If
                    Next
                End If

                If Not (DictRoot Is Nothing) Then DictRoot.Dispose()

                pLstItemsThemesColl = RetColl
                ' As with display representations, an empty result leaves the flag False and the
                ' drawing is read again next time.
                pIsInitialized_Themes = Not (pLstItemsThemesColl Is Nothing) AndAlso pLstItemsThemesColl.Count > 0

                pKernelConnDoc.AcadDocDB_TransActionStop(tr, True, False)
            End If
        End If
        getLstItemsTheme_FromDwg = RetColl
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Writes properties, display representations and themes in that order, each in its own
    ''' transaction; both list writers refresh the object tree, so it is updated twice.
    ''' </summary>
    Public Sub setAll_ToDwg(ByRef DispRepColl As Microsoft.VisualBasic.Collection, ByRef ThemesColl As Microsoft.VisualBasic.Collection)
        On Error Resume Next
        setDocInfosProperties_ToDwg()
        setLstItemsDispRep_ToDwg(DispRepColl)
        setLstItemsThemes_ToDwg(ThemesColl)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Writes all drawing properties as one Xrecord under DocDescription, replacing the previous
    ''' entry. DXF group code 1 holds strings, 70 16-bit integers and 40 doubles; flags are stored
    ''' as 0 or 1.
    ''' </summary>
    Public Sub setDocInfosProperties_ToDwg()
        On Error Resume Next
        Dim lastMsgID As Long
        lastMsgID = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim tr As Transaction
        tr = pKernelConnDoc.AcadDocDB_TransActionAdd(True)
        If Not IsNothing(tr) Then
            Dim DictRoot As DBDictionary
            DictRoot = getDocInfoDictionary(tr, OpenMode.ForWrite)

            If Not IsNothing(DictRoot) Then
                Dim DictOOCKernelInfos_Item As Xrecord
                DictOOCKernelInfos_Item = New Xrecord
                Dim Buffer As ResultBuffer = New ResultBuffer
                ' The order of these values defines the field positions read by
                ' getProperties_FromDwg; new fields belong at the end so older, shorter records
                ' still load with defaults.
                Buffer.Add(New TypedValue(1, Me("DocName").ToString))
                ' CShort overflows for versions outside the Short range;
                ' DrawingInfo_PropertyValueChanged checks that range before saving.
                Buffer.Add(New TypedValue(70, CShort(Me("DocVersionMjr"))))
                Buffer.Add(New TypedValue(70, CShort(Me("DocVersionMnr"))))
                Buffer.Add(New TypedValue(1, Me("DocDescription").ToString))
                Buffer.Add(New TypedValue(40, CDbl(Me("DocTolerance"))))
                Buffer.Add(New TypedValue(40, CDbl(Me("DocSegment_MaxBulgeDist"))))
                Buffer.Add(New TypedValue(40, CDbl(Me("DocSegment_MinCircleSegments"))))
                Buffer.Add(New TypedValue(70, CInt(IIf(CBool(Me("DocRotateReq")) = True, 1, 0))))
                Buffer.Add(New TypedValue(70, CInt(IIf(CBool(Me("DocDispRepForPlot")) = True, 1, 0))))
                Buffer.Add(New TypedValue(70, CInt(IIf(CBool(Me("OOCUpdateComlexDispReps")) = True, 1, 0))))
                Buffer.Add(New TypedValue(70, CInt(IIf(CBool(Me("OOCUpdate3DDispReps")) = True, 1, 0))))
                Buffer.Add(New TypedValue(1, Me("OOCDgmName").ToString))
                Buffer.Add(New TypedValue(40, CDbl(Me("DocSegmentedAngleSpeed"))))
                Buffer.Add(New TypedValue(70, CInt(IIf(CBool(Me("OOCCalcNeighbourDependingDispReps")) = True, 1, 0))))
                Buffer.Add(New TypedValue(70, CInt(IIf(CBool(Me("OOCScalesToShow_DispRepShowAll")) = True, 1, 0))))
                DictOOCKernelInfos_Item.Data = Buffer
                DictRoot.SetAt("DocDescription", DictOOCKernelInfos_Item)
                ' AddNewlyCreatedDBObject hands the new record to the transaction, so it is
                ' committed or discarded together with it.
                tr.AddNewlyCreatedDBObject(DictOOCKernelInfos_Item, True)
                DictOOCKernelInfos_Item.Dispose() : DictOOCKernelInfos_Item = Nothing

                DictRoot.Dispose()
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not get entry-point for saving DrawingInfo", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            pKernelConnDoc.AcadDocDB_TransActionStop(tr, True, False)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Caches the passed collection itself, writes it to the drawing and updates the tree. A new
    ''' empty DispReps dictionary is set under the same key, so the stored list holds exactly the
    ''' items of the collection.
    ''' </summary>
    Public Sub setLstItemsDispRep_ToDwg(ByRef DispRepColl As Microsoft.VisualBasic.Collection)
        On Error Resume Next
        pLstItemsDispRepColl = DispRepColl
        pIsInitialized_DispReps = Not (DispRepColl Is Nothing) AndAlso DispRepColl.Count > 0
        ' With the tree flag cleared, UpdateOOCObjectTree passes True as the last argument to
        ' TREE_OOCObjectStructure_Update.
        pIsInitialized_MainTree = False
        Dim lastMsgID As Long
        lastMsgID = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim tr As Transaction
        tr = pKernelConnDoc.AcadDocDB_TransActionAdd(True)
        If Not IsNothing(tr) Then
            Dim DictRoot As DBDictionary
            DictRoot = getDocInfoDictionary(tr, OpenMode.ForWrite)

            If Not IsNothing(DictRoot) Then
                Dim ThemesDict As DBDictionary = New DBDictionary
                DictRoot.SetAt("DispReps", ThemesDict)
                tr.AddNewlyCreatedDBObject(ThemesDict, True)

                If Not (DispRepColl Is Nothing) AndAlso DispRepColl.Count > 0 Then
                    For Each DgmItem As LstItemDispRep In DispRepColl
                        Dim tmpxRec As Xrecord = New Xrecord
                        Dim Buffer As ResultBuffer = New ResultBuffer
                        Buffer.Add(New TypedValue(1, CStr(DgmItem.ID)))
                        Buffer.Add(New TypedValue(1, CStr(DgmItem.Name)))
                        Buffer.Add(New TypedValue(1, CStr(DgmItem.M1)))
                        Buffer.Add(New TypedValue(70, CInt(DgmItem.M2)))
                        Buffer.Add(New TypedValue(70, CInt(DgmItem.Active)))
                        tmpxRec.Data = Buffer
                        ' Entry keys are DispRep plus the ID, for example DispRep7, so items with
                        ' equal IDs share one entry.
                        ThemesDict.SetAt("DispRep" & DgmItem.ID, tmpxRec)
                        tr.AddNewlyCreatedDBObject(tmpxRec, True)
                        Buffer = Nothing
                        tmpxRec.Dispose() : tmpxRec = Nothing
                    Next
                End If

                DictRoot.Dispose()
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not get entry-point for saving DrawingInfo", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            pKernelConnDoc.AcadDocDB_TransActionStop(tr, True, False)
        End If
        UpdateOOCObjectTree()
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Unlike the display representation writer, this keeps no reference to the passed collection:
    ''' it clears the theme flag so UpdateOOCObjectTree reads the themes back from the drawing,
    ''' which adds the configured defaults again.
    ''' </summary>
    Public Sub setLstItemsThemes_ToDwg(ByRef ThemesColl As Microsoft.VisualBasic.Collection)
        On Error Resume Next
        pIsInitialized_Themes = False
        pIsInitialized_MainTree = False
        Dim lastMsgID As Long
        lastMsgID = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim tr As Transaction
        tr = pKernelConnDoc.AcadDocDB_TransActionAdd(True)
        If Not IsNothing(tr) Then
            Dim DictRoot As DBDictionary
            DictRoot = getDocInfoDictionary(tr, OpenMode.ForWrite)
            If Not IsNothing(DictRoot) Then
                Dim ThemesDict As DBDictionary = New DBDictionary
                DictRoot.SetAt("Themes", ThemesDict)
                tr.AddNewlyCreatedDBObject(ThemesDict, True)

                If Not ThemesColl Is Nothing AndAlso (ThemesColl.Count > 0) Then

                    For Each ThemeItem As LstItemTheme In ThemesColl
                        Dim tmpxRec As Xrecord = New Xrecord
                        Dim Buffer As ResultBuffer = New ResultBuffer
                        Buffer.Add(New TypedValue(1, CStr(ThemeItem.ID)))
                        Buffer.Add(New TypedValue(1, CStr(ThemeItem.DispRepVID)))
                        Buffer.Add(New TypedValue(1, CStr(ThemeItem.Name)))
                        Buffer.Add(New TypedValue(70, CInt(ThemeItem.Status)))
                        tmpxRec.Data = Buffer
                        ' Entry keys are Theme plus the ID; an item registered under both a plain
                        ' and a composite key is one object and writes the same entry twice.
                        ThemesDict.SetAt("Theme" & ThemeItem.ID, tmpxRec)
                        tr.AddNewlyCreatedDBObject(tmpxRec, True)
                        Buffer = Nothing
                        tmpxRec.Dispose() : tmpxRec = Nothing
                    Next
                End If

                DictRoot.Dispose()
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not get entry-point for saving DrawingInfo", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            pKernelConnDoc.AcadDocDB_TransActionStop(tr, True, False)
        End If
        UpdateOOCObjectTree()
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Walks from the named objects dictionary to ISHXOOC and then ISHXOOC_DocInfo, creating each
    ''' missing level and registering it with the transaction. The upper levels are opened for write
    ''' so that they can be extended; only ISHXOOC_DocInfo uses the requested mode. Returns Nothing
    ''' after logging a message when a level cannot be obtained.
    ''' </summary>
    Private Function getDocInfoDictionary(ByRef TrAct As Transaction, ByVal OpenMode As OpenMode) As DBDictionary
        On Error Resume Next

        'NamedObjectsDictionary ermitteln
        Dim BlockTable As DBDictionary = TrAct.GetObject(pKernelConnDoc.AcadDocDB.NamedObjectsDictionaryId, OpenMode.ForWrite, False)

        'Try to open the ISHXOOC-Directory, create it if not present
        Dim DictISHXOOC As DBDictionary = Nothing
        Dim newID As ObjectId = getDBDictSubelement(BlockTable, "ISHXOOC")
        If newID.IsValid Then DictISHXOOC = TrAct.GetObject(newID, OpenMode.ForWrite)
        If IsNothing(DictISHXOOC) Then
            DictISHXOOC = New DBDictionary
            BlockTable.SetAt("ISHXOOC", DictISHXOOC)
            TrAct.AddNewlyCreatedDBObject(DictISHXOOC, True)
        End If
        'Try to open the ISHXOOC_DocInfo-Directory, create it if not present
        Dim DictISHXOOC_DocInfo As DBDictionary
        Dim RetDict As DBDictionary = Nothing
        If Not (DictISHXOOC Is Nothing) Then
            DictISHXOOC_DocInfo = Nothing
            newID = getDBDictSubelement(DictISHXOOC, "ISHXOOC_DocInfo")
            If newID.IsValid Then DictISHXOOC_DocInfo = TrAct.GetObject(newID, OpenMode)
            If IsNothing(DictISHXOOC_DocInfo) Then
                DictISHXOOC_DocInfo = New DBDictionary
                DictISHXOOC.SetAt("ISHXOOC_DocInfo", DictISHXOOC_DocInfo)
                TrAct.AddNewlyCreatedDBObject(DictISHXOOC_DocInfo, True)
            End If
            If IsNothing(DictISHXOOC_DocInfo) Then TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error to register OOC-Document in Documentent-Registry", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            RetDict = DictISHXOOC_DocInfo
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error to register OOC-Application in Documentent-Registry", Err, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        getDocInfoDictionary = RetDict
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Looks a theme up by collection key and loads the list first when needed. Configured themes
    ''' are keyed ID|||DispRepID, so a plain ID finds only themes stored in the drawing. Returns
    ''' Nothing and logs a message when the key is missing or the list is empty.
    ''' </summary>
    Public Function getThemeInfo(ThemeID As String) As LstItemTheme
        Dim RetVal As LstItemTheme = Nothing
        If Not pIsInitialized_Themes Then getLstItemsTheme_FromDwg()
        If pIsInitialized_Themes AndAlso pLstItemsThemesColl.Contains(ThemeID) Then
            RetVal = TryCast(pLstItemsThemesColl(ThemeID), LstItemTheme)
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting DispRepcoll", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns Nothing and logs a message when the ID is missing or the list is empty; keys are the
    ''' ID strings built in getLstItemsDispRep_FromDwg.
    ''' </summary>
    Public Function getDispRepInfo(DispRepID As String) As LstItemDispRep
        Dim RetVal As LstItemDispRep = Nothing
        If Not pIsInitialized_DispReps Then getLstItemsDispRep_FromDwg()
        If pIsInitialized_DispReps AndAlso pLstItemsDispRepColl.Contains(DispRepID) Then
            RetVal = TryCast(pLstItemsDispRepColl(DispRepID), LstItemDispRep)
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting DispRepcoll", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Drops the cached lists, so the next read takes them from the drawing again. The grids edit
    ''' the cached items in place; Abbruch discards those edits this way.
    ''' </summary>
    Friend Sub Lists_Reload()
        ' Only these two flags are reset; the cached collections are replaced on the next read,
        ' and pIsInitialized_MainTree is left as it is.
        pIsInitialized_DispReps = False
        pIsInitialized_Themes = False
    End Sub

    ''' <summary>
    ''' Passes both lists and pMainTreeNodes to the main UI tree, with True as the last argument
    ''' while pIsInitialized_MainTree is False, then rebuilds the neighbour cache from the same
    ''' nodes and display representations. The second list read comes from the cache unless the list
    ''' is empty.
    ''' </summary>
    Public Sub UpdateOOCObjectTree()
        With OOC_UiMain.OOCMainUI
            .TREE_OOCObjectStructure_Update(getLstItemsTheme_FromDwg(), getLstItemsDispRep_FromDwg(), pMainTreeNodes, Not (pIsInitialized_MainTree))
            cNeighbourDependingDrawFunction.getCacheData(pMainTreeNodes, getLstItemsDispRep_FromDwg())
        End With
        pIsInitialized_MainTree = True
    End Sub

    ''' <summary>
    ''' Handles property grid edits: validates the edited value, and on success writes all
    ''' properties to the drawing and forwards the value to the kernel. An invalid value shows a
    ''' message and relies on getProperties_FromDwg to take the stored value back, which that method
    ''' only does while pIsInitialized_DwgProp is False.
    ''' </summary>
    Public Sub DrawingInfo_PropertyValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs)
        Try
            Select Case e.ChangedItem.PropertyDescriptor.Name
                Case "DocTolerance"
                    If CDbl(Me("DocTolerance")) > 0 Then
                        setDocInfosProperties_ToDwg()
                        pKernelConnDoc.Kernel_setGeomTolerance(CDbl(Me("DocTolerance")))
                    Else
                        MsgBox("Wert muss > 0.0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
                        getProperties_FromDwg()
                    End If
                Case "DocSegment_MinCircleSegments"
                    If CInt(Me("DocSegment_MinCircleSegments")) >= 4 Then
                        setDocInfosProperties_ToDwg()
                        pKernelConnDoc.Kernel_setGeomTol_MinCircleSegments(CInt(Me("DocSegment_MinCircleSegments")))
                    Else
                        MsgBox("Wert muss >= 4 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
                        getProperties_FromDwg()
                    End If
                Case "DocSegment_MaxBulgeDist"
                    If CDbl(Me("DocSegment_MaxBulgeDist")) > 0 Then
                        setDocInfosProperties_ToDwg()
                        pKernelConnDoc.Kernel_setGeomTol_MaxBulgeDist(CDbl(Me("DocSegment_MaxBulgeDist")))
                    Else
                        MsgBox("Wert muss > 0.0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
                        getProperties_FromDwg()
                    End If
                Case "DocSegmentedAngleSpeed"
                    If CDbl(Me("DocSegmentedAngleSpeed")) > 0 AndAlso CDbl(Me("DocSegmentedAngleSpeed")) <= 1 Then
                        setDocInfosProperties_ToDwg()
                        pKernelConnDoc.Kernel_setSegmentPolyAngleSpeed(CDbl(Me("DocSegmentedAngleSpeed")))
                    Else
                        MsgBox("Wert muss > 0.0 und <= 1.0 sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
                        getProperties_FromDwg()
                    End If
                Case "DocVersionMjr", "DocVersionMnr"
                    ' Versions are stored as 16-bit integers, so values outside -32768 to 32767
                    ' are refused; for example 40000 shows the message and is reloaded.
                    If CLng(Me(e.ChangedItem.PropertyDescriptor.Name)) >= Short.MinValue AndAlso CLng(Me(e.ChangedItem.PropertyDescriptor.Name)) <= Short.MaxValue Then
                        setDocInfosProperties_ToDwg()
                    Else
                        MsgBox("Wert muss >= " & Short.MinValue & " und <= " & Short.MaxValue & " sein", MsgBoxStyle.OkOnly, "OOC - Hinweis")
                        getProperties_FromDwg()
                    End If
                Case "OOCKernelActive"
                    ' OOCKernelActive is only forwarded to the kernel and is not part of the
                    ' stored record.
                    pKernelConnDoc.Kernel_setKernelActive(CBool(Me("OOCKernelActive")))
                Case Else
                    ' Every other property is saved without validation.
                    setDocInfosProperties_ToDwg()
            End Select
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Zeichnungseigenschaften setzen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps, in shared collections, the IDs of draw functions that depend on neighbours and belong
    ''' to an active display representation, plus the IDs of the objects that own them. The state is
    ''' shared by all OOCDrawingInfo instances.
    ''' </summary>
    Public Class cNeighbourDependingDrawFunction
        Private Shared pDrawFuncColl As Microsoft.VisualBasic.Collection
        Private Shared pOOCObjIDColl As Microsoft.VisualBasic.Collection

        Public Shared Sub myInitShared()
            pDrawFuncColl = New Microsoft.VisualBasic.Collection
            pOOCObjIDColl = New Microsoft.VisualBasic.Collection
        End Sub
        Public Shared Sub myFinalizeShared()
            pDrawFuncColl = Nothing
            pOOCObjIDColl = Nothing
        End Sub
        Public Shared Function getCacheData(ByRef TreeNodeArr() As TreeNode, ByRef DispReps As Microsoft.VisualBasic.Collection) As Boolean
            Dim RetVal As Boolean = True

            ' The cache is discarded and rebuilt on each call, so it reflects only the current
            ' Active values.
            myFinalizeShared()
            myInitShared()

            For Each OOCObject As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In OOC_UiMain.OOCConfigData.OOCObjectColl
                If Not OOCObject.OOCDrawFuncColl(False) Is Nothing AndAlso OOCObject.OOCDrawFuncColl(False).Count > 0 Then
                    For Each OOCDrawFunc As OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                        If OOCDrawFunc.isNeighbourDepending Then
                            If Not OOCDrawFunc.OOCDispRep Is Nothing Then
                                ' Only representations present in DispReps with Active equal to 1
                                ' count; a representation missing from DispReps is skipped without
                                ' a message. Keys are ID strings, for example draw function 12
                                ' under "12".
                                If DispReps.Contains(OOCDrawFunc.OOCDispRep.ID.ToString) AndAlso CType(DispReps.Item(OOCDrawFunc.OOCDispRep.ID.ToString), LstItemDispRep).Active = 1 Then
                                    If Not pDrawFuncColl.Contains(OOCDrawFunc.ID.ToString) Then pDrawFuncColl.Add(OOCDrawFunc.ID, OOCDrawFunc.ID.ToString)
                                    If Not pOOCObjIDColl.Contains(OOCObject.ID.ToString) Then pOOCObjIDColl.Add(OOCObject.ID, OOCObject.ID.ToString)
                                End If
                            Else
                                ' A neighbour-depending draw function without a display
                                ' representation is reported and left out of the cache.
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading OOC-configuration DrawFunc: " & OOCDrawFunc.ID & " " & OOCDrawFunc.Description, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)

                            End If
                        End If
                    Next
                End If
            Next

            Return RetVal
        End Function

        ''' <summary>
        ''' The overload is chosen by argument type: a Long asks about an object ID, an Integer
        ''' about a draw function ID, so an Integer variable or literal reaches the draw function
        ''' check. Both need the collections created by myInitShared or getCacheData.
        ''' </summary>
        Public Shared Function hasToBeUpdated(OOCObjID As Long) As Boolean
            Return pOOCObjIDColl.Contains(OOCObjID.ToString)
        End Function
        Public Shared Function hasToBeUpdated(DrawFuncID As Integer) As Boolean
            Return pDrawFuncColl.Contains(DrawFuncID.ToString)
        End Function
    End Class

End Class
End Namespace

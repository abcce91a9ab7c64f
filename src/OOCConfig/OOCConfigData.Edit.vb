Imports TORTERIO.TORTERIOTools

Namespace OOCConfig
    Partial Public Class OOCConfigData

        ''' <summary>
        ''' Highest ID given out per table since reading, so new items of one session never share
        ''' an ID before they are saved.
        ''' </summary>
        Private pIssuedIDs As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' The next free ID of Table (one of the configuration tables, never user input).
        ''' </summary>
        Private Function newID(Table As String) As Integer
            ' IFNULL turns an empty table into 0, so the first ID handed out for an empty table is
            ' 1.
            Dim tDBMax As Integer = CInt(pDBConn_Config.ExecuteScalar("SELECT IFNULL(MAX(ID), 0) FROM " & Table))
            Dim tIssued As Integer = 0
            ' TryGetValue leaves tIssued at 0 when nothing has been issued for this table yet in
            ' the session.
            pIssuedIDs.TryGetValue(Table, tIssued)
            ' Unsaved new items are not in the database yet, so the higher of the stored maximum
            ' and the last issued ID wins. For example, a stored MAX of 12 with 14 already issued
            ' gives 15. After saving up to 20, a stored MAX of 20 with 15 issued gives 21.
            Dim tID As Integer = Math.Max(tDBMax, tIssued) + 1
            ' Recording the ID here lets the next call continue above it even though the item has
            ' no row yet.
            pIssuedIDs(Table) = tID
            Return tID
        End Function

#Region "Adding and removing (configuration editor)"
        ''' <summary>
        ''' A new area theme, drawn by every display representation.
        ''' </summary>
        Friend Function addTheme() As OOCTheme
            Dim tTheme As New OOCTheme(Me, newID("OOCTheme"), "Neues Thema", "", OOCThemeType.Area, -1, "OOC_NEU")
            ' The theme is placed after the existing ones, so with 4 themes it gets sort order 5.
            tTheme.pSortOrder = pOOCThemeColl.Count + 1
            ' Only items with pChanged set are written by saveChanges, so without this flag the
            ' new theme would never reach the database.
            tTheme.pChanged = True
            ' The key is the ID as a string, the same key removeItem uses to take it out again.
            pOOCThemeColl.Add(tTheme, tTheme.ID.ToString)
            ' Each display representation gets the theme ID and is flagged, so saveChanges
            ' rewrites its OOCDispRepTheme rows.
            For Each tDispRep As OOCDispRep In pOOCDispRepColl
                tDispRep.pThemeIDs.Add(tTheme.ID)
                tDispRep.pChanged = True
            Next
            Return tTheme
        End Function

        ''' <summary>
        ''' A new object of Theme holding the theme's global attributes.
        ''' </summary>
        Friend Function addObject(Theme As OOCTheme) As OOCObject
            Dim tObj As New OOCObject(Me, newID("OOCObject"), Theme.ID, "Neues Objekt", "", False, False)
            ' Sort order is counted within the theme only, because getObjectsOfTheme filters by
            ' Theme.ID.
            tObj.pSortOrder = getObjectsOfTheme(Theme.ID).Count + 1
            tObj.pChanged = True
            ' The attributes are read before the object joins pOOCObjectColl.
            readObjectAttributes(tObj)
            pOOCObjectColl.Add(tObj, tObj.ID.ToString)
            Return tObj
        End Function

        ''' <summary>
        ''' A new text attribute of OOCObject (own, not global).
        ''' </summary>
        Friend Function addAttribute(OOCObject As OOCObject) As OOCObjectAttribute
            ' The ID is drawn first because the default name is built from it. ID 37 gives
            ' "Attribut37", distinct from other new names because IDs do not repeat within a
            ' session.
            Dim tID As Integer = newID("OOCObjectAttribute")
            Dim tName As String = "Attribut" & tID.ToString
            ' The value type is kept as the .NET type name; saveAttribute turns it into a metadata
            ' ID through getValTypeVID.
            Dim tAtt As New OOCObjectAttribute(tID, tName, "", GetType(String).FullName, "", "", False)
            tAtt.ThemeVID = OOCObject.ThemeVID
            ' A set ObjectVID makes this an object-level attribute. saveAttribute writes it unless
            ' IsGlobal is set.
            tAtt.ObjectVID = OOCObject.ID
            tAtt.SortOrder = OOCObject.OOCAttributeColl.Count + 1
            tAtt.pChanged = True
            ' The key is the prefix plus the current name. removeItem and rekeyAttributes build
            ' the same key, so after a rename, lookups by name match only once rekeyAttributes has
            ' run.
            OOCObject.OOCAttributeColl.Add(tAtt, "TORTERIOKey_" & tName)
            Return tAtt
        End Function

        ''' <summary>
        ''' A new PLine draw function of OOCObject in the first display representation.
        ''' </summary>
        Friend Function addDrawFunc(OOCObject As OOCObject) As OOCObjectDrawFunc
            Dim tDispRepID As Integer = -1
            ' Only the first display representation's ID is taken. With none, tDispRepID stays -1.
            For Each tDispRep As OOCDispRep In pOOCDispRepColl
                tDispRepID = tDispRep.ID
                Exit For
            Next
            Dim tDef As OOCDefDrawFunc = getDefDrawFuncByName("PLine")
            ' Without a "PLine" definition the first definition is used (Collection indices start
            ' at 1). With no definitions tDef stays Nothing, and saveDrawFunc then writes NULL for
            ' DefDrawFuncVID.
            If tDef Is Nothing AndAlso pDefDrawFuncColl.Count > 0 Then tDef = CType(pDefDrawFuncColl(1), OOCDefDrawFunc)
            Dim tDrawFunc As New OOCObjectDrawFunc(Me, newID("OOCObjectDrawFunc"), OOCObject, tDispRepID, tDef, "", False, "", False)
            ' The draw function is sorted after the object's existing draw functions.
            tDrawFunc.pSortOrder = OOCObject.OOCDrawFuncColl.Count + 1
            tDrawFunc.pChanged = True
            OOCObject.OOCDrawFuncColl.Add(tDrawFunc, tDrawFunc.ID.ToString)
            Return tDrawFunc
        End Function

        ''' <summary>
        ''' Takes the item (OOCTheme with its objects, OOCObject, OOCObjectAttribute of Owner,
        ''' OOCObjectDrawFunc) out of the configuration; Deleted collects what SaveAll has to
        ''' delete in the database.
        ''' </summary>
        Friend Function removeItem(Item As Object, Owner As OOCObject, Deleted As List(Of Object)) As Boolean
            If TypeOf Item Is OOCTheme Then
                Dim tTheme As OOCTheme = CType(Item, OOCTheme)
                ' The theme's objects go through removeItem first, so Deleted lists them before
                ' the theme. deleteFromDB then removes their rows before the theme row.
                For Each tObj As OOCObject In getObjectsOfTheme(tTheme.ID)
                    removeItem(tObj, Nothing, Deleted)
                Next
                pOOCThemeColl.Remove(tTheme.ID.ToString)
                For Each tDispRep As OOCDispRep In pOOCDispRepColl
                    ' RemoveAll returns the count, so a representation is flagged for rewriting
                    ' only if it really listed the theme.
                    If tDispRep.pThemeIDs.RemoveAll(Function(i) i = tTheme.ID) > 0 Then tDispRep.pChanged = True
                Next
                Deleted.Add(tTheme)
                Return True
            ElseIf TypeOf Item Is OOCObject Then
                Dim tObj As OOCObject = CType(Item, OOCObject)
                ' Checking Contains first makes removing an already removed object harmless here.
                If pOOCObjectColl.Contains(tObj.ID.ToString) Then pOOCObjectColl.Remove(tObj.ID.ToString)
                ' Sub-object lists lose the removed object.
                For Each tOther As OOCObject In pOOCObjectColl
                    If tOther.OOCSubObjects IsNot Nothing Then
                        ' Walking from Count down to 1 keeps the indices still to be checked valid
                        ' while entries are removed.
                        For i As Integer = tOther.OOCSubObjects.Count To 1 Step -1
                            If CType(tOther.OOCSubObjects(i), OOCObject).ID = tObj.ID Then tOther.OOCSubObjects.Remove(i)
                        Next
                    End If
                Next
                For Each tTheme As OOCTheme In pOOCThemeColl
                    ' Only the in-memory pointer is cleared here. The database side is the UPDATE
                    ' in deleteFromDB. -1 is written as NULL through dbNullIfNegative whenever the
                    ' theme is saved.
                    If tTheme.DefaultObjectVID = tObj.ID Then tTheme.DefaultObjectVID = -1
                Next
                Deleted.Add(tObj)
                Return True
            ElseIf TypeOf Item Is OOCObjectAttribute AndAlso Owner IsNot Nothing Then
                Dim tAtt As OOCObjectAttribute = CType(Item, OOCObjectAttribute)
                ' The key comes from the attribute's current name, so it matches the collection
                ' only if the collection was rekeyed after any rename.
                Dim tKey As String = "TORTERIOKey_" & tAtt("Name").ToString
                If Owner.OOCAttributeColl.Contains(tKey) Then Owner.OOCAttributeColl.Remove(tKey)
                Deleted.Add(tAtt)
                Return True
            ElseIf TypeOf Item Is OOCObjectDrawFunc Then
                Dim tDrawFunc As OOCObjectDrawFunc = CType(Item, OOCObjectDrawFunc)
                If tDrawFunc.OOCObject.OOCDrawFuncColl.Contains(tDrawFunc.ID.ToString) Then tDrawFunc.OOCObject.OOCDrawFuncColl.Remove(tDrawFunc.ID.ToString)
                Deleted.Add(tDrawFunc)
                Return True
            End If
            ' Any other type, or an attribute without Owner, leaves the collections and Deleted
            ' untouched and returns False.
            Return False
        End Function

        ''' <summary>
        ''' Keys the object's attribute definitions by their (possibly renamed) names again.
        ''' </summary>
        Friend Sub rekeyAttributes(OOCObject As OOCObject)
            ' A fresh collection is built rather than rekeying in place. A duplicate name throws
            ' before pAttributeColl is replaced, so the old keys stay in force after a failure.
            Dim tColl As New Collection
            For Each tAtt As OOCObjectAttribute In OOCObject.OOCAttributeColl
                Dim tKey As String = "TORTERIOKey_" & tAtt("Name").ToString
                If tColl.Contains(tKey) Then Throw New ArgumentException("Attribut '" & tAtt("Name").ToString & "' doppelt")
                tColl.Add(tAtt, tKey)
            Next
            OOCObject.pAttributeColl = tColl
        End Sub
#End Region

#Region "Saving"
        ''' <summary>
        ''' Negative values serve as "none" markers, such as DefaultObjectVID -1 after removeItem or
        ''' an unknown value type. They become NULL, while 0 and positive values pass through
        ''' unchanged.
        ''' </summary>
        Private Shared Function dbNullIfNegative(Value As Integer) As Object
            If Value < 0 Then Return DBNull.Value
            Return Value
        End Function

        ''' <summary>
        ''' Writes the deletions in Deleted and every changed item to the configuration
        ''' database. Returns False (and reports) on the first failing statement.
        ''' </summary>
        Friend Function saveChanges(Deleted As List(Of Object)) As Boolean
            Try
                ' Deletions run before any inserts, and Deleted is cleared only once all of them
                ' have run. After an exception the list keeps every item, and repeating a DELETE
                ' for rows already gone affects no rows.
                For Each tItem As Object In Deleted
                    deleteFromDB(tItem)
                Next
                Deleted.Clear()

                ' Each item's flag is cleared right after its own statement. If a later statement
                ' fails, only the items not yet written stay flagged for the next attempt.
                For Each tTheme As OOCTheme In pOOCThemeColl
                    If tTheme.pChanged Then
                        pDBConn_Config.Execute("INSERT OR REPLACE INTO OOCTheme (ID, Name, Description, DefThemeTypeVID, DefaultObjectVID, OOCLayerName, SortOrder) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                               tTheme.ID, tTheme.Name, tTheme.Description, tTheme.DefThemeTypeVID, dbNullIfNegative(tTheme.DefaultObjectVID), tTheme.OOCLayerName, tTheme.pSortOrder)
                        tTheme.pChanged = False
                    End If
                Next

                For Each tDispRep As OOCDispRep In pOOCDispRepColl
                    If tDispRep.pChanged Then
                        pDBConn_Config.Execute("INSERT OR REPLACE INTO OOCDispRep (ID, Name, Description, DispScaleVID, IsForExchange, SortOrder) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                               tDispRep.ID, tDispRep.Name, tDispRep.Description, tDispRep.DispScaleVID, If(tDispRep.IsForExchange, 1, 0), tDispRep.pSortOrder)
                        ' The link rows of a changed representation are replaced wholesale: all
                        ' are deleted, then pThemeIDs is inserted again in list order.
                        pDBConn_Config.Execute("DELETE FROM OOCDispRepTheme WHERE DispRepVID = @p0", tDispRep.ID)
                        For Each tThemeID As Integer In tDispRep.pThemeIDs
                            pDBConn_Config.Execute("INSERT INTO OOCDispRepTheme (DispRepVID, ThemeVID) VALUES (@p0, @p1)", tDispRep.ID, tThemeID)
                        Next
                        tDispRep.pChanged = False
                    End If
                Next

                For Each tObj As OOCObject In pOOCObjectColl
                    If tObj.pChanged Then
                        pDBConn_Config.Execute("INSERT OR REPLACE INTO OOCObject (ID, ThemeVID, Name, Description, HoldsSubObjectsSameTheme, HoldsSubObjectsOtherThemes, SortOrder) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                                               tObj.ID, tObj.ThemeVID, tObj.Name, tObj.Description, If(tObj.HoldsSubObjectsSameTheme, 1, 0), If(tObj.HoldsSubObjectsOtherThemes, 1, 0), tObj.pSortOrder)
                        tObj.pChanged = False
                    End If
                    ' Attributes and draw functions are visited for every object, changed or not,
                    ' because they carry their own change flags.
                    For Each tAtt As OOCObjectAttribute In tObj.OOCAttributeColl
                        If tAtt.pChanged Then saveAttribute(tAtt)
                    Next
                    For Each tDrawFunc As OOCObjectDrawFunc In tObj.OOCDrawFuncColl
                        ' There is no check here because saveDrawFunc tests both the draw
                        ' function's flag and its properties' flag itself.
                        saveDrawFunc(tDrawFunc)
                    Next
                Next
                Return True
            Catch ex As Exception
                ' No transaction is opened here, so statements that ran before the failure remain
                ' in the database; the caller only sees False.
                TORTERIOMessaging.MessageAdd2("Fehler beim Sichern der OOC-Konfiguration: " & ex.Message, ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                Return False
            End Try
        End Function

        Private Sub saveAttribute(Att As OOCObjectAttribute)
            ' A negative result means the type name is unknown to the metadata. The row is still
            ' written, with NULL as ValTypeVID.
            Dim tValTypeVID As Integer = getValTypeVID(Att("ValType").ToString)
            If tValTypeVID < 0 Then
                TORTERIOMessaging.MessageAdd2("Attribut '" & Att("Name").ToString & "': Datentyp '" & Att("ValType").ToString & "' in der Metadatenbank unbekannt, gespeichert als Text", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
            End If
            ' Global attributes get NULL as ObjectVID. That is the condition deleteFromDB uses to
            ' find a theme's global attributes.
            pDBConn_Config.Execute("INSERT OR REPLACE INTO OOCObjectAttribute (ID, ThemeVID, ObjectVID, Name, Description, ValTypeVID, ValDefault, ValList, IsConstant, SortOrder) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                                   CInt(Att("ID")), Att.ThemeVID, If(Att.IsGlobal, DBNull.Value, CObj(Att.ObjectVID)), Att("Name").ToString, Att("Description").ToString,
                                   dbNullIfNegative(tValTypeVID), Att("ValDefault").ToString, Att("ValList").ToString, If(CBool(Att("IsConstant")), 1, 0), Att.SortOrder)
            Att.acceptValue()
            Att.pChanged = False
        End Sub

        Private Sub saveDrawFunc(DrawFunc As OOCObjectDrawFunc)
            If DrawFunc.pChanged Then
                ' Without a definition, DefDrawFuncVID is written as NULL.
                Dim tDefID As Object = DBNull.Value
                If DrawFunc.OOCDefDrawFunc IsNot Nothing Then tDefID = CInt(DrawFunc.OOCDefDrawFunc("ID"))
                pDBConn_Config.Execute("INSERT OR REPLACE INTO OOCObjectDrawFunc (ID, ObjectVID, DispRepVID, DefDrawFuncVID, Description, IsNeighbourDepending, GridTxt, IsErased, SortOrder) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                                       DrawFunc.ID, DrawFunc.OOCObject.ID, DrawFunc.DispReprVID, tDefID, DrawFunc.Description, If(DrawFunc.isNeighbourDepending, 1, 0),
                                       DrawFunc.GridTxt, If(DrawFunc.IsErased, 1, 0), DrawFunc.pSortOrder)
                DrawFunc.pChanged = False
            End If
            ' The properties are saved independently of the draw function's own flag. Their rows
            ' are replaced as a whole set from StoredValues.
            If DrawFunc.OOCDrawFuncPropsA.pChanged Then
                pDBConn_Config.Execute("DELETE FROM OOCObjectDrawFuncProp WHERE DrawFuncVID = @p0", DrawFunc.ID)
                For Each tEntry As KeyValuePair(Of String, String) In DrawFunc.OOCDrawFuncPropsA.StoredValues
                    pDBConn_Config.Execute("INSERT INTO OOCObjectDrawFuncProp (DrawFuncVID, PropName, PropValue) VALUES (@p0, @p1, @p2)", DrawFunc.ID, tEntry.Key, tEntry.Value)
                Next
                DrawFunc.OOCDrawFuncPropsA.pChanged = False
            End If
        End Sub

        Private Sub deleteFromDB(Item As Object)
            If TypeOf Item Is OOCTheme Then
                Dim tID As Integer = CType(Item, OOCTheme).ID
                ' Only global attributes and display links are removed here. Object-level rows
                ' were deleted through the object entries that removeItem placed before the theme
                ' in Deleted.
                pDBConn_Config.Execute("DELETE FROM OOCObjectAttribute WHERE ObjectVID IS NULL AND ThemeVID = @p0", tID)
                pDBConn_Config.Execute("DELETE FROM OOCDispRepTheme WHERE ThemeVID = @p0", tID)
                pDBConn_Config.Execute("DELETE FROM OOCTheme WHERE ID = @p0", tID)
            ElseIf TypeOf Item Is OOCObject Then
                Dim tID As Integer = CType(Item, OOCObject).ID
                ' The properties go first because the subquery finds them through
                ' OOCObjectDrawFunc rows that are deleted next.
                pDBConn_Config.Execute("DELETE FROM OOCObjectDrawFuncProp WHERE DrawFuncVID IN (SELECT ID FROM OOCObjectDrawFunc WHERE ObjectVID = @p0)", tID)
                pDBConn_Config.Execute("DELETE FROM OOCObjectDrawFunc WHERE ObjectVID = @p0", tID)
                pDBConn_Config.Execute("DELETE FROM OOCObjectAttribute WHERE ObjectVID = @p0", tID)
                ' Sub-object links are removed in both directions, as parent and as child.
                pDBConn_Config.Execute("DELETE FROM OOCSubObject WHERE ObjectVID = @p0 OR SubObjectVID = @p0", tID)
                ' This mirrors in the database the in-memory reset of DefaultObjectVID done by
                ' removeItem.
                pDBConn_Config.Execute("UPDATE OOCTheme SET DefaultObjectVID = NULL WHERE DefaultObjectVID = @p0", tID)
                pDBConn_Config.Execute("DELETE FROM OOCObject WHERE ID = @p0", tID)
            ElseIf TypeOf Item Is OOCObjectAttribute Then
                pDBConn_Config.Execute("DELETE FROM OOCObjectAttribute WHERE ID = @p0", CInt(CType(Item, OOCObjectAttribute)("ID")))
            ElseIf TypeOf Item Is OOCObjectDrawFunc Then
                Dim tID As Integer = CType(Item, OOCObjectDrawFunc).ID
                ' The properties are deleted before their draw function row, in the same order as
                ' for whole objects.
                pDBConn_Config.Execute("DELETE FROM OOCObjectDrawFuncProp WHERE DrawFuncVID = @p0", tID)
                pDBConn_Config.Execute("DELETE FROM OOCObjectDrawFunc WHERE ID = @p0", tID)
            End If
        End Sub
#End Region

    End Class
End Namespace

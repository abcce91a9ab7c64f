' Removes display-representation entities tied to OOC geometry, highlights or selects OOC GIS
' geometry by theme, type, polygon area or attribute filter, and starts a dissolve per theme. The
' two removal routines read the registered-application XData of each candidate entity. For
' entities marked as derived from base elements, they also read the 'ISHXOOC_ParentHandles'
' Xrecord in the extension dictionary, and they erase inside the caller's transaction. Both switch
' the shared AcadEventsActive flag off while erasing and write the saved value back afterwards.
' Highlight and grip gather candidates by the 'ISHXOOC_GIS*' XData application name and resolve
' them through OOCGeomInfo.getOOCGeomInfo in a transaction they open and close themselves; grip
' hands its result to pNEW_SelectionChanged only after that transaction is closed. Dissolve builds
' exclude lists of OOCObjectID attribute collections and passes them to Kernel_DissolvePolys once
' per theme.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.OpenMode
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Interop.Common
Imports System.Data.OleDb
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn


Imports VB = Microsoft.VisualBasic

Namespace OOCAcad
Partial Public Class OOCKernelConnDoc

    ''' <summary>
    ''' löschen der Darstellungsobjekte zu übergebenen OOC-Objekt-Elementen
    ''' </summary>
    ''' <param name="TrAct">Transaction</param>
    ''' <param name="GisObjExternalID">hex ObjectID</param>
    ''' <param name="DispRepObjectIDColl">Darstellungsobjekte</param>
    ''' <remarks></remarks>
    Private Sub OOCDispRepObjectsRemoveSingle2(ByRef TrAct As Transaction, _
                                               ByVal GisObjExternalID As Long, _
                                               ByRef DispRepObjectIDColl As ObjectIdCollection)

        ' With On Error Resume Next any failing statement is skipped and execution goes on with
        ' the next one, so a missing XData buffer or a read past the end of the value array does
        ' not end the loop; the handler is switched off again only at the end of the method.
        On Error Resume Next
        Dim TvArr() As TypedValue
        Dim GisObjOID As ObjectId
        Dim GisObjDB As DBObject
        Dim ExtIDStr As String
        Dim Found As Boolean
        Dim XrdBuf As ResultBuffer
        Dim XRecBuffer As ResultBuffer

        Dim XDsc As DBDictionary = Nothing
        Dim oidXRecParentHandles As ObjectId
        Dim XRecParentsHandles As Xrecord
        Dim TvParentArr() As TypedValue
        Dim ParentIDsString As String
        Dim i As Integer
        Dim EventsActiveState As Boolean
        Dim ExtensionDic As ObjectId


        ' A Nothing or empty collection leaves everything untouched, including the
        ' AcadEventsActive flag.
        If DispRepObjectIDColl IsNot Nothing AndAlso DispRepObjectIDColl.Count > 0 Then

            'Event 'obj_modified' - Variable '.AcadEventsActive' steuert Codeausführung
            EventsActiveState = Me.AcadEventsActive
            ' Events stay off for the whole loop so the erasures below do not run the
            ' object-modified handling; the previous value, not simply True, is written back
            ' afterwards.
            Me.AcadEventsActive = False

            ' The external ID is compared as text: Hex$ gives uppercase digits without leading
            ' zeros and the sign is dropped first, so -255 and 255 both become 'FF', and the
            ' stored XData value must be in exactly that form to match.
            ExtIDStr = Hex$(Math.Abs(GisObjExternalID))

            For Each GisObjOID In DispRepObjectIDColl
                If GisObjOID.IsValid And Not GisObjOID.IsErased Then
                    'Startobjekt (aus ID)
                    GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForRead)
                    If GisObjDB IsNot Nothing Then
                        ' Found is reset per entity and only records that the entity carries the
                        ' 'ISHXOOC_DispRepBaseHandles' application, which sends it to the
                        ' parent-handle check after the scan.
                        Found = False

                        ' XData comes back as one buffer holding the entries of all registered
                        ' applications in order, flattened here to a TypedValue array.
                        XrdBuf = GisObjDB.XData
                        TvArr = XrdBuf.AsArray()
                        If TvArr IsNot Nothing AndAlso TvArr.GetLength(0) > 0 Then
                            For i = 0 To TvArr.GetLength(0) - 1
                                ' TypeCode 1001 marks a registered application name in XData; the
                                ' value right after it (index i + 1) is read as that application's
                                ' external ID string.
                                If TvArr(i).TypeCode = 1001 Then
                                    ' The plain and the annotation display marker both erase the
                                    ' entity when their ID matches, and Exit For ends the scan so
                                    ' later entries of the same entity are not looked at.
                                    If CStr(TvArr(i).Value).ToString = "ISHXOOC_DispRep" Then
                                        If CStr(TvArr(i + 1).Value).ToString = ExtIDStr Then
                                            '-> gefunden
                                            GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForWrite)
                                            If GisObjDB IsNot Nothing Then
                                                GisObjDB.Erase()
                                            End If
                                            Exit For
                                        End If
                                    ElseIf CStr(TvArr(i).Value).ToString = "ISHXOOC_DispRepAnno" Then
                                        If CStr(TvArr(i + 1).Value).ToString = ExtIDStr Then
                                            '-> gefunden
                                            GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForWrite)
                                            If GisObjDB IsNot Nothing Then
                                                GisObjDB.Erase()
                                            End If
                                            Exit For
                                        End If

                                    ElseIf CStr(TvArr(i).Value).ToString = "ISHXOOC_DispRepBaseHandles" Then
                                        ' No erase here; the scan goes on and the decision moves
                                        ' to the Xrecord lookup after the loop.
                                        Found = True
                                    End If
                                End If
                            Next
                        End If


                        'Parent Handles als Xrec zurücksichern, da Xdata bei Erase nach Transaktion gelöscht wird
                        If Found Then
                            ' An entity already erased by an XData match above is not checked a
                            ' second time.
                            If GisObjDB.IsErased = False Then
                                ParentIDsString = ""

                                'Zugriff auf ExtensionDictionary, Eintrag 'ISHXOOC_ParentHandles' holen und XRecord auslesen
                                ExtensionDic = GisObjDB.ExtensionDictionary
                                ' An entity without an extension dictionary has a null ObjectId
                                ' here, fails IsValid and is kept.
                                If ExtensionDic.IsValid Then

                                    ' The third argument True lets GetObject open the dictionary
                                    ' even if it is marked erased; the same applies to the Xrecord
                                    ' below.
                                    XDsc = TrAct.GetObject(ExtensionDic, OpenMode.ForRead, True)
                                    If XDsc IsNot Nothing Then
                                        oidXRecParentHandles = XDsc.GetAt("ISHXOOC_ParentHandles")
                                        If oidXRecParentHandles.IsValid Then
                                            XRecParentsHandles = TrAct.GetObject(oidXRecParentHandles, OpenMode.ForRead, True)
                                            If XRecParentsHandles IsNot Nothing Then
                                                XRecBuffer = XRecParentsHandles.Data
                                                TvParentArr = XRecBuffer.AsArray
                                                ParentIDsString = ""
                                                If TvParentArr.GetUpperBound(0) >= 0 Then
                                                    ' Each Xrecord value is compared as text against the
                                                    ' hex ID built above, so stored parent handles must
                                                    ' use the same uppercase hex without leading zeros;
                                                    ' the first match erases the entity and ends the
                                                    ' loop.
                                                    For i = 0 To TvParentArr.GetUpperBound(0)
                                                        'vergleichen
                                                        If CStr(TvParentArr(i).Value).ToString = ExtIDStr Then
                                                            '-> gefunden und löschen
                                                            GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForWrite)
                                                            If GisObjDB IsNot Nothing Then
                                                                GisObjDB.Erase()
                                                            End If
                                                            Exit For
                                                        End If

                                                    Next
                                                End If
                                                XRecParentsHandles.Dispose()
                                            End If
                                        End If
                                        XDsc.Dispose()
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            'Event 'obj_modified' - Wert zurückschreiben
            Me.AcadEventsActive = EventsActiveState
        End If

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' löschen der zugehörigen Darestellungsobjekten, wenn Darstellungsobjekt weg (erased), Grundelemente bleiben übrig
    ''' </summary>
    ''' <param name="LookForDissolvedEnts">wenn gesetzt, dann werden auch herausdissolvte Darstellungselemente (Verschneidung) auf Fremdanbindung geprüft und gelöscht, wenn Bezugselement [gelöscht/dissolvt]</param>
    ''' <remarks></remarks>
    Private Sub OOCDispRepObjectsRemove(ByRef TrAct As Transaction, _
                                        ByRef ExternelIDsFullUpdate As Collection, _
                                        ByRef ExternelIDsNeighbourUpdate As Collection, _
                                        ByRef DispRepSelSet As SelectionSet, _
                                        ByRef LookForDissolvedEnts As Boolean)
        'ExternelIDsFullUpdate = Denesting oder GEM-Grundelement, deren Darstellungselemente relevant sind
        'ExternelIDsNeighbourUpdate = Ver- oder Dissolve

        On Error Resume Next
        Dim TvArr() As TypedValue
        Dim GisObjOID As ObjectId
        Dim GisObjDB As DBObject
        Dim GisObjExtID As Long
        Dim ExtIDStr As String
        Dim Found As Boolean
        Dim XrdBuf As ResultBuffer
        Dim XRecBuffer As ResultBuffer
        ' ImpliedSelSet holds the pickfirst selection found on entry; it is replaced by an empty
        ' collection once that selection has been cleared, so the editor's selection is reset at
        ' most once per call.
        Dim ImpliedSelSet As ObjectIdCollection

        Dim XDsc As DBDictionary = Nothing
        Dim oidXRecParentHandles As ObjectId
        Dim XRecParentsHandles As Xrecord
        Dim TvParentArr() As TypedValue
        Dim ParentIDsString As String
        Dim i As Integer
        Dim EventsActiveState As Boolean
        Dim res As PromptSelectionResult
        Dim ExtensionDic As ObjectId


        'Prüfung, ob etwas angeklickt wurde
        If DispRepSelSet IsNot Nothing AndAlso DispRepSelSet.GetObjectIds.Length > 0 Then

            'Event 'obj_modified' - Variable '.AcadEventsActive' steuert Codeausführung
            EventsActiveState = Me.AcadEventsActive
            ' Same save-and-restore of AcadEventsActive as in OOCDispRepObjectsRemoveSingle2; a
            ' selection set without IDs skips the whole routine.
            Me.AcadEventsActive = False

            '3.: vorher prüfen, ob etwas selektiert ist, um dies anschließend (falls betroffen) wiederherstellen zu können
            ImpliedSelSet = New ObjectIdCollection()
            ' SelectImplied returns the current pickfirst selection without prompting; it is
            ' copied only when the status is OK and at least one ID is present.
            res = Me.AcadDocED.SelectImplied
            If res.Status = PromptStatus.OK Then
                If res.Value IsNot Nothing AndAlso res.Value.GetObjectIds.Length > 0 Then
                    'Neu, um nicht Reference und Dispose auf genMGD.SelectionSet zu benötigen
                    ImpliedSelSet = New ObjectIdCollection(res.Value.GetObjectIds)
                End If
            End If


            'Recheck by xdata 
            For Each GisObjOID In DispRepSelSet.GetObjectIds

                If GisObjOID.IsValid And Not GisObjOID.IsErased Then
                    'Startobjekt (aus ID)
                    GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForRead)
                    If GisObjDB IsNot Nothing Then

                        'Startobjekt (aus ID)
                        Found = False

                        XrdBuf = GisObjDB.XData
                        TvArr = XrdBuf.AsArray()

                        If TvArr IsNot Nothing AndAlso TvArr.GetLength(0) > 0 Then
                            For i = 0 To TvArr.GetLength(0) - 1
                                ' Only application-name entries are tested; an
                                ' 'ISHXOOC_DispRepAnno' name falls into a branch that does nothing
                                ' here, so annotation entities are not erased by this routine.
                                If TvArr(i).TypeCode = 1001 Then
                                    If CStr(TvArr(i).Value).ToString = "ISHXOOC_DispRep" Then
                                        ' The value after the application name is read as hex text
                                        ' and converted to a Long, e.g. '1A' becomes 26, and its
                                        ' decimal string '26' is the key looked up in both
                                        ' collections; Collection.Contains tests keys, not items.
                                        GisObjExtID = CLng("&h" & CStr(TvArr(i + 1).Value).ToString)

                                        ' Found is cleared again at each 'ISHXOOC_DispRep' entry,
                                        ' so an 'ISHXOOC_DispRepBaseHandles' marker only sets it
                                        ' for the parent check when it comes after this entry in
                                        ' the XData.
                                        Found = False
                                        ' An ID in the full-update collection always erases the
                                        ' entity; the neighbour-update collection is consulted
                                        ' only when the full one has no such key.
                                        If ExternelIDsFullUpdate.Contains(GisObjExtID.ToString) Then
                                            Found = True
                                        ElseIf ExternelIDsNeighbourUpdate.Contains(GisObjExtID.ToString) Then

                                            'hier Neu ab 14.01.2013 prüfen, ob Geometrie noch gleich --> bleiben sonst löschen

                                            If TvArr.GetUpperBound(0) >= i + 5 Then
                                                ' For a neighbour update the fifth value after the
                                                ' application name decides: 0 keeps the entity and
                                                ' any other value erases it. XData too short to hold
                                                ' that value also erases it; e.g. with the name at
                                                ' index 0, index 5 must exist.
                                                If CShort(TvArr(i + 5).Value) = 0 Then
                                                    'bleibt
                                                Else
                                                    'löschen
                                                    Found = True
                                                End If
                                            Else
                                                'Fehler in xdata
                                                Found = True
                                            End If
                                        End If

                                        ' A matching entity is erased here and the scan ends; an
                                        ' entity that does not match ends the scan at once unless
                                        ' LookForDissolvedEnts asks for the base-handle and parent
                                        ' check.
                                        If Found Then
                                            '-> gefunden und löschen

                                            'bevor löschen prüfen, ob implied selection neu gesetzt werden muss
                                            If ImpliedSelSet.Contains(GisObjOID) Then
                                                ' If the entity about to be erased is part of the
                                                ' pickfirst selection, that selection is cleared
                                                ' first by passing an empty array.
                                                Me.AcadDocED.SetImpliedSelection(New ObjectId() {})
                                                '***** Neu, Reference entfernen, da im Objekt dispose aufgerufen wird
                                                ImpliedSelSet.Dispose()
                                                ImpliedSelSet = New ObjectIdCollection()
                                            End If

                                            'bereite Löschen vor 
                                            'z.B. abgeleitete geom Objekte wg. bereits vorheriger Löschung bereits "ungültig"
                                            GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForWrite)

                                            If GisObjDB IsNot Nothing Then
                                                ' Erase marks the entity erased within the caller's
                                                ' transaction, and the Exit For below stops reading
                                                ' its XData.
                                                GisObjDB.Erase()
                                            End If
                                            Exit For

                                        ElseIf Not LookForDissolvedEnts Then
                                            Exit For
                                        End If

                                    ElseIf CStr(TvArr(i).Value).ToString = "ISHXOOC_DispRepAnno" Then

                                    ElseIf CStr(TvArr(i).Value).ToString = "ISHXOOC_DispRepBaseHandles" Then
                                        'Fundbedingung: fortsetzen und löschen
                                        Found = True
                                    End If
                                End If
                            Next
                        End If


                        'Dieser Komplex noch prüfen und löschen, wenn Bezugselement weg
                        'zunächst Dialog löschen, dann dgm Objekte und Flächennachbarn bei Bedarf 

                        'LookForDissolvedEnts
                        If LookForDissolvedEnts Then

                            'Parent Handles als Xrec zurücksichern, da Xdata bei Erase nach Transaktion gelöscht wird
                            If Found Then
                                ' Parent check: each stored parent handle is read as hex and its
                                ' decimal Long string is looked up in the full-update keys only;
                                ' the neighbour-update collection plays no part here. E.g. a
                                ' handle '2F' gives key '47'.
                                If GisObjDB.IsErased = False Then
                                    ParentIDsString = ""

                                    'Zugriff auf ExtensionDictionary, Eintrag 'ISHXOOC_ParentHandles' holen und XRecord auslesen
                                    '***************** Neu ab 23.11.2011 -> direkter Zugriff auf ExtensionDictionary statt GetXdataForApplication() ******
                                    '***************** da letzte Methode manchmal funzt, manchmal aber nicht ******
                                    'GetXDataForApplication liefert mal Nothing, wobei GisObjDB.XData.AsArray manchmal ISHDISREP-Daten liefert
                                    ExtensionDic = GisObjDB.ExtensionDictionary
                                    ' Without an extension dictionary the ObjectId is null,
                                    ' IsValid fails and the entity is kept.
                                    If ExtensionDic.IsValid Then

                                        XDsc = TrAct.GetObject(ExtensionDic, OpenMode.ForRead, True)
                                        If XDsc IsNot Nothing Then
                                            oidXRecParentHandles = XDsc.GetAt("ISHXOOC_ParentHandles")
                                            If oidXRecParentHandles.IsValid Then
                                                XRecParentsHandles = TrAct.GetObject(oidXRecParentHandles, OpenMode.ForRead, True)
                                                If XRecParentsHandles IsNot Nothing Then

                                                    XRecBuffer = XRecParentsHandles.Data
                                                    TvParentArr = XRecBuffer.AsArray

                                                    ParentIDsString = ""
                                                    ' GetUpperBound(0) is -1 for an empty array, so an
                                                    ' empty Xrecord erases nothing.
                                                    If TvParentArr.GetUpperBound(0) >= 0 Then
                                                        For i = 0 To TvParentArr.GetUpperBound(0)
                                                            'vergleichen
                                                            If ExternelIDsFullUpdate.Contains(CLng("&h" & CStr(TvParentArr(i).Value).ToString).ToString) Then
                                                                '-> gefunden und löschen
                                                                GisObjDB = TrAct.GetObject(GisObjOID, OpenMode.ForWrite)
                                                                If GisObjDB IsNot Nothing Then
                                                                    GisObjDB.Erase()
                                                                End If
                                                                Exit For
                                                            End If

                                                        Next
                                                    End If
                                                    XRecParentsHandles.Dispose()

                                                End If
                                            End If
                                            XDsc.Dispose()
                                        End If
                                    End If
                                End If

                            End If


                        End If
                    End If
                End If
            Next

            'Event 'obj_modified' - Wert zurückschreiben
            Me.AcadEventsActive = EventsActiveState

        End If

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' OOC-Geometrieelemente und deren Darstellungselemente (inkl. Fache) highlighten
    ''' </summary>
    ''' <param name="OOCThemeID">-1 für OOC-Geometrieelemente aller Themen, sonst Id des OOC-Thema (geometrieliefernde Thema)</param>
    ''' <param name="OOCObjID">-1 für OOC-Geometrieelement eines Types, sonst der Pmaster-ID der OOC-Geometrieelemententypes (alle OOC-Geometrieelemente eines Types)</param>
    ''' <remarks></remarks>
    Public Sub OOCGeom_Highlight(ByVal OOCThemeID As Integer, ByVal OOCObjID As Integer)

        Dim trAct As Transaction = Nothing

        Try
            ' The transaction opened here is closed in Finally on every path, including errors.
            trAct = Me.AcadDocDB_TransActionAdd(True)

            Dim myObjIDColl As ObjectIdCollection

            ' Candidates are all entities carrying an XData application whose name matches
            ' 'ISHXOOC_GIS*'; depending on the filter each one is then checked again through its
            ' OOCGeomInfo.
            myObjIDColl = TORTERIOAcadConn.TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(Me.AcadDocED, "ISHXOOC_GIS*")

            'Recheck by xdata 
            Dim myObjIDEnum As System.Collections.IEnumerator
            myObjIDEnum = Nothing
            ' A Nothing or empty result leaves the enumerator Nothing and skips the loop.
            If myObjIDColl IsNot Nothing AndAlso myObjIDColl.Count > 0 Then
                myObjIDEnum = myObjIDColl.GetEnumerator()
            End If
            If myObjIDEnum IsNot Nothing Then
                Do While myObjIDEnum.MoveNext()

                    Dim objID As ObjectId = DirectCast(myObjIDEnum.Current, ObjectId)

                    ' Invalid or erased IDs from the selection are skipped before any lookup.
                    If objID.IsValid And Not objID.IsErased Then
                        ' Filter order: with both IDs at -1 every candidate is highlighted without
                        ' reading OOCGeomInfo; otherwise a type ID other than -1 wins and
                        ' OOCThemeID is ignored, and only with OOCObjID = -1 is the theme
                        ' compared. E.g. (5, 12) highlights type 12 in any theme, (5, -1)
                        ' everything of theme 5.
                        If OOCThemeID = -1 AndAlso OOCObjID = -1 Then
                            'highlights Alle GIS-Geometrieobjekte
                            TORTERIOAcadConn.TORTERIOAcTools.setObjectHighlight(trAct, objID, True)
                        Else
                            Dim objInfo As OOCGeomInfo

                            If OOCObjID <> -1 Then
                                'dann Highlight der GIS-Geometrieobjekte eines OOC-Types und der zugehörigen Darstellungselemente

                                Try
                                    ' Any exception while resolving one entity is swallowed, so
                                    ' that candidate is skipped and the rest are still processed.
                                    objInfo = OOCGeomInfo.getOOCGeomInfo(Me, objID, trAct)

                                    If objInfo IsNot Nothing Then
                                        If objInfo.OOCObjectID = OOCObjID Then
                                            TORTERIOAcadConn.TORTERIOAcTools.setObjectHighlight(trAct, objID, True)
                                        End If
                                    End If

                                Catch ex As Exception

                                End Try

                            Else
                                'alle Objekte des Themas highlighten

                                Try
                                    objInfo = OOCGeomInfo.getOOCGeomInfo(Me, objID, trAct)

                                    If objInfo IsNot Nothing Then
                                        If objInfo.OOCThemeID = OOCThemeID Then
                                            TORTERIOAcadConn.TORTERIOAcTools.setObjectHighlight(trAct, objID, True)
                                        End If
                                    End If

                                Catch ex As Exception

                                End Try

                            End If
                        End If

                    End If
                Loop
            End If


        Catch ex As Exception
            ' Errors outside the per-entity blocks, such as in the selection query, are logged
            ' through TORTERIOMessaging instead of being raised to the caller.
            Call TORTERIOMessaging.MessageAdd2("Fehler bei Highlight der OOC-Basiselemente", ex, TORTERIOMessaging.MsgTypes.TORTERIOAll, False, Nothing)

        Finally
            Call Me.AcadDocDB_TransActionStop(trAct, False, False)
        End Try

    End Sub

    ''' <summary>
    '''  OOC-Geometrieelemente und deren Darstellungselemente (inkl. Fache) greifen bzw. deselektieren
    ''' </summary>
    ''' <param name="OOCThemeID">-1 für OOC-Geometrieelemente aller Themen, sonst Id des OOC-Thema (geometrieliefernde Thema)</param>
    ''' <param name="OOCObjID">-1 für OOC-Geometrieelement eines Types, sonst der Pmaster-ID der OOC-Geometrieelemententypes (alle OOC-Geometrieelemente eines Types)</param>
    ''' <remarks></remarks>
    Public Sub OOCGeom_Grip(ByVal OOCThemeID As Integer, ByVal OOCObjID As Integer, ByVal ShowExtendedFilterDialog As Boolean, Optional ByVal AskAreaFilter As Boolean = False)

        ' The last message ID is taken before any work so that at the end only messages added
        ' during this call are shown.
        Dim PreMessageID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.TORTERIOAll)

        Dim acadCOMDoc As Autodesk.AutoCAD.Interop.AcadDocument = AcadVersionSpecific.getAcadDocCOM(Me.AcadDoc, False)

        Dim trAct As Transaction = Nothing
        ' SelGisObjIDColl collects the IDs to select; it is filled either directly in the loop or,
        ' when the filter dialog runs, from the handles of the accepted OOCGeomInfo entries.
        Dim SelGisObjIDColl As New ObjectIdCollection
        ' MyOOCGeomInfoColl is filled only when ShowExtendedFilterDialog is set, and its count
        ' decides whether the dialog is shown.
        Dim MyOOCGeomInfoColl As New Collection


        Try


            trAct = Me.AcadDocDB_TransActionAdd(True)

            'Flächengröße vorab abfragen, um nur Flächen unter oder über dieser zu selektieren
            Dim AreaFilterString As String = ""
            ' -1 means no area filter; an accepted filter value is always greater than 0.
            Dim AreaFilterValue As Double = -1

            If AskAreaFilter Then
                Dim optPRes As PromptResult
                Do
                    ' The prompt repeats until the input trims to at least two characters, starts
                    ' with '<' or '>' as typed (a leading blank fails this test) and the rest
                    ' parses to a number above 0.
                    optPRes = Me.AcadDoc.Editor.GetString("Flächenfilter (z.B. '<1000' oder z.B. '>200' (ohne Hochkomma)): ")
                    If optPRes.Status = PromptStatus.OK AndAlso optPRes.StringResult.Trim.Length > 1 Then
                        'Abfrage auf < oder > und prüfen, ob Werte stimmen
                        If (optPRes.StringResult.StartsWith("<") OrElse _
                            optPRes.StringResult.StartsWith(">")) Then
                            ' The text after the first character is trimmed and a decimal comma
                            ' turned into a point before Val, e.g. '> 2,5' gives 2.5 and '<1000'
                            ' gives 1000; Val yields 0 for text that does not start with a number,
                            ' which is rejected below.
                            AreaFilterValue = VB.Val(Mid(optPRes.StringResult, 2).Trim.Replace(",", "."))

                            If AreaFilterValue > 0 Then
                                'gültig --> übernehmen
                                AreaFilterString = Left(optPRes.StringResult, 1)
                                Exit Do
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("ungültiger Zahlenwert", True, False, True)
                            End If

                        Else
                            'fehlerhafte Eingabe --> Wert ungültig bzw. Fahler abfangen
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Flächenfilter muss mit '<' oder '>' beginnen und nachfolgend ein Zahlenwert", True, False, True)
                        End If

                    Else
                        'fehlerhafte Eingabe --> Wert ungültig bzw. Fahler abfangen
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("ungültige Eingabe", True, False, True)
                        ' Cancel, Error or None leave the method at once: Finally still closes the
                        ' transaction, but nothing is selected and the message display and command
                        ' prompt at the end are skipped. An OK status with too short input just
                        ' asks again.
                        If optPRes.Status = PromptStatus.Cancel OrElse _
                                    optPRes.Status = PromptStatus.Error OrElse _
                                    optPRes.Status = PromptStatus.None Then
                            'abbrechen, also gar nicht selektieren
                            Exit Sub
                        End If
                    End If
                Loop

            End If


            Dim myObjIDColl As ObjectIdCollection

            myObjIDColl = TORTERIOAcadConn.TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(Me.AcadDocED, "ISHXOOC_GIS*")

            'Recheck by xdata 
            Dim myObjIDEnum As System.Collections.IEnumerator = Nothing
            If myObjIDColl IsNot Nothing AndAlso myObjIDColl.Count > 0 Then
                myObjIDEnum = myObjIDColl.GetEnumerator()
            End If
            If myObjIDEnum IsNot Nothing Then
                Do While myObjIDEnum.MoveNext()

                    Dim objID As ObjectId = DirectCast(myObjIDEnum.Current, ObjectId)

                    If objID.IsValid And Not objID.IsErased Then
                        ' With both IDs at -1 and no dialog every candidate is taken as it is: no
                        ' OOCGeomInfo lookup, no IsGisGeom check and no area filter.
                        If OOCThemeID = -1 AndAlso OOCObjID = -1 Then
                            'highlights Alle GIS-Geometrieobjekte
                            If ShowExtendedFilterDialog Then
                                'collect all to dialog
                                Dim objInfoX As OOCGeomInfo
                                ' For the dialog only entries whose OOCGeomInfo reports IsGisGeom
                                ' are collected.
                                objInfoX = OOCGeomInfo.getOOCGeomInfo(Me, objID, trAct)
                                If objInfoX IsNot Nothing AndAlso objInfoX.IsGisGeom Then
                                    MyOOCGeomInfoColl.Add(objInfoX)
                                End If
                            Else
                                ''without dialog and where clause
                                SelGisObjIDColl.Add(objID)
                            End If
                        Else
                            Dim objInfo As OOCGeomInfo

                            If OOCObjID <> -1 Then
                                'dann Highlight der GIS-Geometrieobjekte eines OOC-Types und der zugehörigen Darstellungselemente

                                Try
                                    objInfo = OOCGeomInfo.getOOCGeomInfo(Me, objID, trAct)

                                    If objInfo IsNot Nothing AndAlso objInfo.OOCObjectID = OOCObjID Then
                                        If ShowExtendedFilterDialog Then
                                            If objInfo.IsGisGeom Then
                                                MyOOCGeomInfoColl.Add(objInfo)
                                            End If
                                        Else
                                            'ohne dialog und where clause

                                            If objInfo.IsGisGeom Then
                                                ' Without a filter value every matching GIS geometry
                                                ' is taken; with one, only entities of
                                                ' OOCThemeGeomType 3 are measured through their
                                                ' Polyline area, and all other geometry types are
                                                ' dropped.
                                                If AreaFilterValue < 0 Then
                                                    SelGisObjIDColl.Add(objID)
                                                Else
                                                    If objInfo.OOCThemeGeomType = 3 Then
                                                        'PL
                                                        Dim curArea = CType(objInfo.AcadEnt, Polyline).Area
                                                        ' Both bounds are strict: with '>200' an area of 250
                                                        ' is taken while 200 and 150 are not, and with
                                                        ' '<1000' an area of exactly 1000 is left out.
                                                        If AreaFilterString = "<" AndAlso curArea < AreaFilterValue Then
                                                            SelGisObjIDColl.Add(objID)
                                                        End If
                                                        If AreaFilterString = ">" AndAlso curArea > AreaFilterValue Then
                                                            SelGisObjIDColl.Add(objID)
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If

                                Catch ex As Exception

                                End Try

                            Else
                                'alle Objekte des Themas greifen

                                Try
                                    objInfo = OOCGeomInfo.getOOCGeomInfo(Me, objID, trAct)

                                    ' In the theme case without a filter value the ID is added
                                    ' without the IsGisGeom check that the type case applies;
                                    ' IsGisGeom is tested only when collecting for the dialog or
                                    ' when measuring areas.
                                    If objInfo IsNot Nothing AndAlso objInfo.OOCThemeID = OOCThemeID Then

                                        Dim acadEnt(0) As Autodesk.AutoCAD.Interop.Common.AcadEntity

                                        If ShowExtendedFilterDialog Then
                                            If objInfo.IsGisGeom Then
                                                MyOOCGeomInfoColl.Add(objInfo)
                                            End If
                                        Else
                                            'Select all by condition and whergeclause
                                            'ohne dialog und where clause
                                            If AreaFilterValue < 0 Then
                                                SelGisObjIDColl.Add(objID)
                                            Else
                                                If objInfo.OOCThemeGeomType = 3 AndAlso objInfo.IsGisGeom Then
                                                    'PL
                                                    Dim curArea = CType(objInfo.AcadEnt, Polyline).Area
                                                    If AreaFilterString = "<" AndAlso curArea < AreaFilterValue Then
                                                        SelGisObjIDColl.Add(objID)
                                                    End If
                                                    If AreaFilterString = ">" AndAlso curArea > AreaFilterValue Then
                                                        SelGisObjIDColl.Add(objID)
                                                    End If
                                                End If
                                            End If
                                        End If


                                    End If

                                Catch ex As Exception

                                End Try

                            End If
                        End If

                    End If
                Loop

            End If

            ' The dialog runs only if entries were collected; the area filter is never applied to
            ' the dialog's results.
            If MyOOCGeomInfoColl.Count > 0 Then
                'show filter dialog and ask for selection

                Dim FrmX As New F_OOCAttributesFilter
                FrmX.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)


                ' For all themes or a whole theme, the dialog gets the distinct OOC object types
                ' found, keyed by ID, so each type appears once.
                If OOCObjID = -1 AndAlso ShowExtendedFilterDialog Then

                    Dim OOCObjs As New Collection
                    For Each GeomObjInfo As OOCGeomInfo In MyOOCGeomInfoColl
                        If Not OOCObjs.Contains(CType(GeomObjInfo.OOCObject, OOCConfigData.OOCObject).ID.ToString) Then
                            OOCObjs.Add(GeomObjInfo.OOCObject, CType(GeomObjInfo.OOCObject, OOCConfigData.OOCObject).ID.ToString)
                        End If
                    Next
                    FrmX.OOCObjects = OOCObjs
                Else
                    ' With a type ID the dialog gets that single object from
                    ' OOCKernelConnApp.OOCObjectColl, looked up with the ID as string key.
                    FrmX.OOCObject = OOCKernelConnApp.OOCObjectColl(OOCObjID.ToString)
                End If


                ' ShowDialog is modal, so the filtering below runs only after the dialog is
                ' closed.
                FrmX.ShowDialog()

                ' Only OK applies the filter; any other way of closing the dialog selects nothing
                ' from the collected entries.
                If FrmX.ButtonPressed_OK Then
                    'filter greifen
                    Dim anz As Integer = 0
                    For Each GeomObjInfo As OOCGeomInfo In MyOOCGeomInfoColl

                        ' Each collected entry whose OOCAttributes pass compareAsFilter is turned
                        ' back into an ObjectId by looking up the hex form of its ExternalID as a
                        ' handle in the drawing database.
                        If FrmX.compareAsFilter(GeomObjInfo.OOCAttributes) Then

                            SelGisObjIDColl.Add(TORTERIOAcTools.getObjectIDByHandle(Me.AcadDocDB, Hex(GeomObjInfo.ExternalID)))

                        End If
                        anz = anz + 1
                    Next

                End If
                FrmX.Dispose()

            End If


        Catch ex As Exception
            ' Errors are logged rather than raised, and whatever was already gathered in
            ' SelGisObjIDColl is still selected below.
            Call TORTERIOMessaging.MessageAdd2("Fehler bei Select/Grip der OOC-Basiselemente", ex, TORTERIOMessaging.MsgTypes.TORTERIOAll, False, Nothing)

        Finally
            Call Me.AcadDocDB_TransActionStop(trAct, False, False)
        End Try


        'select objects
        If SelGisObjIDColl IsNot Nothing AndAlso SelGisObjIDColl.Count > 0 Then

            ' The array is declared with Count - 1 as upper bound, so it holds exactly Count
            ' elements for pNEW_SelectionChanged, which takes an ObjectId array.
            Dim selIDArr(SelGisObjIDColl.Count - 1) As ObjectId
            SelGisObjIDColl.CopyTo(selIDArr, 0)

            'weil Userconfig-Einstellung überschrieben werden soll, speichern und wieder wzurückstellen
            Dim OOCUserSelectAsGisBisher As Boolean = OOC_UiMain.OOCMainUI.SelectAsGIS
            ' SelectAsGIS is forced to True for this one call and the user's previous value is
            ' written back afterwards; the inner Try with an empty Catch lets the restore line run
            ' even if the selection change throws.
            OOC_UiMain.OOCMainUI.SelectAsGIS = True
            Try

                Call pNEW_SelectionChanged(selIDArr)

            Catch ex As Exception

            End Try

            OOC_UiMain.OOCMainUI.SelectAsGIS = OOCUserSelectAsGisBisher

        End If


        'alle Output-Meldungen ohne Anforderung dargestellt
        If TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.TORTERIOAll) > PreMessageID Then
            ' Shows every message logged since PreMessageID without the user asking for it, such
            ' as errors caught in the Catch above.
            TORTERIOMessaging.MessagesShow(PreMessageID, TORTERIOMessaging.MsgTypes.TORTERIOAll, Nothing, False, False)
        End If

        Call TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()

    End Sub

    ''' <summary>
    ''' OOC-Geometrieelemente des übergebenen Themas dissolven (vereinigen Flächen und Linien)
    ''' </summary>
    ''' <param name="OOCThemeID">-1 für OOC-Geometrieelemente aller Themen, sonst Id des OOC-Thema (geometrieliefernde Thema)</param>
    ''' <remarks></remarks>
    Public Sub OOCGeom_Dissolve(ByVal OOCThemeID As Integer)

        '1. bestehende Darstellungselemente löschen
        Dim vExclude As Integer() = {-1}

        'übergebene Excludes werden nicht berücksichtigt, darum gleich hier aufbereitet
        Dim excludeString As String = ""
        ' excludeIDColl holds one Collection per excluded type, each with a single
        ' TORTERIOAttribute 'OOCObjectID', and is passed as a whole to Kernel_DissolvePolys.
        Dim excludeIDColl As New TORTERIOArray

        ' Exclude IDs are asked for only when the setting OOCDissolve_AskForExcludes is on; any
        ' non-OK status or empty input ends the prompting.
        If My.Settings.OOCDissolve_AskForExcludes Then
            Dim prRes As PromptResult
            Do
                prRes = Me.AcadDoc.Editor.GetString(vbNewLine & "OOCObjectID des Elementtyps, die nicht mitgerechnet werden sollen: ")
                If prRes.Status = PromptStatus.OK AndAlso prRes.StringResult.Length > 0 Then
                    ' Duplicate check on the trimmed input: wrapping the list in ';' makes the
                    ' search match whole entries only, e.g. with ';12' the test string ';;12;'
                    ' contains ';12;', so a second '12' is ignored while '1' is still added.
                    If (";" & excludeString & ";").IndexOf(";" & (prRes.StringResult.Trim) & ";") < 0 Then
                        excludeString = excludeString & ";" & prRes.StringResult.Trim
                    End If
                Else
                    Exit Do
                End If
            Loop
            If excludeString.Length > 0 Then
                ' Normalising: commas become separators, runs of ';' collapse to one, and a
                ' leading or trailing ';' is cut, e.g. ';5,7;9' becomes '5;7;9' and yields three
                ' exclude collections.
                excludeString = excludeString.Replace(",", ";")
                Do Until excludeString.IndexOf(";;") < 0 : excludeString = Replace(excludeString, ";;", ";") : Loop
                If excludeString.StartsWith(";") Then excludeString = Mid(excludeString, 2)
                If excludeString.EndsWith(";") Then excludeString = Left(excludeString, excludeString.Length - 1)
                For Each excludeID As String In excludeString.Split(";"c)
                    Dim curColl As New Collection
                    ' Each entry is trimmed again and wrapped in its own Collection, keyed by the
                    ' attribute's Key.
                    Dim AttX As New TORTERIOAttribute("OOCObjectID", excludeID.Trim)
                    curColl.Add(AttX, AttX.Key)
                    excludeIDColl.Add(curColl)
                Next
            End If
        End If


        ' For all themes the removal call runs once with the exclude {-1} and -1 as theme before
        ' any theme is dissolved; in the single-theme branch the theme ID is passed in its place.
        If OOCThemeID = -1 Then
            Call OOCDispRepObjectsRemove(vExclude, -1, -1)
            For Each OOCTheme As OOCConfigData.OOCTheme In pOOCConfigData.OOCThemeColl
                ' Unless OOCDissolve_IncludeNoWid is set, each theme's default object type is
                ' appended to the exclude list; excludeIDColl is shared across the loop, so a
                ' later theme's call also receives the defaults added for earlier themes.
                If Not My.Settings.OOCDissolve_IncludeNoWid Then
                    'dafür gibts jetzt ein Setting
                    Dim curDefaultColl As Collection = OOCGeom_Dissolve_getDefaultOOCObjectID(OOCTheme.ID)
                    'curDefaultColl may be Nothing
                    If curDefaultColl IsNot Nothing Then
                        excludeIDColl.Add(curDefaultColl)
                    End If
                End If
                ' Kernel_DissolvePolys runs once per theme with Nothing and True as second and
                ' third arguments and the excludes gathered so far.
                Call Kernel_DissolvePolys(OOCTheme.ID, Nothing, True, excludeIDColl)
            Next
        Else

            Call OOCDispRepObjectsRemove(vExclude, OOCThemeID, -1)
            'dafür gibts jetzt ein Setting
            If Not My.Settings.OOCDissolve_IncludeNoWid Then
                ' For a single theme only that theme's default object type is added, again only
                ' when OOCDissolve_IncludeNoWid is off.
                Dim curDefaultColl As Collection = OOCGeom_Dissolve_getDefaultOOCObjectID(OOCThemeID)
                'curDefaultColl may be Nothing
                If curDefaultColl IsNot Nothing Then
                    excludeIDColl.Add(curDefaultColl)
                End If
            End If
            Call Kernel_DissolvePolys(OOCThemeID, Nothing, True, excludeIDColl)

        End If
    End Sub

    ''' <summary>
    ''' DefaultOOCObjectID für Dissolve erzeugen
    ''' </summary>
    ''' <param name="ThemeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OOCGeom_Dissolve_getDefaultOOCObjectID(ByVal ThemeID As Integer) As Collection

        Dim pOOCThemeDefault As OOCConfigData.OOCTheme
        Dim resultColl As Collection = Nothing
        ' Returns Nothing when the theme key is absent, the stored entry is Nothing, or
        ' DefaultObjectVID is 0 or below; callers check for Nothing before adding the result.
        If pOOCConfigData.OOCThemeColl.Contains(ThemeID.ToString) Then
            pOOCThemeDefault = pOOCConfigData.OOCThemeColl(ThemeID.ToString)
            If pOOCThemeDefault IsNot Nothing Then
                'zunächst Default-ObjektID ermitteln (falls vorhanden)
                If pOOCThemeDefault.DefaultObjectVID > 0 Then
                    ' E.g. DefaultObjectVID 42 yields a Collection with one attribute
                    ' ('OOCObjectID', '42'), the same shape the exclude prompt builds, keyed by
                    ' the attribute's Key.
                    Dim myAttr As New TORTERIOAttribute("OOCObjectID", pOOCThemeDefault.DefaultObjectVID.ToString)
                    resultColl = New Collection
                    resultColl.Add(myAttr, myAttr.Key)
                End If
            End If
        End If

        Return resultColl
    End Function

End Class
End Namespace

' Adds document commands that report which OOC objects sit at a picked point or in all themes,
' manage a temporary layer named in the settings, and rebuild or remove OOC display elements. The
' info query collects kernel objects into a table, sorts and collapses it, adds descriptions from
' the configuration data and shows the result in a modal list dialog. The temp-layer methods each
' lock the document, open one transaction and dispose both in Finally, committing only on their
' success path. The erase and display methods save the kernel connection's AcadEventsActive flag,
' set it False for their work and restore it in Finally.
Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Partial Public Class OOCDocCommands

    '''<summary>OOCGeomInfoAtPoint</summary>
    ''' <remarks></remarks>
    Public Sub OOCGeomInfoAtPoint()

        ' Reads the document and kernel connection once, so every later step of the command works
        ' on the same instances.
        Dim AcadDocLocal As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim KernelConnDocLocal As OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc
        Dim selectedPoint As Autodesk.AutoCAD.Geometry.Point3d = Nothing
        Dim pointPicked As Boolean = False
        Dim ResultTab As DataTable
        Dim msg As String
        Dim SelArray As TORTERIOArray
        Dim wcs_Pos As Autodesk.AutoCAD.Geometry.Point3d


        Try

            pointPicked = False
            ' One row per matched geometry object; rows are added with three values, so
            ' OOCObjectName stays empty here and is only filled in the summary table.
            ResultTab = New DataTable

            ResultTab.Columns.Add(New DataColumn("OOCThemeID", GetType(System.Int32)))
            ResultTab.Columns.Add(New DataColumn("OOCThemeName", GetType(System.String)))
            ResultTab.Columns.Add(New DataColumn("OOCObjectID", GetType(System.Int32)))
            ResultTab.Columns.Add(New DataColumn("OOCObjectName", GetType(System.String)))

            ' When no point comes back (the prompt offers Enter), pointPicked stays False and the
            ' Else branch lists the objects of every theme instead.
            TORTERIOAcTools.getPoint(AcadDocLocal.Editor, "Position für Informationsabfrage zeigen (Enter für alle Themen): ", _
                                selectedPoint, pointPicked, 588, False)

            If pointPicked Then

                ' The kernel is queried with the point returned by getWcsPoint, not with the raw
                ' picked point.
                wcs_Pos = TORTERIOAcTools.getWcsPoint(AcadDoc, selectedPoint)
                SelArray = KernelConnDocLocal.Kernel_GetElementsByPoint( _
                    New TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZR(wcs_Pos.X, wcs_Pos.Y, wcs_Pos.Z, 0.0, 0.0))
                If Not SelArray Is Nothing AndAlso SelArray.Count > 0 Then
                    For Each obj As OOCGeomBase In SelArray
                        ' The object ID comes from the TORTERIOKey_OOCObjectID attribute as text;
                        ' Val reads its leading number, so "12abc" gives 12 and non-numeric text
                        ' gives 0, before CInt. A missing attribute throws and ends the command in
                        ' the Catch.
                        Dim OOCObjectName As String = CType(obj.Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value.ToString
                        ResultTab.Rows.Add({obj.Theme.ID, obj.Theme.Description, CInt(Val(OOCObjectName))})
                    Next

                Else
                    TORTERIOMessaging.MessageAdd2("Kein OOC-Objekt an angegebener Position vorhanden", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If

            Else

                'Geominfo abfrage ohne Objekt/Point
                For Each Theme As TORTERIO.OOC.OOCKernel.cOOCTheme In KernelConnDocLocal.OOCKernel.Themes

                    ' Themes without geometry objects add no rows.
                    If Not Theme.GeomObjects Is Nothing AndAlso Theme.GeomObjects.Count > 0 Then
                        For Each obj As OOCGeomBase In Theme.GeomObjects
                            Dim OOCObjectName As String = CType(obj.Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value.ToString
                            ResultTab.Rows.Add({obj.Theme.ID, obj.Theme.Description, CInt(Val(OOCObjectName))})
                        Next
                    End If
                Next

            End If

            If ResultTab.Rows.Count > 0 Then

                ' Sorting by theme ID and then object ID puts repeated rows of the same object
                ' next to each other, which the duplicate check below relies on.
                Dim ResultView As New DataView(ResultTab, "", "OOCThemeID,OOCObjectID", DataViewRowState.CurrentRows)
                ' NoGUI is False here, so the summary goes into ResultTabSum and the dialog; the
                ' True branch would print fixed-width text lines instead.
                Dim NoGUI As Boolean = False
                Dim ResultTabSum As New DataTable

                If NoGUI Then

                    TORTERIOAcConn.AcSendMessage(String.Concat(vbCrLf, "ThemeID", "   ", "Name/Beschreibung"), True, False, True)

                Else
                    ResultTabSum.Columns.Add(New DataColumn("OOCThemeID", GetType(System.Int32)))
                    ResultTabSum.Columns.Add(New DataColumn("OOCThemeName", GetType(System.String)))
                    ResultTabSum.Columns.Add(New DataColumn("OOCObjectID", GetType(System.Int32)))
                    ResultTabSum.Columns.Add(New DataColumn("OOCObjectName", GetType(System.String)))
                End If

                ' msg holds the previous row's object ID text; starting at "" means the first row
                ' is always taken.
                msg = ""
                For Each row As DataRowView In ResultView
                    ' Only consecutive rows are compared, so sorted rows (1,5),(1,5),(2,5)
                    ' collapse to one entry, while (1,5),(1,7),(2,5) keep three.
                    If row.Row.ItemArray(2).ToString <> msg Then

                        'Get OOCObjektBeschreibung
                        Dim OOCInfo As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCBaseClass = CType(KernelConnDocLocal.pOOCConfigData.OOCObjectColl.Item(row.Row.ItemArray(2).ToString), TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject)
                        Dim OOCObjectBeschreibung As String = OOCInfo.Description

                        If NoGUI Then
                            ' Padding with Space(30) and cutting with Left gives a fixed
                            ' 30-character theme column, e.g. "3: Roads" becomes "3: Roads" plus
                            ' 22 spaces; the object part is cut to 47 characters.
                            TORTERIOAcConn.AcSendMessage(Left(row.Row.ItemArray(0).ToString & ": " & row.Row.ItemArray(1).ToString & Space(30), 30) & " / " & Left(row.Row.ItemArray(2).ToString & ": " & OOCObjectBeschreibung, 47), True, False, True)
                        Else
                            ' The summary row copies theme ID, theme name and object ID from the
                            ' sorted row and adds the configured description.
                            ResultTabSum.Rows.Add(New Object() {row.Row.ItemArray(0), row.Row.ItemArray(1), row.Row.ItemArray(2), OOCObjectBeschreibung})
                        End If
                        msg = row.Row.ItemArray(2).ToString
                    End If
                Next

                If Not NoGUI Then
                    If ResultTabSum.Rows.Count > 0 Then

                        'Ausgabe Übersicht
                        Dim fOOC_ObjectList As New F_OOCObjectsList
                        ' The dialog is modal; it is disposed as soon as it closes, so it holds no
                        ' reference to the table afterwards.
                        fOOC_ObjectList.selectionByRowOnly = False
                        fOOC_ObjectList.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                        fOOC_ObjectList.DataSource = ResultTabSum
                        fOOC_ObjectList.ShowDialog()

                        fOOC_ObjectList.Dispose()
                        fOOC_ObjectList = Nothing
                    Else
                        TORTERIOAcConn.AcSendMessage(vbCrLf & "keine OOCObjects vorhanden", True, False, True)
                    End If
                End If

            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Themen/Objektanfrage", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        ' Runs after the Try block, so the command prompt is restored whether the query succeeded
        ' or failed.
        TORTERIOAcConn.AcSendCommandPrompt()

    End Sub


    '''<summary>OOCTempLayerSet</summary>
    ''' <remarks></remarks>
    Public Shared Sub OOCTempLayerSet()

        Dim AcadDocLocal As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim AcadDocumentLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcadTransaction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Try

            ' Lock and transaction are released in Finally, the transaction before the lock.
            AcadDocumentLock = AcadDocLocal.LockDocument
            AcadTransaction = AcadDocLocal.Database.TransactionManager.StartTransaction

            ' If the returned ID is not valid the transaction is never committed, and disposing it
            ' in Finally discards whatever createLayer did.
            Dim TmpLayerId As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIOAcTools.createLayer(AcadTransaction, AcadDocLocal.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0.0, "", True, True, 0S)
            If TmpLayerId.IsValid Then
                AcadTransaction.Commit()
            End If

            'Acad-Doc in an Interop-Doc cast
            Dim acadDocInt As Autodesk.AutoCAD.Interop.IAcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDocLocal, False)
            acadDocInt.ActiveLayer = acadDocInt.Layers.Item(My.Settings.TempLayer_Name)

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Erstellen/Aktivsetzen des Hilfslayers", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally

            If Not AcadTransaction Is Nothing Then
                AcadTransaction.Dispose()
                AcadTransaction = Nothing
            End If

            If Not AcadDocumentLock Is Nothing Then
                AcadDocumentLock.Dispose()
                AcadDocumentLock = Nothing
            End If

        End Try

    End Sub

    ''' <summary>OOCTempLayerMoveObjectsTo()</summary>
    ''' <remarks></remarks>
    Public Shared Sub OOCTempLayerMoveObjectsTo()

        Dim AcadDocLocal As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim AcadDocumentLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcadTransaction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Try
            AcadDocumentLock = AcadDocLocal.LockDocument
            AcadTransaction = AcadDocLocal.Database.TransactionManager.StartTransaction()
            ' The temp layer is ensured inside the same transaction as the moves, so creating the
            ' layer and changing entities commit together or not at all.
            Dim TmpLayerId As ObjectId = TORTERIOAcTools.createLayer(AcadTransaction, AcadDocLocal.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0.0, "", True, True, 0S)

            If TmpLayerId.IsValid Then

                ' Only entities the user picks are considered; an empty or cancelled selection
                ' moves nothing but still commits the layer.
                Dim SelSet As ObjectIdCollection = TORTERIOAcTools.getSelectionSet_byUser_asIDs(AcadDocLocal.Editor, "Objekte für Hilfslayer-Setzen wählen: ", False, "")

                If Not SelSet Is Nothing AndAlso SelSet.Count > 0 Then
                    Dim OOCObjectCount As Int32 = 0

                    For Each SelID As ObjectId In SelSet
                        ' Each entity has its own Try with an empty Catch, so one that cannot be
                        ' opened for write or is not an Entity is skipped and the loop goes on.
                        Try
                            Dim mywork As Boolean = True
                            Dim en As Autodesk.AutoCAD.DatabaseServices.Entity = AcadTransaction.GetObject(SelID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                            If Not en.XData Is Nothing Then
                                ' An entity counts as an OOC object when any registered
                                ' application name in its XData matches "*OOC*"; such entities
                                ' keep their layer and are only counted.
                                For Each rb As TypedValue In en.XData.AsArray()
                                    If rb.TypeCode = CInt(Autodesk.AutoCAD.DatabaseServices.DxfCode.ExtendedDataRegAppName) Then
                                        If rb.Value.ToString Like "*OOC*" Then
                                            OOCObjectCount += 1
                                            mywork = False
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            ' mywork stays True for entities without XData or without a matching
                            ' application name, and only those are moved.
                            If mywork Then
                                en.LayerId = TmpLayerId
                            End If

                        Catch ex As Exception

                        End Try

                    Next

                    ' The count reports how many picked entities were left in place because they
                    ' carry OOC data.
                    If OOCObjectCount > 0 Then
                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Elemente mit OOC-Informationen nicht verschoben: " & OOCObjectCount.ToString(), True, False, True)
                    End If

                End If

                ' Committed only when the layer ID was valid; otherwise the moves are not reached
                ' and nothing is kept.
                AcadTransaction.Commit()

            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Verschieben von Elementen auf Hilfslayer", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally
            If Not AcadTransaction Is Nothing Then
                AcadTransaction.Dispose()
                AcadTransaction = Nothing
            End If

            If Not AcadDocumentLock Is Nothing Then
                AcadDocumentLock.Dispose()
                AcadDocumentLock = Nothing
            End If
        End Try

    End Sub

    ''' <summary>OOCTempLayerObjectsHighlight</summary>
    ''' <remarks>Auf Hilfslayer liegende Objekte hervorheben</remarks>
    Public Shared Sub OOCTempLayerObjectsHighlight()

        Dim AcadDocLocal As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim AcadDocumentLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcadTransaction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Try

            AcadDocumentLock = AcadDocLocal.LockDocument
            AcadTransaction = AcadDocLocal.Database.TransactionManager.StartTransaction
            ' The selection is fetched by the temp layer name from the settings; an empty or
            ' missing selection still commits an unchanged transaction.
            Dim SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcTools.getSelectionSet(AcadDocLocal.Editor, My.Settings.TempLayer_Name, False, False, "")
            If Not SelSet Is Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
                'objektidarray holen
                For Each Obj As Autodesk.AutoCAD.EditorInput.SelectedObject In SelSet
                    'elemente hervorheben
                    TORTERIOAcTools.setObjectHighlight(AcadTransaction, Obj.ObjectId, True)
                Next
            End If

            AcadTransaction.Commit()

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Highlight von Elementen auf Hilfslayer", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally

            If Not AcadTransaction Is Nothing Then
                AcadTransaction.Dispose()
                AcadTransaction = Nothing
            End If

            If Not AcadDocumentLock Is Nothing Then
                AcadDocumentLock.Dispose()
                AcadDocumentLock = Nothing
            End If

        End Try

    End Sub

    '''<summary>OOCTempLayerObjectsErase</summary>
    ''' <remarks>Auf Hilfslayer liegende Objekte löschen</remarks>
    Public Shared Sub OOCTempLayerObjectsErase()

        Dim AcadDocLocal As Autodesk.AutoCAD.ApplicationServices.Document = AcadDoc
        Dim AcadDocumentLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcadTransaction As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim AcadEventsActive As Boolean

        Try

            ' The current flag is saved and set False before the erasures, and Finally puts the
            ' saved value back, even when erasing fails.
            AcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            AcadDocumentLock = AcadDocLocal.LockDocument
            AcadTransaction = AcadDocLocal.Database.TransactionManager.StartTransaction
            Dim SelSet As Autodesk.AutoCAD.EditorInput.SelectionSet = _
                TORTERIOAcTools.getSelectionSet(AcadDocLocal.Editor, My.Settings.TempLayer_Name, False, False, "")
            If Not SelSet Is Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
                'objektidarray holen
                For Each Obj As Autodesk.AutoCAD.EditorInput.SelectedObject In SelSet
                    'elemente löschen
                    Dim dbEnt As DBObject = AcadTransaction.GetObject(Obj.ObjectId, OpenMode.ForWrite)
                    ' Erase(True) only marks the object; without the commit below, disposing the
                    ' transaction undoes every erasure.
                    dbEnt.Erase(True)
                Next
            End If

            AcadTransaction.Commit()

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Löschen von Elementen auf Hilfslayer", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally

            If Not AcadTransaction Is Nothing Then
                AcadTransaction.Dispose()
                AcadTransaction = Nothing
            End If

            If Not AcadDocumentLock Is Nothing Then
                AcadDocumentLock.Dispose()
                AcadDocumentLock = Nothing
            End If

            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActive
        End Try

    End Sub

    '''<summary>Darstellungselemente der OOCObjects neu generieren</summary>
    ''' <remarks></remarks>
    Public Shared Sub DrawingDispRep_Create()

        ' Starts True, so if reading the flag throws, Finally sets the flag to True.
        Dim AcadEventsActive As Boolean = True

        Try

            AcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            TORTERIOAcConn.AcSendMessage(vbCrLf & "OOC-Darstellung generieren ...", True, False, True)
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            ' The same one-element ID array and the same theme/object values go to the remove and
            ' the create call, so the rebuilt elements match the removed ones.
            Dim iObjectID() As Int32 = {-1}
            Dim OOCKernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            ' Existing display elements are removed before new ones are created, so a regeneration
            ' does not leave the old ones next to the new ones.
            OOCKernelConnDoc.OOCDispRepObjectsRemove(iObjectID, OOCDispRepRegen_ThemeID, OOCDispRepRegen_ObjectID)
            Dim actTime As Date = Now()
            OOCKernelConnDoc.OOCDispRepObjectsCreate(iObjectID, OOCDispRepRegen_ThemeID, OOCDispRepRegen_ObjectID)

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Neugenerieren der Darstellungselemente", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally
            ' Restores the caller's flag even when remove or create throws.
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActive
        End Try

        ' Both values are reset after every run, success or error, so a later call starts from -1
        ' unless they are set again first.
        OOCDispRepRegen_ThemeID = -1
        OOCDispRepRegen_ObjectID = -1

    End Sub

    '''<summary>Darstellungselemente der OOCObjects löschen</summary>
    ''' <remarks></remarks>
    Public Shared Sub DrawingDispRep_Delete()

        Dim AcadEventsActive As Boolean = True

        Try

            AcadEventsActive = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            Dim OOCKernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim PutObjectIDs() As Int32 = {-1}
            ' Uses the delete-specific theme and object values, separate from the regeneration
            ' values, with the same one-element ID array.
            OOCKernelConnDoc.OOCDispRepObjectsRemove(PutObjectIDs, OOCDispRepDelete_ThemeID, OOCDispRepDelete_ObjectID)

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Löschen der Darstellungselemente", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = AcadEventsActive
        End Try

        ' Reset after every run, so values set for one delete are not reused by the next call.
        OOCDispRepDelete_ThemeID = -1
        OOCDispRepDelete_ObjectID = -1

    End Sub



End Class

' Registers the add-in's AutoCAD commands as shared methods of a nested class. Each command either
' hands its work to another module or carries out a complete drawing edit itself. Most commands
' follow one pattern: they note the last message ID, work inside a document lock and a transaction
' that Finally disposes, and then show only the messages added since that ID. The geometry
' commands prompt step by step and stop at the first failed step through a bOK flag. The palette
' commands use the shared UI and config fields from the other part of OOC_UiMain, so they need
' Initialize to have built them.
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Imports Autodesk.AutoCAD.Runtime

Namespace OOCAcad
    Partial Public Class OOC_UiMain

        ''' <summary>
        ''' Every command handler is a Shared method, so handlers keep no per-instance state. The
        ''' only field in this class is pCycleInfo; the palette, the UI controls, the kernel
        ''' connection and the config data are shared fields of OOC_UiMain.
        ''' </summary>
        Public Class OOCCommands
#Region "Palette"
            ''' <summary>
            ''' Makes the palette set visible and, when the configuration loaded, refreshes the
            ''' kernel and config values. Initialize calls it once at the end of loading, and the
            ''' user can run it again later; firstLoadActive limits the automatic display of new
            ''' errors to that first call. The Session flag runs it in application context, so
            ''' AutoCAD does not lock a document for it.
            ''' </summary>
            <CommandMethod("OOCLoad", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.Session)>
            Shared Sub OOCLoad()
                ' With On Error Resume Next, a statement that throws is skipped and execution goes
                ' on with the next one. A failing palette call therefore never stops the later
                ' initialisation steps, and such a skipped exception adds no message.
                On Error Resume Next

                ' Snapshot of the message counter: MessagesErrOccured and MessagesShow below look
                ' only at messages added after this point.
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                If isRegistered Then
                    ' The TIFF error-correction setting is switched off on every run with a valid
                    ' registration, before the palette is touched.
                    My.Settings.OOCMBPlot_TiffErrCorrectionOn = False
                    If pOOCPalette IsNot Nothing Then
                        'Jetzt haben wir alle kontrolliert, die Oracle die Kernconnapp, alles scheint korrekt 
                        pOOCPalette.Activate(0)
                        pOOCPalette.Visible = True
                        ' A docked palette is floated when the AutoCAD main version string
                        ' compares below "18" as text. Docking is then disabled and the window is
                        ' placed at screen point (100, 100). InitializeValues_UserInterface
                        ' applies the same check when it builds the set.
                        If pOOCPalette.Dock <> Autodesk.AutoCAD.Windows.DockSides.None Then
                            If TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadApp_VersionMain < "18" Then
                                pOOCPalette.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.None
                                pOOCPalette.Dock = Autodesk.AutoCAD.Windows.DockSides.None
                                pOOCPalette.Location = New System.Drawing.Point(100, 100)
                            End If
                        End If
                        ' After a config load error only the program settings tab stays. With tabs
                        ' MainUI(0), DwgProps(1), AppProps(2) and DevEnv(3), Activate(2) selects
                        ' AppProps and the two Remove(0) calls drop MainUI and DwgProps, which
                        ' moves AppProps to index 0. The loop then removes every tab after it, the
                        ' UCOracle tab included when present.
                        If pConfigDataLoadError Then
                            If pOOCPalette.Count > 1 Then
                                pOOCPalette.Activate(2)
                                pOOCPalette.Remove(0)
                                pOOCPalette.Remove(0)
                                Do While pOOCPalette.Count > 1
                                    pOOCPalette.Remove(1)
                                Loop
                            End If
                            ' In the error case index 0 is now the AppProps tab, the only one
                            ' left.
                            pOOCPalette.Activate(0)
                        Else
                            ' Without a load error, the split positions of the main and drawing
                            ' tabs are recalculated, each over its own Controls collection.
                            pOOCMainUI.SplitPosRecalc(pOOCMainUI.Controls, True)
                            pOOCDrawingProperties.SplitPosRecalc(pOOCDrawingProperties.Controls, True)
                        End If
                    Else
                        ' pOOCPalette is Nothing when InitializeValues_UserInterface has not
                        ' created it or myFinalize has cleared it.
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("UserInterface not initialized")
                    End If

                    ' Kernel and config values are refreshed only when the config data loaded and
                    ' no error was added since this command began, so after a load error the
                    ' reduced palette is the only result. InitializeValues_ConfigData(False)
                    ' reloads only when a connection string changed.
                    If Not pConfigDataLoadError AndAlso Not TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                        pKernelConnApp.InitializeValues(False)
                        OOCInitialize.InitializeValues_ConfigData(False)
                        ' setConfigData runs only while pOOCOracle exists.
                        ' InitializeValues_UserInterface always creates that control and
                        ' myFinalize clears it.
                        If Not pOOCOracle Is Nothing Then
                            AcadProcArchSpecific.setConfigData()
                        End If
                    End If
                Else
                    ' Reached when the registration check in Initialize failed.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Registrierung der OoC-Lizenz" & vbNewLine &
                                                          "Bitte kontaktieren Sie den Support (hotline@support.example)")
                End If

                ' Only the first call shows new errors itself; later calls of OOCLoad leave them
                ' undisplayed here.
                If firstLoadActive AndAlso TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
                ' Cleared unconditionally, so a failed first load also counts as the first one.
                firstLoadActive = False
                On Error GoTo 0
            End Sub


            ''' <summary>
            ''' Runs the same teardown as Terminate: it closes the palette, releases the kernel
            ''' connection and config data, and disconnects. OOCLoad afterwards finds the palette
            ''' field cleared and only reports that the user interface is not initialised.
            ''' </summary>
            <CommandMethod("OOCUnLoad")>
            Shared Sub OOCUnLoad()
                OOCInitialize.myFinalize()
            End Sub
            ''' <summary>
            ''' Undocking is delegated and receives the shared palette set.
            ''' </summary>
            <CommandMethod("OOCUnDock")>
            Shared Sub OOCUnDock()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.PaletteSetUnDock(pOOCPalette)
            End Sub

#End Region

#Region "Commands OOCPalette & AcadStandard"
            ''' <summary>
            ''' Command-line entry into OOCDocCommands. UsePickSet hands a preselection to it,
            ''' Interruptible lets the user cancel its prompts, and NoBlockEditor keeps it out of
            ''' the block editor.
            ''' </summary>
            <CommandMethod("OOCCommand", CommandFlags.UsePickSet Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)>
            Shared Sub OOCCommand()
                OOCDocCommands.OOCCommandStartFromCommandLine()
            End Sub


            ''' <summary>
            ''' Forces a reload. ReInit True makes InitializeValues_ConfigData rebuild the config
            ''' data even when the connection strings are unchanged, and the kernel connection
            ''' values are reinitialised afterwards in that order. An exception from either call
            ''' becomes a single message.
            ''' </summary>
            <CommandMethod("OOCConfigReinit_doNotUse", CommandFlags.Session Or CommandFlags.NoBlockEditor)>
            Shared Sub OOCConfigReinit()

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Try
                    OOCInitialize.InitializeValues_ConfigData(True)
                    pKernelConnApp.InitializeValues(True)
                Catch ex As System.Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Einlesen der DatenbankConfig.)")
                End Try

                ' Any new message, not only an error, triggers the display here, unlike the
                ' commands that test MessagesErrOccured.
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > TORTERIOLastError Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

            End Sub
            ''' <summary>
            ''' Opens the configuration UI of the settings control only while the palette exists and
            ''' is visible. Otherwise the command does nothing and adds no message.
            ''' </summary>
            <CommandMethod("OOCConfigUiStart", CommandFlags.Session Or CommandFlags.NoBlockEditor)>
            Shared Sub OOCConfigUiStart()

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                If pOOCPalette IsNot Nothing AndAlso pOOCPalette.Visible Then
                    pOOCProperties.OOCConfigStartUI()
                Else
                End If
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > TORTERIOLastError Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

            End Sub

            ''' <summary>
            ''' Plotting is delegated to OOCDocCommands. NoInternalLock keeps AutoCAD from locking
            ''' the document for this command, NoMultiple rules out the MULTIPLE prefix, and
            ''' NoHistory keeps it out of the repeat-last-command history.
            ''' </summary>
            <CommandMethod("OOCPlot", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCPlot()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                OOCDocCommands.OOCPlot()
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub

            ''' <summary>
            ''' Toggles the select-type checkbox of the main UI. Nothing happens when the control
            ''' was never created, and any exception is ignored.
            ''' </summary>
            <CommandMethod("C")>
            Shared Sub C()
                Try
                    If pOOCMainUI IsNot Nothing Then
                        pOOCMainUI.CHK_DrawEdit_SelectType.Checked = Not pOOCMainUI.CHK_DrawEdit_SelectType.Checked
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Runs the drawing query dialog on the active document while AutoCAD event handling of
            ''' the kernel document connection is switched off, then restores the earlier setting.
            ''' The flag is read before the Try, so OOCMainUI and its OOCKernelConnDoc must already
            ''' exist. A positive returned count brings a hint that the drawing must be saved,
            ''' closed and reopened before OoC loads the queried objects into the kernel.
            ''' </summary>
            <CommandMethod("TORTERIODwgQuery", CommandFlags.Session)>
            Shared Sub TORTERIODwgQuery()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Dim MapDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                ' Saving the old flag lets the end of the method restore it instead of forcing
                ' events on.
                Dim pOOCKernelConnDocEventsOrigValue As Boolean = OOCMainUI.OOCKernelConnDoc.AcadEventsActive
                OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
                Try
                    Try
                        MapDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                        Dim hmClass As New TORTERIO.TORTERIOAcadConn.TORTERIODwgQuery
                        ' The dialog gets the document, two empty strings and fixed flags. Its
                        ' integer result is taken as the number of objects queried.
                        Dim pDGMCommRetVal As Integer = hmClass.showDialog(MapDoc, "", "", True, False, False, False)
                        ' The count is echoed on the command line before the helper instance is
                        ' finalised.
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & pDGMCommRetVal.ToString & " Objekte abgefragt", True)
                        hmClass.myFinalize()
                        If pDGMCommRetVal > 0 Then
                            MsgBox("Bitte Zeichung mit Speichern beenden und neu öffnen, damit die abgefragten Objekt von OoC in den Kern geladen werden können", MsgBoxStyle.OkOnly, "TORTERIODwgQuery - OoC")
                        End If
                        hmClass = Nothing
                    Catch ex As Exception
                        ' An exception inside the dialog call becomes a message tagged with its
                        ' source name; the outer Finally and the flag restore still run.
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler aufgetreten", "TORTERIO.HMap.HMapLoad.HMapCommands.TORTERIODwgQuery", ex)
                    End Try
                Finally
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try
                If TORTERIOLastError < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
                ' Runs after the messages are shown, whether or not the inner Catch fired, since
                ' that Catch swallows the exception.
                OOCMainUI.OOCKernelConnDoc.AcadEventsActive = pOOCKernelConnDocEventsOrigValue
            End Sub


            ''' <summary>
            ''' Annotation creation is delegated to OOCDocCommands; UsePickSet passes a preselection
            ''' on to it.
            ''' </summary>
            <CommandMethod("OOCCreateAnnoFromGeoms", CommandFlags.UsePickSet)>
            Shared Sub OOCCreateAnnoFromGeoms()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                OOCDocCommands.OOCCreateAnnoFromGeoms()
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub
            ''' <summary>
            ''' Marks near-duplicate vertices of the chosen polylines. All grip points are collected
            ''' once each; then every point gets a Line to the first later point whose X and Y each
            ''' differ by less than the entered distance, unless both differ by 1e-6 or less. The
            ''' lines go to model space in one transaction, committed only when the whole run
            ''' finishes.
            ''' </summary>
            <CommandMethod("OOCFindEqualVertices", CommandFlags.UsePickSet)>
            Shared Sub OOCFindEqualVertices()

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim AcadOrigModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                Try
                    Try
                        ' The lock is taken before the transaction and released after it in
                        ' Finally.
                        AcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                        DocLock = AcadDoc.LockDocument()
                        AcadTrans = AcadDoc.TransactionManager.StartTransaction
                        ' Model space is opened for write because marker lines are appended to it.
                        AcadOrigModelSpaceBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                        ' Only LwPolyline entities are selectable, on any layer ("*").
                        Dim pSS As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(
                                            AcadDoc.Editor,
                                            "LwPolyline",
                                            "*", True, True, "Polylinien wählen: ")
                        ' An empty or cancelled selection ends the command without a message.
                        If pSS IsNot Nothing AndAlso pSS.GetObjectIds.Length > 0 Then
                            ' GetDistance accepts a typed value or two picked points. A cancelled
                            ' prompt ends the command silently, while zero or a negative value
                            ' adds a message.
                            Dim pDeltaValueRes = AcadDoc.Editor.GetDistance("Distanz (deltaX/deltaY): ")
                            If pDeltaValueRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                                Dim pDeltaValue As Double = pDeltaValueRes.Value
                                If pDeltaValue > 0.0 Then
                                    'get all vertices
                                    Dim pPoints As New Autodesk.AutoCAD.Geometry.Point3dCollection
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "get Vertizes from Polylines", True)
                                    Dim pPloyProcCnt As Integer = 0
                                    ' First pass: the grip points of all selected polylines go
                                    ' into one list, each coordinate once, so a vertex shared by
                                    ' two polylines is compared only once.
                                    For Each AcadObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pSS.GetObjectIds
                                        If AcadObjID.IsValid AndAlso Not AcadObjID.IsErased Then
                                            pPloyProcCnt += 1
                                            ' Progress is shown every tenth polyline, e.g. "20
                                            ' polylines got (out of 57)".
                                            If pPloyProcCnt Mod 10 = 0 Then
                                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(pPloyProcCnt.ToString & " polylines got (out of " & pSS.GetObjectIds.Length.ToString & ")" & vbCr, False)
                                            End If
                                            Dim PLine As Autodesk.AutoCAD.DatabaseServices.Curve = TryCast(AcadTrans.GetObject(AcadObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Curve)
                                            Dim pGripPnts As Autodesk.AutoCAD.Geometry.Point3dCollection = New Autodesk.AutoCAD.Geometry.Point3dCollection
                                            ' For a polyline the stretch points are its vertices.
                                            PLine.GetStretchPoints(pGripPnts)
                                            If pGripPnts IsNot Nothing AndAlso pGripPnts.Count > 0 Then
                                                For Each CurVertex As Object In pGripPnts
                                                    Dim pPnt As Autodesk.AutoCAD.Geometry.Point3d = CType(CurVertex, Autodesk.AutoCAD.Geometry.Point3d)
                                                    If Not pPoints.Contains(pPnt) Then pPoints.Add(pPnt)
                                                Next
                                            End If
                                        End If
                                    Next
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & "compare Vertizes", True)
                                    ' Each pair is compared once, because the outer index runs to
                                    ' Count-2 and the inner one starts after it. 1000 points
                                    ' therefore give at most 1000·999/2 = 499500 comparisons.
                                    For myOuterCnt As Integer = 0 To pPoints.Count - 2
                                        ' Progress is shown every hundredth outer point.
                                        If myOuterCnt Mod 100 = 0 Then
                                            TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(myOuterCnt.ToString & " vertizes compared (out of " & pPoints.Count.ToString & ")" & vbCr, False)
                                        End If
                                        For myInnerCnt As Integer = myOuterCnt + 1 To pPoints.Count - 1
                                            Dim pOuterPnt As Autodesk.AutoCAD.Geometry.Point3d = pPoints(myOuterCnt)
                                            Dim pInnerPnt As Autodesk.AutoCAD.Geometry.Point3d = pPoints(myInnerCnt)
                                            Dim pDistX As Double = Math.Abs(pOuterPnt.X - pInnerPnt.X)
                                            ' The distance is tested per axis, so the search area
                                            ' is a square of side 2·delta, not a circle; Y is only
                                            ' computed once X qualifies. With delta 0.05, (10,10)
                                            ' and (10.03,10.04) match, while (10,10) and
                                            ' (10.03,10.06) do not.
                                            If pDistX < pDeltaValue Then
                                                Dim pDistY As Double = Math.Abs(pOuterPnt.Y - pInnerPnt.Y)
                                                If pDistY < pDeltaValue Then
                                                    ' Points that differ by no more than 1e-6 on both
                                                    ' axes count as the same vertex and get no line.
                                                    If pDistX > 0.000001 OrElse pDistY > 0.000001 Then
                                                        Dim mpLine As New Autodesk.AutoCAD.DatabaseServices.Line(pOuterPnt, pInnerPnt)
                                                        AcadOrigModelSpaceBTR.AppendEntity(mpLine)
                                                        AcadTrans.AddNewlyCreatedDBObject(mpLine, True)
                                                        ' Exit For leaves only the inner loop, so each point
                                                        ' gets at most one line, to the first later point in
                                                        ' list order that qualifies.
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & pPoints.Count.ToString & " vertizes compared                           ", True)
                                    ' The commit comes only after all lines are drawn. On the
                                    ' error paths the transaction is disposed uncommitted, and
                                    ' AutoCAD discards anything added.
                                    AcadTrans.Commit()
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Distanzwert muss > 0.0 sein")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in Vertex-Toleranz prüfen", ex)
                    End Try
                Finally
                    ' The transaction is disposed before the document lock, the reverse of the
                    ' order in which they were taken.
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try


                ' The message list is shown if any message at all was added during the command.
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > TORTERIOLastError Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
                ' Afterwards the command prompt is shown again and focus goes back to AutoCAD.
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()

            End Sub
            ''' <summary>
            ''' Moves vertices of work polylines onto target polylines. A vertex whose closest point
            ''' on an overlapping target lies within the first distance (and farther than 1e-7) goes
            ''' to the nearest target vertex within the second distance, or else to that closest
            ''' point. A DBPoint marks each old position, and all changes commit together.
            ''' </summary>
            <CommandMethod("OOCSnapToPoly", CommandFlags.UsePickSet)>
            Shared Sub OOCSnapToPoly()

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim AcadOrigModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing

                Try
                    AcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                    DocLock = AcadDoc.LockDocument()
                    AcadTrans = AcadDoc.TransactionManager.StartTransaction
                    AcadOrigModelSpaceBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                    Dim pTargetSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
                    Dim pTargetColl As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection

                    Dim pWorkSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
                    Dim pWorkColl As New Autodesk.AutoCAD.DatabaseServices.DBObjectCollection

                    Dim pSnapDist As Double = 0.0
                    Dim pSnapToleranz As Double = 0.0
                    ' The lower bound 1e-7 has two uses: both entered distances must exceed it,
                    ' and a vertex closer than it to a target counts as already on it and stays
                    ' unchanged.
                    Dim pDefTol As Double = 0.0000001

                    ' bOK chains the steps. Each block runs only if all earlier ones succeeded,
                    ' and a failed block prints its reason on the command line.
                    Dim bOK As Boolean = True
                    If bOK Then
                        pTargetSS = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(
                                            AcadDoc.Editor,
                                            "LwPolyline",
                                            "*", True, True, "Ziel-Polylinien wählen: ")
                        bOK = pTargetSS IsNot Nothing AndAlso pTargetSS.Count > 0
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                    End If

                    If bOK Then
                        ' Targets are opened for read only; entities that are not curves are
                        ' dropped by the TryCast.
                        For Each ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pTargetSS.GetObjectIds
                            If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                Dim PLine As Autodesk.AutoCAD.DatabaseServices.Curve = TryCast(AcadTrans.GetObject(ObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Curve)
                                If PLine IsNot Nothing Then pTargetColl.Add(PLine)
                            End If
                        Next
                        bOK = pTargetColl.Count > 0
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                    End If

                    If bOK Then
                        pWorkSS = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(
                                            AcadDoc.Editor,
                                            "LwPolyline",
                                            "*", True, True, "Polylinien zum Bereinigen wählen: ")
                        bOK = pWorkSS IsNot Nothing AndAlso pWorkSS.Count > 0
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                    End If

                    If bOK Then
                        For Each ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pWorkSS.GetObjectIds
                            If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                ' Work polylines are opened for write because SetPointAt changes
                                ' them below.
                                Dim PLine As Autodesk.AutoCAD.DatabaseServices.Curve = TryCast(AcadTrans.GetObject(ObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Curve)
                                If PLine IsNot Nothing Then pWorkColl.Add(PLine)
                            End If
                        Next
                        bOK = pWorkColl.Count > 0
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                    End If

                    If bOK Then
                        ' The first distance sets how far a vertex may lie from a target line and
                        ' still be moved. The second sets how close a target vertex must be to win
                        ' over the plain closest point.
                        Dim pDistRes = AcadDoc.Editor.GetDistance("Distanz (lotrecht zu Zielpoly): ")
                        bOK = pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK
                        If pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            pSnapDist = pDistRes.Value
                            bOK = pSnapDist > pDefTol
                        End If
                        ' Printed for a value at or below the tolerance and also for a cancelled
                        ' prompt.
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Abstand muß > 0.0 sein", True)
                    End If

                    If bOK Then
                        Dim pDistRes = AcadDoc.Editor.GetDistance("Distanz (zu naechstem Vertex auf Zielpoly): ")
                        bOK = pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK
                        If pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            pSnapToleranz = pDistRes.Value
                            bOK = pSnapToleranz > pDefTol
                        End If
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Abstand muß > 0.0 sein", True)
                    End If

                    If bOK Then
                        Dim pPolyProcCnt As Integer = 0 ' zum Anzeigen - Polylinien geprüft
                        Dim pVtxChangeCnt As Integer = 0 ' zum Anzeigen - Vertizies geändert
                        For Each pWorkPLine As Autodesk.AutoCAD.DatabaseServices.Polyline In pWorkColl
                            ' Polylines that were also chosen as targets are not changed.
                            If Not pTargetColl.Contains(pWorkPLine) Then

                                Dim pPntColl As New Autodesk.AutoCAD.Geometry.Point3dCollection
                                ' The work polyline's extents are grown by the snap distance on
                                ' each side, with Z set to 0. For example, extents (0,0)-(10,5)
                                ' with snap 0.5 become (-0.5,-0.5)-(10.5,5.5). The box is computed
                                ' once per polyline, before any of its vertices move.
                                Dim pExt As Autodesk.AutoCAD.DatabaseServices.Extents3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(pWorkPLine)
                                pExt.Set(
                                            New Autodesk.AutoCAD.Geometry.Point3d(pExt.MinPoint.X - pSnapDist, pExt.MinPoint.Y - pSnapDist, 0.0),
                                            New Autodesk.AutoCAD.Geometry.Point3d(pExt.MaxPoint.X + pSnapDist, pExt.MaxPoint.Y + pSnapDist, 0.0)
                                        )

                                ' Each vertex is read before the targets are scanned, so pVert
                                ' keeps the original position even after SetPointAt.
                                For myVertCnt As Integer = 0 To pWorkPLine.NumberOfVertices - 1
                                    Dim pVert As Autodesk.AutoCAD.Geometry.Point3d = pWorkPLine.GetPoint3dAt(myVertCnt)
                                    For Each pTargetPLine As Autodesk.AutoCAD.DatabaseServices.Polyline In pTargetColl
                                        Dim pTgtExt As Autodesk.AutoCAD.DatabaseServices.Extents3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(pTargetPLine)

                                        ' The four empty branches reject targets whose extents lie
                                        ' wholly left of, right of, below or above the grown box;
                                        ' only overlapping targets reach the Else.
                                        If pTgtExt.MaxPoint.X < pExt.MinPoint.X Then
                                        ElseIf pTgtExt.MinPoint.X > pExt.MaxPoint.X Then
                                        ElseIf pTgtExt.MaxPoint.Y < pExt.MinPoint.Y Then
                                        ElseIf pTgtExt.MinPoint.Y > pExt.MaxPoint.Y Then

                                        Else

                                            Dim pVertToCmp As Autodesk.AutoCAD.Geometry.Point3d
                                            ' With extend False, the closest point lies on the
                                            ' target itself, not on its prolongation.
                                            pVertToCmp = pTargetPLine.GetClosestPointTo(pVert, False)
                                            Dim pDist = pVertToCmp.DistanceTo(pVert)
                                            If pDist <= pSnapDist AndAlso pDist > pDefTol Then
                                                Dim pSnapPntColl As New Autodesk.AutoCAD.Geometry.Point3dCollection
                                                ' The target's stretch points are its vertices; the
                                                ' loop keeps the nearest one within the vertex
                                                ' tolerance.
                                                pTargetPLine.GetStretchPoints(pSnapPntColl)
                                                Dim pMinDistTgt As Double = Double.MaxValue
                                                Dim pC1 As New Autodesk.AutoCAD.Geometry.Point3d

                                                For Each CurPntNode As Object In pSnapPntColl
                                                    Dim pCurPnt As Autodesk.AutoCAD.Geometry.Point3d = CType(CurPntNode, Autodesk.AutoCAD.Geometry.Point3d)
                                                    Dim pDistTgt As Double = pCurPnt.DistanceTo(pVert)
                                                    If pDistTgt <= pSnapToleranz AndAlso
                                                        pDistTgt < pMinDistTgt Then
                                                        pMinDistTgt = pDistTgt
                                                        pC1 = pCurPnt
                                                    End If
                                                Next
                                                ' pMinDistTgt stays at Double.MaxValue when no
                                                ' target vertex lies within tolerance, and the
                                                ' vertex then goes to the closest point on the line.
                                                ' With tolerance 0.2, a target vertex 0.15 away
                                                ' wins; at 0.3 away the projected point is used.
                                                If pMinDistTgt <= pSnapToleranz Then
                                                    ' SetPointAt takes a 2D point, so only X and Y
                                                    ' change and the polyline keeps its elevation.
                                                    pWorkPLine.SetPointAt(myVertCnt, New Autodesk.AutoCAD.Geometry.Point2d(pC1.X, pC1.Y))
                                                Else
                                                    pWorkPLine.SetPointAt(myVertCnt, New Autodesk.AutoCAD.Geometry.Point2d(pVertToCmp.X, pVertToCmp.Y))
                                                End If
                                                ' A DBPoint is left at the vertex's old position as
                                                ' a visible marker of each change.
                                                Dim mPoint As New Autodesk.AutoCAD.DatabaseServices.DBPoint(pVert)
                                                AcadOrigModelSpaceBTR.AppendEntity(mPoint)
                                                AcadTrans.AddNewlyCreatedDBObject(mPoint, True)
                                                pVtxChangeCnt += 1

                                                ' Exit For leaves the target loop, so a vertex moves
                                                ' at most once, to the first overlapping target in
                                                ' selection order that is close enough.
                                                Exit For
                                            End If

                                        End If
                                    Next
                                Next
                                pPolyProcCnt += 1
                                ' The counter line is rewritten after every work polyline.
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & pPolyProcCnt.ToString & " Polylinien bereinigt (Vertizes korrigiert: " & pVtxChangeCnt.ToString & ")", False)
                            End If
                        Next
                        ' All vertex moves and marker points are committed together. An exception
                        ' leaves the transaction uncommitted, and the Finally disposes it,
                        ' discarding them.
                        AcadTrans.Commit()
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in Vertex-Toleranz prüfen", ex)
                Finally
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try

                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > TORTERIOLastError Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End Sub

            ''' <summary>
            ''' Checks one polyline selection in two passes, each with its own transaction and a
            ''' freshly built myPoly list. Pass SnapTypeA takes polylines on layer "NG" and looks
            ''' for each vertex's nearest vertex on an overlapping non-NG polyline: below the snap
            ''' distance that vertex is moved onto it, otherwise within the search distance a helper
            ''' line is drawn. Pass SnapTypeB draws helper lines from the vertices of non-NG
            ''' polylines to the closest points of other non-NG polylines within reach.
            ''' </summary>
            <CommandMethod("OOCSnapToPoly2", CommandFlags.UsePickSet)>
            Shared Sub OOCSnapToPoly2()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim AcadOrigModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                Try
                    AcadDoc = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                    DocLock = AcadDoc.LockDocument()

                    Dim pSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
                    Dim pPLines As Collection = Nothing
                    Dim pSearchDist As Double = 0.0
                    Dim pSnapDist As Double = 0.0
                    ' With pDefTol 0, both distances need only be positive, and the comparisons
                    ' skip only exactly coincident points.
                    Dim pDefTol As Double = 0.0

                    Dim bOK As Boolean = True
                    If bOK Then
                        pSS = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(
                                            AcadDoc.Editor,
                                            "LwPolyline",
                                            "*", True, True, "Polylinien wählen: ")
                        ' An empty or cancelled selection stops both passes with a message.
                        bOK = pSS IsNot Nothing AndAlso pSS.GetObjectIds.Length > 0
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                    End If

                    If bOK Then
                        Dim pDistRes = AcadDoc.Editor.GetDistance("Distanz, bei der Hilfslinien gezeichnet werden: ")
                        bOK = pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK
                        If pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            pSearchDist = pDistRes.Value
                            bOK = pSearchDist > pDefTol
                        End If
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Abstand muß > " & pDefTol.ToString & " sein", True)
                    End If

                    If bOK Then
                        Dim pDistRes = AcadDoc.Editor.GetDistance("Distanz, bei der autom. bereinigt wird: ")
                        bOK = pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK
                        If pDistRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            pSnapDist = pDistRes.Value
                            ' The snap distance must lie strictly between 0 and the search
                            ' distance, e.g. search 1.0 and snap 0.2; other values are refused
                            ' with the message below.
                            bOK = pSnapDist > pDefTol AndAlso pSnapDist < pSearchDist
                        End If
                        If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Abstand muß > " & pDefTol.ToString & " und kleiner " & pSearchDist.ToString & " sein", True)
                    End If

                    ' mySnapMode selects the pass and also names the helper-line layer. The loop
                    ' runs SnapTypeA, then SnapTypeB, then exits.
                    Dim mySnapMode As String = "SnapTypeA"
                    Do While bOK

                        Dim pPolyProcCnt As Integer = 0 ' zum Anzeigen - Polylinien geprüft
                        Dim pLinesCreatedCnt As Integer = 0 ' zum Anzeigen - Linien erzeugt
                        Dim pVtxChangeCnt As Integer = 0 ' zum Anzeigen - Vertizies geändert
                        ' A new transaction per pass lets pass B read the vertex moves committed
                        ' by pass A.
                        AcadTrans = AcadDoc.TransactionManager.StartTransaction
                        AcadOrigModelSpaceBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                        ' createLayer supplies a layer in colour 7, named after the pass, for
                        ' every helper line of this pass.
                        Dim pLayerID As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(AcadTrans, AcadDoc.Database, mySnapMode, 7)

                        ' The polyline list is built at the start of each pass, keyed by hex
                        ' handle, so each pass reads the polylines through its own transaction.
                        If bOK AndAlso pPLines Is Nothing Then
                            pPLines = New Collection
                            For Each ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pSS.GetObjectIds
                                If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                                    Dim PLine As Autodesk.AutoCAD.DatabaseServices.Polyline = TryCast(AcadTrans.GetObject(ObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Polyline)
                                    ' The key is the hex handle. Handles are unique within a
                                    ' database, so Collection.Add never meets a duplicate key.
                                    If PLine IsNot Nothing Then pPLines.Add(New myPoly(PLine, pSearchDist), Hex(PLine.Handle.Value))
                                End If
                            Next
                            ' A pass with no readable polylines stops the loop with a message.
                            bOK = pPLines.Count > 0
                            If Not bOK Then TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine (gültigen) Elemente gewählt", True)
                        End If

                        If bOK Then
                            For Each pPline As myPoly In pPLines
                                ' Pass A only starts from NG polylines; non-NG polylines serve
                                ' only as targets there.
                                If pPline.PolyObj.Layer = "NG" AndAlso mySnapMode = "SnapTypeA" Then
                                    For Each pTgtPLine As myPoly In pPLines
                                        ' compareExtents tests this polyline's raw extents against
                                        ' the target's extents grown by the search distance, so
                                        ' only nearby targets are scanned vertex by vertex.
                                        If pTgtPLine.PolyObj.Layer <> "NG" AndAlso
                                            pPline.compareExtents(pTgtPLine, pSearchDist) Then
                                            ' Grip points are cached per myPoly, so each
                                            ' polyline's vertices are read once per pass until
                                            ' updateValues clears them.
                                            Dim pPntColl As Autodesk.AutoCAD.Geometry.Point3dCollection = pPline.getPoints
                                            Dim pTgtPntColl As Autodesk.AutoCAD.Geometry.Point3dCollection = pTgtPLine.getPoints
                                            For Each pCurPntNode As Object In pPntColl
                                                Dim pCurPnt As Autodesk.AutoCAD.Geometry.Point3d = CType(pCurPntNode, Autodesk.AutoCAD.Geometry.Point3d)
                                                Dim pMinDistTgt As Double = Double.MaxValue
                                                Dim pC2 As New Autodesk.AutoCAD.Geometry.Point3d

                                                For Each pCurTargPntNode As Object In pTgtPntColl
                                                    Dim pCurTargPnt As Autodesk.AutoCAD.Geometry.Point3d = CType(pCurTargPntNode, Autodesk.AutoCAD.Geometry.Point3d)
                                                    Dim pDistTgt As Double = pCurPnt.DistanceTo(pCurTargPnt)
                                                    ' The nearest target vertex within the search
                                                    ' distance is kept; a coincident vertex (distance 0)
                                                    ' fails the pDefTol test and is skipped.
                                                    If pDistTgt <= pSearchDist AndAlso
                                                        pDistTgt > pDefTol AndAlso
                                                        pDistTgt < pMinDistTgt Then
                                                        pMinDistTgt = pDistTgt
                                                        pC2 = pCurTargPnt
                                                    End If
                                                Next
                                                ' This test is strict, so a target vertex at exactly
                                                ' the search distance is found above but gets
                                                ' neither a move nor a line.
                                                If pMinDistTgt < pSearchDist Then

                                                    ' With search 1.0 and snap 0.2, a target vertex 0.15
                                                    ' away is moved onto the NG vertex, while one 0.6
                                                    ' away gets a helper line.
                                                    If pMinDistTgt < pSnapDist Then 'Vertex auf Vertex korrigieren
                                                        ' The target is reopened for write through its
                                                        ' ObjectId, since myPoly holds it only for read.
                                                        Dim pPoly2Change As Autodesk.AutoCAD.DatabaseServices.Polyline = CType(AcadTrans.GetObject(
                                                                pTgtPLine.PolyObj.ObjectId,
                                                                Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Polyline)
                                                        For myPntClcCnt As Integer = 0 To pPoly2Change.NumberOfVertices - 1
                                                            Dim pMyOtherCheckP2Ch As Autodesk.AutoCAD.Geometry.Point3d = pPoly2Change.GetPoint3dAt(myPntClcCnt)
                                                            ' pC2 came from this same polyline's stretch points,
                                                            ' so a distance of exactly 0.0 identifies the vertex
                                                            ' to move.
                                                            If pMyOtherCheckP2Ch.DistanceTo(pC2) = 0.0 Then
                                                                pPoly2Change.SetPointAt(myPntClcCnt, New Autodesk.AutoCAD.Geometry.Point2d(pCurPnt.X, pCurPnt.Y))
                                                                ' updateValues refreshes the cached extents and
                                                                ' drops the cached points, so later comparisons see
                                                                ' the moved vertex.
                                                                pTgtPLine.updateValues(pPoly2Change, pSearchDist)

                                                                pVtxChangeCnt += 1
                                                                Exit For
                                                            End If
                                                        Next
                                                    Else 'Neue Linie
                                                        ' Above the snap distance nothing moves; a line from
                                                        ' the NG vertex to the target vertex marks the gap
                                                        ' on the pass layer.
                                                        Dim pLinie As New Autodesk.AutoCAD.DatabaseServices.Line(pCurPnt, pC2)
                                                        pLinie.LayerId = pLayerID
                                                        AcadOrigModelSpaceBTR.AppendEntity(pLinie)
                                                        AcadTrans.AddNewlyCreatedDBObject(pLinie, True)
                                                        pLinesCreatedCnt += 1
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                ElseIf pPline.PolyObj.Layer <> "NG" AndAlso mySnapMode = "SnapTypeB" Then
                                    For Each pTgtPLine As myPoly In pPLines
                                        ' Pass B skips NG polylines as sources and as targets, and
                                        ' excludes the polyline itself through its Key.
                                        If pTgtPLine.PolyObj.Layer <> "NG" AndAlso
                                            pPline.Key <> pTgtPLine.Key AndAlso
                                            pPline.compareExtents(pTgtPLine, pSearchDist) Then
                                            Dim pPntColl As Autodesk.AutoCAD.Geometry.Point3dCollection = pPline.getPoints
                                            For Each pCurPntNode As Object In pPntColl
                                                Dim pCurPnt As Autodesk.AutoCAD.Geometry.Point3d = CType(pCurPntNode, Autodesk.AutoCAD.Geometry.Point3d)
                                                ' The closest point lies on the target's own
                                                ' segments with no extension, so a vertex can pair
                                                ' with a point between two target vertices.
                                                Dim pC2 As Autodesk.AutoCAD.Geometry.Point3d = pTgtPLine.PolyObj.GetClosestPointTo(pCurPnt, False)
                                                Dim pDistTgt As Double = pCurPnt.DistanceTo(pC2)
                                                ' Every target within reach gets its own helper
                                                ' line; this pass moves nothing.
                                                If pDistTgt <= pSearchDist AndAlso
                                                    pDistTgt > pDefTol Then 'auf Liniensnap
                                                    Dim pLinie As New Autodesk.AutoCAD.DatabaseServices.Line(pCurPnt, pC2)
                                                    pLinie.LayerId = pLayerID
                                                    AcadOrigModelSpaceBTR.AppendEntity(pLinie)
                                                    AcadTrans.AddNewlyCreatedDBObject(pLinie, True)
                                                    pLinesCreatedCnt += 1
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                                pPolyProcCnt += 1
                                ' Progress is shown every tenth polyline, and the full count is
                                ' printed once the pass ends.
                                If pPolyProcCnt Mod 10 = 0 Then
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & mySnapMode & ": " & pPolyProcCnt.ToString & " Polylinien geprueft (Linien erzeugt: " & pLinesCreatedCnt.ToString & "/Verizes korrigiert: " & pVtxChangeCnt.ToString & ")", False)
                                End If
                            Next
                        End If
                        ' Committing here stores the pass's changes before the next pass starts a
                        ' new transaction.
                        AcadTrans.Commit()
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                        ' pPLines is cleared because its myPoly entries hold objects opened in the
                        ' transaction just disposed; the next pass rebuilds it.
                        pPLines = Nothing
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCr & mySnapMode & ": " & pPolyProcCnt.ToString & " Polylinien geprueft (Linien erzeugt: " & pLinesCreatedCnt.ToString & "/Verizes korrigiert: " & pVtxChangeCnt.ToString & ")", True)
                        If mySnapMode = "SnapTypeA" Then
                            mySnapMode = "SnapTypeB"
                        Else
                            Exit Do
                        End If

                    Loop

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in Vertex-Toleranz prüfen", ex)
                Finally
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try

                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > TORTERIOLastError Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End Sub

            ''' <summary>
            ''' Creates a boundary curve around a picked point from line-like entities in the
            ''' current view. The steps are: corners of the active view, a base selection filtered
            ''' by "*Line*", prepared boundary data, the user's inner point, then findOutline. The
            ''' curve found is appended to model space and committed; any failing step adds a
            ''' message instead, and nothing is committed.
            ''' </summary>
            <CommandMethod("OOCBPoly")>
            Shared Sub OOCBPoly()

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim pBPolData As TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly.BPolyData = Nothing

                Try
                    Try

                        AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                        DocLock = AcadDoc.LockDocument()
                        AcadTrans = AcadDoc.TransactionManager.StartTransaction
                        ' The selection is limited to the area of the active view, so boundary
                        ' entities outside it are not considered.
                        Dim pActViewPortCornersColl As Autodesk.AutoCAD.Geometry.Point3dCollection =
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly.getActiveViewPortCorners(AcadDoc, AcadTrans, "Ungültige Koordinatenermittlung der Limits der aktuellen Ansicht")

                        Dim AcadModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord =
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                        Dim CurrentSS2Check As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
                        CurrentSS2Check = TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly.getBaseSelection(AcadDoc, AcadTrans, pActViewPortCornersColl, "*Line*", "*")
                        If CurrentSS2Check IsNot Nothing AndAlso CurrentSS2Check.Count > 0 Then

                            ' pBPolData is released through its own myFinalize in Finally, before
                            ' the transaction and the lock are disposed.
                            pBPolData = TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly.prepareBaseSelection(AcadDoc, AcadTrans, CurrentSS2Check) 'prepare data
                            If pBPolData IsNot Nothing AndAlso pBPolData.isReady Then
                                Dim mOuterPoint As Autodesk.AutoCAD.Geometry.Point3d =
                                        TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly.getInnerPoint(AcadDoc, "Punkt in Fläche zeigen: ", "Ungültiger Punkt oder Punktwahl abgebrochen")
                                Dim pDGMBPoly As Autodesk.AutoCAD.DatabaseServices.Curve _
                                        = TORTERIO.TORTERIOAcadConn.TORTERIOAcBPoly.findOutline(AcadDoc, AcadTrans, mOuterPoint, pBPolData)
                                If pDGMBPoly IsNot Nothing Then
                                    AcadModelSpaceBTR.AppendEntity(pDGMBPoly)
                                    AcadTrans.AddNewlyCreatedDBObject(pDGMBPoly, True)
                                    AcadTrans.Commit()
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Grenzpolylinie nicht erstellbar")
                                End If
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Grenzelementdaten")
                            End If
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Grenzelemente wählbar")
                        End If
                    Catch ex As Exception
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex)
                    End Try
                Finally
                    If pBPolData IsNot Nothing Then
                        pBPolData.myFinalize()
                        pBPolData = Nothing
                    End If
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try

                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() > TORTERIOLastError Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

            End Sub

            ''' <summary>
            ''' Like OOCPlot, the Fdo commands delegate to OOCFdoLink_internal and show only the
            ''' errors added since the start.
            ''' </summary>
            <CommandMethod("OOCFdoColorize", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCFdoColorize()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                OOCFdoLink_internal.OOCFdoColorize()
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub
            ''' <summary>
            ''' Comparison is delegated in the same way and uses the same flag set as OOCPlot.
            ''' </summary>
            <CommandMethod("OOCFdoCompare", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCFdoCompare()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                OOCFdoLink_internal.OOCFdoCompare()
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub

            ''' <summary>
            ''' Geometry import is delegated the same way; errors added by the import are shown at
            ''' the end.
            ''' </summary>
            <CommandMethod("OOCFdoGeomImport", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCFdoGeomImport()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                OOCFdoLink_internal.OOCFdoGeomImport()
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub

            ''' <summary>
            ''' Reads the feature data of a picked object and passes it on only when all five
            ''' address keys STRASSENAME, NR_1, NR_1Z, NR_2 and NR_2Z are present. A Nothing result,
            ''' as after a cancelled pick, ends silently, while a feature without these keys adds a
            ''' message. NoPaperSpace blocks the command in paper space.
            ''' </summary>
            <CommandMethod("OOCFdoAdresse", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoPaperSpace)>
            Shared Sub OOCFdoAdresse()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()

                Try
                    Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                    Dim pFeatInfo = TORTERIO.TORTERIOFdoConn.getFdoFeatureData(pAcadDoc, "Objekt für Adresse wählen: ")
                    If pFeatInfo IsNot Nothing AndAlso
                        pFeatInfo.ContainsKey("STRASSENAME") AndAlso
                        pFeatInfo.ContainsKey("NR_1") AndAlso
                        pFeatInfo.ContainsKey("NR_1Z") AndAlso
                        pFeatInfo.ContainsKey("NR_2") AndAlso
                        pFeatInfo.ContainsKey("NR_2Z") Then

                        If OOCDocCommands.setAdresseAttributes(pFeatInfo) Then
                        Else

                        End If
                    Else
                        If pFeatInfo IsNot Nothing Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekt enthält keine Adressinformationen wie 'STRASSENAME', 'NR_1', 'NR_1Z', 'NR_2', 'NR_2Z'")
                        End If
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler:", ex)
                End Try
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub

            ''' <summary>
            ''' The export is delegated to the DevEnv control, and any exception becomes one
            ''' message.
            ''' </summary>
            <CommandMethod("OOCShpExportPrimitiv", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCShpExportPrimitiv()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                Try
                    pOOCDevEnv.ExportPrimitiv()
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler in OOCShpExportPrimitiv", ex)
                End Try
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub

            ''' <summary>
            ''' Copies text contents into a kernel attribute. The user picks one text, and all
            ''' entities of its DXF class on its layer are taken. For each text, the element of the
            ''' chosen theme at the text position is looked up; when there is exactly one and it
            ''' carries the named attribute with a different value, that value is replaced. The
            ''' collected changes go to Kernel_GeomModified_Attributes after the transaction closes,
            ''' and only if no step failed.
            ''' </summary>
            <CommandMethod("OOCAttFromText", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCAttFromText()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                Dim pKernelConnDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
                ' Needs the kernel document connection of the active drawing; without it only a
                ' message is added.
                If pKernelConnDoc IsNot Nothing Then
                    Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = pKernelConnDoc.AcadDoc
                    Dim pDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                    Dim pAcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                    Dim pThemeID As Integer = -1
                    Dim pGeomChangedId As New OOCKernel.TORTERIOArray
                    Dim pGeomChangedAtt As New OOCKernel.TORTERIOArray

                    Dim bOK As Boolean = True
                    Try
                        pDocLock = pAcadDoc.LockDocument
                        pAcadTrans = pAcadDoc.TransactionManager.StartTransaction

                        Dim pSelID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                        If bOK Then
                            ' The pick is limited to entities whose type matches "*TEXT*".
                            pSelID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName_asID(pAcadTrans, pAcadDoc,
                                                                                             "Text auswählen (um Layer zu zeigen, es werden alle Texte des gleichen Layers herangezogen): ",
                                                                                             "*TEXT*")
                            bOK = pSelID.IsValid AndAlso Not pSelID.IsErased
                        End If

                        Dim pSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
                        If bOK Then
                            Dim pLayerName As String = DirectCast(pAcadTrans.GetObject(pSelID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity).Layer
                            ' Selects every entity of the picked entity's DXF class on its layer,
                            ' without a prompt message. For example, picking a TEXT on layer
                            ' "KANAL" selects all TEXT entities on "KANAL".
                            pSS = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(pAcadDoc.Editor, pSelID.ObjectClass.DxfName, pLayerName, True, False, "")
                            bOK = pSS IsNot Nothing AndAlso pSS.GetObjectIds.Length > 0
                        End If

                        If bOK Then
                            ' The theme ID is asked for as a positive double and converted with
                            ' CInt, which rounds .5 to the nearest even number: 12.6 becomes 13
                            ' and 12.5 becomes 12.
                            Dim pIntOptions As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions("OOCThemeID fuer Zuweisung: ")
                            pIntOptions.AllowNegative = False
                            pIntOptions.AllowNone = False
                            pIntOptions.AllowZero = False
                            Dim pIntResult = pAcadDoc.Editor.GetDouble(pIntOptions)
                            If pIntResult IsNot Nothing AndAlso
                                pIntResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                                pIntResult.Value > 0.0 Then
                                pThemeID = CInt(pIntResult.Value)
                            Else
                                bOK = False
                            End If
                        End If

                        Dim pAttributName As String = ""
                        If bOK Then
                            Dim pStringResult = pAcadDoc.Editor.GetString("OOCAttributBezeichnung: ")
                            If pStringResult IsNot Nothing AndAlso
                                pStringResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                                pStringResult.StringResult.Trim.Length > 0 Then
                                ' The attribute name is trimmed and upper-cased, then looked up as
                                ' "TORTERIOKey_" plus that name.
                                pAttributName = pStringResult.StringResult.Trim.ToUpper
                            Else
                                bOK = False
                            End If
                        End If

                        If bOK Then
                            For Each myObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pSS.GetObjectIds
                                Dim pSourceText As String
                                Dim pWorkPoint As New Autodesk.AutoCAD.Geometry.Point3d
                                Dim pWorkEnt As Autodesk.AutoCAD.DatabaseServices.Entity = CType(pAcadTrans.GetObject(myObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                                pSourceText = ""
                                ' Only DBText and AttributeReference supply text. Any other type
                                ' sets bOK to False, which skips this entity, all remaining ones
                                ' and the final kernel update.
                                Select Case pWorkEnt.GetType.Name
                                    Case GetType(Autodesk.AutoCAD.DatabaseServices.DBText).Name
                                        pWorkPoint = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(CType(pWorkEnt, Autodesk.AutoCAD.DatabaseServices.DBText))
                                        pSourceText = CType(pWorkEnt, Autodesk.AutoCAD.DatabaseServices.DBText).TextString
                                    Case GetType(Autodesk.AutoCAD.DatabaseServices.AttributeReference).Name
                                        pWorkPoint = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(CType(pWorkEnt, Autodesk.AutoCAD.DatabaseServices.AttributeReference))
                                        pSourceText = CType(pWorkEnt, Autodesk.AutoCAD.DatabaseServices.AttributeReference).TextString
                                    Case Else
                                        bOK = False
                                End Select
                                If bOK Then
                                    ' The kernel is asked for elements of the chosen theme at the
                                    ' text's position point.
                                    Dim pGeomCand As OOCKernel.TORTERIOArray = pKernelConnDoc.Kernel_GetElementsByPoint(pThemeID, New OOCKernel.OOCGeom.OOCGeomBaseXYZR(pWorkPoint.X, pWorkPoint.Y, pWorkPoint.Z))
                                    If pGeomCand IsNot Nothing AndAlso pGeomCand.Count > 0 Then
                                        ' Exactly one element is required. With none, the text is
                                        ' skipped silently; with more than one, a theme error
                                        ' message is added.
                                        If pGeomCand.Count = 1 Then
                                            Dim pGeomFound As OOCKernel.OOCGeom.OOCGeomBase = CType(pGeomCand(0), OOCKernel.OOCGeom.OOCGeomBase)
                                            Dim pAtts As Collection = pGeomFound.Attributes
                                            If pAtts.Contains("TORTERIOKey_" & pAttributName) Then
                                                Dim pAttSource As OOCKernel.TORTERIOAttribute = CType(pAtts("TORTERIOKey_" & pAttributName), OOCKernel.TORTERIOAttribute)
                                                ' Values are compared as strings, and an unchanged
                                                ' value is not collected, so only real changes reach
                                                ' the kernel.
                                                If pAttSource.Value.ToString <> pSourceText Then
                                                    pAttSource.Value = pSourceText
                                                    ' The two lists run in parallel: index i of
                                                    ' pGeomChangedId and of pGeomChangedAtt belong to
                                                    ' the same element.
                                                    pGeomChangedId.Add(pGeomFound.ExternalID)
                                                    pGeomChangedAtt.Add(pAtts)
                                                End If
                                            End If
                                        Else
                                            'Mehr als ein Objekt -> Fehlermeldung
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOC-Themenfehler, an Position " & pWorkPoint.ToString & " mehr als ein Objekt in Thema " & pThemeID.ToString & " vorhanden")
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        ' The transaction only read entities, so committing it changes nothing in
                        ' the drawing.
                        pAcadTrans.Commit()
                        pAcadTrans.Dispose()
                        pAcadTrans = Nothing

                    Catch ex As Exception

                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex)
                        bOK = False
                    Finally
                        If pAcadTrans IsNot Nothing Then
                            pAcadTrans.Dispose()
                            pAcadTrans = Nothing
                        End If
                        If pDocLock IsNot Nothing Then
                            pDocLock.Dispose()
                            pDocLock = Nothing
                        End If
                    End Try
                    ' The kernel is updated after the lock is released and only if no step failed;
                    ' an empty change list is still passed on.
                    If bOK Then pKernelConnDoc.Kernel_GeomModified_Attributes(pThemeID, pGeomChangedId, pGeomChangedAtt)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Zeichnung für OOC als aktiv erkannt")
                End If
                If TORTERIOLastError < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End Sub

            ''' <summary>
            ''' Reads a semicolon-separated text file and writes its values into kernel attributes
            ''' of one theme. The first line names the ID attribute followed by the attributes to
            ''' set; each later line holds an ID and the values in the same column order. Elements
            ''' (all of the theme, or those with a given OOCObjectID) are matched by their ID
            ''' attribute's value. Example: header "SCHACHT;DN;MAT" and line "s12;300;PVC" set DN to
            ''' "300" and MAT to "PVC" on the element whose SCHACHT value is "S12".
            ''' </summary>
            <CommandMethod("OOCAttFromFile", CommandFlags.UsePickSet Or CommandFlags.Redraw Or CommandFlags.NoMultiple Or CommandFlags.InProgress Or CommandFlags.NoInternalLock Or CommandFlags.Interruptible Or CommandFlags.NoHistory)>
            Shared Sub OOCAttFromFile()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                Dim pKernelConnDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
                If pKernelConnDoc IsNot Nothing Then
                    Dim pFileContent As String = ""
                    ' CheckFileExists makes the dialog refuse names of files that do not exist;
                    ' the FileExists call below checks again.
                    Dim fbd As New System.Windows.Forms.OpenFileDialog()
                    fbd.CheckFileExists = True
                    fbd.Multiselect = False
                    If fbd.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                        If FileIO.FileSystem.FileExists(fbd.FileName) Then
                            Try
                                pFileContent = My.Computer.FileSystem.ReadAllText(fbd.FileName)
                            Catch ex As Exception
                                pFileContent = ""
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Datei '" & fbd.FileName & "'")
                            End Try

                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültige Datei ausgewählt")
                        End If
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Dateiauswahl abgebrochen")
                    End If

                    If pFileContent.Trim.Length > 0 Then
                        ' Line feeds are removed and the text is split at carriage returns. CRLF
                        ' and CR-only files therefore split into lines, while an LF-only file
                        ' stays one line and is reported as having no data lines.
                        Dim pDataTexts() As String = Split(pFileContent.Replace(vbLf, ""), vbCr)
                        ' In the header, column 0 is the ID attribute name and columns 1 and up
                        ' are the names of the attributes to set.
                        Dim pSplitted() As String = pDataTexts(0).Split(";"c)
                        Dim pIDKey As String = pSplitted(0).Trim
                        If pIDKey.Trim.Length = 0 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Erste Zeile ungültig, enthält keine Bezeichnung für das ID-Attribut")
                        ElseIf pSplitted.GetUpperBound(0) < 1 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Erste Zeile ungültig, enthält keine Bezeichnungen für OOC-Attribute")
                        ElseIf pDataTexts.GetUpperBound(0) < 1 Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Textdatei enthält keine Datenzeilen")
                        Else
                            Dim myParam As New Collection

                            ' Keys are the trimmed, upper-cased first column with the
                            ' "TORTERIOKey_" prefix. The first occurrence wins and later
                            ' duplicates are only reported. Empty lines (as after a last line
                            ' break) are skipped.
                            For Each myDataLine As String In pDataTexts
                                If myDataLine.Trim.Length = 0 Then Continue For
                                Dim pLineSplitted As String() = myDataLine.Split(";"c)
                                Dim pAttCollSearch As New ArrayList
                                Dim myKey As String = "TORTERIOKey_" & pLineSplitted(0).Trim.ToUpper
                                For rowCnt As Integer = 1 To pLineSplitted.GetUpperBound(0)
                                    ' Values are trimmed; column i of a line lands at index i-1 of
                                    ' its list.
                                    pAttCollSearch.Add(pLineSplitted(rowCnt).Trim)
                                Next
                                ' The header line itself is also stored, keyed by its ID column
                                ' name like any data line.
                                If Not myParam.Contains(myKey) Then
                                    myParam.Add(pAttCollSearch, myKey)
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Doppelter Key in ASCII-Datei ('" & pLineSplitted(0).Trim & "')")
                                End If

                            Next

                            Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = pKernelConnDoc.AcadDoc
                            Dim pDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                            Dim pAcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                            Dim pThemeID As Integer = -1
                            Dim pObjectID As Integer = -1
                            Dim bOK As Boolean = True
                            Try
                                pDocLock = pAcadDoc.LockDocument
                                pAcadTrans = pAcadDoc.TransactionManager.StartTransaction
                                If bOK Then
                                    Dim pIntOptions As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions("OOCThemeID fuer Zuweisung: ")
                                    pIntOptions.AllowNegative = False
                                    pIntOptions.AllowNone = False
                                    pIntOptions.AllowZero = False
                                    Dim pIntResult = pAcadDoc.Editor.GetDouble(pIntOptions)
                                    If pIntResult IsNot Nothing AndAlso
                                        pIntResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                                        pIntResult.Value > 0.0 Then
                                        pThemeID = CInt(pIntResult.Value)
                                    Else
                                        bOK = False
                                    End If
                                End If
                                If bOK Then
                                    ' Any negative object ID, e.g. -1, selects all elements of the
                                    ' theme. A positive value selects only elements whose
                                    ' OOCObjectID attribute equals it as text, and zero is
                                    ' refused.
                                    Dim pIntOptions As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions("OOCObjectID fuer Zuweisung (-1 für alle OOC-Objekte im angegebenen OOCTheme): ")
                                    pIntOptions.AllowNegative = True
                                    pIntOptions.AllowNone = False
                                    pIntOptions.AllowZero = False
                                    Dim pIntResult = pAcadDoc.Editor.GetDouble(pIntOptions)
                                    If pIntResult IsNot Nothing AndAlso
                                        pIntResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                                        pIntResult.Value <> 0.0 Then
                                        pObjectID = CInt(pIntResult.Value)
                                    Else
                                        bOK = False
                                    End If
                                End If
                                If bOK Then
                                    ' An unknown theme ID adds a message and changes nothing.
                                    Dim pThemeObj As OOCKernel.cOOCTheme = pKernelConnDoc.OOCKernel.Themes.Theme_GetByID(pThemeID)
                                    If Not pThemeObj Is Nothing Then
                                        Dim pGeomChangedId As New OOCKernel.TORTERIOArray
                                        Dim pGeomChangedAtt As New OOCKernel.TORTERIOArray
                                        For Each myGeomObj As OOCKernel.OOCGeom.OOCGeomBase In DirectCast(pThemeObj.GeomObjects, ArrayList)
                                            Dim pAtts As Collection = myGeomObj.Attributes
                                            ' In the filtered case each element must carry
                                            ' TORTERIOKey_OOCObjectID, since it is read without a
                                            ' Contains check.
                                            If pObjectID < 0 OrElse CType(pAtts("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value.ToString = pObjectID.ToString Then
                                                If pAtts.Contains("TORTERIOKey_" & pIDKey) Then
                                                    Dim pID As String = CType(pAtts("TORTERIOKey_" & pIDKey), OOCKernel.TORTERIOAttribute).Value.ToString
                                                    ' The ID value is trimmed and upper-cased the same
                                                    ' way as the file's first column, so " s12 " matches
                                                    ' a line that starts with "S12".
                                                    If myParam.Contains("TORTERIOKey_" & pID.Trim.ToUpper) Then
                                                        Dim pIDParams As ArrayList = CType(myParam("TORTERIOKey_" & pID.Trim.ToUpper), ArrayList)
                                                        Dim pGeomChangedFlg As Boolean = False
                                                        ' Header column k maps to index k-1 of the stored
                                                        ' values. Attributes missing on an element are
                                                        ' skipped, and the element counts as changed once at
                                                        ' least one attribute was set, even to an equal
                                                        ' value.
                                                        For myAttOrderCnt As Integer = 1 To pSplitted.GetUpperBound(0)
                                                            If pAtts.Contains("TORTERIOKey_" & pSplitted(myAttOrderCnt).Trim.ToUpper) Then
                                                                CType(pAtts("TORTERIOKey_" & pSplitted(myAttOrderCnt).Trim.ToUpper), OOCKernel.TORTERIOAttribute).Value = pIDParams(myAttOrderCnt - 1)
                                                                pGeomChangedFlg = True
                                                            End If
                                                        Next
                                                        If pGeomChangedFlg Then
                                                            pGeomChangedId.Add(myGeomObj.ExternalID)
                                                            pGeomChangedAtt.Add(pAtts)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        If bOK Then
                                            ' With no changed element there is no kernel update
                                            ' and no commit, and no message either.
                                            bOK = pGeomChangedId.Count > 0
                                        End If
                                        If bOK Then
                                            ' Here the kernel update runs before the commit and
                                            ' while the document lock is still held, unlike in
                                            ' OOCAttFromText.
                                            pKernelConnDoc.Kernel_GeomModified_Attributes(pThemeID, pGeomChangedId, pGeomChangedAtt)
                                            pAcadTrans.Commit()
                                            pAcadTrans.Dispose()
                                            pAcadTrans = Nothing
                                        End If
                                    Else
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("OOCThemeID ist ungültig (" & pThemeID.ToString & ")")
                                    End If
                                End If
                            Catch ex As System.Exception

                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex)
                            Finally
                                If pAcadTrans IsNot Nothing Then
                                    pAcadTrans.Dispose()
                                    pAcadTrans = Nothing
                                End If
                                If pDocLock IsNot Nothing Then
                                    pDocLock.Dispose()
                                    pDocLock = Nothing
                                End If
                            End Try
                        End If
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Zeichnung für OOC als aktiv erkannt")
                End If
                If TORTERIOLastError < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End Sub

            ''' <summary>
            ''' The display representation rebuild is delegated. DocExclusiveLock makes AutoCAD lock
            ''' the document exclusively while the command runs.
            ''' </summary>
            <CommandMethod("OOCDispRepRegen", CommandFlags.DocExclusiveLock)>
            Shared Sub OOCDispRepRegen()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                OOCDocCommands.DrawingDispRep_Create()
                If TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(TORTERIOLastError) Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub


            ''' <summary>
            ''' Plots one PDF per chosen block reference through a named layout. A sample block
            ''' supplies the block name, and all references of that name are then selected. The user
            ''' gives the SchachtID attribute name and the layout name, both offered again next time
            ''' from the settings. OOCPlotByBlock_plotLayout then runs per block, stopping at the
            ''' first failure.
            ''' </summary>
            <CommandMethod("OOCPlotByBlock", CommandFlags.DocExclusiveLock)>
            Shared Sub OOCPlotByBlock()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim bOK As Boolean = True
                Try
                    AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

                    Dim pBlockSS As Autodesk.AutoCAD.EditorInput.SelectionSet = Nothing
                    Dim pPlotLayout As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                    Dim pAttName_SchachtID As String = ""

                    If bOK Then
                        bOK = False
                        Dim pMasterLayout As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                        ' The picked block only supplies the block name; in this step
                        ' pMasterLayout holds the block reference ID.
                        Dim pGetEntRes = AcadDoc.Editor.GetEntity("Block (für Blockname) auswählen: ")
                        If pGetEntRes IsNot Nothing AndAlso pGetEntRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                            pGetEntRes.ObjectId.IsValid Then
                            ' The DXF name INSERT identifies a block reference; any other entity
                            ' aborts with a message.
                            If pGetEntRes.ObjectId.ObjectClass.DxfName = "INSERT" Then
                                pMasterLayout = pGetEntRes.ObjectId
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Selektiertes Element ist kein Block, Funktion abgebrochen)")
                            End If
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Block selektiert, Funktion abgebrochen)")
                        End If

                        If pMasterLayout.IsValid Then

                            ' The transaction opened here stays open for the layout lookup and is
                            ' disposed before plotting starts.
                            If AcadTrans Is Nothing Then
                                AcadTrans = AcadDoc.TransactionManager.StartTransaction
                            End If
                            Dim pBlockRef As Autodesk.AutoCAD.DatabaseServices.BlockReference =
                                CType(AcadTrans.GetObject(pMasterLayout, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                            ' The reference is only read, to get its block name.
                            Dim pBlockName As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockName(AcadTrans, pBlockRef, True)
                            ' Selects references with that block name on any layer ("*"), using
                            ' the given prompt.
                            pBlockSS = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pBlockName, "*", True, True,
                                                                                          "Blöcke wählen, die über Layout geplottet werden sollen: ")
                            ' An empty selection adds a message naming the block and stops.
                            If pBlockSS IsNot Nothing AndAlso pBlockSS.GetObjectIds.Length > 0 Then
                                ' Block name, attribute name and layout name go into My.Settings
                                ' right away, but are saved to disk only when every block was
                                ' plotted.
                                My.Settings.OOCPlotByBlock_BlockName = pBlockName
                                bOK = True
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Blöcke für Ausgabe selektiert (Blockname '" & pBlockName & "').")
                            End If

                        Else
                        End If
                    End If

                    If bOK Then
                        bOK = False

                        Dim pGetOptions As New Autodesk.AutoCAD.EditorInput.PromptStringOptions("Attributname für SchachtID angeben: ")
                        pGetOptions.AllowSpaces = True
                        ' The last used attribute name is offered as default only when it is not
                        ' blank; the same holds for the layout name below.
                        pGetOptions.DefaultValue = My.Settings.OOCPlotByBlock_BlockAttributeSchachtID
                        pGetOptions.UseDefaultValue = My.Settings.OOCPlotByBlock_BlockAttributeSchachtID.Trim.Length > 0
                        Dim pGetStrRes = AcadDoc.Editor.GetString(pGetOptions)
                        If pGetStrRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                            pGetStrRes.StringResult.Trim.Length > 0 Then
                            pAttName_SchachtID = pGetStrRes.StringResult.Trim
                            My.Settings.OOCPlotByBlock_BlockAttributeSchachtID = pAttName_SchachtID
                            bOK = True
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Attribut für SchachtID angegeben")
                        End If

                    End If

                    If bOK Then
                        bOK = False

                        Dim pGetOptions As New Autodesk.AutoCAD.EditorInput.PromptStringOptions("Layoutname angeben: ")
                        pGetOptions.AllowSpaces = True
                        pGetOptions.DefaultValue = My.Settings.OOCPlotByBlock_LayoutName
                        pGetOptions.UseDefaultValue = My.Settings.OOCPlotByBlock_LayoutName.Trim.Length > 0
                        Dim pGetStrRes = AcadDoc.Editor.GetString(pGetOptions)
                        ' A cancelled or blank layout name ends the command without a message.
                        If pGetStrRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso
                            pGetStrRes.StringResult.Trim.Length > 0 Then
                            If AcadTrans Is Nothing Then AcadTrans = AcadDoc.TransactionManager.StartTransaction
                            ' The layout name is matched trimmed and case-insensitively; a missing
                            ' layout adds a message.
                            pPlotLayout = OOCPlotByBlock_getLayoutByName(AcadDoc.Database, AcadTrans, pGetStrRes.StringResult)
                            If pPlotLayout.IsValid AndAlso Not pPlotLayout.IsErased Then
                                My.Settings.OOCPlotByBlock_LayoutName = pGetStrRes.StringResult.Trim
                                bOK = True
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Ein Layout mit dem Namen '" & pGetStrRes.StringResult & "' ist nicht in dieser Zeichnung definiert.")
                            End If
                        Else
                        End If

                    End If

                    ' Disposed here because OOCPlotByBlock_plotLayout opens its own transactions
                    ' for each block.
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If

                    If bOK Then
                        ' Blocks are handled in selection order. The first failure adds a message
                        ' with the block's handle and stops the rest, while blocks already done
                        ' keep their PDFs.
                        For Each pBlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pBlockSS.GetObjectIds
                            bOK = OOCPlotByBlock_plotLayout(AcadDoc.Database, pPlotLayout, pBlockID, pAttName_SchachtID)
                            If Not bOK Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layouterstellung aufgetreten, Block-Handle=&h" & Hex(pBlockID.Handle.Value) & ".")
                                Exit For
                            End If
                        Next
                    End If


                    If bOK Then
                        ' The settings are saved only after all blocks succeeded.
                        My.Settings.Save()
                    End If

                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei PlotByBlock aufgetreten", ex)
                Finally
                    If AcadTrans IsNot Nothing Then
                        If Not AcadTrans.IsDisposed Then AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try

                If TORTERIOLastError < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If
            End Sub

            ''' <summary>
            ''' Returns the ObjectId of the first layout whose dictionary key matches LayoutName
            ''' once both are trimmed and upper-cased, so "  Schacht " finds the key "SCHACHT".
            ''' Erased or invalid entries are skipped, and ObjectId.Null is returned when nothing
            ''' matches.
            ''' </summary>
            Private Shared Function OOCPlotByBlock_getLayoutByName(ByRef AcadDocDb As Autodesk.AutoCAD.DatabaseServices.Database,
                                                                   ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                                   ByVal LayoutName As String) As Autodesk.AutoCAD.DatabaseServices.ObjectId

                Dim pLayoutID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                Dim pCompName As String = LayoutName.ToUpper.Trim
                Dim pLayoutDict As Autodesk.AutoCAD.DatabaseServices.DBDictionary =
                                    CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(
                                    TrAct, AcadDocDb.LayoutDictionaryId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.DBDictionary)

                For Each myLayoutEntry As Autodesk.AutoCAD.DatabaseServices.DBDictionaryEntry In pLayoutDict
                    If myLayoutEntry.Key.Trim.ToUpper = pCompName Then
                        If myLayoutEntry.Value.IsValid AndAlso Not myLayoutEntry.Value.IsErased Then
                            pLayoutID = myLayoutEntry.Value
                            Exit For
                        End If
                    End If
                Next

                Return pLayoutID
            End Function
            ''' <summary>
            ''' Handles one block in fixed order: recentre a model viewport of the layout on the
            ''' block, collect the block's photo frames, place the photos, plot the layout to PDF,
            ''' then erase the placed photos. The PDF goes to &lt;drawing
            ''' folder&gt;\PDF_DOKU\&lt;drawing name&gt;_&lt;SchachtID&gt;.PDF. If that file already
            ''' exists, photo placement and plotting are skipped, but the viewport is still moved.
            ''' Returns False at the first failed step.
            ''' </summary>
            Private Shared Function OOCPlotByBlock_plotLayout(
                        ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database,
                        ByRef MasterLayoutID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                        ByRef BlockRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                        ByVal AttName_SchachtID As String) As Boolean
                Dim bOK As Boolean = True
                Dim myTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Try
                    Dim pBaseDirPath As String
                    Dim pBlockRef As Autodesk.AutoCAD.DatabaseServices.BlockReference

                    Dim myNewLayoutName As String, mySchachtID As String
                    Dim myPdfLoc As String, myPdfFile As String
                    Dim myPdfFileExists As Boolean
                    Dim pAttImgArray() As Object
                    Dim pImgIDColl As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

                    Dim pPlotLayout As Autodesk.AutoCAD.Interop.IAcadDocument
                    Dim pActViewPort As Autodesk.AutoCAD.DatabaseServices.Viewport

                    ' Photos and PDFs are located relative to the folder of the drawing file.
                    pBaseDirPath = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).DirectoryName
                    myTrans = AcadDocDB.TransactionManager.StartTransaction

                    pActViewPort = Nothing
                    myNewLayoutName = ""
                    mySchachtID = ""
                    myPdfLoc = ""
                    myPdfFile = ""
                    myPdfFileExists = False
                    pAttImgArray = New Object() {}
                    pImgIDColl = Nothing

                    If bOK Then
                        bOK = False
                        Dim pMasterLayout As Autodesk.AutoCAD.DatabaseServices.Layout =
                            DirectCast(myTrans.GetObject(MasterLayoutID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Layout)
                        Dim pLayoutBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord

                        ' Only the "DWG to PDF.pc3" plot configuration is accepted, compared
                        ' case-insensitively; any other ends with a message.
                        If pMasterLayout.PlotConfigurationName.ToUpper <> "DWG to PDF.pc3".ToUpper Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Aktuell wird nur die Plotkonfiguration 'DWG to PDF.PC3' unterstützt, bei anderen Notwendigkeiten bitte Mail an hotline@support.example mit einer kurzen Beschreibung, Danke!")
                        Else
                            myNewLayoutName = pMasterLayout.LayoutName
                            pLayoutBTR = DirectCast(myTrans.GetObject(pMasterLayout.BlockTableRecordId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
                            Dim modelbtrClicked As Boolean = False
                            ' The first VIEWPORT met is skipped as the layout's own paper-space
                            ' viewport, and the second is opened for write to be recentred. A
                            ' layout with a single viewport returns False without a message.
                            For Each oID2Check As Autodesk.AutoCAD.DatabaseServices.ObjectId In pLayoutBTR
                                If oID2Check.IsValid AndAlso Not oID2Check.IsErased AndAlso oID2Check.ObjectClass.DxfName = "VIEWPORT" Then
                                    If Not modelbtrClicked Then
                                        modelbtrClicked = True
                                    Else
                                        pActViewPort = CType(myTrans.GetObject(oID2Check, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Viewport)
                                        bOK = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If

                    If bOK Then
                        bOK = False

                        ' The reference is only read; its attributes are looked up through
                        ' BlockRefGetAttRef in the same transaction.
                        pBlockRef = DirectCast(myTrans.GetObject(BlockRefID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                        Dim pAttRef_SchachtID As Autodesk.AutoCAD.DatabaseServices.AttributeReference =
                                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(myTrans, pBlockRef.AttributeCollection, AttName_SchachtID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                        ' A missing or blank SchachtID attribute ends this block with a message,
                        ' since the file and folder names are built from it.
                        If pAttRef_SchachtID IsNot Nothing AndAlso pAttRef_SchachtID.TextString.Trim.Length > 0 Then
                            mySchachtID = pAttRef_SchachtID.TextString.Trim

                            'Fotos abfragen
                            Dim pBlockImgIdx As Integer = 0
                            ' Collects photo frames IMG01 to IMG99. A frame needs all of _LL, _UR
                            ' and _FILENAME, and the first incomplete index ends the search: with
                            ' IMG01 and IMG02 complete and IMG03_UR missing, two frames are found.
                            Do
                                Dim pAttRef_Img_LL As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(myTrans, pBlockRef.AttributeCollection, "IMG??_LL".Replace("??", Format(pBlockImgIdx + 1, "00")), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                Dim pAttRef_Img_UR As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(myTrans, pBlockRef.AttributeCollection, "IMG??_UR".Replace("??", Format(pBlockImgIdx + 1, "00")), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                                Dim pAttRef_Img_Filename As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(myTrans, pBlockRef.AttributeCollection, "IMG??_FILENAME".Replace("??", Format(pBlockImgIdx + 1, "00")), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                                If pAttRef_Img_LL IsNot Nothing AndAlso pAttRef_Img_UR IsNot Nothing AndAlso pAttRef_Img_Filename IsNot Nothing Then
                                    ' The array grows by one slot per frame, and each slot holds
                                    ' the three attribute IDs in the order LL, UR, FILENAME.
                                    ReDim Preserve pAttImgArray(pBlockImgIdx)
                                    pAttImgArray(pBlockImgIdx) = New Autodesk.AutoCAD.DatabaseServices.ObjectId() {pAttRef_Img_LL.ObjectId, pAttRef_Img_UR.ObjectId, pAttRef_Img_Filename.ObjectId}
                                Else
                                    Exit Do
                                End If
                                pBlockImgIdx += 1
                            Loop While pBlockImgIdx <= 98

                            Dim pBlockRefExtMin As New Autodesk.AutoCAD.Geometry.Point3d
                            Dim pBlockRefExtMax As New Autodesk.AutoCAD.Geometry.Point3d
                            ' getBlockRefExtents fills the two points passed in with the block
                            ' reference's extents.
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtents(myTrans, pBlockRef, False, pBlockRefExtMin, pBlockRefExtMax, False)
                            If pActViewPort IsNot Nothing Then
                                ' The view centre is the midpoint of the block extents, e.g. min
                                ' (100,200) and max (110,216) give (105,208).
                                pActViewPort.ViewCenter = New Autodesk.AutoCAD.Geometry.Point2d(((pBlockRefExtMin.X + pBlockRefExtMax.X) / 2.0), ((pBlockRefExtMin.Y + pBlockRefExtMax.Y) / 2.0))
                                pActViewPort.UpdateDisplay()
                            End If
                            ' Committed here so the moved view is stored before plotting. myTrans
                            ' is cleared, and a new transaction is started only if photos are
                            ' placed.
                            myTrans.Commit()
                            myTrans.Dispose()
                            myTrans = Nothing
                            bOK = True
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block verfügt über keine gültige SchachtID-Eintragung (Handle: &h" & Hex(pBlockRef.Handle.Value) & ".")
                        End If
                    End If

                    If bOK Then
                        Dim pDrawingFilen As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).Name
                        ' ".dwg" is removed case-insensitively, so "Kanal_A.dwg" with SchachtID
                        ' "S12" gives PDF_DOKU\Kanal_A_S12.PDF.
                        If pDrawingFilen.ToUpper.EndsWith(".DWG") Then
                            pDrawingFilen = Left(pDrawingFilen, pDrawingFilen.Length - 4)
                        End If
                        myPdfLoc = My.Computer.FileSystem.CombinePath(pBaseDirPath, "PDF_DOKU")
                        Try
                            ' A folder that cannot be created sets bOK to False; the PDF path is
                            ' still computed below.
                            If Not My.Computer.FileSystem.DirectoryExists(myPdfLoc) Then My.Computer.FileSystem.CreateDirectory(myPdfLoc)
                        Catch ex As Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung des PDF-Ausgabeverzeichnisses '" & myPdfLoc & "' aufgetreten", ex)
                            bOK = False
                        End Try
                        Dim myPdfExt As String = ".PDF"
                        myPdfFile = My.Computer.FileSystem.CombinePath(myPdfLoc, pDrawingFilen & "_" & mySchachtID & myPdfExt)
                        myPdfFileExists = FileIO.FileSystem.FileExists(myPdfFile)
                    End If

                    If bOK AndAlso Not myPdfFileExists Then
                        ' photos einbauen
                        Dim pBlockJPGFolder As String = My.Computer.FileSystem.CombinePath(pBaseDirPath, mySchachtID)
                        pBlockJPGFolder = My.Computer.FileSystem.CombinePath(pBlockJPGFolder, "JPG_PROTOKOLL")
                        If My.Computer.FileSystem.DirectoryExists(pBlockJPGFolder) Then
                            Dim pJPGFiles As ObjectModel.ReadOnlyCollection(Of String)
                            ' Only the top folder level is searched, with the pattern "*.JPG".
                            pJPGFiles = My.Computer.FileSystem.GetFiles(pBlockJPGFolder, FileIO.SearchOption.SearchTopLevelOnly, "*.JPG")
                            If pJPGFiles IsNot Nothing AndAlso pJPGFiles.Count > 0 Then
                                Try
                                    If myTrans Is Nothing Then myTrans = AcadDocDB.TransactionManager.StartTransaction
                                    Dim AcadOrigModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                                    Dim AcadOrigLayerID As Autodesk.AutoCAD.DatabaseServices.ObjectId
                                    AcadOrigModelSpaceBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(myTrans, AcadDocDB, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                                    ' Photos are placed on layer "0", obtained through createLayer
                                    ' with colour 7.
                                    AcadOrigLayerID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(myTrans, AcadDocDB, "0", 7)

                                    pImgIDColl = Nothing
                                    Dim pCurImgCntr As Integer = 0

                                    For Each pJPGPhotoFile As String In pJPGFiles
                                        ' Photos beyond the number of frames are ignored. With
                                        ' five JPG files and three frames, the first three in
                                        ' GetFiles order are placed.
                                        If pCurImgCntr <= pAttImgArray.GetUpperBound(0) Then
                                            Dim pCurImgAttRefIDs() As Autodesk.AutoCAD.DatabaseServices.ObjectId = CType(pAttImgArray(pCurImgCntr), Autodesk.AutoCAD.DatabaseServices.ObjectId())
                                            ' The frame corners are the positions of the LL and UR
                                            ' attribute references; the FILENAME reference is
                                            ' opened for write because its text changes.
                                            Dim mLL As Autodesk.AutoCAD.Geometry.Point3d = CType(myTrans.GetObject(pCurImgAttRefIDs(0), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.AttributeReference).Position
                                            Dim mUR As Autodesk.AutoCAD.Geometry.Point3d = CType(myTrans.GetObject(pCurImgAttRefIDs(1), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.AttributeReference).Position
                                            Dim pAttRef_FileName As Autodesk.AutoCAD.DatabaseServices.AttributeReference = CType(myTrans.GetObject(pCurImgAttRefIDs(2), Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.AttributeReference)

                                            ' The frame's FILENAME attribute is set to the photo's
                                            ' file name, so the plot shows which file is
                                            ' displayed.
                                            pAttRef_FileName.TextString = My.Computer.FileSystem.GetFileInfo(pJPGPhotoFile).Name

                                            ' For example, LL (0,0) and UR (40,30) give half width
                                            ' 20, height 30 and insertion point (20,0), the bottom
                                            ' middle of the frame. The half width and this point
                                            ' are passed to insertRasterImageRef.
                                            Dim mXHalf As Double = (Math.Abs(mUR.X - mLL.X) / 2)
                                            Dim mImgHeight As Double = Math.Abs(mUR.Y - mLL.Y)
                                            Dim mImgInsPnt As Autodesk.AutoCAD.Geometry.Point3d = New Autodesk.AutoCAD.Geometry.Point3d(mLL.X + mXHalf, mLL.Y, 0.0)
                                            Dim mID As Autodesk.AutoCAD.DatabaseServices.RasterImage = TORTERIO.TORTERIOAcadConn.TORTERIOAcImage.insertRasterImageRef(
                                                myTrans, AcadOrigModelSpaceBTR, AcadOrigLayerID, pJPGPhotoFile, mImgInsPnt, mXHalf)
                                            ' An image taller than the frame is scaled down about
                                            ' its insertion point: height 45 in a 30-high frame is
                                            ' scaled by 30/45 ≈ 0.667.
                                            If mID.Height > mImgHeight Then
                                                If Not mID.IsWriteEnabled Then mID.UpgradeOpen()
                                                mID.TransformBy(Autodesk.AutoCAD.Geometry.Matrix3d.Scaling(mImgHeight / mID.Height, mImgInsPnt))
                                            End If
                                            ' The IDs of placed images are kept so the images can
                                            ' be erased after the plot.
                                            If pImgIDColl Is Nothing Then pImgIDColl = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
                                            pImgIDColl.Add(mID.ObjectId)
                                            pCurImgCntr += 1
                                        Else
                                            Exit For
                                        End If
                                    Next
                                    ' Committed so the images are in the drawing when it is
                                    ' plotted; any error instead discards all images of this block
                                    ' and fails it.
                                    myTrans.Commit()
                                Catch ex As Exception
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Plazieren der Schacht-Fotos aufgetreten", ex)
                                    bOK = False
                                Finally
                                    If myTrans IsNot Nothing Then
                                        myTrans.Dispose()
                                        myTrans = Nothing
                                    End If
                                End Try
                            Else
                                ' no pics, but no error
                            End If
                        Else
                            ' no pics, but no error
                        End If
                    End If

                    If bOK AndAlso Not myPdfFileExists Then

                        pPlotLayout = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOM
                        ' Background plotting is switched off so PlotToFile finishes before the
                        ' file check below.
                        Dim pBackgrPlotState As Integer = CInt(Val(pPlotLayout.GetVariable("BACKGROUNDPLOT")))
                        pPlotLayout.SetVariable("BACKGROUNDPLOT", 0)
                        ' The master layout becomes the current tab, and all viewports are
                        ' regenerated so the new view and the photos appear in the plot.
                        If pPlotLayout.GetVariable("CTAB").ToString.ToUpper <> myNewLayoutName.ToUpper Then
                            pPlotLayout.SetVariable("CTAB", myNewLayoutName)
                        End If
                        pPlotLayout.Regen(Autodesk.AutoCAD.Interop.Common.AcRegenType.acAllViewports)
                        Try
                            DirectCast(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocCOM.Plot, Autodesk.AutoCAD.Interop.IAcadPlot).PlotToFile(myPdfFile)

                            ' A PDF missing after plotting counts as a failure.
                            If Not FileIO.FileSystem.FileExists(myPdfFile) Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Plotdatei fehlt nach Plotdurchgang (" & myPdfFile & ").")
                                bOK = False
                            End If
                        Catch ex As Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Plot-auf-Datei aufgetreten", ex)
                            bOK = False
                        Finally
                            ' Restored in Finally, so a failed plot still leaves BACKGROUNDPLOT as
                            ' it was.
                            pPlotLayout.SetVariable("BACKGROUNDPLOT", pBackgrPlotState)
                        End Try
                    End If

                    ' Placed images are erased whether or not the plot succeeded. Errors here are
                    ' ignored, so the result depends only on the earlier steps.
                    If pImgIDColl IsNot Nothing AndAlso pImgIDColl.Count > 0 Then
                        myTrans = AcadDocDB.TransactionManager.StartTransaction
                        Try
                            For Each aDbObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pImgIDColl
                                If aDbObjID.IsValid AndAlso Not aDbObjID.IsErased Then
                                    ' Images already erased or invalid are skipped.
                                    DirectCast(myTrans.GetObject(aDbObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity).Erase()
                                End If
                            Next
                            myTrans.Commit()
                        Catch ex As Exception
                        Finally
                            If myTrans IsNot Nothing Then
                                myTrans.Dispose()
                                myTrans = Nothing
                            End If
                        End Try
                    End If


                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layouterstellung aufgetreten", ex)
                    bOK = False
                Finally
                    If myTrans IsNot Nothing Then
                        myTrans.Dispose()
                        myTrans = Nothing
                    End If
                End Try

                Return bOK
            End Function

#End Region

#Region "CycleHandling"
            ''' <summary>
            ''' One shared quick-info instance for the session, created by CycleHandlingStart and
            ''' released by CycleHandlingStop.
            ''' </summary>
            Private Shared pCycleInfo As TORTERIO.TORTERIOAcadConn.TORTERIOAcCycleQuickInfo = Nothing

            ''' <summary>
            ''' Transparent alias: it can be started while another command is active.
            ''' </summary>
            <CommandMethod("CHA", CommandFlags.Transparent)>
            Shared Sub CycleHandlingStartTransparent()
                CycleHandlingStart()
            End Sub
            <CommandMethod("CycleHandlingAnfang")>
            Shared Sub CycleHandlingStart()
                ' A new instance is made only when none exists or the old one is no longer alive.
                ' It is bound to the document active at that moment and gets
                ' CycleHandling_getInfoFromObject as its text source.
                If pCycleInfo Is Nothing OrElse Not pCycleInfo.isAlive Then
                    Dim pGetInfoDel As New TORTERIO.TORTERIOAcadConn.TORTERIOAcCycleQuickInfo.getInfoFromObj(AddressOf CycleHandling_getInfoFromObject)
                    pCycleInfo = New TORTERIO.TORTERIOAcadConn.TORTERIOAcCycleQuickInfo(
                        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument, pGetInfoDel)
                End If
            End Sub

            <CommandMethod("CycleHandlingEnde")>
            Shared Sub CycleHandlingStop()
                If pCycleInfo IsNot Nothing Then
                    pCycleInfo.myFinalize()
                    pCycleInfo = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Builds the info text for one object in its own transaction: name, theme and
            ''' representation kind for OoC objects, otherwise a "Kein OoC-Objekt" note, and in both
            ''' cases type and layer. An exception returns what was built so far, possibly an empty
            ''' string.
            ''' </summary>
            Shared Function CycleHandling_getInfoFromObject(ByRef ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As String
                Dim pRValue As String = ""
                Dim pAcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Try
                    pAcadTrans = ObjID.Database.TransactionManager.StartTransaction
                    Dim pOOCInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(OOCMainUI.OOCKernelConnDoc, ObjID, pAcadTrans)
                    ' When getOOCGeomInfo finds no OoC object, the plain entity is read for its
                    ' type and layer.
                    If pOOCInfo Is Nothing Then
                        Dim pAcadEnt As Autodesk.AutoCAD.DatabaseServices.Entity = CType(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(pAcadTrans, ObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                        pRValue = "Kein OoC-Objekt" & vbCrLf
                        pRValue = pRValue & "Objekttyp: " & pAcadEnt.GetType.Name & vbCrLf
                        pRValue = pRValue & "Layer: " & pAcadEnt.Layer
                    Else
                        pRValue = "OoC-Objekt: " & pOOCInfo.OOCObject.Name & vbCrLf
                        pRValue = pRValue & "OoC-Theme: " & pOOCInfo.OOCObject.OOCTheme.Name & vbCrLf
                        ' Only the first matching kind is written, checked in the order display
                        ' annotation, display geometry, GIS annotation, GIS geometry.
                        If pOOCInfo.IsDispAnno Then
                            pRValue = pRValue & "OoC-DispRep Annotation" & vbCrLf
                        ElseIf pOOCInfo.IsDispGeom Then
                            pRValue = pRValue & "OoC-DispRep Darstellung" & vbCrLf
                        ElseIf pOOCInfo.IsGisAnno Then
                            pRValue = pRValue & "OoC-GIS Annotation" & vbCrLf
                        ElseIf pOOCInfo.IsGisGeom Then
                            pRValue = pRValue & "OoC-GIS Geometrie" & vbCrLf
                        End If
                        pRValue = pRValue & vbCrLf
                        pRValue = pRValue & "Objekttyp: " & pOOCInfo.AcadEnt.GetType.Name & vbCrLf
                        pRValue = pRValue & "Layer: " & pOOCInfo.AcadEnt.Layer
                    End If
                Catch ex As Exception
                    'nothing
                Finally
                    If pAcadTrans IsNot Nothing Then
                        pAcadTrans.Dispose()
                        pAcadTrans = Nothing
                    End If
                End Try
                Return pRValue
            End Function

#End Region

            ''' <summary>
            ''' Writes the inner vertices of each arc element in theme 800000001 to knickpunkte.txt
            ''' in the drawing's folder, one line "HaltungNr,index,X,Y" per vertex with three
            ''' decimals. First and last vertices are left out, so an element with four vertices
            ''' gives lines for indices 1 and 2 only. An existing file is replaced.
            ''' </summary>
            <CommandMethod("OOCStmkLtgKnickpunkteExport", CommandFlags.DocExclusiveLock)>
            Shared Sub OOCStmkLtgKnickpunkteExport()
                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()
                Dim pKernelConnDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
                If pKernelConnDoc IsNot Nothing Then
                    Dim pHaltExists As Boolean = False
                    Dim pAnyVertExist As Boolean = False
                    Dim pTxtExport As String = ""
                    ' Themes are scanned for ID 800000001, and every element in that theme is cast
                    ' to OOCGeomArc.
                    For Each myThm As OOCKernel.cOOCTheme In DirectCast(pKernelConnDoc.OOCKernel.Themes, ArrayList)
                        If myThm.ID = 800000001 Then
                            pHaltExists = True
                            For Each myGeom As OOCKernel.OOCGeom.OOCGeomArc In DirectCast(myThm.GeomObjects, ArrayList)
                                ' Set for any element in the theme, even one with fewer than three
                                ' vertices that writes no lines.
                                pAnyVertExist = True
                                ' Each element must carry TORTERIOKey_HaltungNr, since it is read
                                ' without a check.
                                Dim pHaltNr As String = CType(myGeom.Attributes("TORTERIOKey_HaltungNr"), OOCKernel.TORTERIOAttribute).Value.ToString
                                For myVtxCnt As Integer = 1 To DirectCast(myGeom.Vertizes, ArrayList).Count - 2
                                    Dim pVtx As OOCKernel.OOCGeom.OOCGeomBaseXYZR = DirectCast(DirectCast(myGeom.Vertizes, ArrayList)(myVtxCnt), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                    ' InvariantCulture keeps the point as decimal separator
                                    ' whatever the system locale, since the comma already
                                    ' separates the fields.
                                    pTxtExport = pTxtExport & pHaltNr & "," & myVtxCnt.ToString & "," & pVtx.X.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture) & "," & pVtx.Y.ToString("0.000", System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                                Next
                            Next
                        End If
                    Next

                    If pAnyVertExist Then
                        Try
                            ' The file goes next to the current drawing's database file.
                            Dim pDBFile As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.Filename
                            Dim pDirPath As String = My.Computer.FileSystem.GetFileInfo(pDBFile).Directory.FullName
                            Dim pFileName As String = My.Computer.FileSystem.CombinePath(pDirPath, "knickpunkte.txt")
                            If FileIO.FileSystem.FileExists(pFileName) Then
                                My.Computer.FileSystem.DeleteFile(pFileName)
                            End If
                            My.Computer.FileSystem.WriteAllText(pFileName, pTxtExport, False)
                        Catch ex As Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen der Datei 'knickpunkte.txt'", ex)
                        End Try
                    Else
                        ' Reached when the theme is missing or holds no elements.
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Haltungen erkannt")
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Zeichnung für OOC als aktiv erkannt")
                End If
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
                If TORTERIOLastError < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

            End Sub

            ''' <summary>
            ''' Runs BlockRefExplode2 on each block reference in model space inside one transaction
            ''' that is committed at the end. Any exception only prints to the debug output.
            ''' </summary>
            <CommandMethod("AN_Test01")>
            Shared Sub AN_Test01()
                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim AcadOrigModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                Try
                    DocLock = AcadDoc.LockDocument()
                    AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction
                    AcadOrigModelSpaceBTR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    For Each pEntID As Autodesk.AutoCAD.DatabaseServices.ObjectId In AcadOrigModelSpaceBTR
                        If pEntID.IsValid AndAlso Not pEntID.IsErased AndAlso pEntID.ObjectClass.DxfName.ToUpper = "INSERT" Then
                            Dim pBlockRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = CType(AcadTrans.GetObject(pEntID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                            Dim pExplodedObjects As Autodesk.AutoCAD.DatabaseServices.DBObjectCollection =
                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefExplode2(AcadTrans, AcadDoc.Database, pBlockRef)
                        End If
                    Next
                    AcadTrans.Commit()
                Catch ex As Exception
                    Debug.Print("Print Err")
                Finally
                    If AcadTrans IsNot Nothing Then
                        AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try

            End Sub

            ''' <summary>
            ''' Inserts a column of summary blocks below a picked point. Each theme with
            ''' DefThemeTypeVID 3 whose name matches the filter gets an OOCReportSumLine02 header
            ''' block, followed by one OOCReportSumLine01 line block per object of that theme. Each
            ''' object's ID is appended to its header's OOCOBJIDS list. All blocks are committed
            ''' together only if every insert succeeded.
            ''' </summary>
            <CommandMethod("OOCBilanzBloeckeCreate", CommandFlags.DocExclusiveLock)>
            Shared Sub OOCBilanzBloeckeCreate()

                Dim TORTERIOLastError As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID()


                Dim AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim DocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

                Dim bOK As Boolean = True
                Try
                    AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                    DocLock = AcadDoc.LockDocument()
                    AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction
                    Dim AcadOrigModelSpaceBTR As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    ' All summary blocks go to one fixed layer in colour 7.
                    Dim pLayerID As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(AcadTrans, AcadDoc.Database, "X_RA_FW_BILZ_B_LP$_____$Flaechenbilanz", 7)

                    ' Bestimmung des editierbaren Namen des BilanzblockName aus Vorlage, für bilanzierung der Werte über "*_OOE_FLWI_*"
                    Dim CurrBlockNameSrch As String = "*_OOE_FLWI_*"
                    ' Every inserted block gets a uniform scale of 1.5.
                    Dim pScaleFactor As New Autodesk.AutoCAD.Geometry.Scale3d(1.5)

                    Dim pInsPnt As New Autodesk.AutoCAD.Geometry.Point3d
                    If bOK Then
                        ' A cancelled point pick ends the command without a message and without a
                        ' commit.
                        bOK = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getPoint(AcadDoc.Editor, "Startpunkt für Bilanzblöcke", pInsPnt)
                    End If

                    If bOK Then
                        Dim pCurrBlockNameSrchResult As Autodesk.AutoCAD.EditorInput.PromptResult
                        Dim pOptions As New Autodesk.AutoCAD.EditorInput.PromptStringOptions("Filter: ")
                        pOptions.DefaultValue = CurrBlockNameSrch
                        ' The filter prompt offers "*_OOE_FLWI_*" as default, and a cancel ends
                        ' the command with a message.
                        pCurrBlockNameSrchResult = AcadDoc.Editor.GetString(pOptions)
                        If pCurrBlockNameSrchResult IsNot Nothing AndAlso pCurrBlockNameSrchResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            CurrBlockNameSrch = pCurrBlockNameSrchResult.StringResult
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Filter definiert.")
                            bOK = False

                        End If
                    End If
                    If bOK Then
                        Dim pPointShift As Autodesk.AutoCAD.Geometry.Point3d = pInsPnt
                        For Each pThm As OOCTheme In OOC_UiMain.OOCConfigData.OOCThemeColl
                            ' The theme name and the filter are both upper-cased before VB's Like
                            ' compares them, so "*_ooe_flwi_*" works the same as the default.
                            If pThm.DefThemeTypeVID = 3 AndAlso pThm.Name.ToUpper Like CurrBlockNameSrch.ToUpper Then
                                pPointShift = New Autodesk.AutoCAD.Geometry.Point3d(pPointShift.X, pPointShift.Y - 7.5, pPointShift.Z)
                                Dim pInsID As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(AcadTrans, AcadOrigModelSpaceBTR, "OOCReportSumLine02", pPointShift, pLayerID, pScaleFactor)
                                Dim pBlockR As Autodesk.AutoCAD.DatabaseServices.BlockReference = Nothing
                                If pInsID.IsValid Then
                                    pBlockR = CType(AcadTrans.GetObject(pInsID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                                    ' The header starts with empty filter and sum values and the
                                    ' theme name as its text.
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pBlockR.AttributeCollection, "OOCOBJFILTER", "")
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pBlockR.AttributeCollection, "TEXT", pThm.Name)
                                    TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pBlockR.AttributeCollection, "SUMME", "")
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Bilanzblock einfügen")
                                    bOK = False
                                End If

                                For Each pObj As OOCObject In OOC_UiMain.OOCConfigData.OOCObjectColl
                                    ' Objects whose name contains "INSEL/ENTWIDMET" get no line
                                    ' and are not added to the header's ID list.
                                    If pObj.ThemeVID = pThm.ID AndAlso Not pObj.Name.ToUpper.Contains("INSEL/ENTWIDMET") Then
                                        pPointShift = New Autodesk.AutoCAD.Geometry.Point3d(pPointShift.X, pPointShift.Y - 3.75, pPointShift.Z)
                                        Dim pObjInsID As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(AcadTrans, AcadOrigModelSpaceBTR, "OOCReportSumLine01", pPointShift, pLayerID, pScaleFactor)
                                        If pObjInsID.IsValid Then
                                            Dim pObjBlockR As Autodesk.AutoCAD.DatabaseServices.BlockReference = CType(AcadTrans.GetObject(pObjInsID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pObjBlockR.AttributeCollection, "OOCOBJIDS", pObj.ID.ToString)
                                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pObjBlockR.AttributeCollection, "OOCOBJFILTER", "")
                                            ' Names longer than 74 characters are cut to 74 plus
                                            ' "...", so an 80-character name becomes 77
                                            ' characters.
                                            If pObj.Name.Length > 74 Then
                                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pObjBlockR.AttributeCollection, "TEXT", Left(pObj.Name, 74) & "...")
                                            Else
                                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pObjBlockR.AttributeCollection, "TEXT", pObj.Name)
                                            End If
                                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pObjBlockR.AttributeCollection, "SUMME", "")
                                            If pBlockR IsNot Nothing Then
                                                ' Each object ID is appended to the header's
                                                ' OOCOBJIDS with a leading semicolon, so after
                                                ' objects 12 and 15 an initially empty value reads
                                                ' ";12;15".
                                                Dim pOldVal As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(AcadTrans, pBlockR.AttributeCollection, "OOCOBJIDS")
                                                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(AcadTrans, pBlockR.AttributeCollection, "OOCOBJIDS", pOldVal & ";" & pObj.ID.ToString)
                                            End If
                                        Else
                                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Bilanzblock einfügen")
                                            bOK = False
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If

                    ' A single failed insert means no commit, and all blocks are discarded.
                    If bOK Then
                        AcadTrans.Commit()
                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei OOCBilanzBloeckeCreate aufgetreten", ex)
                Finally
                    If AcadTrans IsNot Nothing Then
                        If Not AcadTrans.IsDisposed Then AcadTrans.Dispose()
                        AcadTrans = Nothing
                    End If
                    If DocLock IsNot Nothing Then
                        DocLock.Dispose()
                        DocLock = Nothing
                    End If
                End Try
                If TORTERIOLastError < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID() Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(TORTERIOLastError)
                End If

            End Sub

            ''' <summary>
            ''' Starts FormulaTestEval.exe from the add-in's folder unless a process of that name is
            ''' already running. A start failure is written to the command line.
            ''' </summary>
            <CommandMethod("OOCVBX_FormulaEval", CommandFlags.DocExclusiveLock)>
            Shared Sub OOCVBX_FormulaEval()
                Dim pActDoc As Autodesk.AutoCAD.ApplicationServices.Document = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                Dim pActEditor As Autodesk.AutoCAD.EditorInput.Editor = pActDoc.Editor
                Dim pEvalEx As System.Diagnostics.Process = Nothing
                ' Running processes are matched by name, ignoring case, and the first match
                ' counts.
                Dim pProccessList() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
                For Each myP As System.Diagnostics.Process In pProccessList
                    If myP.ProcessName.ToUpper = "FormulaTestEval".ToUpper Then
                        pEvalEx = myP
                        Exit For
                    End If
                Next
                If pEvalEx Is Nothing Then
                    Dim pExPath As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "FormulaTestEval.exe")
                    Try
                        Dim pEx As System.Diagnostics.Process = System.Diagnostics.Process.Start(pExPath)
                        If pEx IsNot Nothing Then pEvalEx = pEx
                    Catch ex As Exception
                        pActEditor.WriteMessage("OOCVBXResult-Fehler starting EXE: '" & ex.Message & "'")
                    End Try
                End If

            End Sub


            'myClass for adding extends
            Private Class myPoly

                ''' <summary>
                ''' The polyline as read in the current pass's transaction; for changes it is
                ''' reopened for write by ObjectId.
                ''' </summary>
                Friend PolyObj As Autodesk.AutoCAD.DatabaseServices.Polyline
                Friend ExtMin As Autodesk.AutoCAD.Geometry.Point3d
                ''' <summary>
                ''' Extents grown by the tolerance in X and Y, with Z left as is; compareExtents
                ''' reads these on the other polyline.
                ''' </summary>
                Friend ExtMinTol As Autodesk.AutoCAD.Geometry.Point3d
                Friend ExtMax As Autodesk.AutoCAD.Geometry.Point3d
                Friend ExtMaxTol As Autodesk.AutoCAD.Geometry.Point3d
                ''' <summary>
                ''' Grip points, filled lazily by getPoints and cleared by updateValues.
                ''' </summary>
                Private pPntColl As Autodesk.AutoCAD.Geometry.Point3dCollection = Nothing
                ''' <summary>
                ''' Hex form of the handle, the same string used as the Collection key; it lets a
                ''' polyline skip itself.
                ''' </summary>
                Friend Key As String = ""
                ''' <summary>
                ''' Caches the extents once per pass. With extents (0,0)-(10,5) and tolerance 1.0,
                ''' ExtMinTol is (-1,-1) and ExtMaxTol is (11,6).
                ''' </summary>
                Friend Sub New(ByRef PLine As Autodesk.AutoCAD.DatabaseServices.Polyline, ByVal Tolerance As Double)
                    Dim pExt As Autodesk.AutoCAD.DatabaseServices.Extents3d
                    PolyObj = PLine
                    pExt = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(PolyObj)
                    ExtMin = pExt.MinPoint
                    ExtMinTol = New Autodesk.AutoCAD.Geometry.Point3d(
                                    ExtMin.X - Tolerance,
                                    ExtMin.Y - Tolerance,
                                    ExtMin.Z)
                    ExtMax = pExt.MaxPoint
                    ExtMaxTol = New Autodesk.AutoCAD.Geometry.Point3d(
                                    ExtMax.X + Tolerance,
                                    ExtMax.Y + Tolerance,
                                    ExtMax.Z)
                    Key = Hex(PLine.Handle.Value)
                End Sub
                ''' <summary>
                ''' Recomputes the extents and drops the cached grip points after a vertex of this
                ''' polyline was moved.
                ''' </summary>
                Friend Sub updateValues(
                                        ByRef PLine As Autodesk.AutoCAD.DatabaseServices.Polyline,
                                        ByVal Tolerance As Double)
                    Dim pExt As Autodesk.AutoCAD.DatabaseServices.Extents3d
                    pExt = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(PolyObj)
                    ExtMin = pExt.MinPoint
                    ExtMinTol = New Autodesk.AutoCAD.Geometry.Point3d(
                                    ExtMin.X - Tolerance,
                                    ExtMin.Y - Tolerance,
                                    ExtMin.Z)
                    ExtMax = pExt.MaxPoint
                    ExtMaxTol = New Autodesk.AutoCAD.Geometry.Point3d(
                                    ExtMax.X + Tolerance,
                                    ExtMax.Y + Tolerance,
                                    ExtMax.Z)
                    ' Cleared so the next getPoints call reads the changed vertices.
                    pPntColl = Nothing
                End Sub

                ''' <summary>
                ''' Overlap test of this polyline's raw extents against the other's grown extents.
                ''' Each empty branch means the boxes are apart on one side, and only the Else
                ''' yields True. With this box at (0,0)-(10,10), a compared box grown to start at X
                ''' 10.5 is rejected.
                ''' </summary>
                Friend Function compareExtents(
                        ByRef ComparePoly As myPoly,
                        ByVal Tolerance As Double) As Boolean
                    Dim pRvValue As Boolean = False
                    If ComparePoly.ExtMinTol.X > ExtMax.X Then
                    ElseIf ComparePoly.ExtMaxTol.X < ExtMin.X Then
                    ElseIf ComparePoly.ExtMinTol.Y > ExtMax.Y Then
                    ElseIf ComparePoly.ExtMaxTol.Y < ExtMin.Y Then
                    Else
                        pRvValue = True
                    End If
                    Return pRvValue
                End Function

                ''' <summary>
                ''' The stretch points are read once and reused until updateValues clears them.
                ''' </summary>
                Friend Function getPoints() As Autodesk.AutoCAD.Geometry.Point3dCollection
                    If pPntColl Is Nothing Then
                        pPntColl = New Autodesk.AutoCAD.Geometry.Point3dCollection
                        PolyObj.GetStretchPoints(pPntColl)
                    End If
                    Return pPntColl
                End Function

            End Class

        End Class
    End Class
End Namespace

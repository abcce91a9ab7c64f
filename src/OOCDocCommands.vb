' Runs application commands through the AutoCAD command line and drives several helper geometry
' operations on the current drawing. OOCCommandStartFromInternal stores a method name in shared
' state and sends "OOCCommand" to AutoCAD. OOCCommandStartFromCommandLine checks preconditions in
' OOCCommandBeforeStart, calls the stored name on the shared instance by late binding, and then
' OOCCommandAfterEnd shows new messages and re-enables the main UI. The other subs either pass
' work to the kernel connection or drive AutoCAD directly. Those that drive AutoCAD turn off the
' kernel's AcadEvents handling while they work and restore the previous value in Finally. Failures
' are logged through TORTERIOMessaging rather than rethrown.
Option Explicit On

Imports TORTERIO.ISHMSSQL
Imports TORTERIO.TORTERIOTools

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCAttr
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCKernel.OOCGeom.Enumerations
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc

Imports AcMPolygonMgd

#If IMPORT_CIVIL3D Then
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil
#End If

#If IMPORT_SURVEY Then
Imports Autodesk.Survey
#End If

Imports Autodesk.AutoCAD.CrossingEntities.Internal
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.PlottingServices
Imports Autodesk.AutoCAD.Runtime

Imports acapp = Autodesk.AutoCAD.ApplicationServices.Application
Imports acgi = Autodesk.AutoCAD.GraphicsInterface


Imports Autodesk.AutoCAD.Interop.Common
Imports Autodesk.AutoCAD.Interop


Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Message ID captured when a command starts; OOCCommandAfterEnd compares against it so that
    ''' only messages added during the command are shown.
    ''' </summary>
    Private Shared pLastErrID As Long
    Public Shared OOCLastDropped_OOCObject As OOCConfig.OOCConfigData.OOCObject
    Public Shared OOCLastDroppedX As Integer
    Public Shared OOCLastDroppedY As Integer
    ''' <summary>
    ''' Name of a parameterless method of OOCDocCommands. It is set before "OOCCommand" is sent and
    ''' read back by the command-line side, so it carries the request across the asynchronous
    ''' AutoCAD command boundary.
    ''' </summary>
    Private Shared pOOCLastCommand As String = ""
    Private Shared pMyInstance As OOCDocCommands = Nothing
    Public Shared OOCDispRepRegen_ThemeID As Integer = -1
    Public Shared OOCDispRepRegen_ObjectID As Integer = -1
    Public Shared OOCDispRepDelete_ThemeID As Integer = -1
    Public Shared OOCDispRepDelete_ObjectID As Integer = -1
    Public Shared OOCGeom_Highlight_OOCThemeID As Integer = -1
    Public Shared OOCGeom_Highlight_OOCObjectID As Integer = -1
    Public Shared OOCGeom_Grip_OOCThemeID As Integer = -1
    Public Shared OOCGeom_Grip_OOCObjectID As Integer = -1
    Public Shared OOCGeom_Dissolve_ThemeID As Integer = -1
    Public Shared OOCGeom_FindIslands_ThemeID As Integer = -1

    ''' <summary>
    ''' Resolved on every access, so it follows document switches. It may be Nothing, which callers
    ''' check.
    ''' </summary>
    Public Shared ReadOnly Property AcadDoc As Document
        Get
            Return TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
        End Get
    End Property

    Public Shared ReadOnly Property MyInstance As OOCDocCommands
        Get
            ' Created on first use and reused afterwards; CallByName needs an object instance as
            ' its target.
            If pMyInstance Is Nothing Then pMyInstance = New OOCDocCommands()
            Return pMyInstance
        End Get
    End Property

    ' -------------------------------------------------------
    ' Befehl über die AutoCAD-Befehlszeile starten
    ' -------------------------------------------------------
    Public Shared Function OOCCommandStartFromInternal(OOCFunctionName As String) As Boolean
        ' Returns True once the command has been sent, not when it has finished. The command
        ' itself runs later through OOCCommandStartFromCommandLine.
        Dim bOK As Boolean = False
        Dim hACDoc As Document = AcadDoc

        If Not hACDoc Is Nothing Then
            ' Sends only when no other AutoCAD command is running; otherwise a sent string would
            ' be fed into that command's prompts.
            If hACDoc.Editor.IsQuiescent Then
                If Not OOCFunctionName Is Nothing AndAlso OOCFunctionName.Length > 0 Then
                    ' Must be stored before the command is sent, because the command reads this
                    ' field when it runs.
                    pOOCLastCommand = OOCFunctionName
                    ' The trailing carriage return submits the command as if Enter were pressed.
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("OOCCommand" & vbCr)
                    bOK = True
                Else
                    TORTERIOMessaging.MessageAdd2("Kein gültiger Befehl '" & OOCFunctionName & "'")
                End If
            Else
                MsgBox("AutoCAD-Befehl ist aktiv", MsgBoxStyle.OkOnly)
            End If
        Else
            MsgBox("AutoCAD Handler nicht initialisiert (AcadDoc)", MsgBoxStyle.OkOnly)
        End If

        Return bOK
    End Function

    Public Shared Function OOCCommandStartFromCommandLine() As Boolean
        ' Stays True whether or not the stored command ran. Failed preconditions and exceptions
        ' show up only as messages.
        Dim bOK As Boolean = True
        Dim lLastID As Long = TORTERIOMessaging.MessagesLastID()

        If OOCCommandBeforeStart() Then
            Try
                ' An unknown name, or an exception thrown inside the called method, ends up in the
                ' Catch below.
                CallByName(MyInstance, pOOCLastCommand, CallType.Method)
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Befehlsaufruf fehlgeschlagen", ex)
            Finally
                ' Reached only when OOCCommandBeforeStart succeeded, so the UI disabled there is
                ' always re-enabled, even after an exception.
                OOCCommandAfterEnd()
            End Try
        End If

        Return bOK
    End Function

    Private Shared Function OOCCommandBeforeStart() As Boolean
        Dim bOK As Boolean = True

        Try
            ' Each check is guarded by bOK, so a missing document stops the chain before
            ' AcadDoc.Editor is dereferenced.
            If bOK AndAlso AcadDoc Is Nothing Then bOK = False
            If bOK AndAlso (pOOCLastCommand Is Nothing OrElse pOOCLastCommand.Length = 0) Then bOK = False
            ' Passes only while a command is running and that command is OOCCommand
            ' (case-insensitive). This rejects direct calls made from outside that command.
            If bOK AndAlso (AcadDoc.Editor.IsQuiescent OrElse AcadDoc.CommandInProgress.ToUpper() <> "OOCCommand".ToUpper()) Then bOK = False
            ' The main UI is disabled only on success, because OOCCommandAfterEnd, which
            ' re-enables it, runs only in that case.
            If bOK Then OOC_UiMain.OOCMainUI.Enabled = False
            ' Focus and the message baseline are set even when the checks fail.
            TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            pLastErrID = TORTERIOMessaging.MessagesLastID()
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler von Command-Start", ex)
            ' Re-enabled here because a False result skips OOCCommandAfterEnd.
            OOC_UiMain.OOCMainUI.Enabled = True
            bOK = False
        End Try

        Return bOK
    End Function

    Private Shared Function OOCCommandAfterEnd() As Boolean
        Dim bOK As Boolean = True

        Try
            ' The message window opens only if new messages were added after the baseline; for
            ' example, a baseline of 40 with a last ID of 42 shows messages from 40 onward.
            If TORTERIOMessaging.MessagesLastID() > pLastErrID Then TORTERIOMessaging.MessagesShow(pLastErrID, , Nothing, True, False)
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler von Command-End", ex)
            bOK = False
        Finally
            ' Placed in Finally so that the UI comes back even if showing the messages throws.
            OOC_UiMain.OOCMainUI.Enabled = True
        End Try

        Return bOK
    End Function

    ' -------------------------------------------------------
    ' Zuordnungsbeschriftungen erstellt 
    ' -------------------------------------------------------
    Public Shared Sub OOCAnnotation_Create()
        Try
            ' If no kernel connection exists, the call silently does nothing.
            Dim hKrnlCD As OOCAcad.OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc

            If Not hKrnlCD Is Nothing Then
                hKrnlCD.OOCAnnotation_Create()
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Beschriftung erstellen", ex)
        End Try
    End Sub

    Public Shared Sub OOCGisIsland()
        Try
            Dim hKrnlCD As OOCAcad.OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc

            If Not hKrnlCD Is Nothing Then
                ' Same kernel routine as OOCGisEntwidmen; only the True flag differs.
                hKrnlCD.OOCGisIsland(True)
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Funktion 'Insel erstellen'", ex)
        End Try
    End Sub

    Public Shared Sub OOCGisEntwidmen()
        Try
            Dim hKrnlCD As OOCAcad.OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc

            If Not hKrnlCD Is Nothing Then
                ' Calls the island routine with False.
                hKrnlCD.OOCGisIsland(False)
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Funktion 'Entwidmen'", ex)
        End Try
    End Sub

    Public Shared Sub OOCTempGeomGPoly()
        Dim hACDoc As Document = OOCDocCommands.AcadDoc
        Dim hLock As DocumentLock = Nothing
        Dim hTA As Transaction = Nothing

        Dim bEventsLast As Boolean

        Try
            bEventsLast = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            ' Kernel event handling stays off while the temporary layer is created and activated;
            ' the previous state is restored in Finally.
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            hLock = hACDoc.LockDocument()
            hTA = hACDoc.Database.TransactionManager.StartTransaction()

            ' Creates the temporary layer from settings, or returns it if it already exists; an
            ' invalid ID skips the rest without a message.
            Dim cTempLayerID = TORTERIOAcadConn.TORTERIOAcTools.createLayer(hTA, hACDoc.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0.0, "", True, True, 0S)
            If cTempLayerID.IsValid Then
                Dim hADocCOM As IAcadDocument = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(hACDoc, False)
                ' Activates the layer through COM so that the boundary that BPOLY creates lands on
                ' the temporary layer.
                hADocCOM.ActiveLayer = CType(hADocCOM.Layers, IAcadLayers).Item(My.Settings.TempLayer_Name)
                ' Commits and releases the lock before the Lisp command is queued, so the queued
                ' command does not find the document still locked by this sub.
                hTA.Commit()
                hTA.Dispose()
                hTA = Nothing
                hLock.Dispose()
                hLock = Nothing
                ' Defines a Lisp helper that runs BPOLY with island detection off and the
                ' "nearest" ray-casting option. The next line queues a call to it.
                TORTERIOAcadConn.TORTERIOAcadLisp.LispEval(hADocCOM.Application, "(defun OOCTemp() (command ""_bpoly"" ""_advanced"" ""_island"" ""_no"" ""_nearest"" ""_exit""))", "")
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("(OOCTemp)" & vbCr)
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Erstellen/Aktivsetzen des Hilfslayers", ex)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = bEventsLast
            ' On the success path these were already disposed and set to Nothing; this only cleans
            ' up after an exception.
            If Not hTA Is Nothing Then
                hTA.Dispose()
                hTA = Nothing
            End If
            If Not hLock Is Nothing Then
                hLock.Dispose()
                hLock = Nothing
            End If
        End Try
    End Sub

    Public Shared Sub OOCTempGeomClosedPoly()
        Dim hACDoc As Document = OOCDocCommands.AcadDoc
        Dim bEventsLast As Boolean = True

        Try
            bEventsLast = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            Dim hSelSetIn As SelectionSet
            ' Cancelling or selecting nothing falls through without action or message.
            hSelSetIn = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(hACDoc.Editor, Nothing, True, True, "Objekte zur Bereinigung wählen: ")
            If Not hSelSetIn Is Nothing Then
                If hSelSetIn.GetObjectIds.Length > 0 Then
                    Dim bCleanOK As Boolean = True

                    'Bereinigungslayer leeren
                    Dim hLock As DocumentLock = Nothing
                    Dim hTA As Transaction = Nothing
                    Try
                        hLock = hACDoc.LockDocument()
                        hTA = hACDoc.Database.TransactionManager.StartTransaction()
                        ' Each of the three working layers must be empty; cleanLayer can ask the
                        ' user whether to delete existing elements. A refusal or a failure stops
                        ' the later steps.
                        If bCleanOK Then bCleanOK = TORTERIOAcadConn.TORTERIOAcTools.cleanLayer(hTA, hACDoc, My.Settings.GeomClean_Layer1, "Layer '" & My.Settings.GeomClean_Layer1 & "' muss leer sein", "bestehende Elemente löschen?", True, True)
                        If bCleanOK Then bCleanOK = TORTERIOAcadConn.TORTERIOAcTools.cleanLayer(hTA, hACDoc, My.Settings.GeomClean_Layer2, "Layer '" & My.Settings.GeomClean_Layer2 & "' muss leer sein", "bestehende Elemente löschen?", True, True)
                        If bCleanOK Then bCleanOK = TORTERIOAcadConn.TORTERIOAcTools.cleanLayer(hTA, hACDoc, My.Settings.GeomClean_Layer3, "Layer '" & My.Settings.GeomClean_Layer3 & "' muss leer sein", "bestehende Elemente löschen?", True, True)
                        ' Commits only if all three layers were cleared; otherwise disposing the
                        ' transaction rolls back any deletions already made.
                        If bCleanOK Then hTA.Commit()
                    Catch ex As System.Exception
                        TORTERIOMessaging.MessageAdd2("Fehler beim Leeren der Bereinigungslayer", ex)
                        bCleanOK = False
                    Finally
                        If Not hTA Is Nothing Then
                            hTA.Dispose()
                            hTA = Nothing
                        End If
                        If Not hLock Is Nothing Then
                            hLock.Dispose()
                            hLock = Nothing
                        End If
                    End Try
                    ' Cleans the selected geometry into Layer1 using the configured tolerance and
                    ' maximum pass count.
                    If bCleanOK Then bCleanOK = TORTERIOMapConn.MapClean(hACDoc, hSelSetIn, My.Settings.GeomClean_Layer1, My.Settings.GeomClean_Tolerance, My.Settings.GeomClean_MaxPassCount)
                    ' The user can stop here after the cleanup; answering No leaves the cleaned
                    ' geometry on Layer1.
                    If bCleanOK Then bCleanOK = MsgBox("geschlossene Polylinien generieren?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes
                    ' Builds closed polylines from Layer1 using the named topology. Layer3 is not
                    ' cleared afterwards, unlike Layers 1 and 2.
                    If bCleanOK Then bCleanOK = TORTERIOMapConn.createClosedPoly(hACDoc, My.Settings.GeomClean_Layer1, My.Settings.GeomClean_Layer2, My.Settings.GeomClean_TopoName, My.Settings.GeomClean_Layer3, My.Settings.GeomClean_TopoIgnoreIncompleteAreas)
                    If bCleanOK Then
                        'Leeren Sie die temporären Layer 
                        Try
                            ' Reuses the lock and transaction variables; the earlier Finally reset
                            ' them to Nothing.
                            hLock = hACDoc.LockDocument()
                            hTA = hACDoc.TransactionManager.StartTransaction()
                            ' Clears the layers without prompting, and the results are ignored. A
                            ' failure here is logged but does not undo the polylines already
                            ' created.
                            TORTERIOAcadConn.TORTERIOAcTools.cleanLayer(hTA, hACDoc, My.Settings.GeomClean_Layer1, Nothing, Nothing, False, True)
                            TORTERIOAcadConn.TORTERIOAcTools.cleanLayer(hTA, hACDoc, My.Settings.GeomClean_Layer2, Nothing, Nothing, False, True)
                            hTA.Commit()
                        Catch ex As System.Exception
                            TORTERIOMessaging.MessageAdd2("Fehler beim Löschen der temporären Geometrie für 'geschlossene Polylinien erzeugen'", ex)
                        Finally
                            If Not hTA Is Nothing Then
                                hTA.Dispose()
                                hTA = Nothing
                            End If
                            If Not hLock Is Nothing Then
                                hLock.Dispose()
                                hLock = Nothing
                            End If
                        End Try
                    End If

                End If
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Bereinungsaufruf", ex)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = bEventsLast
        End Try
    End Sub

    Public Shared Sub OOCTempGeomFollowLine()
        Dim bEventLast As Boolean
        Try
            bEventLast = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            ' Runs the interactive follow-line tool with the kernel document's tolerance. The
            ' returned object is not used further here.
            Dim hID_Line As DBObject = TORTERIOAcadFollowLine.FollowLine(OOCDocCommands.AcadDoc, True, OOC_UiMain.OOCMainUI.OOCKernelConnDoc.Tolerance)


        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Funktion 'Linie folgen'", ex)
        Finally
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = bEventLast
        End Try
    End Sub

    Public Shared Sub OOCTempGeomCenterLine()
        Dim hACDoc As Document = OOCDocCommands.AcadDoc
        Dim bEventsLast As Boolean
        Dim hLock As DocumentLock = Nothing
        Dim hTA As Transaction = Nothing

        'ElementID (Objekt/Form), von dem die Mittelllinie gebildet werden sollen

        Try
            bEventsLast = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            hLock = hACDoc.LockDocument()
            hTA = hACDoc.Database.TransactionManager.StartTransaction()

            ' Lets the user pick a single entity whose geometry name matches the *PolyLine*
            ' pattern.
            Dim cPolyID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.selectSingle_byGeomName_asID(hTA, hACDoc, "geschlossene Polylinie wählen: ", "*PolyLine*")

            Dim hPolyDBObj As DBObject = hTA.GetObject(cPolyID, OpenMode.ForRead, False)
            ' A Nothing result is treated as a cancelled pick and ends the command without a
            ' message.
            If Not hPolyDBObj Is Nothing Then
                ' The temporary layer is created in the same transaction as the centre line, so it
                ' is rolled back unless the centre line is committed.
                Dim cTempLayerID = TORTERIOAcadConn.TORTERIOAcTools.createLayer(hTA, hACDoc.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0.0, "", True, True, 0S)
                If cTempLayerID.IsValid Then
                    Dim hOOCKernelDoc As OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc
                    ' Converts the polyline into kernel vertices using the drawing's
                    ' "DocTolerance". At least three points are needed to describe an area.
                    Dim hArrIn As TORTERIOArray = OOCDrawFunc.getPointsFromEntity(hPolyDBObj, CDbl(hOOCKernelDoc.OOCDrawingInfo("DocTolerance")))
                    If Not hArrIn Is Nothing AndAlso hArrIn.Count > 2 Then
                        Dim hPointIn As New Point3d
                        Dim hPointWGS_Start As New Point3d
                        Dim hPointWGS_End As New Point3d
                        Dim bOK As Boolean

                        bOK = False
                        ' bOK is set by the call and becomes True only when the user supplies a
                        ' point.
                        TORTERIOAcadConn.TORTERIOAcTools.getPoint(OOCDocCommands.AcadDoc.Editor, "Startpunkt Flächenmittellinie (Punkt an Flächengrenze): ", hPointIn, bOK, 2, False)
                        If bOK Then
                            hPointWGS_Start = TORTERIOAcadConn.TORTERIOAcTools.getWcsPoint(OOCDocCommands.AcadDoc, hPointIn)
                            ' The same picked point is passed as both start and end of the centre
                            ' line.
                            hPointWGS_End = hPointWGS_Start
                        End If

                        If bOK Then
                            Dim pCntrLinePoints As TORTERIOArray = hOOCKernelDoc.Kernel_GetCenterLine(hArrIn, New OOCGeomBaseXYZR(hPointWGS_Start.X, hPointWGS_Start.Y, hPointWGS_Start.Z), New OOCGeomBaseXYZR(hPointWGS_End.X, hPointWGS_End.Y, hPointWGS_End.Z))
                            ' At least two points are needed to build a polyline.
                            If Not pCntrLinePoints Is Nothing AndAlso pCntrLinePoints.Count > 1 Then
                                ' Despite its name, this holds a new Polyline entity, not an
                                ' ObjectId.
                                Dim cNewPolyID As Polyline = OOCDrawFunc.createPLineFromVertArr(pCntrLinePoints, hOOCKernelDoc.Tolerance)
                                If Not cNewPolyID Is Nothing Then
                                    ' The layer is set before the entity is appended, so it is
                                    ' stored on the temporary layer from the start.
                                    cNewPolyID.LayerId = cTempLayerID
                                    Dim hMoDSpc As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(hTA, hACDoc.Database, OpenMode.ForWrite)
                                    hMoDSpc.AppendEntity(cNewPolyID)
                                    hTA.AddNewlyCreatedDBObject(cNewPolyID, True)
                                    ' The only commit in this sub. Every other path disposes the
                                    ' transaction uncommitted, which discards the temporary layer
                                    ' as well.
                                    hTA.Commit()
                                End If
                            Else
                                TORTERIOMessaging.MessageAdd2("Mittellinie konnte im OOCKernel nicht gebildet werden")
                            End If
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("Polylinie konnte nicht auf OOCKernel-Vertizes umgerechnet werden")
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Fehler bei LayerErstellung")
                End If
            Else
                'Polylinie nicht gewählt -> quasi Abbruch durch Job
            End If

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung CenterLine", ex)
        Finally
            If Not hTA Is Nothing Then
                hTA.Dispose()
                hTA = Nothing
            End If
            If Not hLock Is Nothing Then
                hLock.Dispose()
                hLock = Nothing
            End If
            ' Restored last, after the transaction and lock are released.
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = bEventsLast
        End Try
    End Sub


End Class

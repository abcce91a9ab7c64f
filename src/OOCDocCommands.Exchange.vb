' For each boundary curve the user selects in the active drawing, collects the kernel elements
' lying inside that boundary, copies them into a temporary drawing, optionally clips them there,
' and writes the temporary model space into a new drawing saved beside the source file. The
' Boolean iStep gates every phase, so each phase runs only if the one before it succeeded. The
' document lock taken at the start is held until all boundaries are processed, while the read
' transaction on the source drawing ends before the loop. A dialog between selection and export
' supplies the template file and the three clip flags that each per-boundary pass reads.
Imports TORTERIO.OOC.EXC
Imports TORTERIO.OOC.OOCForms
Imports System
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry           'für Point3d, ...
Imports Autodesk.AutoCAD.Runtime
Imports Acad = Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.ApplicationServices
Imports Exc = System.Exception
Imports Aux = TORTERIO.OOC.Functions

Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCKernel.Application
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadFollowLine
Imports TORTERIO.TORTERIOAcadFollowLine.FollowLine
Imports TORTERIO.TORTERIOAcadFollowLine.FollowLine.FollowLine_Enums

Partial Public Class OOCDocCommands

#Region "OOCExchange_"

    ''' <summary>
    ''' Exportieren der geschlossenen Elemente aus ausgewählten (geschlossenen) Polylinien in neue Zeichnungen
    '''     analog zur Funktion OOCExchange_Dwg_POut wird eine Zeichnung aus einem "Template" erstellt, 
    '''     Datenobjekte aus der aktuellen Zeichnung hinzugefügt und diese 
    '''     in eine Ziel-Zeichnung geschrieben
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub OOCExchange_DwgExport()

        '****************************************************************************
        'Standard-Variablendeklaration nahezu aller Funktionen, die mit der Aktiven Zeichnung und 
        '    OOC-Daten zu tun haben:
        Dim iStep As Boolean = True

        Dim acDoc_Orig As Document = Nothing
        Dim MyDocLock As DocumentLock = Nothing
        Dim acTrans_Orig As Transaction = Nothing

        ' Captured once before the loop; its Tolerance and kernel drive point extraction and
        ' element lookup for every boundary.
        Dim KernelConnDoc_Curr As OOCAcad.OOCKernelConnDoc = Nothing

        Dim dlg As F_OOCCopyPaste = Nothing
        '****************************************************************************

        '****************************************************************************
        'Einrichten "AutoCAD-Ebene":
        '''' ActualDrawDB-Definition etc. kann außerhalb des Dokumentenlocks (analog zu outsideLock-Situation) erfolgen:
        If iStep Then
            '   aktiver Zeichnungscontainer:
            acDoc_Orig = TORTERIOAcConn.AcadDocument_Current
            ' A missing document leaves iStep False, so every later guarded block is skipped and
            ' the closing error message at the end fires.
            iStep = ((Not acDoc_Orig Is Nothing))
            If Not iStep Then
                MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If
        '''' Ende AktZ-Einrichtung ausserhalb Dokumentenlocks
        '****************************************************************************

        '****************************************************************************
        'Kern-Variablendeklaration nahezu aller Funktionen, die mit der Aktiven Zeichnung 
        '    und OOC-Daten zu tun haben:
        ' Für OOC-Befehle außerhalb def4Schnee:
        If iStep Then
            '   aktive Zeichnungskernverbindung:
            KernelConnDoc_Curr = OOC_UiMain.KernelConnApp.KernelConnDocActive
            ' Checked only after the document check passed, because this block is itself guarded
            ' by iStep.
            iStep = ((Not KernelConnDoc_Curr Is Nothing))
            If Not iStep Then
                MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If
        '****************************************************************************

        '****************************************************************************
        'Beginn funktionsspezifischer iStep-Bereich:
        If iStep Then

            '****************************************************************************
            'Standard-Variablendeklaration Autocad
            '''' Dokumentenlock beginnen:
            MyDocLock = acDoc_Orig.LockDocument()

            '''' Akt-Transaction beginnen:
            acTrans_Orig = acDoc_Orig.TransactionManager.StartTransaction()
            ' Both lock and transaction must exist; otherwise selection and dialog are skipped,
            ' but the cleanup at the end still disposes whichever one was created.
            iStep = ((Not MyDocLock Is Nothing) AndAlso (Not acTrans_Orig Is Nothing))
            '****************************************************************************
        End If
        '****************************************************************************


        Dim BereichsgrenzenSelected As ObjectIdCollection = Nothing     'auszuwählende Bereichsgrenzen (die später einzeln behandelt werden)
        Dim targetDocument As Document = Nothing                       'Zieldokument für den Export

        ' The three clip flags come from the dialog; when all stay False the clipping call in the
        ' loop is skipped.
        Dim clipPolygons As Boolean = False
        Dim clipArcs As Boolean = False
        Dim clipPoints As Boolean = False

        ' An empty name makes the output drawing start from a default database instead of reading
        ' a template.
        Dim TemplateFileName As String = ""

        '   Polygon-Auswahl der Bereichsumgrenzungen:
        If iStep Then
            ' Reset to False so the export loop only runs if the user confirms the dialog with OK;
            ' cancelling selection or dialog ends here with the closing error message.
            iStep = False


            'Auswahl mehrerer Kurven:
            BereichsgrenzenSelected = TORTERIOAcTools.selectMultipleCurves(acTrans_Orig, acDoc_Orig, _
                                            "Bereichsumgrenzungen waehlen: ", "*", _
                                            True, OpenMode.ForRead, _
                                            True, False, _
                                            True, False)
            'selectMultipleCurves gibt Nothing zurück bei abgebrochener Auswahl
            'iStep wird adaptiert, sobald eine Bereichsgrenze ausgewählt wurde

            '   Check der Bereichsgrenzen-Anzahl
            If Not BereichsgrenzenSelected Is Nothing AndAlso BereichsgrenzenSelected.Count > 0 Then

                Try

                    ' The dialog receives the selected boundary ids and is centred on the AutoCAD
                    ' main window before being shown modally.
                    dlg = New F_OOCCopyPaste()
                    dlg.ObjectsSelected = BereichsgrenzenSelected
                    dlg.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)

                    '   Triggern Dialog und bearbeiten:
                    If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then

                        targetDocument = dlg.DestDoc
                        TemplateFileName = dlg.TemplateFileName
                        clipPolygons = dlg.ClipPolygons
                        clipArcs = dlg.ClipArcs
                        clipPoints = dlg.ClipPoints

                        iStep = True
                    End If

                Catch ex As Exc
                    MessageAdd2("Unbekannter Fehler bei Dialogangaben aufgetreten", ex, MsgTypes.All, False, Nothing)

                Finally
                    ' Runs on OK, cancel and exception alike, so the form is closed and disposed
                    ' exactly once and never outlives the command.
                    If Not dlg Is Nothing Then
                        If dlg.Visible Then dlg.Close()
                        If Not dlg.IsDisposed Then dlg.Dispose()
                        dlg = Nothing
                    End If

                End Try
            Else    'Keine Bereichsgrenzen vorhanden:
                ' iStep stays False on this path, so the closing "Fehler bei DwgExport" message
                ' also appears.
                TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Bereichsgrenzen gewaehlt", True, False, True)

            End If
        End If

        '5. Transaction beenden:
        If Not acTrans_Orig Is Nothing Then
            ' Disposing without Commit ends the transaction; only read access to the selected
            ' curves went through it, and the loop below does not use it.
            acTrans_Orig.Dispose()
            acTrans_Orig = Nothing
        End If

        '=============================================================================
        'Erstellen der Daten für die Polylinien auf der Bereichsgrenzen-Ebene
        ' Es wird Polyline für Polyline die inhaltliche Bearbeitung (insbesondere die Erstellung der Datenfelder) vorgenommen,
        ' die Operationen in den jeweiligen Zeichnungen erfolgen teilweise zeichnungsstandardabhängig, also durch Kombinationen 
        ' von Standard-Funktionen. 
        ' Aber die Zeichnung wird für die nächste Polylinie wieder geschlossen.
        If iStep Then

            ' One fixed file name in the system temp folder is reused for every boundary, so only
            ' one temporary drawing can exist at a time.
            Dim strMainFilePath As String = My.Computer.FileSystem.CombinePath(System.IO.Path.GetTempPath, "OOCTempExportDwg.dwg")

            '=============================================================================
            'Schleife über alle Bereichsumgrenzungen (Polylinen):
            For Each bereichsgrenzeId As ObjectId In BereichsgrenzenSelected

                ' Each boundary has its own Try, so an exception for one boundary is logged with
                ' its handle and the loop continues with the next.
                Try

                    '''' Standard-Filepath für neue Dateien:
                    Dim strCurrentFileName As String = acDoc_Orig.Database.Filename
                    ' Strips the last four characters, expected to be ".dwg", and appends the
                    ' boundary handle in hex; e.g. "C:\p\plan.dwg" with handle 0x2A3F gives
                    ' "C:\p\plan_2A3F.dwg".
                    strCurrentFileName = Left(strCurrentFileName, strCurrentFileName.Length - 4) & _
                                        "_" & Hex(bereichsgrenzeId.Handle.Value) & ".dwg"

                    ' An existing output file is never overwritten; the boundary is skipped with a
                    ' hint, so deleting that file is the way to export it again.
                    If Not FileIO.FileSystem.FileExists(strCurrentFileName) Then

                        '''' Polygon-Punkte (als Rohdaten) ermitteln
                        Dim acTransBereichsumgrenzung As Transaction = Nothing
                        ' A Nothing transaction is passed here; the selection transaction was
                        ' already disposed before the loop.
                        Dim BereichsumgrenzungEnt As Entity = TORTERIOAcTools.getObjectByObjectID(acTransBereichsumgrenzung, bereichsgrenzeId, OpenMode.ForRead)

                        ' The boundary entity is reduced to a point array using the kernel
                        ' tolerance; this array is both the search polygon and, later, the clip
                        ' polygon.
                        Dim pointsPolygon As TORTERIOArray = OOCDrawFunc.getPointsFromEntity(BereichsumgrenzungEnt, _
                                                                                KernelConnDoc_Curr.Tolerance)

                        '''' Problematisch: wenn pointsPolygon = Nothing, also nicht einmal ein TORTERIOArray vorhanden ist

                        '''' Alle auf dieser Ebene vorhandenen Elemente ermitteln:
                        Dim objArrExchange As TORTERIOArray = KernelConnDoc_Curr.OOCKernel.GetElementsByPoly(pointsPolygon, True)

                        ' No kernel element inside the polygon leads to the notice in the Else
                        ' branch; an empty ObjectId mapping at the next check instead ends the
                        ' pass silently.
                        If Not objArrExchange Is Nothing AndAlso objArrExchange.Count > 0 Then

                            '   Elementreferenzierung:
                            Dim objIdCollExchange As ObjectIdCollection = KernelConnDoc_Curr.getObjIDsFromKernelObjArr(objArrExchange)
                            If Not objIdCollExchange Is Nothing AndAlso objIdCollExchange.Count > 0 Then

                                Dim wblockDB As Database = Nothing

                                Dim resWblock As Boolean = False
                                ' The temporary file is deleted first so SaveAs writes a fresh
                                ' file rather than failing on or mixing with the previous
                                ' boundary's copy.
                                Try
                                    If FileIO.FileSystem.FileExists(strMainFilePath) Then
                                        My.Computer.FileSystem.DeleteFile(strMainFilePath)
                                    End If

                                    ' A standalone database with default contents and no document
                                    ' receives the Wblock copy; DuplicateRecordCloning.Replace
                                    ' lets the source definitions of referenced records win over
                                    ' the defaults.
                                    wblockDB = New Database(True, True)
                                    acDoc_Orig.Database.Wblock(wblockDB, objIdCollExchange, Point3d.Origin, DuplicateRecordCloning.Replace)
                                    ' Saved in the AC1032 drawing format; resWblock is set only
                                    ' after a successful save, so a failed copy skips the open and
                                    ' export steps below.
                                    wblockDB.SaveAs(strMainFilePath, DwgVersion.AC1032)
                                    resWblock = True
                                Catch ex As Exc
                                    TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei Erstellung Temporaerzeichnung (Polylinie Handle: '" _
                                                  & Hex(bereichsgrenzeId.Handle.Value) & "')", True, False, True)
                                    MessageAdd2("Fehler bei Erstellung Temporaerzeichnung (Polylinie Handle: '" _
                                                & Hex(bereichsgrenzeId.Handle.Value) & "')", ex, MsgTypes.All, False, Nothing)
                                Finally
                                    ' Disposed in every case because the database was only needed
                                    ' to produce the file on disk.
                                    If Not wblockDB Is Nothing Then
                                        wblockDB.Dispose()
                                        wblockDB = Nothing
                                    End If
                                End Try

                                ' The temporary file is opened as a real document so the clipping
                                ' step and the later model space copy work on it.
                                If resWblock Then
                                    '''' Zeichnung öffnen:
                                    Dim tmpDocument As Document = AcadVersionSpecific.openAcadDocument(TORTERIOAcConn.AcadDocCOLL, strMainFilePath, False)
                                    '   transparent kann nicht im aktuellen Zusammenhang definiert werden.

                                    TORTERIOAcConn.AcadAppCOM.ZoomExtents()

                                    ' Aufruf einer ClipPoln-Methode    20150410
                                    If clipPolygons OrElse clipArcs OrElse clipPoints Then
                                        ' The clip call takes an array of polygons, so the single
                                        ' boundary point array is wrapped in a one-element
                                        ' TORTERIOArray.
                                        Dim objArrTemp As New TORTERIOArray
                                        objArrTemp.Add(pointsPolygon)
                                        ' The kernel connection is looked up through the shared
                                        ' active connection at this point, after the temporary
                                        ' drawing was opened, not through KernelConnDoc_Curr
                                        ' captured at the start.
                                        OOCKernelConnApp.KernelConnDocActive_shared.OOCKernel.ClipObjectsAll(objArrTemp, True, clipPolygons, clipArcs, clipPoints)
                                    End If

                                    '''' Block in neue Ausgabezeichnung speichern:

                                    Dim outputDB As Database = Nothing
                                    ' This transaction belongs to the temporary document and is
                                    ' disposed in the Finally before that document is closed.
                                    Dim transOutputDB As Transaction = Nothing

                                    Try
                                        ' With a template, an empty database (no default contents)
                                        ' is filled by ReadDwgFile, so layers, styles and settings
                                        ' come from the template; otherwise a default database is
                                        ' used.
                                        If Not TemplateFileName = "" Then
                                            outputDB = New Database(False, True)      'neue Datenbank, kein Default Template 20150424
                                            outputDB.ReadDwgFile(TemplateFileName, IO.FileShare.ReadWrite, True, Nothing)     'TemplateFileName als Parameter übergeben 20151005 (20DE2015)
                                        Else
                                            outputDB = New Database(True, True)
                                        End If

                                        ''** Start a transaction
                                        transOutputDB = tmpDocument.TransactionManager.StartTransaction()


                                        ' Open the Block table record Model space for read
                                        Dim acBlkTblRec As BlockTableRecord = TORTERIOAcTools.getModelSpace(transOutputDB, tmpDocument.Database, OpenMode.ForRead)
                                        ' Every entity id in the temporary model space is
                                        ' collected, so everything that remains after clipping
                                        ' goes into the output.
                                        Dim blkTblRecObjIds As New ObjectIdCollection

                                        For Each blkEntId As ObjectId In acBlkTblRec
                                            blkTblRecObjIds.Add(blkEntId)
                                        Next

                                        ' An empty model space produces no output file and no
                                        ' message, so a later run will try this boundary again.
                                        If blkTblRecObjIds.Count > 0 Then

                                            ' DuplicateRecordCloning.Ignore keeps records already
                                            ' present in the output database, so template
                                            ' definitions win over same-named ones from the
                                            ' temporary drawing.
                                            tmpDocument.Database.Wblock(outputDB, blkTblRecObjIds, Point3d.Origin, DuplicateRecordCloning.Ignore)

                                            ' The check at the top already ensured the file was
                                            ' absent; this removes anything created since, so
                                            ' SaveAs does not fail on it.
                                            If FileIO.FileSystem.FileExists(strCurrentFileName) Then
                                                My.Computer.FileSystem.DeleteFile(strCurrentFileName)
                                            End If

                                            outputDB.SaveAs(strCurrentFileName, DwgVersion.AC1032)
                                        End If

                                    Catch exinn As Exc
                                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei Erstellung Zielzeichnung (Polylinie Handle: '" _
                                                      & Hex(bereichsgrenzeId.Handle.Value) & "')", True, False, True)
                                        MessageAdd2("Fehler bei Erstellung Zielzeichnung (Polylinie Handle: '" _
                                                      & Hex(bereichsgrenzeId.Handle.Value) & "')", exinn, MsgTypes.All, False, Nothing)
                                    Finally
                                        If Not transOutputDB Is Nothing Then
                                            transOutputDB.Dispose()
                                            transOutputDB = Nothing
                                        End If
                                        ' Disposal order is transaction, output database, then the
                                        ' temporary document, so nothing still refers to the
                                        ' document when it is closed.
                                        If Not outputDB Is Nothing Then
                                            outputDB.Dispose()
                                            outputDB = Nothing
                                        End If

                                        '  Schließen tmp-Zeichnung:
                                        If Not tmpDocument Is Nothing Then
                                            ' The temporary document is closed and disposed for
                                            ' every boundary that reached this point, even after
                                            ' an error, so the next pass can delete and rewrite
                                            ' the same temporary file.
                                            AcadVersionSpecific.closeAcadDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager, _
                                                              tmpDocument, True, False)
                                            tmpDocument.Dispose()
                                            tmpDocument = Nothing
                                        End If
                                    End Try

                                End If
                            End If

                        Else
                            ' Reported both on the command line and in the message log, tagged
                            ' with the boundary handle so the user can find the curve.
                            TORTERIOAcConn.AcSendMessage(vbCrLf & "Keine Elemente fuer Bereichsgrenze gefunden (Polylinie Handle: '" _
                                          & Hex(bereichsgrenzeId.Handle.Value) & "')", True, False, True)
                            ' The two hint flags are combined bitwise into one message type.
                            MessageAdd2("Keine Elemente fuer Bereichsgrenze gefunden (Polylinie Handle: '" _
                                          & Hex(bereichsgrenzeId.Handle.Value) & "')", Nothing, MsgTypes.Hint_ShowAsNotice Or MsgTypes.Hint_DeleteDoubles, False, Nothing)


                        End If

                    Else
                        ' This skip is only informational; it does not change iStep.
                        TORTERIOAcConn.AcSendMessage(vbCrLf & "Zeichnung für diese Grenze existiert bereits (Polylinie Handle: '" _
                         & Hex(bereichsgrenzeId.Handle.Value) & "'), wird daher nicht erneut exportiert.", True, False, True)
                        MessageAdd2("Zeichnung für diese Grenze existiert bereits (Polylinie Handle: '" _
                         & Hex(bereichsgrenzeId.Handle.Value) & "'), wird daher nicht erneut exportiert.", False, MsgTypes.Hint, False, Nothing)

                    End If

                Catch ex As Exc
                    ' Catches failures outside the inner Try blocks, such as the file name
                    ' derivation or point extraction, for this boundary only.
                    MessageAdd2("Unbekannter Fehler bei Erstellung der Daten aus Bereichsgrenze (Polylinie Handle: '" _
                                  & Hex(bereichsgrenzeId.Handle.Value) & "')", ex, MsgTypes.All, False, Nothing)
                End Try
            Next
        End If

        '''' Loeschen der AktZ-Dokumentensperre ganz ans Ende:
        If Not MyDocLock Is Nothing Then
            ' The lock is released only after the loop, so the source drawing stays locked while
            ' the temporary drawings are opened and closed.
            MyDocLock.Dispose()
            MyDocLock = Nothing
        End If

        '=============================================================================
        '   Ende, Fehlerausgabe falls notwendig:
        If Not iStep Then
            ' Appears only when a setup phase failed or the selection or dialog was not completed;
            ' errors inside the loop never reset iStep and are reported per boundary instead.
            TORTERIOAcConn.AcSendMessage(vbCrLf & "Fehler bei DwgExport, siehe Log(TORTERIOMessages)", True, False, True)

        End If

        ' Returns input focus to the AutoCAD window after the modal dialog and the temporary
        ' documents, whatever the outcome.
        TORTERIOAcConn.AcSetFocus()

    End Sub
#End Region

End Class

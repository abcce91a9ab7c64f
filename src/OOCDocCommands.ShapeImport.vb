' Imports user-chosen shapefiles into the active drawing and hands the resulting geometries and
' annotation anchor points to the OOC kernel. One shared command runs a chain of stages, each
' gated by the OK flag. The stages are: check the document and kernel, read the dialog input, load
' each SHP into a dataset, pair every data row with a draw function from getImportDrawFunc, and
' write a tab-separated log to the temp folder. Two passes over those rows then run inside one
' transaction, drawing entities and filling parallel arrays. After the commit the arrays go to
' Kernel_GeomAdd and Kernel_GeomAnnotationAdd, and the helper entities may be erased in a second
' transaction. Kernel AutoCAD events stay off from the first pass until the end.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOGisConn
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOGisGeom
Imports TORTERIO.TORTERIOGisDisplay

Partial Public Class OOCDocCommands


    ''' <summary>
    ''' Takes no arguments and reports problems only through TORTERIOMessaging. Any stage that fails
    ''' sets OK to False, so every later stage is skipped.
    ''' </summary>
    Public Shared Sub OOCExchange_ShapeImportFromISHSHP()


        ' Single gate for the whole command. Each block below first checks it and may clear it, so
        ' the stages must stay in this order.
        Dim OK As Boolean = True
        Dim oocDoc As Document = AcadDoc
        Dim docLock As DocumentLock = Nothing
        Dim Trans As Transaction = Nothing
        Dim OOCKernelConnDoc As OOCKernelConnDoc = Nothing

        ' Kept at True until the kernel's real state is read just before events are switched off.
        ' It is restored only in the Finally of the last stage.
        Dim AcadEventStatusBackup As Boolean = True

        ' The same evaluation mode goes to getImportDrawFunc and to every FormulaEval call below,
        ' so draw-function matching and formula results follow one setting.
        Dim EvalMode As Integer = My.Settings.OOCExchange_SHPImportEvalMode

        'Öffnen des Dokumentes, das geändert werden soll
        If OK Then
            ' Replaces the AcadDoc start value with the current drawing. This document supplies
            ' the lock, the database and the first transaction.
            oocDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            OK = (oocDoc IsNot Nothing)
            If Not OK Then
                TORTERIOMessaging.MessageAdd2("Kein aktives Dokument (keine aktive Zeichnung)")
            End If
        End If

        If OK Then
            ' The kernel connection of the active document supplies the tolerance, the attribute
            ' containers and both kernel add calls, so the import cannot run without it.
            OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            OK = (OOCKernelConnDoc IsNot Nothing)
            If Not OK Then
                TORTERIOMessaging.MessageAdd2("Kein aktiver OOC-Kern (AutoCAD neu starten)")
            End If
        End If

        'Start: Userinput
        Dim ImportFileDir As String = ""
        Dim SHPOverwrite As Boolean = False
        ' Stays Nothing unless the dialog is accepted and checkSettings passes. The read loop
        ' below runs only when OK is still True, so it never sees Nothing here.
        Dim SHPNames As List(Of String) = Nothing
        Dim SHPDissolve As Boolean = False
        Dim SHPDissolveIslands As Boolean = True
        Dim DispRepName As String = ""


        If OK Then
            Dim F_Exchange_ShapeTORTERIO As New F_Exchange_ShapeTORTERIO
            ' The dialog is switched to open mode and given the display representation collection
            ' before it is shown. DispRepName is later taken from the user's choice among those
            ' entries.
            F_Exchange_ShapeTORTERIO.setToOpenDialog()
            F_Exchange_ShapeTORTERIO.setOOCConfig(OOCAcad.OOC_UiMain.OOCConfigData.OOCDispRepColl)
            If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(F_Exchange_ShapeTORTERIO) = DialogResult.OK Then
                ' A cancelled dialog or a failed checkSettings(True) ends the command quietly
                ' through OK.
                If F_Exchange_ShapeTORTERIO.checkSettings(True) Then
                    ImportFileDir = F_Exchange_ShapeTORTERIO.SourceDir
                    SHPOverwrite = F_Exchange_ShapeTORTERIO.OverwriteExistingFiles
                    SHPNames = F_Exchange_ShapeTORTERIO.ShpNames
                    SHPDissolve = F_Exchange_ShapeTORTERIO.DissolveBeforeExport
                    SHPDissolveIslands = F_Exchange_ShapeTORTERIO.DissolveIslandsBeforeExport
                    DispRepName = F_Exchange_ShapeTORTERIO.DispRepName

                Else
                    OK = False
                End If
            Else
                OK = False
            End If
        End If
        'Ende Userinput

        'Start: SHP - Dateiinhalte (lese Strukturen) erfassen (SHP-DataSets als DataTables)
        Dim GisDataSets As New System.Collections.Generic.Dictionary(Of String, TORTERIOGisDataset)  'DataSets Importdateien
        If OK Then
            TORTERIOAcConn.AcSendMessage("SHP-Daten Struktur einlesen", True, False, True)
            Try
                For Each SHPNameAct_S As String In SHPNames
                    ' Each selected name becomes "<dir>\<name>.SHP". For example, the name Parcels
                    ' in the chosen folder reads "<dir>\Parcels.SHP".
                    Dim ImportFileName As String = My.Computer.FileSystem.CombinePath(ImportFileDir, SHPNameAct_S & ".SHP")
                    ' Datasets that come back Nothing or have no rows are dropped here rather than
                    ' treated as errors.
                    Dim GisDatasetAct As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(ImportFileName, False)
                    If GisDatasetAct IsNot Nothing AndAlso GisDatasetAct.Count > 0 Then
                        ' Keys are upper-cased. Two selected names differing only in case make
                        ' Dictionary.Add throw, and the Catch below then aborts the whole import,
                        ' including files already read.
                        GisDataSets.Add(SHPNameAct_S.ToUpper, GisDatasetAct)
                    End If

                Next
                ' The import continues as long as at least one file yields rows. Files that are
                ' only empty or unreadable end it here.
                If GisDataSets.Count = 0 Then
                    TORTERIOMessaging.MessageAdd2("Keine SHP-Dateien oder nur leere SHP-Dateien vorhanden.")
                    OK = False

                End If
            Catch ex As Exception
                ' Any exception while reading aborts the command, even if earlier files loaded
                ' fine.
                TORTERIOMessaging.MessageAdd2("Fehler beim Öffnen von SHP.", ex)
                OK = False
            End Try

        End If
        'Ende: SHP - Dateiinhalte (lese Stukturen) erfassen (SHP-DataSets als DataTables)

        Dim dtSHPGeoms As System.Data.DataTable = Nothing
        If OK Then
            TORTERIOAcConn.AcSendMessage("SHP-Daten einlesen", True, False, True)
            ' Working table shared by the log and both drawing passes. Each row holds the source
            ' data row, its draw function and the owning dataset.
            dtSHPGeoms = New System.Data.DataTable
            dtSHPGeoms.Columns.Add("GeomDataRow", GetType(System.Data.DataRow))
            dtSHPGeoms.Columns.Add("DrawFunc", GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc))
            ' Keeping the dataset with each row lets later passes call getGeom and read the
            ' dataset name without looking it up again.
            dtSHPGeoms.Columns.Add("GisDS", GetType(TORTERIO.TORTERIOGisDataset))

            'DrawFunc für jede Datenzeile ergänzen und Zuordnung zu Datenobject und Funktion Registrieren

            For Each GisDSAct As TORTERIOGisDataset In GisDataSets.Values
                ' Rows are visited dataset by dataset, so the working table keeps file order and,
                ' within a file, row order.
                TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten einlesen - Importfunktion zuweisen: " & GisDSAct.Name, True, False, True)
                For Each GeomDataRowAct As System.Data.DataRow In GisDSAct.Rows
                    'Für Geometrie/Datenzeile nun Zielobjekt 
                    '  und Drawfunktion ermitteln
                    Dim DrawFunc As OOCConfigData.OOCObjectDrawFunc = getImportDrawFunc(GeomDataRowAct, GisDSAct.Name, DispRepName, OOCKernelConnDoc, EvalMode)

                    ' A draw function of Nothing is stored as DBNull. Later passes test IsDBNull
                    ' to treat that row as having no matching import function.
                    dtSHPGeoms.Rows.Add(GeomDataRowAct, DrawFunc, GisDSAct)

                    ' Progress goes to the command line every 50 rows, for example at 50, 100 and
                    ' 150.
                    If (dtSHPGeoms.Rows.Count Mod 50) = 0 Then
                        TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten einlesen - Importfunktion zuweisen, Count: " & dtSHPGeoms.Rows.Count.ToString, False, True, True)
                    End If
                Next
            Next

            'dt Schreiben
            Dim CSVCreateCRLF As Boolean = True
            ' The log is written inside its own Try with an empty Catch, so a failure while
            ' building or saving the CSV never stops the import.
            Try
                ' Flat copy of the working table used only for the CSV log. The first loop
                ' collects the columns and the second fills the rows.
                Dim dtImport As New DataTable("OOCImportTB")
                For Each drSHPGeoms As DataRow In dtSHPGeoms.Rows
                    For Each COLSHPGeoms As DataColumn In drSHPGeoms.Table.Columns
                        ' The type of each cell decides its log columns. A DataRow gives one
                        ' "SUB_" column per source column, a draw function gives DrawFunc_GridTxt
                        ' and a dataset gives ShpName. DBNull cells add nothing.
                        If drSHPGeoms(COLSHPGeoms).GetType.Equals(GetType(DataRow)) Then
                            For Each COLSHPGeom As DataColumn In CType(drSHPGeoms(COLSHPGeoms), DataRow).Table.Columns
                                ' Datasets with different schemas are merged by column name. The
                                ' log therefore holds the union of all source columns, each added
                                ' once.
                                If Not dtImport.Columns.Contains("SUB_" & COLSHPGeom.ColumnName) Then
                                    dtImport.Columns.Add("SUB_" & COLSHPGeom.ColumnName)
                                End If
                            Next

                        ElseIf drSHPGeoms(COLSHPGeoms).GetType.Equals(GetType(OOCObjectDrawFunc)) Then
                            If Not dtImport.Columns.Contains("DrawFunc_GridTxt") Then
                                dtImport.Columns.Add("DrawFunc_GridTxt")
                            End If

                        ElseIf drSHPGeoms(COLSHPGeoms).GetType.Equals(GetType(TORTERIOGisDataset)) Then
                            If Not dtImport.Columns.Contains("ShpName") Then
                                dtImport.Columns.Add("ShpName")
                            End If
                        ElseIf IsDBNull(drSHPGeoms(COLSHPGeoms)) Then
                        Else

                        End If
                    Next
                Next

                ' Cells for columns that a row's dataset does not have stay empty. A row without a
                ' draw function leaves DrawFunc_GridTxt empty.
                For Each drSHPGeoms As DataRow In dtSHPGeoms.Rows
                    Dim drImport As DataRow = dtImport.NewRow
                    For Each COLSHPGeoms As DataColumn In drSHPGeoms.Table.Columns
                        If drSHPGeoms(COLSHPGeoms).GetType.Equals(GetType(DataRow)) Then
                            For Each COLSHPGeom As DataColumn In CType(drSHPGeoms(COLSHPGeoms), DataRow).Table.Columns
                                ' Source values are copied by column name into the matching "SUB_"
                                ' column.
                                drImport("SUB_" & COLSHPGeom.ColumnName) = CType(drSHPGeoms(COLSHPGeoms), DataRow)(COLSHPGeom.ColumnName)
                            Next
                        ElseIf drSHPGeoms(COLSHPGeoms).GetType.Equals(GetType(OOCObjectDrawFunc)) Then
                            drImport("DrawFunc_GridTxt") = CType(drSHPGeoms(COLSHPGeoms), OOCObjectDrawFunc).GridTxt

                        ElseIf drSHPGeoms(COLSHPGeoms).GetType.Equals(GetType(TORTERIOGisDataset)) Then
                            drImport("ShpName") = CType(drSHPGeoms(COLSHPGeoms), TORTERIOGisDataset).Name
                        ElseIf IsDBNull(drSHPGeoms(COLSHPGeoms)) Then
                        Else

                        End If
                    Next
                    dtImport.Rows.Add(drImport)

                Next

                ' Fixed file name in the user's temp folder. Any existing file is deleted first,
                ' so only the most recent import's log remains.
                Dim CSVFilePath As String = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, "OOCImportTB.csv")
                If FileIO.FileSystem.FileExists(CSVFilePath) Then My.Computer.FileSystem.DeleteFile(CSVFilePath)
                Dim strCSV As String = ""
                For Each COLImport As DataColumn In dtImport.Columns
                    ' The header row is tab-separated, and every name is followed by a tab,
                    ' including the last.
                    strCSV &= COLImport.ColumnName & ControlChars.Tab
                Next
                strCSV &= ControlChars.CrLf
                For Each drImport As DataRow In dtImport.Rows
                    Dim strCSVRow As String = ""
                    For Each COLImport As DataColumn In dtImport.Columns
                        Try
                            ' Line breaks inside a value are flattened so one data row stays on
                            ' one log line. "A"+CR+LF+"B" becomes "A B": LF turns into a space and
                            ' CR is removed. Each run of two spaces is then collapsed once, and
                            ' the value is trimmed.
                            strCSVRow &= drImport(COLImport.ColumnName).ToString.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, "").Replace("  ", " ").Trim & ControlChars.Tab

                        Catch ex As Exception

                        End Try
                    Next

                    strCSV &= strCSVRow & ControlChars.CrLf
                Next

                ' The append flag is False, so the file is written whole in one call.
                My.Computer.FileSystem.WriteAllText(CSVFilePath, strCSV, False)
                TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten einlesen - Zuweisungsliste als CSV-Protoll erstellt: '" & CSVFilePath & "'", True, True, True)
            Catch ex As Exception

            End Try


            ' All datasets had rows, but the rows can still total zero only if none were added.
            ' The check stops the drawing stage before a transaction is opened.
            If dtSHPGeoms.Rows.Count <= 0 Then
                TORTERIOMessaging.MessageAdd2("Keine Objekte aus SHP-Dateien zum Import vorhanden.")
                OK = False
            End If
            'dtSHPGeoms enthält alle SHP-Datensätze (Grundstücke, ...) mit allen Attributen und Geometrien
            'Die Geometrien sind solche aus dem Dataset, und nicht Autocad Geometrien (die dann erst mittels Provider Datenset aus CAD zu gewinnen sind)

        End If


        If OK Then
            Try
                ' Kernel event handling is switched off while entities are created and erased, and
                ' the Finally of this stage restores the saved state.
                AcadEventStatusBackup = OOCKernelConnDoc.AcadEventsActive
                OOCKernelConnDoc.AcadEventsActive = False
                ' ParentIDs, ObjectIDs, GeomFrames, Attributes and DispAbsPositions grow by one
                ' element together for every registered geometry. Index i across them therefore
                ' describes one geometry for Kernel_GeomAdd.
                Dim ParentIDs As New OOCKernel.TORTERIOArray
                Dim ObjectIDs As New OOCKernel.TORTERIOArray
                Dim GeomFrames As New OOCKernel.TORTERIOArray
                Dim Attributes As New OOCKernel.TORTERIOArray
                Dim DispAbsPositions As New OOCKernel.TORTERIOArray
                ' AnnoTxt, AnnoObjectIDs, GeomSeqs, ObjectFrames, AnnoDispScale and AnnoScale
                ' likewise grow together, one element per annotation point, for
                ' Kernel_GeomAnnotationAdd.
                Dim AnnoTxt As New OOCKernel.TORTERIOArray
                Dim AnnoObjectIDs As New OOCKernel.TORTERIOArray
                Dim GeomSeqs As New OOCKernel.TORTERIOArray
                Dim ObjectFrames As New OOCKernel.TORTERIOArray
                Dim AnnoDispScale As New OOCKernel.TORTERIOArray
                Dim AnnoScale As New OOCKernel.TORTERIOArray




                ' EntsErased collects entities registered as kernel geometries, whose erasure
                ' depends on the kernel's add count. EntsStates collects annotation anchor points,
                ' which are erased without that condition.
                Dim EntsErased As New ObjectIdCollection
                Dim EntsStates As New ObjectIdCollection

                ' The document is locked before the transaction. Both are released before the
                ' kernel calls and reopened only for the optional erasure.
                docLock = oocDoc.LockDocument

                Trans = oocDoc.Database.TransactionManager.StartTransaction
                ' Model space is opened for write because drawGeom, getAsPolyline2D and
                ' getAsDBPoint append new entities to it.
                Dim ModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(Trans, oocDoc.Database, OpenMode.ForWrite)
                TORTERIOAcConn.AcSendMessage(vbCrLf & "SHP-Daten analysieren (1)", True, False, True)

                'durchlauf: Zeichne SHP-Geometrien
                '           Sammel geC-Daten für Kerneintrag

                For Each GeomRowAct As DataRow In dtSHPGeoms.Rows


                    ' Pass one draws rows without an import function onto an error layer. For rows
                    ' with a function, it handles only polygon islands; everything else waits for
                    ' pass two.
                    If IsDBNull(GeomRowAct("DrawFunc")) Then 'darzustellende SHP Daten sind nur in Err-Layer zu verschieben
                        Dim GisDSAct As TORTERIOGisDataset = GeomRowAct("GisDS")
                        Dim GeomDatarowAct As DataRow = GeomRowAct("GeomDataRow")
                        Dim GisGeom As GisGeomBase = GisDSAct.getGeom(GeomDatarowAct)
                        ' The layer name comes from the source row's table name. A table named
                        ' PARCELS gives the layer "SHPInErr_PARCELS".
                        Dim LayerNameErr As String = "SHPInErr_" & CType(GeomRowAct("GeomDataRow"), DataRow).Table.TableName.ToString

                        ' Generic display properties are adjusted on their first item. Line and
                        ' fill go to the error layer, and hatch fill and point display are on,
                        ' while MPolygon, outline and island-line fill are off.
                        Dim GisDisp As GisDisplayProperties = TORTERIOGisConn.getGenericDispProps
                        If Not String.IsNullOrEmpty(LayerNameErr) Then GisDisp.DisplayPropertyItems.Item(0).LayerName = LayerNameErr
                        If Not String.IsNullOrEmpty(LayerNameErr) Then GisDisp.DisplayPropertyItems.Item(0).FillLayerName = LayerNameErr
                        GisDisp.DisplayPropertyItems.Item(0).FillHatchUse = True
                        GisDisp.DisplayPropertyItems.Item(0).FillMPolygonUse = False
                        GisDisp.DisplayPropertyItems.Item(0).FillOutlineUse = False
                        GisDisp.DisplayPropertyItems.Item(0).FillIslandlineUse = False
                        GisDisp.DisplayPropertyItems.Item(0).PointUse = True
                        GisGeom.drawGeom(Trans, ModelSpace, GisDisp, GeomDatarowAct, False)

                    Else
                        Dim GisDSAct As TORTERIOGisDataset = GeomRowAct("GisDS")
                        Dim GeomDataRowAct As DataRow = GeomRowAct("GeomDataRow")
                        Dim GisGeom As GisGeomBase = GisDSAct.getGeom(GeomDataRowAct)
                        Dim ObjectDrawFunc As OOCObjectDrawFunc = GeomRowAct("DrawFunc")


                        ' Only polygons with at least one island reach the loop. Their outer rings
                        ' are registered in pass two.
                        If GisGeom IsNot Nothing AndAlso TypeOf (GisGeom) Is GisPolygon Then
                            Dim GisPoly As GisPolygon = GisGeom
                            If (GisPoly.PolygonIslands IsNot Nothing) AndAlso (GisPoly.PolygonIslands.Count > 0) Then
                                For Each GisPolyItemGeomIsl As GisPolylineItem In GisPoly.PolygonIslands
                                    ' Each island becomes its own 2D polyline in model space
                                    ' before it is known whether it can be registered.
                                    Dim PolyIslAcad2D As Polyline = GisPolyItemGeomIsl.getAsPolyline2D(Trans, ModelSpace)

                                    'Daten sammeln
                                    If ObjectDrawFunc IsNot Nothing AndAlso ObjectDrawFunc.OOCObject.OOCTheme.DefaultObject IsNot Nothing Then
                                        ExChangeMain.setEntToShpImportLayer(Trans, AcadDoc, CType(PolyIslAcad2D, Entity), GisDSAct.Name)
                                        ' The parent is the theme of the row's object, so islands
                                        ' are grouped under the same theme as their outer ring.
                                        ParentIDs.Add(CType(ObjectDrawFunc.OOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)

                                        Dim OOCInfo As New OOCAcad.OOCGeomInfo(OOCKernelConnDoc)
                                        OOCInfo.OOCObject = ObjectDrawFunc.OOCObject.OOCTheme.DefaultObject

                                        ' The entity handle value is the object ID given to the
                                        ' kernel, which ties each kernel entry to the drawn
                                        ' entity.
                                        ObjectIDs.Add(PolyIslAcad2D.Handle.Value)
                                        ' Islands are framed with rotation 0 and have no
                                        ' annotation position.
                                        GeomFrames.Add(getPointsFromEntity(CType(PolyIslAcad2D, Entity), OOCKernelConnDoc.Tolerance, 0))
                                        Attributes.Add(OOCInfo.OOCAttributes)
                                        ' A zero offset keeps DispAbsPositions aligned with the
                                        ' other four arrays.
                                        DispAbsPositions.AddP(New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 0, 0))
                                        EntsErased.Add(PolyIslAcad2D.ObjectId)

                                    Else 'Err-Layer wenn keine Funktion passend vorhanden ist
                                        ' Islands that cannot be registered stay in the drawing on
                                        ' the error layer. They are never queued for erasure.
                                        ExChangeMain.setEntToErrLayer(Trans, AcadDoc, CType(PolyIslAcad2D, Entity), ExChangeMain.LayerNameSuffix_Err)
                                    End If

                                Next
                            End If

                        End If

                    End If
                Next

                'SHP Attributdaten vorbereiten (DBObejct müssen noch angelegt sein - denn bei Attribasst wird formuliert
                TORTERIOAcConn.AcSendMessage(vbCrLf & "SHP-Daten analysieren (2)", True, False, True)


                ' Counts rows whose function subtype is the geometry import, including rows for
                ' which no entity ends up being created.
                Dim CountNew As Integer = 0

                Dim CountUpdate As Integer = 0
                'Objekte für die Geometrisch angepaßt werden sollen
                For Each GeomRowAct As DataRow In dtSHPGeoms.Rows


                    ' Rows without a function were already drawn on the error layer in pass one,
                    ' so nothing more happens for them here.
                    If IsDBNull(GeomRowAct("DrawFunc")) Then 'darzustellende SHP Daten sind nur in Err-Layer zu verschieben

                    Else
                        Dim GisDSAct As TORTERIOGisDataset = GeomRowAct("GisDS")
                        Dim GeomDataRowAct As DataRow = GeomRowAct("GeomDataRow")
                        Dim GisGeom As GisGeomBase = GisDSAct.getGeom(GeomDataRowAct)
                        Dim ObjectDrawFunc As OOCObjectDrawFunc = GeomRowAct("DrawFunc")

                        ' The draw-function properties hold the formula strings for attributes,
                        ' rotation, position offsets, display-scale filter and annotation scale.
                        Dim ObjDPA As OOCObjectDrawFuncPropA = ObjectDrawFunc.OOCDrawFuncPropsA
                        Dim OOCObject As OOCObject = ObjectDrawFunc.OOCObject
                        ' A new info object per row. Its OOCAttributes collection receives the
                        ' evaluated values and, for geometry imports, is passed to the kernel.
                        Dim OOCInfo As New OOCAcad.OOCGeomInfo(OOCKernelConnDoc)
                        OOCInfo.OOCObject = OOCObject

                        'ATTRIBUTE EVALUIEREN     + + + + + + + + + + + +
                        If ObjDPA.ShpIn_AttributesEval IsNot Nothing AndAlso ObjDPA.ShpIn_AttributesEval.Length > 0 Then
                            ' + + + Formel Aktualisieren
                            Dim FormulaStr As String = ExChangeMain.FormulaReplaceVariables(GeomDataRowAct, ObjDPA.ShpIn_AttributesEval)
                            ' After variable replacement, the attribute formula is split on "|||"
                            ' into "key:value" elements, each evaluated separately.
                            Dim FormulaElms As String() = Split(FormulaStr, "|||", -1)
                            ' + + + Formeln auswerten
                            FormulaStr = ""
                            For FormulaAct As Integer = 0 To FormulaElms.GetUpperBound(0)
                                Dim FormulaElmKey As String = TORTERIOString.TORTERIO_StringPart(FormulaElms(FormulaAct), 0, ":")
                                ' Mid skips the key and one separator character. For the element
                                ' "AREA:=2*3", the key part AREA has length 4, so Mid starts at
                                ' position 6 and gives "=2*3". The leading "=" is then removed,
                                ' leaving "2*3".
                                Dim FormulaElmValue As String = Mid(FormulaElms(FormulaAct), FormulaElmKey.Length + 2)
                                If FormulaElmValue.StartsWith("=") Then FormulaElmValue = Mid(FormulaElmValue, 2)

                                ' The result replaces the text only when it contains neither
                                ' SYNTAXERROR nor EXCEPTION in any letter case. Otherwise the
                                ' unevaluated formula text is kept and, if not empty, stored as
                                ' the attribute value. The error branch below is reached only when
                                ' that text is empty.
                                Dim FormulaValHelp As String = Convert.ToString(ExChangeMain.FormulaEval(FormulaElmValue, EvalMode))
                                If Not (FormulaValHelp.ToUpper Like "*SYNTAXERROR*" OrElse FormulaValHelp.ToUpper Like "*EXCEPTION*") Then
                                    FormulaElmValue = FormulaValHelp
                                End If

                                If FormulaElmValue.Length > 0 Then
                                    ' One pair of enclosing single quotes and then one pair of
                                    ' double quotes are stripped. "'Main St'" becomes "Main St",
                                    ' and a value wrapped in both kinds loses both.
                                    If FormulaElmValue.StartsWith("'") AndAlso FormulaElmValue.EndsWith("'") Then FormulaElmValue = Mid(FormulaElmValue, 2, FormulaElmValue.Length - 2)
                                    If FormulaElmValue.StartsWith("""") AndAlso FormulaElmValue.EndsWith("""") Then FormulaElmValue = Mid(FormulaElmValue, 2, FormulaElmValue.Length - 2)

                                    Try

                                        ' Attributes are stored under "TORTERIOKey_" plus the key.
                                        ' A key the object type does not define is logged and
                                        ' skipped, never added.
                                        If OOCInfo.OOCAttributes.Contains("TORTERIOKey_" & FormulaElmKey) Then
                                            CType(OOCInfo.OOCAttributes("TORTERIOKey_" & FormulaElmKey), OOCKernel.TORTERIOAttribute).Value = FormulaElmValue
                                        Else
                                            TORTERIOMessaging.MessageAdd("Fehler bei Übernahme von Attribut '" & FormulaElmKey & "', Attributswert '" & FormulaElmValue & "' (" & CType(OOCObject, OOCConfigData.OOCBaseClass).Description & ")", "TORTERIO.OOC.OOCDocCommands.transferEntsToKernel")
                                        End If
                                    Catch ex As Exception
                                        TORTERIOMessaging.MessageAdd("Fehler bei Übernahme von Attribut '" & FormulaElmKey & "', Attributswert '" & FormulaElmValue & "'", "TORTERIO.OOC.OOCDocCommands.transferEntsToKernel", ex)
                                    End Try
                                ElseIf FormulaValHelp.ToUpper Like "*SYNTAXERROR*" OrElse FormulaValHelp.ToUpper Like "*EXCEPTION*" Then
                                    TORTERIOMessaging.MessageAdd("Fehler bei Formel " & FormulaElmValue & vbCrLf &
                                                                        "retournierte: " & FormulaValHelp, "TORTERIO.OOC.OOCDocCommands.transferEntsToKernel")
                                End If
                            Next
                        End If

                        'GEOMETRIE EVALUIEREN     + + + + + + + + + + + +
                        Dim PointPosAbsolut As New OOCKernel.OOCGeom.OOCGeomBaseXYZR(0, 0, 0) 'Rotation wird nicht ausgewertet
                        ' Set only for point geometries whose subtype is a geometry or annotation
                        ' import. For polygons and polylines it stays Nothing, and GeomFrames then
                        ' uses rotation 0.
                        Dim AnnoPositionAbs As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing
                        Dim Rotation As Double = 0

                        ' An exact type comparison, so only GisPoint itself qualifies and derived
                        ' types do not.
                        If GisGeom IsNot Nothing AndAlso GisGeom.GetType.Equals(GetType(GisPoint)) Then

                            ' Subtypes are compared by type name. Both import kinds take the same
                            ' anchor from the point's X, Y and Z.
                            Select Case ObjDPA.OOCObjectDrawFunc.OOCDrawFuncPropsSubType.ToString
                                Case GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportGeom).ToString
                                    Dim GisPoint As GisPoint = GisGeom
                                    AnnoPositionAbs = New OOCKernel.OOCGeom.OOCGeomBaseXYZR(GisPoint.X, GisPoint.Y, GisPoint.Z)

                                Case GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation).ToString
                                    Dim GisPoint As GisPoint = GisGeom

                                    AnnoPositionAbs = New OOCKernel.OOCGeom.OOCGeomBaseXYZR(GisPoint.X, GisPoint.Y, GisPoint.Z)

                            End Select


                            ' The rotation formula is wrapped in parentheses before evaluation.
                            ' Val reads a comma as a dot, so "12,5" gives 12.5, and text without a
                            ' leading number gives 0.
                            If ObjDPA.ShpIn_RotationEval IsNot Nothing AndAlso ObjDPA.ShpIn_RotationEval.Length > 0 Then
                                ' + + + Formel Aktualisieren
                                Dim FormulaElm As String = ExChangeMain.FormulaReplaceVariables(GeomDataRowAct, ObjDPA.ShpIn_RotationEval)
                                ' + + + Formeln auswerten
                                Dim FormulaVal As Object = ExChangeMain.FormulaEval("(" & FormulaElm & ")", EvalMode)
                                If FormulaVal IsNot Nothing AndAlso FormulaVal.ToString.Length > 0 AndAlso Not FormulaVal.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                    AnnoPositionAbs.Rotation = Val(FormulaVal.ToString.Replace(",", "."))
                                End If

                            End If

                            'with DispAbs X
                            If ObjDPA.ShpIn_DispAbsXEval IsNot Nothing AndAlso ObjDPA.ShpIn_DispAbsXEval.Length > 0 Then
                                ' + + + Formel Aktualisieren
                                Dim FormulaElm As String = ExChangeMain.FormulaReplaceVariables(GeomDataRowAct, ObjDPA.ShpIn_DispAbsXEval)
                                ' <<OOCENTPNTX>> is replaced by the point's X, so the formula
                                ' yields an absolute X. If the point is at X=100 and the formula
                                ' is "<<OOCENTPNTX>>+5", the result is 105, which is later turned
                                ' into the offset 5.
                                FormulaElm = ExChangeMain.FormulaReplace_Double(FormulaElm, "<<OOCENTPNTX>>", AnnoPositionAbs.X)

                                ' + + + Formeln auswerten
                                Dim FormulaVal As Object = ExChangeMain.FormulaEval("(" & FormulaElm & ")", EvalMode)
                                ' A result of exactly 0 leaves X at 0, and 0 is treated as "no
                                ' offset" by every later step, so absolute position 0 cannot be
                                ' targeted.
                                If FormulaVal IsNot Nothing AndAlso FormulaVal.ToString.Length > 0 AndAlso Not FormulaVal.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                    PointPosAbsolut.X = Val(FormulaVal.ToString.Replace(",", "."))
                                End If
                            End If

                            'with DispAbs Y
                            If ObjDPA.ShpIn_DispAbsYEval IsNot Nothing AndAlso ObjDPA.ShpIn_DispAbsYEval.Length > 0 Then
                                ' + + + Formel Aktualisieren
                                Dim FormulaElm As String = ExChangeMain.FormulaReplaceVariables(GeomDataRowAct, ObjDPA.ShpIn_DispAbsYEval)
                                ' Same as the X step, with <<OOCENTPNTY>> replaced by the point's
                                ' Y.
                                FormulaElm = ExChangeMain.FormulaReplace_Double(FormulaElm, "<<OOCENTPNTY>>", AnnoPositionAbs.Y)
                                ' + + + Formeln auswerten
                                Dim FormulaVal As Object = ExChangeMain.FormulaEval("(" & FormulaElm & ")", EvalMode)
                                If FormulaVal IsNot Nothing AndAlso FormulaVal.ToString.Length > 0 AndAlso Not FormulaVal.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                    PointPosAbsolut.Y = Val(FormulaVal.ToString.Replace(",", "."))
                                End If
                            End If
                            'Für GisPoint Ende

                        End If

                        ' The second dispatch registers geometries or annotations according to the
                        ' draw function subtype. Other subtypes leave the row unused.
                        If GisGeom IsNot Nothing Then

                            Select Case ObjDPA.OOCObjectDrawFunc.OOCDrawFuncPropsSubType.ToString
                                Case GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportGeom).ToString
                                    'GEOMETRIE EVALUIEREN ENDE   + + + + + + + + + + + +

                                    Dim AcadEntToErase As Entity = Nothing

                                    CountNew += 1

                                    ' Chooses the entity to draw by geometry type name. A polygon
                                    ' contributes its first outer ring and a polyline its first
                                    ' item, both as 2D polylines, and a point becomes a DBPoint.
                                    Select Case GisGeom.GetType.Name
                                        Case GetType(GisPolygon).Name
                                            'Übergabe des Polygonrandes als Polyline
                                            Dim GisPolygon As GisPolygon = GisGeom
                                            Dim GisPolygonOuter As List(Of GisPolylineItem) = GisPolygon.PolygonOutLines
                                            ' A polygon without outer lines produces no entity, so
                                            ' nothing is added to the kernel arrays for it.
                                            If GisPolygonOuter IsNot Nothing AndAlso GisPolygonOuter.Count > 0 Then

                                                AcadEntToErase = GisPolygonOuter(0).getAsPolyline2D(Trans, ModelSpace)
                                            Else

                                            End If

                                        Case GetType(GisPolyline).Name
                                            '1. erstmal nur als Polylines

                                            Dim GisPolyline As GisPolyline = GisGeom
                                            Dim GisPolylineItems As List(Of GisPolylineItem) = GisPolyline.PolylineItems
                                            AcadEntToErase = GisPolylineItems(0).getAsPolyline2D(Trans, ModelSpace)
                                        Case GetType(GisPoint).Name
                                            'für einfache Objekte (Grundstückspunkte könnte ein Kreissymbol aufgezeichnet werden)
                                            Dim GisPoint As GisPoint = GisGeom
                                            AcadEntToErase = GisPoint.getAsDBPoint(Trans, ModelSpace)

                                            ' Turns the absolute target back into an offset from
                                            ' the point. An absolute 105 at point X=100 becomes 5,
                                            ' while an unset 0 stays 0.
                                            If PointPosAbsolut.X <> 0 Then PointPosAbsolut.X -= AnnoPositionAbs.X
                                            If PointPosAbsolut.Y <> 0 Then PointPosAbsolut.Y -= AnnoPositionAbs.Y

                                    End Select

                                    ' The five geometry arrays each receive one element here,
                                    ' keeping their indexes aligned. DispAbsPositions is filled
                                    ' first only because the offset is already known.
                                    If AcadEntToErase IsNot Nothing Then
                                        DispAbsPositions.AddP(PointPosAbsolut)


                                        ' Registered entities move to an import layer named after
                                        ' their dataset, while unmatched ones went to error
                                        ' layers.
                                        ExChangeMain.setEntToShpImportLayer(Trans, AcadDoc, AcadEntToErase, GisDSAct.Name)


                                        ParentIDs.Add(CType(ObjectDrawFunc.OOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)

                                        ObjectIDs.Add(AcadEntToErase.Handle.Value)
                                        If AnnoPositionAbs IsNot Nothing Then
                                            ' Only point geometries have an annotation position,
                                            ' so only they pass an evaluated rotation to the
                                            ' frame.
                                            GeomFrames.Add(getPointsFromEntity(AcadEntToErase, OOCKernelConnDoc.Tolerance, AnnoPositionAbs.Rotation))
                                        Else
                                            GeomFrames.Add(getPointsFromEntity(AcadEntToErase, OOCKernelConnDoc.Tolerance, 0))
                                        End If
                                        Attributes.Add(OOCInfo.OOCAttributes)

                                        EntsErased.Add(AcadEntToErase.ObjectId)

                                    End If

                                ' Annotation imports accept point geometries only. Rows of other
                                ' geometry types with this subtype are ignored.
                                Case GetType(OOCConfig.OOCConfigData.OOCObjectExchangeFunc_ImportAnnotation).ToString
                                    'ANNOTATION  AN GEOM KOPPELN ENDE   + + + + + + + + + + + +

                                    If GisGeom.GetType.Name = GetType(GisPoint).Name Then

                                        Dim GisPoint As GisPoint = GisGeom

                                        Dim AcadEntToErase As Entity = GisPoint.getAsDBPoint(Trans, ModelSpace)
                                        ' The annotation is identified by the ID of its object's
                                        ' theme, stored in the same position as its anchor handle.
                                        AnnoTxt.Add(CType(OOCObject.OOCTheme, OOCConfigData.OOCBaseClass).ID)

                                        AnnoObjectIDs.Add(AcadEntToErase.Handle.Value)


                                        ' With ShpIn_DispAbs_AsAnnoPosition, the evaluated
                                        ' absolute X/Y moves the anchor itself and the offset
                                        ' becomes 0. A point at 100 with a result of 105 gets
                                        ' anchor 105 and offset 0. Otherwise the anchor stays at
                                        ' 100 and the offset is 5.
                                        If ObjDPA.ShpIn_DispAbs_AsAnnoPosition Then
                                            If PointPosAbsolut.X <> 0 Then
                                                AnnoPositionAbs.X = PointPosAbsolut.X
                                                PointPosAbsolut.X = 0
                                            End If

                                            If PointPosAbsolut.Y <> 0 Then
                                                AnnoPositionAbs.Y = PointPosAbsolut.Y
                                                PointPosAbsolut.Y = 0
                                            End If

                                        Else

                                            If PointPosAbsolut.X <> 0 Then PointPosAbsolut.X -= AnnoPositionAbs.X
                                            If PointPosAbsolut.Y <> 0 Then PointPosAbsolut.Y -= AnnoPositionAbs.Y

                                        End If

                                        'DISP FILTER EVALUIEREN     + + + + + + + + +
                                        Dim DispScaleFilterStr As String = ExChangeMain.FormulaReplaceVariables(GeomDataRowAct, ObjDPA.ShpIn_AnnoDisplayScaleFilter)
                                        ' The display-scale filter is evaluated even when its
                                        ' formula is empty. A missing, empty or SYNTAXERROR result
                                        ' stores an empty string, and any other result is stored
                                        ' as returned.
                                        Dim FormulaVal As Object = ExChangeMain.FormulaEval("(" & DispScaleFilterStr & ")", EvalMode)
                                        If FormulaVal IsNot Nothing AndAlso FormulaVal.ToString.Length > 0 AndAlso Not FormulaVal.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                            AnnoDispScale.Add(FormulaVal)
                                        Else
                                            AnnoDispScale.Add("")
                                        End If
                                        'DISP FILTER EVALUIEREN ENDE    + + + + + + + + +

                                        'ANNO SCALE EVALUIEREN     + + + + + + + + +
                                        Dim AnnoScaleStr As String = ExChangeMain.FormulaReplaceVariables(GeomDataRowAct, ObjDPA.ShpIn_AnnoScale)
                                        Dim FormulaValScale As Object = ExChangeMain.FormulaEval("(" & AnnoScaleStr & ")", EvalMode)
                                        If FormulaValScale IsNot Nothing AndAlso FormulaValScale.ToString.Length > 0 AndAlso Not FormulaValScale.ToString.ToUpper.Contains("SYNTAXERROR") Then
                                            ' The annotation scale is read with Val after
                                            ' replacing commas by dots, falling back to 1 when the
                                            ' result is missing or erroneous.
                                            AnnoScale.Add(Val(FormulaValScale.ToString.Replace(",", ".")))
                                        Else
                                            AnnoScale.Add(1)
                                        End If
                                        'ANNO SCALE EVALUIEREN ENDE    + + + + + + + + +


                                        Dim ListPnt As New OOCKernel.TORTERIOArray
                                        ' Each annotation gets a one-point sequence holding its
                                        ' absolute anchor, and ObjectFrames holds the offset from
                                        ' that anchor.
                                        ListPnt.AddP(AnnoPositionAbs)
                                        GeomSeqs.Add(ListPnt)  'Absolutkoordinate für aktuallen Geomteriebezug
                                        ObjectFrames.Add(PointPosAbsolut)   'Abstand zu Absolutkoordinate
                                        ' Anchor points are only carriers of position and are
                                        ' queued for erasure regardless of how many geometries the
                                        ' kernel accepts.
                                        EntsStates.Add(AcadEntToErase.ObjectId)

                                    End If

                            End Select

                        End If
                    End If

                    ' The progress message is tied to CountNew, so it depends on how many geometry
                    ' rows have been counted so far.
                    If CountNew Mod 50 = 0 Then
                        TORTERIOAcConn.AcSendMessage(vbCr & "SHP-Daten analysieren (2) Count: " & CountNew.ToString, False, True, True)
                    End If
                Next

                ' All drawn entities are committed before the kernel calls, and the lock is
                ' released. The Finally below disposes only whatever is still set.
                Trans.Commit() : Trans.Dispose() : Trans = Nothing
                docLock.Dispose() : docLock = Nothing

                TORTERIOAcConn.AcSendMessage(vbCrLf & "SHP-Daten Übergabe an OoC Kern", True, False, True)
                ' AddCount is kept because the optional erasure compares it with the number of
                ' submitted object IDs.
                Dim AddCount As Integer = OOCKernelConnDoc.Kernel_GeomAdd(ParentIDs, ObjectIDs, GeomFrames, Attributes, Nothing, DispAbsPositions, False)
                'Übergabe der Annotationsdaten
                OOCKernelConnDoc.Kernel_GeomAnnotationAdd(AnnoTxt, AnnoObjectIDs, GeomSeqs, True, ObjectFrames, AnnoDispScale, AnnoScale)


                ' Erasure needs a new lock and transaction because the first ones were released
                ' before the kernel calls. Invalid or already erased ids are skipped, the originals
                ' only when the kernel took every geometry, and errors here are reported while
                ' the import still counts as done.
                If My.Settings.CadGeom_Delete Then
                    Try
                        docLock = AcadDoc.LockDocument
                        Trans = AcadDoc.TransactionManager.StartTransaction

                        Dim ObjId As ObjectId
                        For Each ObjId In EntsErased
                            ' With ten submitted IDs and an AddCount of 8, no registered entity is
                            ' erased, while the annotation anchors below are still removed.
                            If AddCount >= ObjectIDs.Count AndAlso ObjId.IsValid AndAlso Not ObjId.IsErased Then Trans.GetObject(ObjId, OpenMode.ForWrite).Erase()

                        Next
                        For Each ObjIdState As ObjectId In EntsStates
                            If ObjIdState.IsValid AndAlso Not ObjIdState.IsErased Then Trans.GetObject(ObjIdState, OpenMode.ForWrite).Erase()
                        Next

                        Trans.Commit() : Trans.Dispose() : Trans = Nothing
                        docLock.Dispose() : docLock = Nothing

                    Catch ex As Exception
                        ' Errors during erasure are only reported. OK is left unchanged, and the
                        ' kernel additions already made stay in place.
                        TORTERIOMessaging.MessageAdd2("Fehler beim Löschen der Ursprungselemente", ex,,,)
                    Finally
                        ' Only the inner transaction is disposed here. A lock still held after a
                        ' failure is released by the outer Finally.
                        If Trans IsNot Nothing Then Trans.Dispose() : Trans = Nothing
                    End Try

                End If

            Catch ex As Exception
                ' Any failure up to this point disposes the transaction without a commit, so
                ' entities drawn in this stage are discarded along with the kernel data not yet
                ' sent.
                TORTERIOMessaging.MessageAdd2("Fehler bei SHP-Import", ex)
                OK = False
            Finally
                If Trans IsNot Nothing Then Trans.Dispose() : Trans = Nothing
                If docLock IsNot Nothing Then docLock.Dispose() : docLock = Nothing
                ' The view is zoomed to extents through COM after this stage, whether it succeeded
                ' or failed.
                CType(TORTERIOAcConn.AcadAppCOM, Autodesk.AutoCAD.Interop.IAcadApplication).ZoomExtents()
                ' Restores the kernel's event state saved before the first pass.
                OOCKernelConnDoc.AcadEventsActive = AcadEventStatusBackup
            End Try

        End If

    End Sub 'OOCExchange_ShapeImportFromISHSHP


End Class

' Fills DataSet tables, one per configured shape file, with rows built from the kernel's themed
' geometry, as preparation for an export. For every element of every theme, each draw function
' that belongs to the requested export display representation is checked against a table and an
' optional filter formula, and then turns the element into an in-memory AutoCAD entity: points for
' annotations, an open polyline for line themes, and a polygon with optional islands for polygon
' themes. Each resulting row then gets attribute columns filled from "|||"-separated expressions,
' after placeholders such as area, length, rotation, position and manual inputs are substituted.
' The shared transaction variable trDB is opened for each annotation lookup only and disposed
' right after. The Boolean result reports whether at least one row was added.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports TORTERIO.TORTERIOTools.TORTERIOTypeDescriptor

Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString

Partial Public Class OOCDocCommands

#Region "Private Methods"

    ''' <summary>
    ''' Walks all themes of KernelConnDoc.OOCKernel and adds prepared rows to DS, returning True
    ''' once any row has been added and False when the inputs are insufficient or an exception
    ''' escapes the loops. DissolveBeforeExport takes precedence over DissolveIslandsBeforeExport
    ''' for polygons. ExportScaleFilter is a scale value; zero or less turns scale filtering of
    ''' annotation symbols off. ManualInputs supplies the values for
    ''' "&lt;&lt;OOCManualInput&gt;&gt;" placeholders. Rows already added to DS stay there even when
    ''' the function later returns False.
    ''' </summary>
    Private Shared Function prepareEntsForExportToFDO(ByRef AcadDoc As Document,
                                                      ByRef KernelConnDoc As OOCKernelConnDoc,
                                                      ByRef OOCExportDispRep As OOCConfig.OOCConfigData.OOCDispRep,
                                                      ByRef DS As DataSet,
                                                      ByVal DissolveBeforeExport As Boolean,
                                                      ByVal DissolveIslandsBeforeExport As Boolean,
                                                      ByVal ExportScaleFilter As Integer,
                                                      ByRef ManualInputs As TORTERIOTypeDesc
                                                      ) As Boolean

        ' Result flag. It is switched to True only after a row is really added to DS, so a run
        ' that produces no rows returns False even without errors.
        Dim eOKPrep As Boolean = False
        ' One transaction variable is shared by the annotation branches and the final Finally.
        ' Each branch sets it back to Nothing after disposing it, so the outer Finally only
        ' disposes a transaction that an unexpected exit left open.
        Dim trDB As Transaction = Nothing

        Try
            ' Precondition: a document, a kernel connection with at least one theme, and an export
            ' display representation are all required. If any of them is missing, nothing is
            ' prepared, an error message is logged and the function returns False.
            If Not AcadDoc Is Nothing AndAlso Not KernelConnDoc Is Nothing AndAlso Not KernelConnDoc.OOCKernel Is Nothing _
                AndAlso Not KernelConnDoc.OOCKernel.Themes Is Nothing AndAlso KernelConnDoc.OOCKernel.Themes.Count > 0 _
                AndAlso Not OOCExportDispRep Is Nothing Then

                'statische Daten der intellligenten Polygone berechnen (Flaechen/Ware-Hoehen Polygone/Innenpolygone etc.)
                KernelConnDoc.pCalcedDissolvedBaseHandles = New Collection

                ' Inside the inner With block, members that start with a dot refer to
                ' KernelConnDoc, not to the kernel, so .pOOCConfigData and .OOCKernel.Themes are
                ' both read from the connection document.
                With KernelConnDoc.OOCKernel
                    With KernelConnDoc
                        'Relation der Configdaten zum jeweiligen geom. Objekt sicherstellen
                        'ExportParameter und ShapeDefinitionen holen
                        Dim colOOCObjects As Collection = .pOOCConfigData.OOCObjectColl

                        'Geometrieableitung fuer alle Objekte durchfuehren
                        For Each OOCTheme As TORTERIO.OOC.OOCKernel.cOOCTheme In .OOCKernel.Themes

                            ' Themes without geometry objects are skipped silently and produce no
                            ' progress message.
                            If Not OOCTheme.GeomObjects Is Nothing AndAlso OOCTheme.GeomObjects.Count > 0 Then
                                ' Progress message for each theme that has geometry, sent before
                                ' that theme's elements are processed.
                                TORTERIOAcConn.AcSendMessage("Geometrieaufbereitung Thema '" & OOCTheme.Name & "'", True, True, True)

                                ' The elements of a theme are typed as OOCGeomBase. The concrete
                                ' subtype (Poly, Arc, Node, Annotation) decides later which
                                ' placeholders can be resolved.
                                For Each CurOOCGeomElem As TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBase In OOCTheme.GeomObjects
                                    ' Every geometry element must carry the attribute
                                    ' "TORTERIOKey_OOCObjectID". Its value, converted to Integer,
                                    ' is the key of the configured object. A missing attribute or
                                    ' a non-numeric value throws, and the outer Catch then ends
                                    ' the whole run.
                                    Dim ObjectID As Integer = CInt(CType(CurOOCGeomElem.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value)
                                    ' The configuration collection is keyed by the object ID as a
                                    ' string, for example ID 17 is looked up as "17". An ID
                                    ' without a configured object throws here and aborts the whole
                                    ' preparation.
                                    Dim OOCObject As OOCConfig.OOCConfigData.OOCObject = colOOCObjects(ObjectID.ToString)

                                    ' An object can have several draw functions. Each one that
                                    ' matches the export display representation is processed on
                                    ' its own, so one element can produce rows in several export
                                    ' tables.
                                    For Each OOCObjFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                                        ' Only draw functions bound to the same display
                                        ' representation ID as OOCExportDispRep take part in the
                                        ' export. All others are ignored for this element.
                                        If OOCObjFunc.OOCDispRep.ID = OOCExportDispRep.ID Then

                                            'Abbruchkriterien: Shape-Exportdefinitionen

                                            Dim ExportValsOK As Boolean = True

                                            ' The export table name is the configured shape file
                                            ' name in upper case with a trailing ".SHP" removed.
                                            ' For example, "parcels.shp" becomes "PARCELS". DS
                                            ' must already contain a table with exactly that name,
                                            ' or the draw function is skipped for this element.
                                            Dim ExportLayer As String = ""
                                            If ExportValsOK Then
                                                ExportLayer = OOCObjFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.ToUpper
                                                If ExportLayer.EndsWith(".SHP") Then ExportLayer = Left(ExportLayer, ExportLayer.Length - 4)

                                                'wenn Tabellendefinition fuer den Shape-Export nicht vorhanden ist, dann ist der Objekt-Export-Datensatz unvollstaendig. Somit darf der Export nicht durchgefuehrt werden
                                                ExportValsOK = DS.Tables.Contains(ExportLayer)
                                            End If

                                            'aktuell noch Export-Filtereval mit einzelnen AttributWerten (OOCEntRot)
                                            If ExportValsOK Then
                                                ' A filter formula is only evaluated when one is
                                                ' configured. Without a filter, every element that
                                                ' passes the table check is exported.
                                                If Not OOCObjFunc.OOCDrawFuncPropsA.DrawFilterEval Is Nothing AndAlso OOCObjFunc.OOCDrawFuncPropsA.DrawFilterEval.Length > 0 Then
                                                    Dim evalStr As String = ""

                                                    ' The filter is evaluated against the element's own
                                                    ' attributes. Only the start of the returned text is
                                                    ' checked, without regard to case.
                                                    evalStr = KernelConnDoc.Kernel_FormulaEval(OOCObjFunc.OOCDrawFuncPropsA.DrawFilterEval, CurOOCGeomElem.Attributes, Nothing, 0, Nothing)

                                                    ' Three outcomes: text starting with "ERROR" is
                                                    ' logged and the element is still exported; text
                                                    ' starting with "TRUE" (for example "true" or
                                                    ' "True;") exports it; anything else, including
                                                    ' "FALSE" or an empty string, skips it.
                                                    If evalStr.ToUpper.StartsWith("ERROR") Then
                                                        'Fehler
                                                        MessageAdd2("Fehler bei Formelauswertung des Filters '" & OOCObjFunc.OOCDrawFuncPropsA.DrawFilterEval & "'" & _
                                                                                        vbCrLf & evalStr, Nothing, MsgTypes.Err, False, Nothing)
                                                        ' An evaluation error does not filter the element
                                                        ' out. It is reported and the export goes on.
                                                        ExportValsOK = True
                                                    ElseIf evalStr.ToUpper.StartsWith("TRUE") Then
                                                        ' A filter result that starts with "TRUE" accepts
                                                        ' the element.
                                                        ExportValsOK = True
                                                    Else
                                                        ' Any other filter result drops the element for this
                                                        ' draw function only. Other matching draw functions
                                                        ' of the same object are still tried.
                                                        ExportValsOK = False
                                                    End If
                                                End If
                                            End If

                                            If ExportValsOK Then
                                                'wenn oberen - noetigen! - Abbruchkriterien erfuellt sind, sind naechste geometrische Transformationen moeglich:
                                                '- center pt f. Annotations
                                                '- Entfernung der islands
                                                '- Dissolves (mit oder ohne islands)

                                                Dim newDataRow As DataRow = Nothing
                                                ' Collects one row for each imported annotation of
                                                ' the element. It starts as an empty array, not
                                                ' Nothing, so its length can be tested and grown
                                                ' directly.
                                                Dim newOptDataRows() As DataRow = {}

                                                ' The type test is an exact type comparison, so only
                                                ' draw functions whose sub-type is exactly
                                                ' OOCObjectExchangeFunc_ImportAnnotation take this
                                                ' branch. Derived types fall through to the
                                                ' geometric derivation.
                                                If OOCObjFunc.OOCDrawFuncPropsSubType.GetType.Equals(GetType(OOCObjectExchangeFunc_ImportAnnotation)) Then
                                                    'wenn Annotation per Funktion importiert wurde koennen wir keine neue Geometrie mehr ableiten (da Linien/Flaechen keine Textmittelpunkte abbilden)
                                                    Dim AnnotationListBase As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetAnnotations(OOCTheme.ID,
                                                                                                                             CurOOCGeomElem.ExternalID)

                                                    'Mittelpunkte der einzelnen Annotations auswerten, und in DS einfuegen
                                                    If Not AnnotationListBase Is Nothing AndAlso AnnotationListBase.Count > 0 Then
                                                        ' A failure before or outside the per-annotation
                                                        ' Try, such as starting the transaction, ends the
                                                        ' processing of this element's annotations without a
                                                        ' message. Rows collected until then are kept.
                                                        Try
                                                            ' The transaction is only used to read the
                                                            ' annotation entities and their export info. It is
                                                            ' disposed in the Finally without a commit.
                                                            trDB = AcadDoc.TransactionManager.StartTransaction

                                                            ' Every annotation is handled in its own Try, so one
                                                            ' broken annotation is logged and skipped without
                                                            ' losing the others.
                                                            For Each curOOCGeomAnno As OOCKernel.OOCGeom.OOCGeomAnnotation In AnnotationListBase
                                                              Try
                                                                Dim transSymb As Boolean = True

                                                                'Symbolpositionierungen beruecksichtigen
                                                                Dim annoItem As DBObject = trDB.GetObject(TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(curOOCGeomAnno.ExternalID)), OpenMode.ForRead)
                                                                ' Reads the export settings attached to the
                                                                ' annotation entity. They are used for scale
                                                                ' filtering, the position offset applied to the row
                                                                ' and the rotation source.
                                                                Dim annoSymbExportInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, annoItem.ObjectId, trDB)

                                                                ' Scale filtering only applies when the annotation
                                                                ' names scales to show and a positive export scale
                                                                ' was given. Otherwise transSymb stays True and the
                                                                ' annotation is exported.
                                                                If annoSymbExportInfo.ScalesToShow.Trim.Length > 0 AndAlso ExportScaleFilter > 0 Then
                                                                    ' getShowByScale decides whether the annotation
                                                                    ' belongs to the requested scale. The integer filter
                                                                    ' is passed as a Double.
                                                                    transSymb = annoSymbExportInfo.getShowByScale(CDbl(ExportScaleFilter))
                                                                End If

                                                                ' Annotations that are hidden at the requested scale
                                                                ' add no row.
                                                                If transSymb Then
                                                                    'wenn Annotation den anzugebenden Massstaebe entspricht
                                                                    Dim annoCenterPt As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(curOOCGeomAnno.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                                                    ' The first vertex of the annotation is its anchor
                                                                    ' point. It becomes a DBPoint that exists only in
                                                                    ' memory and is stored in the row as the export
                                                                    ' geometry.
                                                                    Dim annoDBPt As New DBPoint(New Autodesk.AutoCAD.Geometry.Point3d(annoCenterPt.X, annoCenterPt.Y, annoCenterPt.Z))

                                                                    ' NewRow only creates a row with the table's schema.
                                                                    ' It is not part of the table until Rows.Add is
                                                                    ' called after the attribute columns are filled.
                                                                    Dim rowAnno As DataRow = DS.Tables(ExportLayer).NewRow
                                                                    rowAnno.Item("DBEnt") = annoDBPt
                                                                    ' The stored position is the anchor shifted by the
                                                                    ' annotation offsets. For example, an anchor X of
                                                                    ' 100.0 with AnnoMoveX 2.5 gives AnnoPosX 102.5. The
                                                                    ' geometry in DBEnt keeps the unshifted point.
                                                                    rowAnno.Item("AnnoPosX") = annoCenterPt.X + annoSymbExportInfo.AnnoMoveX
                                                                    rowAnno.Item("AnnoPosY") = annoCenterPt.Y + annoSymbExportInfo.AnnoMoveY
                                                                    ' annoItem must be a BlockReference. A failed cast
                                                                    ' lands in the Catch below, which logs it and goes
                                                                    ' on with the next annotation of this element.
                                                                    ' Rows collected before the failure are kept in
                                                                    ' newOptDataRows.
                                                                    rowAnno.Item("AnnoRotRad") = CType(annoItem, BlockReference).Rotation
                                                                    ' Grows the array by one and puts the new row at the
                                                                    ' end. ReDim with the current length n as upper
                                                                    ' bound gives n+1 slots, so an empty array becomes
                                                                    ' one slot holding the row at index 0.
                                                                    ReDim Preserve newOptDataRows(newOptDataRows.GetLength(0)) : newOptDataRows(newOptDataRows.GetLength(0) - 1) = rowAnno
                                                                End If
                                                              Catch ex As System.Exception
                                                                ' The annotation is identified in the log by its
                                                                ' external ID written as a hexadecimal AutoCAD
                                                                ' handle.
                                                                MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(curOOCGeomAnno.ExternalID) & ")", ex, MsgTypes.Err, False, Nothing)
                                                              End Try
                                                            Next
                                                        Catch ex As System.Exception

                                                        Finally
                                                            ' Disposing here and setting the variable to Nothing
                                                            ' keeps the outer Finally from disposing the same
                                                            ' transaction a second time.
                                                            If Not trDB Is Nothing Then trDB.Dispose() : trDB = Nothing
                                                        End Try
                                                    End If
                                                Else
                                                    'Wenn keine AnnotationImportFunktion so koennen wir die Geometrieableitung linear und geometrisch durchfuehren
                                                    'Linear sind die Ableitungen Node und Line
                                                    'Geometrisch ist die Poly/ODPoly
                                                    '(>Flaechenableitung mit/ohne Inseln, >ware-setzbare Punkte, >Mittelpunkte...)

                                                    Try
                                                        ' Only the Annotation, LineVektor and Polygon theme
                                                        ' types produce a row. Any other theme type leaves
                                                        ' newDataRow as Nothing, so the element adds
                                                        ' nothing.
                                                        Select Case OOCTheme.Type
                                                            ' A whole theme of annotations: the element itself
                                                            ' is the annotation, so one row is built from its
                                                            ' own handle and first vertex.
                                                            Case OOCKernel.cOOCTheme.EnumOOCThemeType.Annotation
                                                                '----------------------------------------
                                                                '-nur Annotation
                                                                Try
                                                                    ' An exception in this block is logged by the
                                                                    ' Catch. newDataRow may then be Nothing, and the
                                                                    ' element is skipped.
                                                                    trDB = AcadDoc.TransactionManager.StartTransaction
                                                                    ' Same scale rule as for imported annotations. With
                                                                    ' no scales listed, or a filter of zero, the symbol
                                                                    ' is always exported.
                                                                    Dim transSymb As Boolean = True

                                                                    'Symbolpositionierungen beruecksichtigen
                                                                    Dim annoItem As DBObject = trDB.GetObject(TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(CurOOCGeomElem.ExternalID)), OpenMode.ForRead)
                                                                    ' The export info is read from the entity found
                                                                    ' through the element's external ID, interpreted as
                                                                    ' a hexadecimal handle.
                                                                    Dim annoSymbExportInfo As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, annoItem.ObjectId, trDB)

                                                                    If annoSymbExportInfo.ScalesToShow.Trim.Length > 0 AndAlso ExportScaleFilter > 0 Then
                                                                        transSymb = annoSymbExportInfo.getShowByScale(CDbl(ExportScaleFilter))
                                                                    End If

                                                                    ' When the symbol is hidden at this scale,
                                                                    ' newDataRow stays Nothing and the element adds no
                                                                    ' row.
                                                                    If transSymb Then
                                                                        'wenn Annotation den anzugebenden Massstaebe entspricht
                                                                        Dim annoCenterPt As OOCKernel.OOCGeom.OOCGeomBaseXYZR = CType(CurOOCGeomElem.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                                                        ' The first vertex is the anchor of the annotation.
                                                                        ' It is stored as an in-memory DBPoint, just as in
                                                                        ' the imported-annotation branch.
                                                                        Dim annoDBPt As New DBPoint(New Autodesk.AutoCAD.Geometry.Point3d(annoCenterPt.X, annoCenterPt.Y, annoCenterPt.Z))

                                                                        newDataRow = DS.Tables(ExportLayer).NewRow
                                                                        newDataRow.Item("DBEnt") = annoDBPt
                                                                        ' In this branch the position is shifted by
                                                                        ' SymbMoveX and SymbMoveY, while imported
                                                                        ' annotations use AnnoMoveX and AnnoMoveY.
                                                                        newDataRow.Item("AnnoPosX") = annoCenterPt.X + annoSymbExportInfo.SymbMoveX
                                                                        newDataRow.Item("AnnoPosY") = annoCenterPt.Y + annoSymbExportInfo.SymbMoveY
                                                                        ' The rotation is stored in radians, as read from
                                                                        ' the block reference. Conversion to degrees happens
                                                                        ' only when an "<<OOCEntRot>>" placeholder of a node
                                                                        ' element is resolved.
                                                                        newDataRow.Item("AnnoRotRad") = CType(annoItem, BlockReference).Rotation
                                                                    End If
                                                                Catch ex As System.Exception
                                                                    ' Errors are reported with the element's handle in
                                                                    ' hexadecimal, so the entity can be found in the
                                                                    ' drawing.
                                                                    MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(CurOOCGeomElem.ExternalID) & ")", ex, MsgTypes.Err, False, Nothing)

                                                                Finally
                                                                    ' Disposed for each element. The transaction is not
                                                                    ' needed after the geometry has been read.
                                                                    If Not trDB Is Nothing Then trDB.Dispose() : trDB = Nothing
                                                                End Try
                                                            ' Line elements are turned into a polyline built
                                                            ' from their vertices with the connection's
                                                            ' tolerance.
                                                            Case OOCKernel.cOOCTheme.EnumOOCThemeType.LineVektor
                                                                '----------------------------------------
                                                                '-eine Linie
                                                                Dim AcadPL As Polyline = OOCDrawFunc.createPLineFromVertArr(CurOOCGeomElem.Vertizes, KernelConnDoc.Tolerance)

                                                                'Linien nicht immer schliessen -> trotzdem muss die aktuelle Export-DefTab (Masspl) eine PLine nehmen! ??? (43951)
                                                                'bei Linien und Punkten soll nur der name des entsprechenden Polygons uebergeben werden (per Attributwert?)
                                                                If AcadPL.Closed Then
                                                                    ' A closed polyline is reopened, and its first point
                                                                    ' is appended as the last vertex, so the same
                                                                    ' outline is exported as an open line. For example,
                                                                    ' a closed square with 4 vertices becomes an open
                                                                    ' polyline with 5 vertices whose last vertex equals
                                                                    ' the first.
                                                                    AcadPL.Closed = False

                                                                    'eine Linie fuegen wir dem Thema "Line/Vektor" hinzu...
                                                                    AcadPL.AddVertexAt(AcadPL.NumberOfVertices, AcadPL.GetPoint2dAt(0), 0, 0, 0)
                                                                End If

                                                                ' Line rows carry only the geometry. OOCExternalID
                                                                ' and the annotation columns stay unset, so
                                                                ' placeholders that rely on them cannot be resolved
                                                                ' for line rows.
                                                                newDataRow = DS.Tables(ExportLayer).NewRow
                                                                newDataRow.Item("DBEnt") = AcadPL

                                                            ' Polygon elements are exported with one outer
                                                            ' polyline plus a collection of island polylines.
                                                            ' How they are built depends on the two dissolve
                                                            ' flags.
                                                            Case OOCKernel.cOOCTheme.EnumOOCThemeType.Polygon
                                                                '----------------------------------------
                                                                '-Polygone koennen die Geometrie hergeben, oder aber zu aufgeloestem POLYGON geaendert werden (intelligent dissolved)
                                                                '-> geloest per ganz eigener Funktion prepareBasePolyDissolved
                                                                Dim acPoly As Polyline = Nothing
                                                                ' These two collections are filled by the prepare
                                                                ' functions. Only the first entry of acPolys becomes
                                                                ' the exported outline, and acIslands ends up in the
                                                                ' row's DBIslandEnts column.
                                                                Dim acPolys As New DBObjectCollection
                                                                ' Created before the branch, so it also collects the
                                                                ' child-object islands in the non-dissolved path.
                                                                Dim acIslands As New DBObjectCollection


                                                                ' When DissolveBeforeExport is set, the island-only
                                                                ' option is not looked at. The dissolved outline and
                                                                ' its islands both come from
                                                                ' prepareBasePolyDissolved.
                                                                If DissolveBeforeExport Then
                                                                    Dim evalFormulaAttribsTXT As Collection = Nothing
                                                                    Dim wsValsSetByFormulaStr As String = ""
                                                                    Dim area As Double : area = 0
                                                                    ' The formula and area outputs are local and not
                                                                    ' used afterwards. Only the success flag and the two
                                                                    ' collections matter here.
                                                                    Dim CreatePoly As Boolean = OOCDrawFunc.prepareBasePolyDissolved(KernelConnDoc, CurOOCGeomElem,
                                                                                                                                     OOCObjFunc, evalFormulaAttribsTXT, acPolys, acIslands,
                                                                                                                                     wsValsSetByFormulaStr, True, area, False, True, True)

                                                                    ' When the prepare call reports success, the first
                                                                    ' produced polygon is taken. Any further polygons in
                                                                    ' acPolys are not exported.
                                                                    If CreatePoly Then acPoly = acPolys(0)

                                                                ElseIf DissolveIslandsBeforeExport Then
                                                                    Dim evalFormulaAttribsTXT As Collection = Nothing
                                                                    Dim wsValsSetByFormulaStr As String = ""
                                                                    Dim area As Double : area = 0
                                                                    ' Used when islands are to be dissolved without a
                                                                    ' full dissolve. As in the dissolve path, only the
                                                                    ' success flag and the first polygon are used.
                                                                    Dim CreatePoly As Boolean = OOCDrawFunc.prepareBasePoly(KernelConnDoc, CurOOCGeomElem,
                                                                                                                            OOCObjFunc, acPolys, acIslands, True, area, False)

                                                                    ' When the call fails, acPoly stays Nothing and the
                                                                    ' error message for missing geometry is logged
                                                                    ' below.
                                                                    If CreatePoly Then acPoly = acPolys(0)

                                                                Else
                                                                    ' Without either dissolve option, the outline is
                                                                    ' built directly from the element's vertices, and
                                                                    ' islands come from the child objects further down.
                                                                    acPoly = OOCDrawFunc.createPLineFromVertArr(CurOOCGeomElem.Vertizes, KernelConnDoc.Tolerance)

                                                                End If

                                                                'Prep from FDO-Layer
                                                                If Not acPoly Is Nothing Then
                                                                    ' In both dissolve paths the islands were already
                                                                    ' produced by the prepare call, so no further island
                                                                    ' handling is done here.
                                                                    If DissolveBeforeExport Then
                                                                        If Not acIslands Is Nothing AndAlso acIslands.Count > 0 Then
                                                                            'wenn beim aufbereiten (im FDO-Layer) Dissolve ausgeklammert wird, aber innere Polygone' auf true stehen, wurde ebenso was dissolved und is einem neuen Layer angehangen worden
                                                                            'FDO-Schreibzugriff ist jedoch wirklich ruecksichtslos, somit ist kaum moeglich festzustellen, ob wir die Islands beim Prep-Dissolve schon wieder entfernt haben 
                                                                        End If
                                                                    Else
                                                                        'ohne Dissolve mit aufgeloest-Option Childobjects schauen, die auch wieder exportiert werden muessen
                                                                        If Not CurOOCGeomElem.ChildObjects Is Nothing AndAlso CurOOCGeomElem.ChildObjects.Count > 0 Then
                                                                            'Inseln als extra Polygon- in den World-Layer nehmen
                                                                            If DissolveIslandsBeforeExport Then
                                                                                'wenn beim aufbereiten (im FDO-Layer) Dissolve ausgeklammert wird, aber innere Polygone' auf true stehen, wurde ebenso was dissolved und is einem neuen Layer angehangen worden
                                                                                'FDO-Schreibzugriff ist jedoch wirklich ruecksichtslos, somit ist kaum moeglich festzustellen, ob wir die Islands beim Prep-Dissolve schon wieder entfernt haben 
                                                                            Else
                                                                                ' Plain export without any dissolve: every child
                                                                                ' polygon of the element is turned into an island
                                                                                ' polyline. Children whose polyline cannot be built
                                                                                ' are skipped.
                                                                                For Each ChildObj As OOCKernel.OOCGeom.OOCGeomPoly In CurOOCGeomElem.ChildObjects
                                                                                    Dim curISlandAcPL As Polyline = OOCDrawFunc.createPLineFromVertArr(ChildObj.Vertizes, KernelConnDoc.Tolerance)
                                                                                    If Not curISlandAcPL Is Nothing Then
                                                                                        ' Islands are kept as separate entities in the row
                                                                                        ' instead of being cut out of the outline.
                                                                                        acIslands.Add(curISlandAcPL)
                                                                                    End If
                                                                                Next
                                                                            End If

                                                                        End If
                                                                    End If

                                                                    If Not acPoly Is Nothing Then
                                                                        ' Polygon rows are the only rows that get
                                                                        ' OOCExternalID and OOCDrawFuncID. The
                                                                        ' "<<SubObjectAnnotations" and
                                                                        ' "<<SubObjectInfoEval;" placeholders read
                                                                        ' OOCExternalID back from the row.
                                                                        newDataRow = DS.Tables(ExportLayer).NewRow
                                                                        newDataRow.Item("OOCExternalID") = CurOOCGeomElem.ExternalID
                                                                        newDataRow.Item("OOCDrawFuncID") = OOCObjFunc.ID
                                                                        newDataRow.Item("DBEnt") = acPoly
                                                                        ' The whole island collection is stored in one
                                                                        ' column. It can be empty, for example for a plain
                                                                        ' polygon without child objects.
                                                                        newDataRow.Item("DBIslandEnts") = acIslands
                                                                    Else
                                                                        ' Reached when the polygon outline could not be
                                                                        ' built, so no row is produced for this element.
                                                                        MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(CurOOCGeomElem.ExternalID) & ")", Nothing, MsgTypes.Err, False, Nothing)
                                                                    End If

                                                                Else

                                                                    ' Without a prepared outline, the element is
                                                                    ' reported here only when the dissolve option is
                                                                    ' off.
                                                                    If DissolveBeforeExport Then
                                                                        'hierbei fehler asured by prepareBasePolyDissolved
                                                                    Else
                                                                        'hier nicht
                                                                        MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(CurOOCGeomElem.ExternalID) & ")", Nothing, MsgTypes.Err, False, Nothing)
                                                                    End If

                                                                End If
                                                        End Select
                                                    Catch ex As System.Exception
                                                        ' Any exception during the geometric derivation is
                                                        ' logged with the element's handle.
                                                        MessageAdd2("Fehler bei Geometrieableitung (AcadHandle: &h" & Hex(CurOOCGeomElem.ExternalID) & ")", ex, MsgTypes.Err, False, Nothing)
                                                        ' Clears any row already built, so a half-filled row
                                                        ' is never added to the table.
                                                        newDataRow = Nothing
                                                    End Try
                                                End If

                                                'die folgende Konstruktion suggeriert dass mehrmals DS Reihen eingefuegt werden koennen. Ist jedoch minimiert auf eine DS Reihe.
                                                'Bei der Folgeausbaustufe koennte noetig werden, z.B. beim Shape-Export der Annotations
                                                Dim AllDataRows() As DataRow = {}
                                                ' A single geometry row takes precedence. The
                                                ' imported annotation rows are used only when no
                                                ' single row was built, so the two kinds are never
                                                ' mixed for one element.
                                                If Not newDataRow Is Nothing Then
                                                    ReDim AllDataRows(0)
                                                    AllDataRows(0) = newDataRow

                                                ElseIf newDataRow Is Nothing AndAlso Not newOptDataRows Is Nothing AndAlso newOptDataRows.GetLength(0) > 0 Then
                                                    ' Reuses the collected array directly, so every
                                                    ' imported annotation visible at the requested scale
                                                    ' becomes its own row.
                                                    AllDataRows = newOptDataRows
                                                End If

                                                'jetzt aktuell 0-oder-1 ... ggf spaeter 0-bis-n DS-Reihen bedienen
                                                'bei der folgenden Konstruktion Werte/Felder in die DS-Reihe einfuegen
                                                For Each curDataRow As DataRow In AllDataRows
                                                    ' Each row gets its attribute columns filled and is
                                                    ' then added to its table. A row is added even when
                                                    ' it has no attribute expressions.
                                                    If Not curDataRow Is Nothing Then
                                                        '-OOC-Felder muessen noch nicht in die DS-Reihe eingefuegt werden
                                                        '-Attribut-Felder schon auch mit der Zuweisung des Wertes:
                                                        If Not OOCObjFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval Is Nothing AndAlso OOCObjFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval.Length > 0 Then

                                                            'ausgabepfade koennen relativ/absolut aber auch lokale logik gesteuert sein:
                                                            'achtung: split... wenn noch mehr als nur defTab angegeben, also bis XYZLayer:+<<addOptions>> -> ... "|||" + "...
                                                            Dim attribEvals As String() = Split(OOCObjFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval, "|||")


                                                            ' The expressions are separated by "|||". Each one
                                                            ' has the form "COLUMN:formula", with optional extra
                                                            ' parts after a comma in the name section.
                                                            ' Placeholders in the formula are replaced one after
                                                            ' another before it is evaluated.
                                                            If Not attribEvals Is Nothing AndAlso attribEvals.GetUpperBound(0) >= 0 Then
                                                                    ' Each expression is processed independently. A
                                                                    ' failure in one is logged and does not stop the
                                                                    ' others or the row.
                                                                    For Each attribEval As String In attribEvals
                                                                        ' A working copy is used, so each placeholder
                                                                        ' replacement acts on the text produced by the ones
                                                                        ' before it.
                                                                        Dim attribEvalStr As String = attribEval

                                                                        ' The ManualInputs entry is looked up by what
                                                                        ' TORTERIO_StringPart returns for index 0 and
                                                                        ' separator "," of the whole expression. When there
                                                                        ' is no entry, the placeholder is replaced by an
                                                                        ' empty string. Only the exact "<<OOCManualInput>>"
                                                                        ' text is replaced.
                                                                        If attribEvalStr.Contains("<<OOCManualInput") Then
                                                                            Dim Replacer As String = ""
                                                                            If Not ManualInputs(TORTERIO_StringPart(attribEvalStr, 0, ",")) Is Nothing Then Replacer = ManualInputs(TORTERIO_StringPart(attribEvalStr, 0, ",")).ToString
                                                                            attribEvalStr = TORTERIO_StringReplace(attribEvalStr, "<<OOCManualInput>>", Replacer, True, 1, -1, CompareMethod.Binary)
                                                                        End If

                                                                        ' Area placeholders are resolved only for polygon
                                                                        ' elements and use the net area. For any other
                                                                        ' element the placeholder text stays in the formula.
                                                                        If attribEvalStr.Contains("<<OOCEntArea") AndAlso TypeOf CurOOCGeomElem Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                                                            Dim area As Double = 0
                                                                            area = CType(CurOOCGeomElem, OOCKernel.OOCGeom.OOCGeomPoly).AreaNetto
                                                                            If attribEvalStr.Contains("<<OOCEntArea>>") Then
                                                                                ' The plain form writes the area with a dot as
                                                                                ' decimal separator, whatever the culture. For
                                                                                ' example, 12,5 under a German culture becomes
                                                                                ' "12.5".
                                                                                Dim txtAreaLit As String = area.ToString.Replace(",", ".")
                                                                                attribEvalStr = attribEvalStr.Replace("<<OOCEntArea>>", txtAreaLit)
                                                                            ElseIf attribEvalStr.Contains("<<OOCEntArea;") Then
                                                                                ' The text between "<<OOCEntArea;" and ">>" is used
                                                                                ' as a Format pattern. For example,
                                                                                ' "<<OOCEntArea;0.00>>" with an area of 12.5 gives
                                                                                ' "12.50", with any comma turned into a dot.
                                                                                Dim formatStr As String = TORTERIO_StringPart2(attribEvalStr, 0, "<<OOCEntArea;", ">>", False)
                                                                                Try
                                                                                    Dim formatRes As String = Format(area, formatStr)
                                                                                    attribEvalStr = attribEvalStr.Replace("<<OOCEntArea;" & formatStr & ">>", formatRes.Replace(",", "."))
                                                                                Catch ex As System.Exception
                                                                                    ' A bad format pattern is logged, and the
                                                                                    ' placeholder stays in the formula.
                                                                                    MessageAdd2("Error within <<EntArea>> formula: " & attribEvalStr, ex, MsgTypes.Err, False, Nothing)
                                                                                End Try

                                                                            End If
                                                                        End If

                                                                        ' The length placeholder is resolved only for arc
                                                                        ' elements, using their 2D length with a dot as
                                                                        ' decimal separator.
                                                                        If attribEvalStr.Contains("<<OOCEntLength>>") AndAlso TypeOf CurOOCGeomElem Is OOCKernel.OOCGeom.OOCGeomArc Then
                                                                            Dim length As Double = 0
                                                                            length = CType(CurOOCGeomElem, OOCKernel.OOCGeom.OOCGeomArc).Length2D

                                                                            Dim txtLengthLit As String = length.ToString.Replace(",", ".")
                                                                            attribEvalStr = attribEvalStr.Replace("<<OOCEntLength>>", txtLengthLit)
                                                                        End If

                                                                        'OOC_V7 -> Rotation nicht mehr im XComp-attribut abgelegt
                                                                        If attribEvalStr.Contains("<<OOCEntRot>>") Then
                                                                            ' The rotation source depends on the element and row
                                                                            ' type. Node elements and elements with imported
                                                                            ' annotation rows take it from the row or the
                                                                            ' vertex, and polygons take it from their first
                                                                            ' label object. Every other case uses 0.
                                                                            Dim Rotation As Double = 0

                                                                            ' For nodes, a rotation stored in the row (in
                                                                            ' radians) wins and is converted to degrees. For
                                                                            ' example, 1.5708 becomes about 90. Otherwise the
                                                                            ' rotation value of the first vertex is used as it
                                                                            ' is.
                                                                            If TypeOf CurOOCGeomElem Is OOCKernel.OOCGeom.OOCGeomNode Then
                                                                                If Not IsDBNull(curDataRow.Item("AnnoRotRad")) Then
                                                                                    'nur bei Annotations-Import mit Anchor-Punkt (ausgelesenes, objektgebundenes Symbol) 
                                                                                    Rotation = CDbl(curDataRow.Item("AnnoRotRad")) * 180 / Math.PI
                                                                                Else
                                                                                    Rotation = CType(CurOOCGeomElem.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation ' XComponent
                                                                                End If

                                                                            ElseIf Not newOptDataRows Is Nothing AndAlso newOptDataRows.GetLength(0) > 0 Then
                                                                                If Not IsDBNull(curDataRow.Item("AnnoRotRad")) Then
                                                                                    'wenn Annotations als Import-objekt und ohne eigene OOC-Config
                                                                                    Rotation = CDbl(curDataRow.Item("AnnoRotRad"))
                                                                                Else
                                                                                    'hat ja Manuelle Schraffur als Eingababe, dann immer 0 Grad eintragen
                                                                                    Rotation = 0
                                                                                End If

                                                                            ElseIf TypeOf CurOOCGeomElem Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                                                                'ein Polygon ist in dem Zusammenhang gar nicht ext. symbolisiert
                                                                                'es sei denn es hat sich ein Dummy-Symbol Node einen gemeinsamen dissolve-Topf geteilt.
                                                                                'Ein solches Polygon kann ein Symbol als eigenes Geom.-Element als Kind-Objekt haben (PolyChild-Object) 
                                                                                Dim curPoly As OOCKernel.OOCGeom.OOCGeomPoly = CType(CurOOCGeomElem, OOCKernel.OOCGeom.OOCGeomPoly)
                                                                                ' A polygon takes the rotation of its first label
                                                                                ' object's anchor vertex. Without label objects the
                                                                                ' rotation is 0.
                                                                                If Not curPoly.LabelObjects Is Nothing AndAlso curPoly.LabelObjects.Count > 0 Then
                                                                                    Dim annoChild As OOCKernel.OOCGeom.OOCGeomAnnotation = CType(curPoly.LabelObjects(0), OOCKernel.OOCGeom.OOCGeomAnnotation)
                                                                                    Rotation = CType(annoChild.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                                                                Else
                                                                                    Rotation = 0
                                                                                End If


                                                                            End If

                                                                            ' Writes the rotation with a dot as decimal
                                                                            ' separator, so the formula evaluator receives a
                                                                            ' culture-independent number.
                                                                            attribEvalStr = attribEvalStr.Replace("<<OOCEntRot>>", Rotation.ToString.Replace(",", "."))

                                                                        ElseIf attribEvalStr.Contains("<<OOCEntRot") AndAlso TypeOf CurOOCGeomElem Is OOCKernel.OOCGeom.OOCGeomPoly Then
                                                                            'im Dummy-PolyZustaendig-Symbol-Ansatz kann ein bestimmt ausgewaehtes Temp-NodeSymbol ausgewertet werden (selektiert im CATENARY-Control)
                                                                            Dim Rotation As Double = 0
                                                                            ' The indexed form "<<OOCEntRot;n>>" picks a node
                                                                            ' inside the polygon by index n. Val turns
                                                                            ' non-numeric text into 0, and for an index of 0 or
                                                                            ' less no lookup is made and the rotation is 0.
                                                                            Dim rotPointIndex As String = TORTERIO_StringPart2(attribEvalStr, 0, "<<OOCEntRot;", ">>", False)
                                                                            Dim intRotPointIndex As Integer = CInt(Val(rotPointIndex))
                                                                            If intRotPointIndex > 0 Then
                                                                                ' The kernel returns the points at the given index
                                                                                ' inside the polygon. Only the first returned object
                                                                                ' is used, and only when it is a node.
                                                                                Dim annoListBase As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetPointsInPolygon(CType(CurOOCGeomElem, OOCKernel.OOCGeom.OOCGeomPoly), intRotPointIndex)
                                                                                If Not annoListBase Is Nothing AndAlso annoListBase.Count > 0 Then
                                                                                    Dim temNodeSymb As OOCKernel.OOCGeom.OOCGeomBase = CType(annoListBase(0), OOCKernel.OOCGeom.OOCGeomBase)
                                                                                    If TypeOf temNodeSymb Is OOCKernel.OOCGeom.OOCGeomNode Then
                                                                                        Rotation = CType(temNodeSymb.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Rotation
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                            ' The exact indexed placeholder, including the index
                                                                            ' text, is replaced. For example, "<<OOCEntRot;2>>"
                                                                            ' is replaced by the rotation of the selected node.
                                                                            attribEvalStr = attribEvalStr.Replace("<<OOCEntRot;" & rotPointIndex & ">>", Rotation.ToString.Replace(",", "."))
                                                                        End If

                                                                        ' Expected form "<<SubObjectAnnotations;p1;p2>>"
                                                                        ' with at least two semicolons. Any other form is
                                                                        ' logged as a syntax error and left in the formula.
                                                                        If attribEvalStr.Contains("<<SubObjectAnnotations") Then
                                                                            If TORTERIO_CharCount(attribEvalStr, ";") >= 2 Then
                                                                                ' For example,
                                                                                ' "LABEL:<<SubObjectAnnotations;p1;p2>>" splits into
                                                                                ' "LABEL:<<SubObjectAnnotations", "p1" and "p2>>".
                                                                                ' Part 1 and the cleaned part 2 are passed to
                                                                                ' getSubObjectsInfo.
                                                                                Dim strParts() As String = Split(attribEvalStr, ";")

                                                                                'OOC_DrawFunctions_V9: sind nicht in tempTab-Feldern, sondern als Attributzuweisung gegeben.
                                                                                Dim formulaSubstr As String = strParts(2)

                                                                                'Workaround: als Syntaxzeichen werden z.Z. (&h-Handle) akzeptiert...
                                                                                Dim bWorkaround As Boolean = False
                                                                                ' A trailing quote marks a quoted placeholder. It is
                                                                                ' stripped from the formula part, and a quote is put
                                                                                ' in front of the rebuilt placeholder, so the whole
                                                                                ' quoted text, quotes included, is replaced.
                                                                                If formulaSubstr.EndsWith("'") Then
                                                                                    formulaSubstr = Left(formulaSubstr, formulaSubstr.Length - 1)
                                                                                    bWorkaround = True
                                                                                End If
                                                                                'Workaround: &h... uebergeben, anstelle von DZ-Handle
                                                                                If formulaSubstr.EndsWith(">>") Then formulaSubstr = Left(formulaSubstr, formulaSubstr.Length - 2)
                                                                                ' Only the text before the first comma of the last
                                                                                ' part is used as the formula argument.
                                                                                If formulaSubstr.Contains(",") Then formulaSubstr = Split(formulaSubstr, ",")(0)

                                                                                ' The element's entity is found through
                                                                                ' OOCExternalID of the row, which only the polygon
                                                                                ' branch sets.
                                                                                Dim comp As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(curDataRow.Item("OOCExternalID"))), trDB)
                                                                                ' When getSubObjectsInfo returns an empty result,
                                                                                ' the placeholder is left unchanged in the formula.
                                                                                Dim retSubString As String = getSubObjectsInfo(KernelConnDoc, KernelConnDoc.pOOCConfigData.OOCObjectColl, OOCExportDispRep, comp, strParts(1), formulaSubstr, 0)
                                                                                If Not retSubString Is Nothing AndAlso retSubString.Length > 0 Then
                                                                                    ' Part 0 is reset to the bare placeholder name, so
                                                                                    ' the joined text matches only the placeholder and
                                                                                    ' not the column name in front of it. The "LABEL:"
                                                                                    ' prefix therefore survives the replacement.
                                                                                    strParts(0) = "<<SubObjectAnnotations"
                                                                                    If bWorkaround Then
                                                                                        strParts(0) = "'" & strParts(0)
                                                                                    End If
                                                                                    ' Rebuilds the exact placeholder text, for example
                                                                                    ' "<<SubObjectAnnotations;p1;p2>>", which is then
                                                                                    ' swapped for the collected sub-object text.
                                                                                    Dim toReplaceStr As String = Join(strParts, ";")
                                                                                    attribEvalStr = attribEvalStr.Replace(toReplaceStr, retSubString)
                                                                                End If
                                                                            Else
                                                                                MessageAdd2("Fehler in Syntax von 'SubObjectAnnotations' ('" & attribEvalStr & "')", Nothing, MsgTypes.Err, False, Nothing)
                                                                            End If
                                                                        End If

                                                                        ' Same split-and-rejoin approach as for sub-object
                                                                        ' annotations. Here the result is always
                                                                        ' substituted, even when it is empty, and the ">>"
                                                                        ' is removed from part 2 before the call.
                                                                        If attribEvalStr.Contains("<<SubObjectInfoEval;") Then
                                                                            If TORTERIO_CharCount(attribEvalStr, ";") >= 2 Then
                                                                                Dim strParts() As String = Split(attribEvalStr, ";")

                                                                                Dim compAusg As OOCGeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Hex(curDataRow.Item("OOCExternalID"))), trDB)
                                                                                ' The configured object, the element's entity info
                                                                                ' and the export display representation ID are
                                                                                ' passed together with the two arguments from the
                                                                                ' placeholder.
                                                                                Dim Res As String = getSubObjectExportEvalStr(KernelConnDoc, OOCObject, compAusg, OOCExportDispRep.ID, strParts(1), strParts(2).Replace(">>", ""))
                                                                                strParts(0) = "<<SubObjectInfoEval"
                                                                                Dim toReplaceStr As String = Join(strParts, ";")
                                                                                ' The rebuilt text "<<SubObjectInfoEval;p1;p2>>" is
                                                                                ' replaced by the evaluation result.
                                                                                attribEvalStr = attribEvalStr.Replace(toReplaceStr, Res)
                                                                            Else
                                                                                MessageAdd2("Fehler in Syntax von 'SubObjectInfoEval' ('" & attribEvalStr & "')", Nothing, MsgTypes.Err, False, Nothing)
                                                                            End If
                                                                        End If

                                                                        ' The absolute positions come from the AnnoPosX and
                                                                        ' AnnoPosY columns, which only annotation rows fill.
                                                                        ' They are written with a dot as decimal separator.
                                                                        If attribEvalStr.Contains("<<OOCPntAbsX>>") Then
                                                                            attribEvalStr = attribEvalStr.Replace("<<OOCPntAbsX>>", CDbl(curDataRow.Item("AnnoPosX")).ToString.Replace(",", "."))
                                                                        End If

                                                                        If attribEvalStr.Contains("<<OOCPntAbsY>>") Then
                                                                            attribEvalStr = attribEvalStr.Replace("<<OOCPntAbsY>>", CDbl(curDataRow.Item("AnnoPosY")).ToString.Replace(",", "."))
                                                                        End If

                                                                        ' The column name is everything before the first
                                                                        ' colon, and the table column is the part of it
                                                                        ' before the first comma, in upper case. For
                                                                        ' example, "Area,x:..." targets column "AREA".
                                                                        Dim attributName As String = TORTERIO_StringPart(attribEvalStr, 0, ":")
                                                                        'tabName: daher naeher pruefen ...?<<EntArra;...>>
                                                                        Dim tabName As String = TORTERIO_StringPart(attributName, 0, ",").ToUpper
                                                                        ' Expressions whose column does not exist in the
                                                                        ' export table are skipped without a message.
                                                                        If curDataRow.Table.Columns.Contains(tabName) Then
                                                                            'Tabellenfelder koennen als Temponaer-Symbol, Parameter oder Objekt aufgefuehrt sein. Daher Pruefen und soweit noetig aufaddieren
                                                                            Dim attribValueEval As String = Mid(attribEvalStr, attributName.Length + 2)
                                                                            ' The formula is evaluated against the element's
                                                                            ' attributes after all placeholders have been
                                                                            ' substituted.
                                                                            Dim retFormulaEvalStr As String = KernelConnDoc.OOCKernel.OOCFormulaEvalJS(attribValueEval, CurOOCGeomElem.Attributes, Nothing, 0)

                                                                            Try
                                                                                ' The result text is converted according to the
                                                                                ' column's type, matched by type name. Numeric
                                                                                ' values go through Val after commas are turned into
                                                                                ' dots, so "12,5" becomes 12.5.
                                                                                Select Case curDataRow.Table.Columns.Item(tabName).DataType.Name
                                                                                    Case GetType(Boolean).Name
                                                                                        ' Boolean columns are not filled. Only an error
                                                                                        ' message is logged.
                                                                                        MessageAdd2("Nicht umgesetzter Datentyp <Boolean> '" & curDataRow.Table.Columns.Item(tabName).DataType.Name & "'", Nothing, MsgTypes.Err, False, Nothing)

                                                                                    Case GetType(Byte).Name
                                                                                        ' Val yields a Double, which is converted to Byte. A
                                                                                        ' value outside 0 to 255 throws and is logged by the
                                                                                        ' Catch below. A zero result is not written, so the
                                                                                        ' column keeps its default.
                                                                                        Dim TempVal As Byte = Val(retFormulaEvalStr.Replace(",", "."))
                                                                                        If TempVal <> 0 Then curDataRow.Item(tabName) = TempVal

                                                                                    Case GetType(DateTime).Name
                                                                                        ' DateTime columns are not filled. Only an error
                                                                                        ' message is logged.
                                                                                        MessageAdd2("Nicht umgesetzter Datentyp <DateTime> '" & curDataRow.Table.Columns.Item(tabName).DataType.Name & "'", Nothing, MsgTypes.Err, False, Nothing)

                                                                                    Case GetType(Single).Name
                                                                                        ' A result of zero is not written to Single columns.
                                                                                        Dim tempVal As Single = Val(retFormulaEvalStr.Replace(",", "."))
                                                                                        If tempVal <> 0 Then curDataRow.Item(tabName) = tempVal

                                                                                    Case GetType(Double).Name
                                                                                        Dim TempVal As Double = Val(retFormulaEvalStr.Replace(",", "."))
                                                                                        ' For Double columns a zero is written only when the
                                                                                        ' result text is exactly "0". Other texts that
                                                                                        ' evaluate to 0, such as "abc" or "0.0", leave the
                                                                                        ' column untouched.
                                                                                        If TempVal <> 0 OrElse retFormulaEvalStr = "0" Then curDataRow.Item(tabName) = TempVal

                                                                                    Case GetType(Int16).Name
                                                                                        ' Out-of-range results throw during the conversion
                                                                                        ' and are logged. Zero leaves the column unchanged.
                                                                                        Dim TempVal As Int16 = Val(retFormulaEvalStr.Replace(",", "."))
                                                                                        If TempVal <> 0 Then curDataRow.Item(tabName) = TempVal

                                                                                    Case GetType(Int32).Name
                                                                                        ' Fractional results are rounded by the Integer
                                                                                        ' conversion. For example, "2.5" becomes 2, because
                                                                                        ' the conversion rounds to even.
                                                                                        Dim TempVal As Int32 = Val(retFormulaEvalStr.Replace(",", "."))
                                                                                        If TempVal <> 0 Then curDataRow.Item(tabName) = TempVal

                                                                                    Case GetType(Int64).Name
                                                                                        ' Same rule as for the other integer columns: only
                                                                                        ' non-zero results are stored.
                                                                                        Dim TempVal As Int64 = Val(retFormulaEvalStr.Replace(",", "."))
                                                                                        If TempVal <> 0 Then curDataRow.Item(tabName) = TempVal

                                                                                    Case GetType(String).Name
                                                                                        Dim workStr As String = retFormulaEvalStr
                                                                                        ' The two-character sequence backslash n (not a real
                                                                                        ' line break) is treated as a line separator.
                                                                                        ' Repeated separators collapse to one, so "a\n\n\nb"
                                                                                        ' becomes "a\nb".
                                                                                        While workStr.IndexOf("\n\n") >= 0
                                                                                            workStr = workStr.Replace("\n\n", "\n")
                                                                                        End While
                                                                                        workStr = workStr.Trim
                                                                                        ' Removes a trailing separator, which is two
                                                                                        ' characters long. For example, "a\n" becomes "a".
                                                                                        If workStr.EndsWith("\n") Then workStr = Left(workStr, workStr.Length - 2)
                                                                                        If workStr = "\n" Then workStr = ""
                                                                                        ' Blank strings are not written, so the column keeps
                                                                                        ' its previous value or default.
                                                                                        If workStr.Trim.Length > 0 Then curDataRow.Item(tabName) = workStr

                                                                                    ' Geometry and object columns such as DBEnt are
                                                                                    ' filled by the derivation above and are never
                                                                                    ' overwritten by attribute expressions.
                                                                                    Case GetType(Autodesk.AutoCAD.DatabaseServices.Entity).Name, GetType(Object).Name
                                                                                        'derzeit kann in dem Zusammenhang keinerlei Wert als Geom-Typname erwartet sein.
                                                                                        Exit Select

                                                                                    Case Else
                                                                                        ' Column types that have no case here are only
                                                                                        ' warned about, and the value is dropped.
                                                                                        MessageAdd2("Nicht definierter Datentyp '" & curDataRow.Table.Columns.Item(tabName).DataType.Name & "'", Nothing, MsgTypes.Warn, False, Nothing)

                                                                                End Select
                                                                            Catch ex As System.Exception
                                                                                ' The message names the column type and the
                                                                                ' evaluated value, to help find the failing
                                                                                ' expression.
                                                                                MessageAdd2("Fehler bei Daten/Datentyp '" & curDataRow.Table.Columns.Item(tabName).DataType.Name & "' und Wert:'" & retFormulaEvalStr & "'", ex, MsgTypes.Err, False, Nothing)
                                                                            End Try
                                                                        End If

                                                                    Next
                                                                End If
                                                            End If

                                                        ' The row joins its export table only here, after
                                                        ' every attribute expression has been processed.
                                                        DS.Tables(ExportLayer).Rows.Add(curDataRow)
                                                        ' A single added row is enough for the function to
                                                        ' report success.
                                                        eOKPrep = True

                                                    End If

                                                Next
                                            End If

                                        End If

                                    Next

                                Next
                            End If


                        Next

                    End With
                End With

            Else
                ' Reached when the precondition on document, kernel themes or display
                ' representation fails.
                MessageAdd2("Unzureichende Übergabeparameter bei Funktionsaufruf", Nothing, MsgTypes.Err, False, Nothing)
            End If

        Catch ex As System.Exception
            ' Any exception that escapes the loops, for example an unknown object ID, ends the
            ' whole run. Rows added so far stay in DS.
            MessageAdd2("Unbekannter Fehler", Nothing, MsgTypes.Err, False, Nothing)
            eOKPrep = False

        Finally
            ' Disposes a transaction still open after an unexpected exit, in addition to the local
            ' Finally blocks.
            If Not trDB Is Nothing Then trDB.Dispose() : trDB = Nothing

        End Try

        ' True only when at least one row was added and no exception reached the outer Catch.
        Return eOKPrep
    End Function

#End Region


End Class

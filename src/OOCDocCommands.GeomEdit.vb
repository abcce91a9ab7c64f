Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports NTS = NetTopologySuite.Geometries
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCAcad

Partial Public Class OOCDocCommands

    ''' <summary>
    ''' Makes the entity with this handle (hex) the selection of the drawing (F_OOCObjectsList).
    ''' </summary>
    Public Shared Sub selEntityByHandle(ByVal HandleStr As String)
        ' The handle text is read as hexadecimal, so "1A3" becomes 419. Text that is not hex
        ' throws, and the catch below reports it as a selection error.
        Try
            Dim ObjID As ObjectId = AcadDoc.Database.GetObjectId(False, New Handle(Convert.ToInt64(HandleStr, 16)), 0)
            ' The warning covers an id that is not valid or is erased. If the lookup itself
            ' throws, the catch handles it.
            If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                ' The implied selection is replaced by this single object, so anything selected
                ' before is dropped.
                AcadDoc.Editor.SetImpliedSelection(New ObjectId() {ObjID})
            Else
                TORTERIOMessaging.MessageAdd2("Objekt mit Handle '" & HandleStr & "' nicht vorhanden", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Objektauswahl über Handle", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pick one of the OOC objects at a point: a single object is selected at once, several are
    ''' listed (theme, object, handle) and the clicked row is selected (selEntityByHandle).
    ''' </summary>
    Public Shared Sub OOCGeomSelAtPoint()
        Dim KernelConnDocLocal As OOCKernelConnDoc = OOC_UiMain.OOCMainUI.OOCKernelConnDoc
        Dim selectedPoint As Point3d = Nothing
        Dim pointPicked As Boolean = False
        Try
            ' If the point prompt is cancelled, pointPicked stays False and the command ends
            ' without a message.
            TORTERIOAcTools.getPoint(AcadDoc.Editor, "Position für Objektauswahl zeigen: ", selectedPoint, pointPicked, 588, False)
            If Not pointPicked Then Exit Sub
            ' The pick is passed through getWcsPoint before the kernel query, as in the vertex
            ' command below.
            Dim wcs_Pos As Point3d = TORTERIOAcTools.getWcsPoint(AcadDoc, selectedPoint)
            ' No theme ID is passed here, unlike GetElementsByPoint(ThemeID, point) elsewhere. The
            ' query therefore collects hits from every theme.
            Dim SelArray As TORTERIOArray = KernelConnDocLocal.Kernel_GetElementsByPoint(New OOCGeomBaseXYZR(wcs_Pos.X, wcs_Pos.Y, wcs_Pos.Z, 0.0, 0.0))
            If SelArray Is Nothing OrElse SelArray.Count = 0 Then
                TORTERIOMessaging.MessageAdd2("Kein OOC-Objekt an angegebener Position vorhanden", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
            ElseIf SelArray.Count = 1 Then
                ' ExternalID is numeric, and Hex turns it into the handle text that
                ' selEntityByHandle parses back. For example, 419 gives "1A3".
                selEntityByHandle(Hex(CType(SelArray(0), OOCGeomBase).ExternalID))
            Else
                Dim ResultTab As New DataTable
                ResultTab.Columns.Add(New DataColumn("OOCThemeID", GetType(System.Int32)))
                ResultTab.Columns.Add(New DataColumn("OOCThemeName", GetType(System.String)))
                ResultTab.Columns.Add(New DataColumn("OOCObjectID", GetType(System.Int32)))
                ResultTab.Columns.Add(New DataColumn("OOCObjectName", GetType(System.String)))
                ResultTab.Columns.Add(New DataColumn("OOCHandle", GetType(System.String)))
                For Each obj As OOCGeomBase In SelArray
                    ' The object ID is kept as text because it is the key into OOCObjectColl. An
                    ' ID with no entry there leaves the name column empty.
                    Dim OOCObjectID As String = CType(obj.Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value.ToString
                    Dim OOCObjectName As String = ""
                    If KernelConnDocLocal.pOOCConfigData.OOCObjectColl.Contains(OOCObjectID) Then OOCObjectName = CType(KernelConnDocLocal.pOOCConfigData.OOCObjectColl.Item(OOCObjectID), OOCConfig.OOCConfigData.OOCBaseClass).Description
                    ' Val reads the leading number of the text, so "12" gives 12. Text that does
                    ' not start with a digit gives 0.
                    ResultTab.Rows.Add(obj.Theme.ID, obj.Theme.Name, CInt(Val(OOCObjectID)), OOCObjectName, Hex(obj.ExternalID))
                Next
                ' The dialog is modal, so the command waits until the row is chosen or the list is
                ' closed. The form is disposed explicitly because ShowDialog does not dispose it.
                Dim fOOC_ObjectList As New F_OOCObjectsList
                fOOC_ObjectList.withSelectionOptions = True
                fOOC_ObjectList.selectionByRowOnly = True
                fOOC_ObjectList.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                fOOC_ObjectList.DataSource = ResultTab
                fOOC_ObjectList.ShowDialog()
                fOOC_ObjectList.Dispose()
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Objektauswahl an Position", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for an OOC line or area (its GIS geometry or one of its display elements) and returns
    ''' the GIS geometry's info and object id.
    ''' </summary>
    Private Shared Function pickOOCGisGeom(ByRef KernelConnDoc As OOCKernelConnDoc, ByVal Prompt As String, ByRef GisGeomID As ObjectId) As OOCGeomInfo
        Dim GeomInfo As OOCGeomInfo = Nothing
        ' The transaction is stopped in Finally on every path. An exception from the selection
        ' still reaches the caller, after the stop.
        Dim TrAct As Transaction = KernelConnDoc.AcadDocDB_TransActionAdd(True)
        Try
            Dim PickID As ObjectId = TORTERIOAcTools.selectSingle_byGeomName_asID(TrAct, AcadDoc, Prompt, "*PolyLine*")
            GeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, PickID, TrAct)
            ' If a display element was picked, its stored GIS handle (hex) is followed to the GIS
            ' geometry. The info is then read again for that object in the same transaction.
            If GeomInfo IsNot Nothing AndAlso Not GeomInfo.IsGisGeom AndAlso GeomInfo.GisGeomHandle.Length > 0 Then
                PickID = AcadDoc.Database.GetObjectId(False, New Handle(Convert.ToInt64(GeomInfo.GisGeomHandle, 16)), 0)
                GeomInfo = OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, PickID, TrAct)
            End If
            ' Theme type 2 is a line and 3 is an area. Type 1 maps to points in exportDataset.
            ' Anything below 2, non-GIS objects and objects without a theme are rejected.
            If GeomInfo Is Nothing OrElse Not GeomInfo.IsGisGeom OrElse GeomInfo.OOCTheme Is Nothing OrElse GeomInfo.OOCTheme.DefThemeTypeVID < 2 Then
                ' An invalid PickID means nothing was picked, for example on cancel, so no warning
                ' is shown in that case.
                If PickID.IsValid Then TORTERIOMessaging.MessageAdd2("Keine OOC-Linie/-Fläche gewählt", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                GeomInfo = Nothing
            Else
                ' GisGeomID is written only on success. Callers start it at ObjectId.Null.
                GisGeomID = PickID
            End If
        Finally
            KernelConnDoc.AcadDocDB_TransActionStop(TrAct, True)
        End Try
        Return GeomInfo
    End Function

    ''' <summary>
    ''' Runs Work on a picked OOC line or area with the kernel events off and the document locked.
    ''' </summary>
    Private Shared Sub runOnOOCGisGeom(ByVal Prompt As String, ByVal ErrText As String, ByVal Work As Action(Of OOCKernelConnDoc, OOCGeomInfo, ObjectId))
        Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
        ' The previous event state is kept so Finally can restore it even when Work throws.
        Dim AcadEventsActive As Boolean = KernelConnDoc.AcadEventsActive
        Dim DocLock As DocumentLock = Nothing
        Try
            DocLock = AcadDoc.LockDocument()
            KernelConnDoc.AcadEventsActive = False
            Dim GisGeomID As ObjectId = ObjectId.Null
            Dim GeomInfo As OOCGeomInfo = pickOOCGisGeom(KernelConnDoc, Prompt, GisGeomID)
            ' Work runs inside the lock with events off. Any exception it throws is reported under
            ' the caller's ErrText.
            If GeomInfo IsNot Nothing Then Work(KernelConnDoc, GeomInfo, GisGeomID)
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2(ErrText, ex)
        Finally
            KernelConnDoc.AcadEventsActive = AcadEventsActive
            If DocLock IsNot Nothing Then DocLock.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds vertices to an OOC line or area; each picked point goes into the nearest segment
    ''' (kernel AddVertexToPoly, which redraws the object).
    ''' </summary>
    Public Sub OOCGeomPedit_VertexAdd()
        runOnOOCGisGeom("OOC-Linie/-Fläche für neuen Stützpunkt wählen: ", "Fehler bei Stützpunkt hinzufügen",
            Sub(KernelConnDoc, GeomInfo, GisGeomID)
                Dim pPick As Point3d
                Dim bOK As Boolean = True
                Do
                    ' bOK is reset before each prompt, so Enter or cancel leaves it False and ends
                    ' the loop.
                    bOK = False
                    TORTERIOAcTools.getPoint(AcadDoc.Editor, "Neuen Stützpunkt zeigen (Enter für Ende): ", pPick, bOK, 512, False)
                    If bOK Then
                        Dim pWcs As Point3d = TORTERIOAcTools.getWcsPoint(AcadDoc, pPick)
                        ' Each point is sent to the kernel at once, so points picked before a
                        ' cancel stay added. Theme ID and ExternalID identify the kernel object.
                        KernelConnDoc.Kernel_GeomModified_AddVertexToPoly(GeomInfo.OOCThemeID, GeomInfo.ExternalID, New OOCGeomBaseXYZR(pWcs.X, pWcs.Y, pWcs.Z))
                    End If
                Loop While bOK
            End Sub)
    End Sub

    ''' <summary>
    ''' Breaks an OOC line between two picked points (OOCModify_Split of the line's object).
    ''' </summary>
    Public Sub OOCGeomPedit_PlineBreak()
        runOnOOCGisGeom("OOC-Linie zum Brechen wählen: ", "Fehler bei Linie brechen",
            Sub(KernelConnDoc, GeomInfo, GisGeomID)
                ' Only type 2 (line) themes are split. Areas reach the warning instead.
                If GeomInfo.OOCTheme.DefThemeTypeVID = 2 Then
                    KernelConnDoc.OOCModify_Split(GeomInfo.OOCObject, Nothing, GisGeomID)
                Else
                    TORTERIOMessaging.MessageAdd2("Nur OOC-Linien können gebrochen werden", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Reverses the direction of an OOC line or area (kernel GeomReverseDirection).
    ''' </summary>
    Public Sub OOCGeomPedit_PlineReverse()
        runOnOOCGisGeom("OOC-Linie/-Fläche zum Umkehren wählen: ", "Fehler bei Richtung umkehren",
            Sub(KernelConnDoc, GeomInfo, GisGeomID) KernelConnDoc.Kernel_GISPolyReverse(GeomInfo.ExternalID))
    End Sub

    ''' <summary>
    ''' Export type 2: the OOC objects of an exchange display representation as shapefiles in
    ''' a folder, one per shape file name of its draw functions (ShpExchange_ShapeFileName). The
    ''' fields come from the export formulas (ShpOut_AttributesEval "NAME,TYPE,LEN:formula"), the
    ''' values from exportToISHSHP_Attributes; manual inputs are asked first. Polygons keep their
    ''' child outlines as islands.
    ''' </summary>
    Public Sub OOCExchange_ShapeExportToISHSHP()
        Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
        Dim DispRep As OOCConfig.OOCConfigData.OOCDispRep = Nothing
        Dim ShpFolder As String = ""
        Dim Overwrite, Dissolve, DissolveIslands As Boolean
        Dim ScaleFilter As Integer
        Dim Shapes As Collection = Nothing
        Dim ManualInputs As TORTERIOTypeDescriptor.TORTERIOTypeDesc = Nothing
        ' These are the column names of the field structure tables. exportDataset reads them by
        ' position: 0 name, 1 type, 2 length, 3 order.
        Dim FieldAttribs As String() = {"FieldName", "FieldType", "FieldLen", "FieldOrder"}
        Dim FieldDS As New DataSet
        Dim TrAct As Transaction = Nothing
        Try
            ' The options dialog supplies the representation, target folder and overwrite flag
            ' used below. A False result ends the command silently.
            If Not ExChangeMain.ShpExportgetOptions(AcadDoc, KernelConnDoc.pOOCConfigData.OOCDispRepColl, True, DispRep, ShpFolder, Overwrite, Dissolve, DissolveIslands, ScaleFilter, Shapes) Then Exit Sub
            ' FieldDS gets one field table per shape name. ManualInputs is filled only when some
            ' formula needs values typed in by the user.
            If Not ExChangeMain.prepareOutputDataTables(FieldDS, KernelConnDoc.pOOCConfigData.OOCObjectColl, DispRep, "", FieldAttribs, False, ManualInputs) Then
                TORTERIOMessaging.MessageAdd2("Keine Exportfelder für Darstellung '" & DispRep.Name & "' definiert")
                Exit Sub
            End If
            If ManualInputs IsNot Nothing Then
                Dim Dlg As New F_OOCAttributes
                Dlg.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                Dlg.ManualAttributes = ManualInputs
                Dlg.ShowAsFilter = F_OOCAttributes.eShowAsFilter.OFF
                Dlg.ShowDialog()
                ' The edited inputs are copied back before the OK check. Cancel then ends the
                ' export before anything is written.
                ManualInputs = Dlg.ManualAttributes
                If Not Dlg.ButtonPressed_OK Then Exit Sub
            End If

            ' Shape names are compared case-insensitively, so "Roads" and "ROADS" write into one
            ' dataset and one file.
            Dim Datasets As New Dictionary(Of String, TORTERIOGisDataset)(StringComparer.OrdinalIgnoreCase)
            ' One transaction serves all attribute evaluations. It is stopped and set to Nothing
            ' after the loop, so Finally stops it (with False) only if an exception left it open.
            TrAct = KernelConnDoc.AcadDocDB_TransActionAdd(True)
            For Each Theme As OOCKernel.cOOCTheme In KernelConnDoc.OOCKernel.Themes
                For Each Geom As OOCGeomBase In Theme.GeomObjects
                    Dim OOCObject As OOCConfig.OOCConfigData.OOCObject = KernelConnDoc.pOOCConfigData.OOCObjectColl(CType(Geom.Attributes("TORTERIOKey_OOCObjectID"), TORTERIOAttribute).Value.ToString)
                    For Each DrawFunc As OOCConfig.OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl(False)
                        ' Only draw functions of the chosen representation count. An object with
                        ' several such functions is written once per matching shape name.
                        If DrawFunc.OOCDispRep Is Nothing OrElse DrawFunc.OOCDispRep.ID <> DispRep.ID Then Continue For
                        ' Only the bare file name is used as the key. For example,
                        ' "C:\Exp\Roads.shp" gives "Roads".
                        Dim ShpName As String = IO.Path.GetFileNameWithoutExtension(DrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName)
                        ' A shape name without a field table from prepareOutputDataTables is
                        ' skipped.
                        If ShpName.Length = 0 OrElse Not FieldDS.Tables.Contains(ShpName) Then Continue For
                        Dim GisGeom As TORTERIOGisGeom.GisGeomBase = exportGisGeom(KernelConnDoc, Geom, Theme.Type)
                        If GisGeom Is Nothing Then Continue For
                        ' Each dataset is created on first use. Its geometry type comes from the
                        ' theme of the first object written to it.
                        If Not Datasets.ContainsKey(ShpName) Then Datasets.Add(ShpName, exportDataset(ShpName, Theme.Type, FieldDS.Tables(ShpName), FieldAttribs))
                        Dim DestRow As DataRow = Datasets(ShpName).addRecord(GisGeom)
                        ' The first vertex becomes the annotation position helper values, which
                        ' exportToISHSHP_Attributes can read through DestRow.
                        Dim Pnt As OOCGeomBaseXYZR = CType(Geom.Vertizes(0), OOCGeomBaseXYZR)
                        DestRow("OOCExternalID") = Geom.ExternalID
                        DestRow("AnnoPosX") = Pnt.X
                        DestRow("AnnoPosY") = Pnt.Y
                        exportToISHSHP_Attributes(KernelConnDoc, Geom, False, TrAct, DestRow, OOCObject, DrawFunc, ManualInputs)
                    Next
                Next
            Next
            KernelConnDoc.AcadDocDB_TransActionStop(TrAct, True)
            TrAct = Nothing

            For Each GisDS As TORTERIOGisDataset In Datasets.Values
                'Hilfsfelder nicht ausgeben
                For Each HelpField As String In {"OOCExternalID", "AnnoPosX", "AnnoPosY", "AnnoRotRad"}
                    ' Every dataset has these helper fields because exportDataset adds them, so
                    ' removing them here leaves only the configured export fields.
                    GisDS.Rows(0).Table.Columns.Remove(HelpField)
                Next
                Dim ShpPath As String = IO.Path.Combine(ShpFolder, GisDS.Name & ".SHP")
                ' A success message is sent only when the save reports success. A failed save
                ' gives no message here.
                If GisDS.saveDatasetToSHP(ShpPath, Overwrite, True, False, True, Nothing) Then
                    TORTERIOAcConn.AcSendMessage(vbCrLf & GisDS.Count & " Objekt(e) nach '" & ShpPath & "' exportiert", True, False, True)
                End If
            Next
            ' The message appears only when not a single object matched any shape of the
            ' representation.
            If Datasets.Count = 0 Then TORTERIOMessaging.MessageAdd2("Keine OOC-Objekte der Darstellung '" & DispRep.Name & "' zum Export vorhanden")
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Shape-Export", ex)
        Finally
            If TrAct IsNot Nothing Then KernelConnDoc.AcadDocDB_TransActionStop(TrAct, False)
        End Try
    End Sub

    ''' <summary>
    ''' Dataset of one export shape: the fields of the structure table (name, type, length, in
    ''' order) and the helper fields that exportToISHSHP_Attributes reads.
    ''' </summary>
    Private Shared Function exportDataset(ByVal ShpName As String, ByVal ThemeType As Integer, ByRef FieldTab As DataTable, ByVal FieldAttribs As String()) As TORTERIOGisDataset
        ' Theme type 1 gives points and 2 gives lines. Every other value gives polygons.
        Dim ClassType As TORTERIOGisDataset.GisType = If(ThemeType = 1, TORTERIOGisDataset.GisType.Point, If(ThemeType = 2, TORTERIOGisDataset.GisType.Line, TORTERIOGisDataset.GisType.Polygon))
        Dim GisDS As New TORTERIOGisDataset(ShpName, ClassType, TORTERIOGisDataset.GisSubType.Undefined)
        ' Select with an empty filter returns all rows, sorted by the order column, so the fields
        ' are added in FieldOrder sequence.
        For Each FieldRow As DataRow In FieldTab.Select("", FieldAttribs(3))
            Dim TypeStr As String = FieldRow(FieldAttribs(1)).ToString.ToUpper
            Dim FieldType As Type = GetType(String)
            ' The type is chosen by prefix. "NUMERIC", "FLOAT" and "DOUBLE" give Double, "INTEGER"
            ' and "LONG" give Integer, "DATE" gives Date, and anything else, for example "C" or
            ' "D", stays String.
            If TypeStr.StartsWith("N") OrElse TypeStr.StartsWith("F") OrElse TypeStr.StartsWith("DOU") Then FieldType = GetType(Double)
            If TypeStr.StartsWith("I") OrElse TypeStr.StartsWith("L") Then FieldType = GetType(Integer)
            If TypeStr.StartsWith("DAT") Then FieldType = GetType(Date)
            ' The length is read with Val, so an empty or non-numeric length gives 0.
            GisDS.addField(FieldRow(FieldAttribs(0)).ToString, FieldType, CInt(Val(FieldRow(FieldAttribs(2)).ToString)), -1, Nothing, False)
        Next
        GisDS.addField("OOCExternalID", GetType(Long), 32, -1, Nothing, False)
        GisDS.addField("AnnoPosX", GetType(Double), 16, -1, Nothing, False)
        GisDS.addField("AnnoPosY", GetType(Double), 16, -1, Nothing, False)
        GisDS.addField("AnnoRotRad", GetType(Double), 16, -1, Nothing, False)
        Return GisDS
    End Function

    ''' <summary>
    ''' The kernel object as shape geometry: point (first vertex), line, or polygon with its child
    ''' outlines as islands.
    ''' </summary>
    Private Shared Function exportGisGeom(ByRef KernelConnDoc As OOCKernelConnDoc, ByRef Geom As OOCGeomBase, ByVal ThemeType As Integer) As TORTERIOGisGeom.GisGeomBase
        ' An object without vertices returns Nothing, and the export loop skips it.
        If Geom.Vertizes Is Nothing OrElse Geom.Vertizes.Count = 0 Then Return Nothing
        If ThemeType = 1 Then
            Dim Pnt As OOCGeomBaseXYZR = CType(Geom.Vertizes(0), OOCGeomBaseXYZR)
            Return New TORTERIOGisGeom.GisPoint(Pnt.X, Pnt.Y, Pnt.Z)
        End If
        ' The outline is built with the kernel tolerance. If no polyline comes back, the object is
        ' skipped.
        Dim Outline As Polyline = OOCDrawFunc.createPLineFromVertArr(Geom.Vertizes, KernelConnDoc.Tolerance)
        If Outline Is Nothing Then Return Nothing
        If ThemeType = 2 Then Return New TORTERIOGisGeom.GisPolyline(Outline)
        Dim Islands As New List(Of TORTERIOGisGeom.GisPolylineItem)
        ' When no child outline can be built, the polygon gets Nothing instead of an empty island
        ' list.
        Dim ChildOutlines As TORTERIOArray = KernelConnDoc.OOCKernel.GetChildDisolvedOutline(New OOCKernelMessage(), Geom, Nothing, True)
        If ChildOutlines IsNot Nothing Then
            For Each ChildVerts As TORTERIOArray In ChildOutlines
                Dim IslandPoly As Polyline = OOCDrawFunc.createPLineFromVertArr(ChildVerts, KernelConnDoc.Tolerance)
                If IslandPoly IsNot Nothing Then Islands.Add(New TORTERIOGisGeom.GisPolylineItem(IslandPoly))
            Next
        End If
        Return New TORTERIOGisGeom.GisPolygon(New TORTERIOGisGeom.GisPolylineItem(Outline), If(Islands.Count > 0, Islands, Nothing))
    End Function

    ''' <summary>
    ''' Buffer outline around a picked polyline at the buffer distance (asked, default
    ''' GeomBufferDist, remembered), drawn on the helper layer. Arcs are segmented.
    ''' </summary>
    Public Sub OOCTempGeomBufferCreate()
        Dim hACDoc As Document = AcadDoc
        Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
        Dim bEventsLast As Boolean = KernelConnDoc.AcadEventsActive
        Dim hLock As DocumentLock = Nothing
        Dim hTA As Transaction = Nothing
        Try
            KernelConnDoc.AcadEventsActive = False
            hLock = hACDoc.LockDocument()
            hTA = hACDoc.Database.TransactionManager.StartTransaction()
            Dim cPolyID As ObjectId = TORTERIOAcTools.selectSingle_byGeomName_asID(hTA, hACDoc, "Polylinie für Puffer wählen: ", "*PolyLine*")
            ' Exit Try jumps to Finally without Commit. Disposing the transaction then aborts it,
            ' so nothing is drawn.
            If Not cPolyID.IsValid Then Exit Try
            Dim hPoly As Polyline = TryCast(hTA.GetObject(cPolyID, OpenMode.ForRead, False), Polyline)
            If hPoly Is Nothing Then Exit Try

            ' With AllowNone, Enter keeps the stored distance, which the prompt shows in angle
            ' brackets.
            Dim DistRes As PromptDoubleResult = hACDoc.Editor.GetDistance(New PromptDistanceOptions("Pufferabstand <" & My.Settings.GeomBufferDist & ">: ") With {.AllowNone = True})
            ' Only a positive entered value replaces the stored one. A zero entry keeps the old
            ' distance, and the command goes on with it.
            If DistRes.Status = PromptStatus.OK AndAlso DistRes.Value > 0 Then My.Settings.GeomBufferDist = DistRes.Value
            If DistRes.Status = PromptStatus.Cancel OrElse My.Settings.GeomBufferDist <= 0 Then Exit Try

            'Punkte der Polylinie, Bögen in 16 Sehnen
            Dim Coords As New List(Of NTS.Coordinate)
            ' An open polyline with n vertices has n-1 segments. A closed one has n, the last
            ' running back to vertex 0. For example, 4 open vertices give parameters 0 to 2 and an
            ' end parameter of 3.
            Dim LastParam As Integer = If(hPoly.Closed, hPoly.NumberOfVertices, hPoly.NumberOfVertices - 1)
            For i As Integer = 0 To LastParam - 1
                ' A straight segment adds only its start point. An arc (non-zero bulge) adds 16
                ' points.
                Dim Steps As Integer = If(hPoly.GetBulgeAt(i) = 0, 1, 16)
                For k As Integer = 0 To Steps - 1
                    ' The / operator divides as Double, so for an arc k=8 gives parameter i+0.5,
                    ' the middle of the arc.
                    Dim P As Point3d = hPoly.GetPointAtParameter(i + k / Steps)
                    Coords.Add(New NTS.Coordinate(P.X, P.Y))
                Next
            Next
            ' The end parameter adds the last point. On a closed polyline this is the start point
            ' again, which closes the ring.
            Dim PEnd As Point3d = hPoly.GetPointAtParameter(LastParam)
            Coords.Add(New NTS.Coordinate(PEnd.X, PEnd.Y))

            Dim GeomFact As New NTS.GeometryFactory()
            Dim BaseGeom As NTS.Geometry
            ' A polygon ring needs at least 4 coordinates with the first repeated at the end. A
            ' closed polyline with fewer falls back to a line.
            If hPoly.Closed AndAlso Coords.Count >= 4 Then
                BaseGeom = GeomFact.CreatePolygon(Coords.ToArray)
            Else
                BaseGeom = GeomFact.CreateLineString(Coords.ToArray)
            End If
            Dim BufferGeom As NTS.Geometry = BaseGeom.Buffer(My.Settings.GeomBufferDist)

            Dim cTempLayerID As ObjectId = TORTERIOAcTools.createLayer(hTA, hACDoc.Database, My.Settings.TempLayer_Name, My.Settings.TempLayer_Color, -1, 0.0, "", True, True, 0S)
            Dim hModSpc As BlockTableRecord = TORTERIOAcTools.getModelSpace(hTA, hACDoc.Database, OpenMode.ForWrite)
            ' NumGeometries is 1 for a single polygon. Parts that are not polygons are skipped
            ' below.
            For g As Integer = 0 To BufferGeom.NumGeometries - 1
                Dim BufferPoly As NTS.Polygon = TryCast(BufferGeom.GetGeometryN(g), NTS.Polygon)
                If BufferPoly Is Nothing Then Continue For
                ' The outer ring and every hole each become their own closed polyline.
                Dim Rings As New List(Of NTS.LineString) From {BufferPoly.ExteriorRing}
                Rings.AddRange(BufferPoly.InteriorRings)
                For Each Ring As NTS.LineString In Rings
                    Dim NewPoly As New Polyline
                    ' The NTS ring repeats its first coordinate as its last, so the last one is
                    ' left out and Closed closes the polyline. For example, a ring of 5
                    ' coordinates gives 4 vertices.
                    For v As Integer = 0 To Ring.NumPoints - 2
                        NewPoly.AddVertexAt(v, New Point2d(Ring.GetCoordinateN(v).X, Ring.GetCoordinateN(v).Y), 0, 0, 0)
                    Next
                    NewPoly.Closed = True
                    NewPoly.Elevation = hPoly.Elevation
                    ' If the helper layer id is not valid, the polyline keeps the layer a new
                    ' entity gets by default.
                    If cTempLayerID.IsValid Then NewPoly.LayerId = cTempLayerID
                    hModSpc.AppendEntity(NewPoly)
                    hTA.AddNewlyCreatedDBObject(NewPoly, True)
                Next
            Next
            ' Commit happens only here, so an exception anywhere above leaves no buffer outlines
            ' behind.
            hTA.Commit()
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Puffer erstellen", ex)
        Finally
            If hTA IsNot Nothing Then hTA.Dispose()
            If hLock IsNot Nothing Then hLock.Dispose()
            KernelConnDoc.AcadEventsActive = bEventsLast
        End Try
    End Sub

End Class

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOGisGeom
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig

''' <summary>
''' Shape exchange: formula evaluation of the import/export formulas (JavaScript), the shape import
''' with its evaluation to OOC objects, the export options and the import/error layers.
''' </summary>
Public Class ExChangeMain

    ''' <summary>Suffix of the layer that takes entities no import function matches.</summary>
    Public Const LayerNameSuffix_Err As String = "_Err"

    ''' <summary>Display representation chosen for the last shape import (its import functions).</summary>
    Public Shared Property ImportConfigName As String = ""

    Private Shared pEngine As Jint.Engine

#Region "Formulas"
    ''' <summary>
    ''' Evaluates a formula as JavaScript and returns its value (Double, Boolean or String). A formula
    ''' that cannot be parsed gives "SyntaxError: ...", one that fails when run "Exception: ...".
    ''' All evaluation modes (OOCExchange_SHPImportEvalMode) run in process.
    ''' </summary>
    Public Shared Function FormulaEval(ByVal Formula As String, ByVal EvalMode As Integer) As Object
        Try
            If pEngine Is Nothing Then pEngine = New Jint.Engine()
            Return pEngine.Evaluate(Formula).ToObject()
        Catch ex As Jint.Runtime.JavaScriptException
            Dim ErrText As String = ex.Error.ToString
            Return If(ErrText.StartsWith("SyntaxError"), ErrText, "Exception: " & ErrText)
        Catch ex As Exception
            Return "Exception: " & ex.Message
        End Try
    End Function

    ''' <summary>Releases the formula engine (at unload).</summary>
    Public Shared Sub FormulaEvalFinalize()
        If pEngine IsNot Nothing Then pEngine.Dispose()
        pEngine = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the variables &lt;&lt;FIELD&gt;&gt; and [FIELD] of the formula by the row's values (field
    ''' names in any case; numbers with a decimal point, empty fields as "").
    ''' </summary>
    Public Shared Function FormulaReplaceVariables(ByRef Row As DataRow, ByVal Formula As String) As String
        If Formula Is Nothing Then Return ""
        If Row Is Nothing Then Return Formula
        For Each Col As DataColumn In Row.Table.Columns
            Dim Val As Object = Row(Col)
            Dim ValStr As String = If(IsDBNull(Val) OrElse Val Is Nothing, "", Convert.ToString(Val, Globalization.CultureInfo.InvariantCulture))
            For Each Placeholder As String In {"<<" & Col.ColumnName & ">>", "[" & Col.ColumnName & "]"}
                Formula = Strings.Replace(Formula, Placeholder, ValStr, 1, -1, CompareMethod.Text)
            Next
        Next
        Return Formula
    End Function

    ''' <summary>Replaces the placeholder by the number, with a decimal point.</summary>
    Public Shared Function FormulaReplace_Double(ByVal Formula As String, ByVal Placeholder As String, ByVal Value As Double) As String
        If Formula Is Nothing Then Return ""
        Return Strings.Replace(Formula, Placeholder, Value.ToString(Globalization.CultureInfo.InvariantCulture), 1, -1, CompareMethod.Text)
    End Function
#End Region

#Region "Layers"
    ''' <summary>Puts the entity on the import layer of its shape ("SHPIn_" + shape name).</summary>
    Public Shared Sub setEntToShpImportLayer(ByRef Trans As Transaction, ByRef AcadDoc As Document, ByRef Ent As Entity, ByVal ShpName As String)
        setEntToLayer(Trans, AcadDoc, Ent, "SHPIn_" & ShpName, 7)
    End Sub

    ''' <summary>Puts the entity on its layer's error layer (layer name + Suffix), in red.</summary>
    Public Shared Sub setEntToErrLayer(ByRef Trans As Transaction, ByRef AcadDoc As Document, ByRef Ent As Entity, ByVal Suffix As String)
        If Ent.Layer.EndsWith(Suffix) Then Exit Sub
        setEntToLayer(Trans, AcadDoc, Ent, Ent.Layer & Suffix, 1)
    End Sub

    ''' <summary>Without a transaction, a transaction of its own is used and committed.</summary>
    Private Shared Sub setEntToLayer(ByRef Trans As Transaction, ByRef AcadDoc As Document, ByRef Ent As Entity, ByVal LayerName As String, ByVal LayerColor As Short)
        Dim OwnTrans As Transaction = Nothing
        Try
            Dim TrAct As Transaction = Trans
            If TrAct Is Nothing Then
                OwnTrans = AcadDoc.Database.TransactionManager.StartTransaction()
                TrAct = OwnTrans
            End If
            Dim LayerID As ObjectId = TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, LayerName, LayerColor, -1, 0.0, "", True, True, 0S)
            Dim EntW As Entity = CType(TrAct.GetObject(Ent.ObjectId, OpenMode.ForWrite), Entity)
            If LayerID.IsValid Then EntW.LayerId = LayerID
            If OwnTrans IsNot Nothing Then OwnTrans.Commit()
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Objekt konnte nicht auf Layer '" & LayerName & "' gesetzt werden", ex)
        Finally
            If OwnTrans IsNot Nothing Then OwnTrans.Dispose()
        End Try
    End Sub
#End Region

#Region "Import"
    ''' <summary>
    ''' Asks for the shapes (folder, files) and the import display representation (kept in
    ''' ImportConfigName) and draws their geometries on the import layers. GeomDataSet gets one
    ''' table per shape: the attribute fields plus EntHandle, EntIsIsland, EntLen and ExpIsLands
    ''' (the drawn islands of a polygon). The drawn entities are described by GeomDataSet only,
    ''' so no entity ids are returned (Nothing when cancelled too).
    ''' </summary>
    Public Shared Function ShpImport(ByRef AcadDoc As Document, ByRef DispRepColl As Collection, ByRef GeomDataSet As DataSet) As ObjectId()
        Dim Dlg As New F_Exchange_ShapeTORTERIO
        Dlg.setToOpenDialog()
        Dlg.setOOCConfig(DispRepColl)
        If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(Dlg) <> DialogResult.OK OrElse Not Dlg.checkSettings(True) Then Return Nothing
        ImportConfigName = Dlg.DispRepName

        GeomDataSet = New DataSet
        Using Trans As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(Trans, AcadDoc.Database, OpenMode.ForWrite)
            For Each ShpName As String In Dlg.ShpNames
                Dim GisDS As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(IO.Path.Combine(Dlg.SourceDir, ShpName & ".SHP"), False)
                If GisDS Is Nothing OrElse GisDS.Count = 0 Then Continue For
                Dim Tab As DataTable = GisDS.Rows(0).Table.Clone
                Tab.TableName = GisDS.Name
                Tab.Columns.Add("EntHandle", GetType(String))
                Tab.Columns.Add("EntIsIsland", GetType(Boolean))
                Tab.Columns.Add("EntLen", GetType(Double))
                Tab.Columns.Add("ExpIsLands", GetType(DBObjectCollection))
                For Each SrcRow As DataRow In GisDS.Rows
                    Dim GisGeom As GisGeomBase = GisDS.getGeom(SrcRow)
                    Dim Ent As Entity = Nothing
                    Dim Islands As DBObjectCollection = Nothing
                    If TypeOf GisGeom Is GisPolygon AndAlso CType(GisGeom, GisPolygon).PolygonOutLines.Count > 0 Then
                        Ent = CType(GisGeom, GisPolygon).PolygonOutLines(0).getAsPolyline2D(Trans, ModelSpace)
                        If CType(GisGeom, GisPolygon).PolygonIslands IsNot Nothing AndAlso CType(GisGeom, GisPolygon).PolygonIslands.Count > 0 Then
                            Islands = New DBObjectCollection
                            For Each IslandItem As GisPolylineItem In CType(GisGeom, GisPolygon).PolygonIslands
                                Dim IslandEnt As Entity = IslandItem.getAsPolyline2D(Trans, ModelSpace)
                                setEntToShpImportLayer(Trans, AcadDoc, IslandEnt, GisDS.Name)
                                Islands.Add(IslandEnt)
                            Next
                        End If
                    ElseIf TypeOf GisGeom Is GisPolyline AndAlso CType(GisGeom, GisPolyline).PolylineItems.Count > 0 Then
                        Ent = CType(GisGeom, GisPolyline).PolylineItems(0).getAsPolyline2D(Trans, ModelSpace)
                    ElseIf TypeOf GisGeom Is GisPoint Then
                        Ent = CType(GisGeom, GisPoint).getAsDBPoint(Trans, ModelSpace)
                    End If
                    If Ent Is Nothing Then Continue For
                    setEntToShpImportLayer(Trans, AcadDoc, Ent, GisDS.Name)
                    Dim NewRow As DataRow = Tab.NewRow
                    For Each Col As DataColumn In SrcRow.Table.Columns
                        NewRow(Col.ColumnName) = SrcRow(Col)
                    Next
                    NewRow("EntHandle") = Hex(Ent.Handle.Value)
                    NewRow("EntIsIsland") = False
                    NewRow("EntLen") = If(TypeOf Ent Is Curve, CType(Ent, Curve).GetDistanceAtParameter(CType(Ent, Curve).EndParam), 0.0)
                    If Islands IsNot Nothing Then NewRow("ExpIsLands") = Islands
                    Tab.Rows.Add(NewRow)
                Next
                GeomDataSet.Tables.Add(Tab)
            Next
            Trans.Commit()
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Evaluates the imported entities: one table per layer (the shape's import layer gives the
    ''' shape name) with EntHandle, EntIsIsland and EntLen, evaluated like a shape table.
    ''' </summary>
    Public Shared Function evalGeomToOOCObject(ByRef Kernel As OOCKernel.Application, ByRef AcadDoc As Document, ByRef GeomImportEnts As ObjectId(),
                                               ByRef ConfigData As OOCConfigData, ByVal ImportConfigName As String, ByVal ErrSuffix As String, ByVal EvalMode As Integer) As DataSet
        Dim DS As New DataSet
        Using Trans As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
            For Each EntID As ObjectId In GeomImportEnts
                Dim Ent As Entity = CType(Trans.GetObject(EntID, OpenMode.ForRead), Entity)
                Dim TabName As String = If(Ent.Layer.StartsWith("SHPIn_"), Ent.Layer.Substring(6), Ent.Layer)
                If Not DS.Tables.Contains(TabName) Then
                    Dim NewTab As DataTable = DS.Tables.Add(TabName)
                    NewTab.Columns.Add("EntHandle", GetType(String))
                    NewTab.Columns.Add("EntIsIsland", GetType(Boolean))
                    NewTab.Columns.Add("EntLen", GetType(Double))
                End If
                DS.Tables(TabName).Rows.Add(Hex(Ent.Handle.Value), False, If(TypeOf Ent Is Curve, CType(Ent, Curve).GetDistanceAtParameter(CType(Ent, Curve).EndParam), 0.0))
            Next
            Trans.Commit()
        End Using
        If Not evalGeomToOOCObject(Kernel, AcadDoc, DS, ConfigData, ImportConfigName, ErrSuffix, EvalMode) Then Return Nothing
        Return DS
    End Function

    ''' <summary>
    ''' Finds for each row the import function of the display representation (OOCObjectID and
    ''' OOCDrawFuncID columns, -1 when none matches); the entities of rows without one go to the
    ''' error layer. True when at least one row found its function.
    ''' </summary>
    Public Shared Function evalGeomToOOCObject(ByRef Kernel As OOCKernel.Application, ByRef AcadDoc As Document, ByRef GeomDataSet As DataSet,
                                               ByRef ConfigData As OOCConfigData, ByVal ImportConfigName As String, ByVal ErrSuffix As String, ByVal EvalMode As Integer) As Boolean
        Dim Found As Boolean = False
        Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
        For Each Tab As DataTable In GeomDataSet.Tables
            If Not Tab.Columns.Contains("OOCObjectID") Then Tab.Columns.Add("OOCObjectID", GetType(Integer))
            If Not Tab.Columns.Contains("OOCDrawFuncID") Then Tab.Columns.Add("OOCDrawFuncID", GetType(Integer))
            For Each Row As DataRow In Tab.Rows
                Dim DrawFunc As OOCConfigData.OOCObjectDrawFunc = OOCDocCommands.getImportDrawFunc(Row, Tab.TableName, ImportConfigName, KernelConnDoc, EvalMode)
                If DrawFunc IsNot Nothing Then
                    Row("OOCObjectID") = DrawFunc.OOCObject.ID
                    Row("OOCDrawFuncID") = DrawFunc.ID
                    Found = True
                Else
                    Row("OOCObjectID") = -1
                    Row("OOCDrawFuncID") = -1
                    Dim EntID As ObjectId = TORTERIOAcTools.getObjectIDByHandle(AcadDoc.Database, Row("EntHandle").ToString)
                    If EntID.IsValid Then
                        Using Trans As Transaction = AcadDoc.Database.TransactionManager.StartTransaction()
                            setEntToErrLayer(Trans, AcadDoc, CType(Trans.GetObject(EntID, OpenMode.ForRead), Entity), ErrSuffix)
                            Trans.Commit()
                        End Using
                    End If
                End If
            Next
        Next
        If Not Found Then TORTERIOMessaging.MessageAdd2("Keine Importfunktion der Darstellung '" & ImportConfigName & "' passt zu den Shape-Daten")
        Return Found
    End Function
#End Region

#Region "Export"
    ''' <summary>
    ''' Export options (dialog): the exchange display representation and either (ShapeFolder) the
    ''' target folder (Target; the shapes follow from the display representation, Shapes stays
    ''' empty) or the loaded shapes to write (Shapes, keyed by upper-cased path). Flag1: overwrite
    ''' existing files, Flag2/Flag3: dissolve / dissolve islands before the export; ScaleFilter: the
    ''' annotation scale filter (OOCExportPrimitiv_ScaleFilter). False when cancelled.
    ''' </summary>
    Public Shared Function ShpExportgetOptions(ByRef AcadDoc As Document, ByRef DispRepColl As Collection, ByVal ShapeFolder As Boolean,
                                               ByRef DispRep As OOCConfigData.OOCDispRep, ByRef Target As String,
                                               ByRef Flag1 As Boolean, ByRef Flag2 As Boolean, ByRef Flag3 As Boolean,
                                               ByRef ScaleFilter As Integer, ByRef Shapes As Collection) As Boolean
        Dim Dlg As New F_Exchange_ShapeTORTERIO
        Dlg.setToSaveDialog(If(ShapeFolder, Nothing, TORTERIO.TORTERIOFdoConn.getLoadedShapes))
        Dlg.setOOCConfig(DispRepColl)
        If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(Dlg) <> DialogResult.OK OrElse Not Dlg.checkSettings(True) Then Return False
        For Each CfgDispRep As OOCConfigData.OOCDispRep In DispRepColl
            If CfgDispRep.Name = Dlg.DispRepName Then DispRep = CfgDispRep
        Next
        Target = Dlg.SourceDir
        Flag1 = Dlg.OverwriteExistingFiles
        Flag2 = Dlg.DissolveBeforeExport
        Flag3 = Dlg.DissolveIslandsBeforeExport
        ScaleFilter = My.Settings.OOCExportPrimitiv_ScaleFilter
        Shapes = New Collection
        For Each ShpName As String In Dlg.ShpNames
            Shapes.Add(ShpName, ShpName.ToUpper)
        Next
        Return DispRep IsNot Nothing
    End Function

    ''' <summary>
    ''' The attributes whose export formula asks for a manual input (&lt;&lt;OOCManualInput&gt;&gt;),
    ''' as empty text fields named like the export field. Defs stays Nothing when there are none.
    ''' </summary>
    Public Shared Function getManualInputAttributDefinitions(ByRef OOCObjectColl As Collection, ByRef DispRep As OOCConfigData.OOCDispRep,
                                                             ByRef Defs As TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean
        Try
            For Each ExportField As String() In exportFieldDefs(OOCObjectColl, DispRep).Values
                If ExportField(4).Contains("<<OOCManualInput") Then
                    If Defs Is Nothing Then Defs = New TORTERIOTypeDescriptor.TORTERIOTypeDesc
                    Defs.AddProperty(Name:=ExportField(6), DisplayName:=ExportField(0), PropertyType:=GetType(String), Description:="Manuelle Eingabe für Exportfeld '" & ExportField(0) & "'", Value:="", Category:="Manuelle Eingaben")
                End If
            Next
            Return True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Ermittlung der manuellen Eingaben", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One structure table per export shape (ShpPrefix + shape file name) of the display
    ''' representation: a row per export field with name, type, length and order (FieldAttribs),
    ''' with the OOCObjectID field first when AddOOCFields. ManualInputs: see
    ''' getManualInputAttributDefinitions.
    ''' </summary>
    Public Shared Function prepareOutputDataTables(ByRef GeomDataSet As DataSet, ByRef OOCObjectColl As Collection, ByRef DispRep As OOCConfigData.OOCDispRep,
                                                   ByVal ShpPrefix As String, ByVal FieldAttribs As String(), ByVal AddOOCFields As Boolean,
                                                   ByRef ManualInputs As TORTERIOTypeDescriptor.TORTERIOTypeDesc) As Boolean
        If DispRep Is Nothing Then Return False
        For Each ExportField As String() In exportFieldDefs(OOCObjectColl, DispRep).Values
            Dim TabName As String = ShpPrefix & ExportField(5)
            If Not GeomDataSet.Tables.Contains(TabName) Then
                Dim Tab As DataTable = GeomDataSet.Tables.Add(TabName)
                For Each Attrib As String In FieldAttribs
                    Tab.Columns.Add(Attrib)
                Next
                If AddOOCFields Then Tab.Rows.Add("OOCObjectID", "Integer", "10", "0")
            End If
            Dim FieldTab As DataTable = GeomDataSet.Tables(TabName)
            If FieldTab.Select(FieldAttribs(0) & " = '" & ExportField(0).Replace("'", "''") & "'").Length = 0 Then
                FieldTab.Rows.Add(ExportField(0), ExportField(1), ExportField(2), (FieldTab.Rows.Count + 1).ToString("000"))
            End If
        Next
        Return getManualInputAttributDefinitions(OOCObjectColl, DispRep, ManualInputs) AndAlso GeomDataSet.Tables.Count > 0
    End Function

    ''' <summary>
    ''' The export fields of the display representation's draw functions, from their
    ''' ShpOut_AttributesEval entries "NAME,TYPE,LEN:formula" separated by "|||": per shape and
    ''' field name {name, type, length, order, formula, shape file name, manual-input key (the text
    ''' before the first ",", as the export looks it up)}.
    ''' </summary>
    Private Shared Function exportFieldDefs(ByRef OOCObjectColl As Collection, ByRef DispRep As OOCConfigData.OOCDispRep) As Dictionary(Of String, String())
        Dim Fields As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        For Each CfgObject As OOCConfigData.OOCObject In OOCObjectColl
            For Each DrawFunc As OOCConfigData.OOCObjectDrawFunc In CfgObject.OOCDrawFuncColl(False)
                If DrawFunc.OOCDispRep Is Nothing OrElse DrawFunc.OOCDispRep.ID <> DispRep.ID Then Continue For
                Dim EvalStr As String = DrawFunc.OOCDrawFuncPropsA.ShpOut_AttributesEval
                Dim ShpName As String = IO.Path.GetFileNameWithoutExtension(DrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName)
                If EvalStr Is Nothing OrElse EvalStr.Length = 0 Then Continue For
                For Each Attrib As String In Split(EvalStr, "|||")
                    Dim LinkStr As String = TORTERIOString.TORTERIO_StringPart(Attrib, 0, ":")
                    Dim Parts As String() = Split(LinkStr, ",")
                    If Parts(0).Trim.Length = 0 Then Continue For
                    Dim Key As String = ShpName & "|" & Parts(0).Trim.ToUpper
                    If Not Fields.ContainsKey(Key) Then
                        Fields.Add(Key, {Parts(0).Trim.ToUpper, If(Parts.Length > 1, Parts(1).Trim, "String"), If(Parts.Length > 2, Parts(2).Trim, "254"), Fields.Count.ToString, Mid(Attrib, LinkStr.Length + 2), ShpName, TORTERIOString.TORTERIO_StringPart(Attrib, 0, ",")})
                    End If
                Next
            Next
        Next
        Return Fields
    End Function
#End Region

End Class

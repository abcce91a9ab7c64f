' Holds the event handlers of a developer panel that run batch tasks against the active AutoCAD
' drawing and the geometry kernel bound to it. The tasks are shapefile export and import,
' reordering of block definitions, per-floor layout drawings, polyline elevations, legend blocks
' and a CSV index list. Most handlers share one frame: note the last GUI message ID, switch the
' kernel's AutoCAD event handling off, lock the document and open a transaction, then in Finally
' release both, restore the event flag and show only the messages added since the start. Candidate
' objects are gathered as OOCGeomInfo items from selection sets and filtered by their prefixed
' attributes. The nested MehrGeschGroupItem collects the items of one index value, their floors
' and contained annotations, and writes one drawing per index from a template.
Imports System.Runtime.InteropServices
Imports System.IO

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOTools.TORTERIOGenFunc
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOStringLib

Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCKernel.OOCKernelBase
Imports TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomBaseXYZ
Imports TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomPoly
Imports TORTERIO.OOC.OOCKernel.OOCGeom.OOCGeomAnnotation

Imports TORTERIO.TORTERIOAcadConn.Primitives
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcSimpleConstantes
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcSimpleConstantes.TORTERIOAcSimpleObjectsZOrder
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn


Imports System.Data.OleDb
Imports TORTERIO.TORTERIOAcadFollowLine

Imports TORTERIO.TORTERIOGisDataset

Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCAcad.OOC_UiMain

Partial Public Class UC_OOCDevEnv

    ''' <summary>
    ''' Fills the info fields once when the control loads and shows the stored scale filter so the
    ''' export uses the last value unless the user edits it.
    ''' </summary>
    Private Sub UC_OOCDevEnv_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        TXT_DevEnv_AppName.Text = My.Application.Info.AssemblyName
        TXT_DevEnv_AppVersion.Text = My.Application.Info.Version.Major.ToString & "." &
                                     My.Application.Info.Version.Minor.ToString & "." &
                                     My.Application.Info.Version.MinorRevision.ToString()
        TXT_ExportScaleFilter.Text = My.Settings.OOCExportPrimitiv_ScaleFilter.ToString()
    End Sub

    ''' <summary>
    ''' Public entry for the hosting code to release the control; it only disposes it and keeps no
    ''' other state.
    ''' </summary>
    Public Sub myFinalize()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Resize can fire repeatedly with the same size; Update is forced only when the size really
    ''' changed, and tPrevSize remembers the last size handled.
    ''' </summary>
    Private Sub UC_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Not Me.Size = tPrevSize Then
            Me.Update()
            tPrevSize = Me.Size
        End If
    End Sub
    ''' <summary>
    ''' Starts at 0x0, so the first resize to any real size always triggers an Update.
    ''' </summary>
    Dim tPrevSize As New System.Drawing.Size(0, 0)

    ''' <summary>
    ''' Opens the kernel form. Errors are suppressed with On Error Resume Next, and failures show up
    ''' only through the message store.
    ''' </summary>
    Private Sub CMD_Kernel_OpenForm_Click(sender As Object, e As EventArgs) Handles CMD_Kernel_OpenForm.Click
        On Error Resume Next
        ' The message ID taken before the call marks where new messages start, so MessagesShow
        ' below lists only the messages this click produced.
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        OOCKernelConnApp.Kernel_FormShow()
        If MessagesErrOccured(ErrLastCount) Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Passes the checkbox state straight to the kernel on every change; any error in the call is
    ''' ignored by On Error Resume Next.
    ''' </summary>
    Private Sub CHK_Kernel_setDebugDrawEnable(sender As Object, e As EventArgs) Handles CHK_Kernel_DebugDrawEnable.CheckedChanged
        On Error Resume Next
        OOCKernelConnApp.Kernel_setDebugDrawEnable(CHK_Kernel_DebugDrawEnable.Checked)
        On Error GoTo 0
    End Sub

    Const OOCAssign_MdbFileName As String = "C:\WORK\DEVELOPMENT_DATA2006\ZalsaVex\EchtDaten\FLWI_WORK03\ImportedFromGeom.mdb"
    Const OOCAssign_DBTable As String = "Q_DgnImported_AllAttributed_NoAnnotations_OOCObjectID_CACHED"
    Const OOCAssign_DBFieldDwgName As String = "DwgName"
    Const OOCAssign_DBFieldHandle As String = "MainHandle"
    ''' <summary>
    ''' Attribute name that both export handlers treat as the configuration object ID; when an
    ''' attribute has this name, its value is used as the key into OOCObjectColl to fill OOCObjName
    ''' and OOCObjDesc.
    ''' </summary>
    Const OOCAssign_DBFieldOOCObjectID As String = "OOCObjectID"
    Const OOCAssign_DBFieldOOCAttributes As String = "OOCAttributes"

    Const OOCAssign_DBTable_Nodes As String = "Q_DgnImported_AllAttributed_Nodes_OOCObjectID_XY_CACHED"
    Const OOCAssign_DBField_NodesInsX As String = "EntBlock_InsX"
    Const OOCAssign_DBField_NodesInsY As String = "EntBlock_InsY"
    Const OOCAssign_DBField_NodesInsRot As String = "EntRotation"

    Const OOCAssign_DBTable_Annotations As String = "Q_DgnImported_AllAttributed_Annotations_OOCObjectID_XY_CACHED"
    Const OOCAssign_DBField_AnnoInsHandle As String = "InsertHandle"
    Const OOCAssign_DBField_AnnoInsX As String = "EntBlock_InsX"
    Const OOCAssign_DBField_AnnoInsY As String = "EntBlock_InsY"
    Const OOCAssign_DBField_AnnoInsRot As String = "EntRotation"

    Const OOCAssign_DBField_AnnoThemeID As String = "OOCTheme_ID"

    Const pExitOnFirstError = True

    ''' <summary>
    ''' Floor-number attribute. In the attribute collections it is looked up under the prefixed key
    ''' made from the prefix and this name; polylines without it are not treated as multi-floor
    ''' zonings.
    ''' </summary>
    Const pAttName_GESCHOSSID As String = "GeschossNr"
    ''' <summary>
    ''' Only polylines on this layer are selected by the multi-floor handlers (layouts and
    ''' elevation).
    ''' </summary>
    Const pLayName_GIS As String = "P_RA_FW_FWG2___LP"
    Const pAttName_GESCHOSSNAME As String = "GechossName"
    Const pAttName_ADR As String = "Adresse"
    Const pAttName_BESITZER As String = "Besitzer"
    Const pAttName_INDEX As String = "Z_Index"
    Const pSkBlockName As String = "SK_Attributes"

    ''' <summary>
    ''' These defaults are overwritten by the dialog in CMD_LayoutsMehrgeschossig_Click when the
    ''' user confirms it; pAcLayerName_GeschossBlatt is not set by the dialog and is always used as
    ''' declared.
    ''' </summary>
    Dim pTemplateName As String = "C:\WORK\KUNDEN\2012\ZALSAVEX\support\20120224_OOCLayoutsAusGeschosswidmungen\Layout 4_AN05.dwg"
    Dim pLayoutName As String = "Anhang 4"
    Dim pDestDirName As String = "C:\TEMP"
    Dim pDestFileNamePrefix As String = "FWP_mehrGeschWid_"
    Dim pAcBlockName_GeschossBlatt As String = "SK_GeschossBlatt"
    Dim pAcLayerName_GeschossBlatt As String = "X_RA_AL_SK___B___$_____$SKBlattGeschoss"

    Const pOOCObjectID As Integer = 400015101

    ''' <summary>
    ''' Replaces the three placeholders &lt;&lt;ATT0&gt;&gt;, &lt;&lt;ATT1&gt;&gt; and
    ''' &lt;&lt;ATT2&gt;&gt; with the given row values. For example,
    ''' "&lt;&lt;ATT0&gt;&gt;-&lt;&lt;ATT1&gt;&gt;" with "A", "B", "C" gives "A-B". Replace compares
    ''' binary here, so the placeholders must match the case exactly.
    ''' </summary>
    Private Function preEvaluateAtts(ByVal AttStr As String, ByVal RowAtt0 As String, ByVal RowAtt1 As String, ByVal RowAtt2 As String) As String
        Dim tRet As String = ""
        tRet = Replace(AttStr, "<<ATT0>>", RowAtt0)
        tRet = Replace(tRet, "<<ATT1>>", RowAtt1)
        tRet = Replace(tRet, "<<ATT2>>", RowAtt2)

        Return tRet
    End Function

    Private Sub CMD_OOCExChange_Click(sender As Object, e As EventArgs) Handles CMD_OOCExChange.Click

    End Sub

    ''' <summary>
    ''' Public entry that runs the shapefile export without a click; the handler never reads sender
    ''' or e, so passing Nothing is enough.
    ''' </summary>
    Public Sub ExportPrimitiv()
        CMD_ExportPrim_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Writes one shapefile per kernel theme that holds geometry. For each theme it first builds a
    ''' field schema from all attributes of all objects, then adds one record per exportable object
    ''' and fills its fields, and finally saves next to the drawing file. Point themes can be
    ''' thinned by the scale filter in TXT_ExportScaleFilter.
    ''' </summary>
    Private Sub CMD_ExportPrim_Click(sender As Object, e As EventArgs) Handles CMD_ExportPrim.Click
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim tAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim tTransAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tKernelApp As OOCKernel.Application = tKernelDoc.OOCKernel
        ' The current event flag is saved so Finally can restore it; events stay off during the
        ' export so that reading the drawing does not trigger kernel reactions.
        Dim tpAcadEventsActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
        Dim tpOOCShapeExportLayerbName = "OOCShapeExport"

        ' Val turns the text into a number, so an empty box gives 0, which switches the scale
        ' filter off below. The value is stored in the settings before the export starts.
        My.Settings.OOCExportPrimitiv_ScaleFilter = Val(TXT_ExportScaleFilter.Text)

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            tAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

            ' The transaction comes from the kernel document helper and is closed through
            ' AcadDocDB_TransActionStop in Finally, whatever the outcome.
            tTransAct = tKernelDoc.AcadDocDB_TransActionAdd(True)

            With tKernelApp
                Dim tThemeArr As OOCKernel.TORTERIOArray = .Themes
                If Not tThemeArr Is Nothing AndAlso tThemeArr.Count > 0 Then
                    For Each tTheme As OOCKernel.cOOCTheme In tThemeArr
                        Dim tImportLayerName As String = tTheme.Name

                        Dim tClassType As GisType = GisType.Other
                        Dim tGisSubType As GisSubType = GisSubType.Undefined
                        Dim tgisdataset As TORTERIOGisDataset = Nothing
                        ' Themes without geometry objects get no dataset, so tgisdataset stays
                        ' Nothing and the save step below is skipped for them.
                        If Not tTheme.GeomObjects Is Nothing AndAlso tTheme.GeomObjects.Count > 0 Then
                            ' The theme type picks the GIS geometry class and the measure fields.
                            ' Point gets X/Y, Line gets length, and every type numerically at or
                            ' above OOCPoly gets length and area as a polygon.
                            Select Case tTheme.Type
                                Case OOCKernel.cOOCTheme.ThemeTypes.OOCPoint
                                    tClassType = GisType.Point
                                    tgisdataset = New TORTERIOGisDataset(tImportLayerName, tClassType, tGisSubType)
                                    tgisdataset.addField("OOCEntX", GetType(Double), 16, -1, Nothing, False)
                                    tgisdataset.addField("OOCEntY", GetType(Double), 16, -1, Nothing, False)
                                Case OOCKernel.cOOCTheme.ThemeTypes.OOCLine
                                    tClassType = GisType.Line
                                    tgisdataset = New TORTERIOGisDataset(tImportLayerName, tClassType, tGisSubType)
                                    tgisdataset.addField("OOCEntLen", GetType(Double), 16, -1, Nothing, False)
                                Case Is >= OOCKernel.cOOCTheme.ThemeTypes.OOCPoly
                                    tClassType = GisType.Polygon
                                    tgisdataset = New TORTERIOGisDataset(tImportLayerName, tClassType, tGisSubType)
                                    tgisdataset.addField("OOCEntLen", GetType(Double), 16, -1, Nothing, False)
                                    tgisdataset.addField("OOCEntArea", GetType(Double), 16, -1, Nothing, False)
                            End Select
                            ' These three fields are added to every dataset whatever the theme
                            ' type. Name and description are filled from the configuration when an
                            ' object carries the object ID attribute.
                            tgisdataset.addField("ExternalID", GetType(Long), 32, -1, Nothing, False)
                            tgisdataset.addField("OOCObjName", GetType(String), 254, -1, Nothing, False)
                            tgisdataset.addField("OOCObjDesc", GetType(String), 254, -1, Nothing, False)

                            ' First pass over all objects. It declares a field for every attribute
                            ' name seen in any object before the first record is added, so all
                            ' records share the same columns even when objects carry different
                            ' attributes.
                            For Each tGeomObj As OOCKernel.OOCGeom.OOCGeomBase In tTheme.GeomObjects
                                For Each tAtt As OOCKernel.TORTERIOAttribute In tGeomObj.Attributes
                                    Dim tAttName As String = ""
                                    Dim tAttType As Type = GetType(String)
                                    Dim tAttLength As Integer = 254
                                    ' All sub-object attributes, recognised by the "OOCSubObj||||"
                                    ' name prefix, share one string field SubObjTEXT instead of
                                    ' each getting a column.
                                    If tAtt.Name.StartsWith("OOCSubObj||||") Then
                                        tAttName = "SubObjTEXT"
                                    Else
                                        tAttName = tAtt.Name
                                        ' The field type comes from the value of the first object
                                        ' that introduces the name; a Nothing value would throw
                                        ' here and end the whole export through the outer Catch.
                                        tAttType = tAtt.Value.GetType()
                                        ' Field width by value type: Boolean 1, Integer 16, Long
                                        ' 32, Double 16, anything else 254 characters.
                                        Select Case tAttType
                                            Case GetType(Boolean)
                                                tAttLength = 1
                                            Case GetType(Integer)
                                                tAttLength = 16
                                            Case GetType(Long)
                                                tAttLength = 32
                                            Case GetType(Double)
                                                tAttLength = 16
                                            Case Else
                                                tAttLength = 254
                                        End Select
                                    End If
                                    ' containsField prevents a second declaration when a later
                                    ' object has the same attribute name; its type and width then
                                    ' stay as set by the first object.
                                    If Not tgisdataset.containsField(tAttName) Then tgisdataset.addField(tAttName, tAttType, tAttLength, -1, Nothing, False)
                                Next
                            Next

                            ' Second pass: build one GIS geometry per object and, when one could
                            ' be built, a record with its attribute values.
                            For Each tGeomObj As OOCKernel.OOCGeom.OOCGeomBase In tTheme.GeomObjects
                                Dim tGisGeomBase As TORTERIOGisGeom.GisGeomBase = Nothing
                                If tTheme.Type = OOCKernel.cOOCTheme.ThemeTypes.OOCPoint Then
                                    ' A filter of 0 accepts every point. Otherwise the point is
                                    ' kept only when the drawing entity found by its handle
                                    ' (ExternalID) yields geometry info whose getShowByScale
                                    ' agrees. When no info is found, tAcceptScale stays False and
                                    ' the point is skipped.
                                    Dim tAcceptScale As Boolean = My.Settings.OOCExportPrimitiv_ScaleFilter = 0
                                    If Not tAcceptScale Then
                                        Dim tOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tKernelDoc, getObjectIDByHandle(tAcadDoc.Database, tGeomObj.ExternalID), tTransAct)
                                        If tOOCGeomInfo IsNot Nothing Then tAcceptScale = tOOCGeomInfo.getShowByScale(My.Settings.OOCExportPrimitiv_ScaleFilter)
                                    End If

                                    If tAcceptScale Then
                                        ' Point geometry uses the first vertex, which must be an
                                        ' OOCGeomBaseXYZR; DirectCast throws for any other type,
                                        ' and the outer Catch then ends the export.
                                        Dim tVertAtCenter As OOCKernel.OOCGeom.OOCGeomBaseXYZR = DirectCast(tGeomObj.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                        tGisGeomBase = New TORTERIOGisGeom.GisPoint(tVertAtCenter.X, tVertAtCenter.Y, tVertAtCenter.Z)
                                    End If

                                ElseIf tTheme.Type = OOCKernel.cOOCTheme.ThemeTypes.OOCLine Then

                                    ' The kernel vertices are turned into an AutoCAD polyline with
                                    ' the document tolerance. If no polyline results, the line
                                    ' object gets no record.
                                    Dim tPolyGeom As Autodesk.AutoCAD.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(tGeomObj.Vertizes, tKernelDoc.Tolerance)
                                    If Not tPolyGeom Is Nothing Then
                                        tGisGeomBase = New TORTERIOGisGeom.GisPolyline(tPolyGeom)
                                    End If

                                ElseIf tTheme.Type = OOCKernel.cOOCTheme.ThemeTypes.OOCPoly Then

                                    Dim tPolyGeom As Autodesk.AutoCAD.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(tGeomObj.Vertizes, tKernelDoc.Tolerance)
                                    ' The outer ring is wrapped as a polyline item directly,
                                    ' without the Nothing check that the line branch and the
                                    ' island loop below make.
                                    Dim tPolyGeomisl As New TORTERIOGisGeom.GisPolylineItem(tPolyGeom)
                                    Dim tPolyGeomIslands As List(Of TORTERIOGisGeom.GisPolylineItem) = Nothing
                                    ' Asks the kernel for the child outlines of the polygon. Each
                                    ' element is treated as a vertex array and becomes one island
                                    ' ring; elements that give no polyline are skipped.
                                    Dim tDissectedOutline As OOCKernel.TORTERIOArray = tKernelApp.GetChildDisolvedOutline(New OOCKernel.OOCKernelMessage(), tGeomObj, Nothing, True)
                                    If Not tDissectedOutline Is Nothing AndAlso tDissectedOutline.Count > 0 Then
                                        tPolyGeomIslands = New List(Of TORTERIOGisGeom.GisPolylineItem)
                                        For Each tDissectedIsland As OOCKernel.TORTERIOArray In tDissectedOutline
                                            Dim tAcadIsland As Autodesk.AutoCAD.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(tDissectedIsland, tKernelDoc.Tolerance)
                                            If Not tAcadIsland Is Nothing Then
                                                Dim tGisIslandItem As New TORTERIOGisGeom.GisPolylineItem(tAcadIsland)
                                                tPolyGeomIslands.Add(tGisIslandItem)
                                            End If
                                        Next
                                    End If
                                    ' When the kernel returned no islands, tPolyGeomIslands stays
                                    ' Nothing and the polygon is built from the outer ring alone.
                                    tGisGeomBase = New TORTERIOGisGeom.GisPolygon(tPolyGeomisl, tPolyGeomIslands)
                                End If

                                If Not tGisGeomBase Is Nothing Then
                                    ' addRecord stores the geometry and returns its row; all
                                    ' attribute writes below go into that row through the
                                    ' dataset's setFieldVal.
                                    Dim tGisGeomAttObj As System.Data.DataRow = tgisdataset.addRecord(tGisGeomBase)

                                    ' ** Attributes in List
                                    For Each tAtt As OOCKernel.TORTERIOAttribute In tGeomObj.Attributes
                                        If tAtt.Name.StartsWith("OOCSubObj||||") Then
                                            ' The prefix "OOCSubObj||||" is 13 characters. The
                                            ' search starts at zero-based index 14, so it looks
                                            ' for a second "||||" after the prefix. Without one,
                                            ' the part after the prefix (Mid from position 14) is
                                            ' appended to SubObjTEXT with "||||" as the separator.
                                            If tAtt.Name.IndexOf("||||", 14) < 0 Then
                                                Dim oldtextAttVal As Object = tgisdataset.getFieldVal(tGisGeomAttObj, "SubObjTEXT")
                                                Dim oldtextAttValStr As String = ""
                                                If Not oldtextAttVal Is Nothing Then oldtextAttValStr = oldtextAttVal.ToString()
                                                tgisdataset.setFieldVal(tGisGeomAttObj, "SubObjTEXT", String.Concat(oldtextAttValStr, "||||", Mid(tAtt.Name, 14)), True)
                                                Dim tNewText As String = tgisdataset.getFieldVal(tGisGeomAttObj, "SubObjTEXT").ToString()
                                                ' The first appended part begins with the separator
                                                ' because the field was empty. For example, "" plus
                                                ' "Wall" gives "||||Wall", which is trimmed to
                                                ' "Wall"; a second part "Door" then gives
                                                ' "Wall||||Door".
                                                If tNewText.StartsWith("||||") Then tgisdataset.setFieldVal(tGisGeomAttObj, "SubObjTEXT", Mid(tNewText, 5), True)
                                            Else
                                                Dim oldtextAttVal As Object = tgisdataset.getFieldVal(tGisGeomAttObj, "SubObjTEXT")
                                                Dim oldtextAttValStr As String = ""
                                                If Not oldtextAttVal Is Nothing Then oldtextAttValStr = oldtextAttVal.ToString()
                                                ' Names with a second "||||" contribute their value
                                                ' rather than their name, joined with a single "|".
                                                ' For example, "Wall" plus the value 5 gives
                                                ' "Wall|5".
                                                tgisdataset.setFieldVal(tGisGeomAttObj, "SubObjTEXT", String.Concat(oldtextAttValStr, "|", tAtt.Value.ToString()), True)
                                            End If
                                        Else
                                            tgisdataset.setFieldVal(tGisGeomAttObj, tAtt.Name, tAtt.Value, True)
                                            ' Name, description and the geometry measures are
                                            ' written only when the object has the object ID
                                            ' attribute, so objects without it keep these fields
                                            ' empty.
                                            If tAtt.Name = OOCAssign_DBFieldOOCObjectID Then
                                                ' The attribute value, as a string, is the key into
                                                ' the configuration object collection; the lookup
                                                ' result is used without a Nothing check.
                                                Dim tOOCObj As OOCConfigData.OOCObject = OOC_UiMain.OOCConfigData.OOCObjectColl(tAtt.Value.ToString())
                                                tgisdataset.setFieldVal(tGisGeomAttObj, "OOCObjName", tOOCObj.Name, True)
                                                tgisdataset.setFieldVal(tGisGeomAttObj, "OOCObjDesc", tOOCObj.Description, True)
                                                ' The measure fields match those declared per theme
                                                ' type above: X/Y of the first vertex for points, 2D
                                                ' length for lines, and 2D length plus net area for
                                                ' polygon types.
                                                Select Case tTheme.Type
                                                    Case OOCKernel.cOOCTheme.ThemeTypes.OOCPoint
                                                        tgisdataset.setFieldVal(tGisGeomAttObj, "OOCEntX", DirectCast(tGeomObj.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).X, True)
                                                        tgisdataset.setFieldVal(tGisGeomAttObj, "OOCEntY", DirectCast(tGeomObj.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR).Y, True)
                                                    Case OOCKernel.cOOCTheme.ThemeTypes.OOCLine
                                                        tgisdataset.setFieldVal(tGisGeomAttObj, "OOCEntLen", tGeomObj.Length2D, True)
                                                    Case Is >= OOCKernel.cOOCTheme.ThemeTypes.OOCPoly
                                                        tgisdataset.setFieldVal(tGisGeomAttObj, "OOCEntLen", tGeomObj.Length2D, True)
                                                        tgisdataset.setFieldVal(tGisGeomAttObj, "OOCEntArea", tGeomObj.AreaNetto, True)
                                                End Select
                                            End If
                                        End If
                                    Next
                                End If
                            Next

                        End If
                        ' Only datasets with at least one record are written, so a theme whose
                        ' points were all filtered out by scale produces no file.
                        If Not tgisdataset Is Nothing AndAlso tgisdataset.Count > 0 Then
                            Dim tDirName As String = tAcadDoc.Database.Filename
                            ' The shapefile sits next to the drawing: the ".dwg" extension is cut
                            ' off and "_<theme name>.SHP" is appended. For example,
                            ' "D:\x\plan.dwg" with the theme "Roads" gives "D:\x\plan_Roads.SHP".
                            If tDirName.ToUpper().EndsWith(".DWG") Then tDirName = Strings.Left(tDirName, tDirName.Length - 4)
                            Dim tShpFilePath As String = tDirName & "_" & tImportLayerName & ".SHP"
                            tgisdataset.saveDatasetToSHP(tShpFilePath, True, True, False, True, "")
                        End If
                    Next
                End If

            End With

        Catch ex As Exception
            ' Any exception ends the export for the remaining themes; shapefiles already saved for
            ' earlier themes stay on disk.
            MessageAdd2("Fehler bei Export aufgetreten", ex, MsgTypes.E0_GUI, False, Nothing)
        Finally
            ' Runs in every case, also after an exception, so the kernel's transaction is always
            ' closed and the event flag is always restored.
            tKernelDoc.AcadDocDB_TransActionStop(tTransAct, False, True)
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tpAcadEventsActive
            AcSendCommandPrompt()
        End Try

        ' A higher last message ID means messages were added during the export, and only those are
        ' listed.
        If MessagesLastID(MsgTypes.E0_GUI) > ErrLastCount Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Earlier export path that goes through drawing entities and object data tables. It draws
    ''' every object on the "OOCShapeExport" layer, attaches its attributes as object data keyed by
    ''' the entity handle, and lets the map connection write a shapefile from that layer.
    ''' </summary>
    Private Sub CMD_ExportPrim_ClickOLD(sender As Object, e As EventArgs)
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim tAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim tAcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim tTransAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tKernelApp As OOCKernel.Application = tKernelDoc.OOCKernel
        Dim tpAcadEventsActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
        Dim tpOOCShapeExportLayerbName = "OOCShapeExport"

        Dim tOOCShapeExportLayerID As ObjectId

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            tAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            ' The document lock is taken by this method itself and released in Finally.
            tAcadDocLock = tAcadDoc.LockDocument

            tTransAct = tAcadDoc.Database.TransactionManager.StartTransaction

            ' Creates the export layer with color 7 if needed. The export aborts through Exit Try
            ' when cleanLayer does not confirm that the layer is empty; the user is asked before
            ' its data are deleted.
            tOOCShapeExportLayerID = createLayer(tTransAct, tAcadDoc.Database, tpOOCShapeExportLayerbName, 7S, -1, 0.0, "", True, True, 0S)
            If Not cleanLayer(tTransAct, tAcadDoc, tpOOCShapeExportLayerbName, "Layer '" & tpOOCShapeExportLayerbName & "' muss vor Export geleert sein", "Daten löschen", True, True) Then Exit Try
            ' The layer set-up is committed in its own transaction, so the layer exists before the
            ' per-theme transactions refer to its ID.
            tTransAct.Commit() : tTransAct.Dispose : tTransAct = Nothing

            With tKernelApp
                Dim tThemeArr As OOCKernel.TORTERIOArray = .Themes
                If Not tThemeArr Is Nothing AndAlso tThemeArr.Count > 0 Then
                    For Each tTheme As OOCKernel.cOOCTheme In tThemeArr

                        ' ** Write polygons for Geometry and Mapobjects for Attributes

                        tTransAct = tAcadDoc.Database.TransactionManager.StartTransaction
                        ' Each theme clears the export layer again, so the shapefile made from
                        ' that layer holds only this theme's entities.
                        cleanLayer(tTransAct, tAcadDoc, tpOOCShapeExportLayerbName, "Layer '" & tpOOCShapeExportLayerbName & "' muss vor Export geleert sein", "Daten löschen", False, True)
                        tTransAct.Commit() : tTransAct.Dispose : tTransAct = Nothing

                        If Not tTheme.GeomObjects Is Nothing AndAlso tTheme.GeomObjects.Count > 0 Then
                            ' The table is named "<theme>_GIS" and starts with the fixed columns;
                            ' attribute columns are added from the first value type seen for each
                            ' name.
                            Dim tMapTable As System.Data.DataTable = New System.Data.DataTable(tTheme.Name & "_GIS")
                            tMapTable.Columns.Add(New System.Data.DataColumn("ExternalID", GetType(Long)))
                            tMapTable.Columns.Add(New System.Data.DataColumn("OOCObjName", GetType(String)))
                            tMapTable.Columns.Add(New System.Data.DataColumn("OOCObjDesc", GetType(String)))

                            For Each tGeomObj As OOCKernel.OOCGeom.OOCGeomBase In tTheme.GeomObjects
                                For Each tAtt As OOCKernel.TORTERIOAttribute In tGeomObj.Attributes
                                    If Not tMapTable.Columns.Contains(tAtt.Name) Then tMapTable.Columns.Add(New System.Data.DataColumn(tAtt.Name, tAtt.Value.GetType()))
                                Next
                            Next

                            ' createMapODTable returns the name it created, or an empty string on
                            ' failure, which skips the theme with an error message.
                            Dim tImportLayerName As String = TORTERIOMapConn.createMapODTable(tMapTable, 10)
                            If tImportLayerName.Length > 0 Then
                                tTransAct = tAcadDoc.Database.TransactionManager.StartTransaction
                                Dim tModelSpace As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = getModelSpace(tTransAct, tAcadDoc.Database, OpenMode.ForWrite)

                                For Each tGeomObj As OOCKernel.OOCGeom.OOCGeomBase In tTheme.GeomObjects

                                    Dim tEnt As Autodesk.AutoCAD.DatabaseServices.Entity = Nothing
                                    If tTheme.Type = OOCKernel.cOOCTheme.ThemeTypes.OOCPoint Then
                                        Dim tVertAtCenter As OOCKernel.OOCGeom.OOCGeomBaseXYZR = DirectCast(tGeomObj.Vertizes(0), OOCKernel.OOCGeom.OOCGeomBaseXYZR)
                                        tEnt = New DBPoint(New Point3d(tVertAtCenter.X, tVertAtCenter.Y, tVertAtCenter.Z))
                                    Else
                                        Dim tPolyGeom As Autodesk.AutoCAD.DatabaseServices.Polyline = OOCDrawFunc.createPLineFromVertArr(tGeomObj.Vertizes, tKernelDoc.Tolerance)
                                        tEnt = tPolyGeom
                                    End If

                                    ' Every exported entity goes on the export layer, because
                                    ' createShape reads its source geometry from that layer.
                                    tEnt.LayerId = tOOCShapeExportLayerID
                                    tModelSpace.AppendEntity(tEnt)
                                    tTransAct.AddNewlyCreatedDBObject(tEnt, True)

                                    Dim tDRow As System.Data.DataRow = tMapTable.Rows.Add
                                    ' The new entity's handle goes into ExternalID, the key that
                                    ' setMapODRecords uses to attach the row to its entity.
                                    tDRow.Item("ExternalID") = tEnt.Handle.Value
                                    For Each tAtt As OOCKernel.TORTERIOAttribute In tGeomObj.Attributes
                                        tDRow(tAtt.Name) = tAtt.Value
                                        If tAtt.Name = OOCAssign_DBFieldOOCObjectID Then
                                            Dim tOOCObj As OOCConfigData.OOCObject = OOC_UiMain.OOCConfigData.OOCObjectColl(tAtt.Value.ToString())
                                            tDRow.Item("OOCObjName") = tOOCObj.Name
                                            tDRow.Item("OOCObjDesc") = tOOCObj.Description
                                        End If
                                    Next
                                Next
                                If TORTERIOMapConn.setMapODRecords(tTransAct, tAcadDoc.Database, tMapTable, "ExternalID", 10) Then
                                    ' The path is built from the document name without ".dwg",
                                    ' plus "_<table name>.shp"; for the theme "Roads" that is
                                    ' "<drawing>_Roads_GIS.shp".
                                    Dim tShpFilePath As String = tAcadDoc.Name
                                    If tShpFilePath.ToUpper().EndsWith(".DWG") Then tShpFilePath = Strings.Left(tShpFilePath, tShpFilePath.Length - 4)
                                    tShpFilePath &= "_" & tMapTable.TableName & ".shp"

                                    Dim tCntElem As Integer = TORTERIOMapConn.createShape(tShpFilePath, tpOOCShapeExportLayerbName, tTheme.Type, tMapTable.TableName, 10, True)
                                    AcSendMessage(tCntElem.ToString() & " Elemente exportiert (Thema: '" & tTheme.Name & "')", True, False, True)

                                    If tCntElem > 0 Then
                                        If Not tTheme.AnnotationObjects Is Nothing AndAlso tTheme.AnnotationObjects.Count > 0 Then
                                        End If
                                    End If
                                Else
                                    MessageAdd2("Fehler beim Zuweisen von Objektdaten an Elemente '" & tMapTable.TableName & "'", Nothing, MsgTypes.E0_GUI, False, Nothing)
                                End If
                                ' The transaction commits whether or not the object data were
                                ' assigned, so the entities drawn for the theme stay in the
                                ' drawing in both cases.
                                tTransAct.Commit() : tTransAct.Dispose : tTransAct = Nothing
                            Else
                                MessageAdd2("Fehler beim Anlegen der Objektdatentabelle '" & tMapTable.TableName & "'", Nothing, MsgTypes.E0_GUI, False, Nothing)
                            End If
                        End If

                    Next
                End If

            End With


        Catch tEx As Exception

        Finally
            ' A transaction still open after an exception is disposed without commit, which
            ' discards its changes.
            If Not tTransAct Is Nothing Then
                tTransAct.Dispose() : tTransAct = Nothing
            End If
            If Not tAcadDocLock Is Nothing Then
                tAcadDocLock.Dispose() : tAcadDocLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tpAcadEventsActive
        End Try

        If MessagesLastID(MsgTypes.E0_GUI) > ErrLastCount Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If
        AcSendCommandPrompt()

    End Sub


    ''' <summary>
    ''' Imports every shapefile from one fixed folder (top level only) through the map connection,
    ''' each into a target named "OOCImport_" plus the upper-case file name.
    ''' </summary>
    Private Sub CMD_ImportPrim_Click(sender As Object, e As EventArgs) Handles CMD_ImportPrim.Click
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim tAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim tAcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim tTransAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tKernelApp As OOCKernel.Application = tKernelDoc.OOCKernel
        Dim tpAcadEventsActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
        Dim tpOOCShapeExportLayerbName = "OOCShapeExport"

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            Dim tShpDirStr As String = "C:\TEMP\OOCTest\WorkTester_ShpTests\WORK\REGION\Sample"
            ' A missing folder, or a folder without .shp files, ends the handler quietly without
            ' opening the document.
            If My.Computer.FileSystem.DirectoryExists(tShpDirStr) Then
                Dim tShpColl As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(tShpDirStr, FileIO.SearchOption.SearchTopLevelOnly, "*.shp")
                If Not tShpColl Is Nothing AndAlso tShpColl.Count > 0 Then

                    Try
                        tAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                        ' The lock is held for the whole import loop. The inner Catch and the
                        ' outer Finally both release it, and setting it to Nothing keeps the
                        ' second release from running twice.
                        tAcadDocLock = tAcadDoc.LockDocument

                        For Each tShpFile As String In tShpColl
                            ' The file name is taken after the last backslash, upper-cased, and
                            ' every ".SHP" is removed. For example, "...\Roads.shp" gives "ROADS",
                            ' and the target becomes "OOCImport_ROADS".
                            Dim tShpName As String = tShpFile.Substring(tShpFile.LastIndexOf("\") + 1).ToUpper().Replace(".SHP", "")
                            TORTERIOMapConn.importShape(tShpFile, "OOCImport_" & tShpName, "OOCImport_" & tShpName)

                        Next

                    Catch tEx As Exception
                        If Not tAcadDocLock Is Nothing Then tAcadDocLock.Dispose() : tAcadDocLock = Nothing
                    End Try

                End If
            End If

        Catch tEx As Exception

        Finally
            If Not tAcadDocLock Is Nothing Then tAcadDocLock.Dispose() : tAcadDocLock = Nothing
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tpAcadEventsActive
        End Try

        If MessagesErrOccured(ErrLastCount) Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If
        AcSendCommandPrompt()
    End Sub


    ''' <summary>
    ''' Starts the internal kernel command "CreateAnnoByWindow"; all further interaction happens
    ''' inside that command.
    ''' </summary>
    Private Sub CMD_CreateAnnoWin_Click(sender As Object, e As EventArgs) Handles CMD_CreateAnnoWin.Click
        OOCDocCommands.OOCCommandStartFromInternal("CreateAnnoByWindow")
    End Sub

    ''' <summary>
    ''' Pairs a configuration object ID with a drawing ObjectId; the constructor takes both ByRef
    ''' but only copies them into the fields.
    ''' </summary>
    Friend Class ObjForOOC
        Friend OOCObjectID As Long
        Friend ObjID As ObjectId

        Public Sub New(ByRef OOCObjectID As Long, ByRef ObjID As ObjectId)
            Me.OOCObjectID = OOCObjectID
            Me.ObjID = ObjID
        End Sub
    End Class

    ''' <summary>
    ''' Walks every ordinary block definition and lets BlockVisibilityRecalc reorder its entities,
    ''' all in one transaction, then regenerates the drawing so existing references show the result.
    ''' </summary>
    Private Sub CMD_BlockVisibility_Click(sender As Object, e As EventArgs) Handles CMD_BlockVisibility.Click
        Dim tAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim tAcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim tTransAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tpAcadEventsActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            tAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            tAcadDocLock = tAcadDoc.LockDocument
            tTransAct = tAcadDoc.Database.TransactionManager.StartTransaction
            Dim tBlockTab As BlockTable = tTransAct.GetObject(tAcadDoc.Database.BlockTableId, OpenMode.ForRead)
            For Each tObjID As ObjectId In tBlockTab
                ' Invalid or erased IDs in the block table are skipped before the record is
                ' opened.
                If tObjID.IsValid AndAlso Not tObjID.IsErased Then
                    Dim tBLDef As BlockTableRecord = tTransAct.GetObject(tObjID, OpenMode.ForRead)
                    ' Anonymous, proxy, dynamic, external-reference and layout blocks are left
                    ' untouched; only plain user block definitions are reordered.
                    If Not tBLDef.IsAnonymous AndAlso
                            Not tBLDef.IsAProxy AndAlso
                            Not tBLDef.IsDynamicBlock AndAlso
                            Not tBLDef.IsFromExternalReference AndAlso
                            Not tBLDef.IsLayout Then
                        BlockVisibilityRecalc(tTransAct, tBLDef.ObjectId)
                    End If
                End If
            Next
            ' All block changes are committed together. An exception skips the commit, and Finally
            ' then disposes the transaction, which discards every change made so far.
            tTransAct.Commit()

        Catch ex As Exception

        Finally
            If Not tTransAct Is Nothing Then tTransAct.Dispose : tTransAct = Nothing
            If Not tAcadDocLock Is Nothing Then tAcadDocLock.Dispose : tAcadDocLock = Nothing
            If MessagesLastID(MsgTypes.E0_GUI) > ErrLastCount Then MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tpAcadEventsActive
            AcSendCommandPrompt()
            ' The full regeneration runs after the transaction is closed, so block references
            ' redraw with the new entity order.
            AcSendCommand("_regenall" & vbCr)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the entity order of one block definition when it holds a visible solid hatch, or a
    ''' visible white polyline, on layer 0 or on a layer matching X_*_F___. Every visible entity
    ''' except yellow hatches on layer 0 is erased and re-added as a clone in three groups: pointer
    ''' hatches and white outlines first, then other geometry, then hatches on layers matching
    ''' X_*_F___$*WEISS. Later entities draw over earlier ones. The result is True in every path,
    ''' and errors are only logged.
    ''' </summary>
    Private Function BlockVisibilityRecalc(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal BlDefObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As Boolean
        Dim tRet As Boolean = True

        Dim tObjID As ObjectId
        ' VB Like pattern: the upper-cased layer name must start with "X_" and end with "_F___";
        ' "*" matches any run of characters in between.
        Const tLayName_mustBeSolid As String = "X_*_F___"

        Dim tMakeEverythingRight As Boolean = True

        ' A missing transaction is only reported here; the body still runs, and the failure it
        ' causes is caught and logged below.
        If TrAct Is Nothing Then
            MOut("Fehler Funktionsaufruf, kein Transaktionsobjekt übergeben")
        End If

        If tMakeEverythingRight Then
            Try
                Dim tBLDef As BlockTableRecord = getObjectByObjectID(TrAct, BlDefObjID, OpenMode.ForWrite)
                Dim tFoundMustBeSolid As Boolean = False
                ' Detection pass with read access. It stops at the first qualifying entity,
                ' because one is enough to reorder the whole definition.
                For Each tObjID In tBLDef
                    Dim tEnt As Entity = getObjectByObjectID(TrAct, tObjID, OpenMode.ForRead)
                    If tEnt.Visible = True AndAlso
                                (tEnt.Layer = "0" OrElse tEnt.Layer.ToUpper Like tLayName_mustBeSolid) Then
                        If tEnt.GetType().Equals(GetType(Hatch)) AndAlso DirectCast(tEnt, Hatch).PatternName.ToUpper = "SOLID" Then
                            tFoundMustBeSolid = True
                            Exit For
                        ElseIf tEnt.GetType().Equals(GetType(Polyline)) AndAlso tEnt.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 255, 255) Then
                            tFoundMustBeSolid = True
                            Exit For
                        End If
                    End If
                Next

                ' Definitions without such an entity keep their order unchanged.
                If tFoundMustBeSolid Then
                    ' ** alle Geometrien aus der Blockdefinieiton lesen
                    Dim tNewGeoms As New DBObjectCollection      'Sichtbarkeit Verändert wurde
                    Dim tWhiteAreas As New DBObjectCollection      'Weißflächen 
                    Dim tZeigerHatches As New DBObjectCollection      'Transparente Flächen im Greiffleck Dienst
                    For Each tObjID In tBLDef
                        ' Each entity is opened for write because most branches erase it.
                        ' Invisible entities are neither erased nor re-added and so keep their
                        ' place.
                        Dim tEnt As Entity = getObjectByObjectID(TrAct, tObjID, OpenMode.ForWrite)
                        If tEnt.Visible = True Then
                            ' Yellow (245,230,0) hatches on layer 0 are not touched, so they stay
                            ' in their old place below everything that is re-added.
                            If tEnt.GetType().Equals(GetType(Hatch)) AndAlso tEnt.Layer = "0" AndAlso tEnt.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(245, 230, 0) Then
                                ' **** hier: Weissflächen für Flächenkennzeichnung 
                            ElseIf tEnt.GetType().Equals(GetType(Hatch)) AndAlso (tEnt.Layer = "0" OrElse tEnt.Layer.ToUpper Like tLayName_mustBeSolid) Then
                                ' Clone copies the entity before the original is erased; only the
                                ' clones are appended below, which moves them to the end of the
                                ' definition.
                                tZeigerHatches.Add(tEnt.Clone)
                                tEnt.Erase()

                            ElseIf tEnt.GetType().Equals(GetType(Polyline)) AndAlso tEnt.Layer = "0" AndAlso tEnt.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(255, 255, 255) Then
                                tZeigerHatches.Add(tEnt.Clone)
                                tEnt.Erase()

                            ElseIf tEnt.GetType().Equals(GetType(Hatch)) AndAlso tEnt.Layer.ToUpper Like "X_*_F___$*WEISS" Then
                                tWhiteAreas.Add(tEnt.Clone)
                                tEnt.Erase()

                            Else
                                tNewGeoms.Add(tEnt.Clone)
                                tEnt.Erase()

                            End If
                        End If
                    Next

                    ' The append order fixes the drawing order inside the block: pointer hatches
                    ' first, then the remaining geometry, then the white areas. Each clone must be
                    ' appended to the record and then registered with the transaction.
                    If tZeigerHatches.Count > 0 Then
                        For Each tEnt As Entity In tZeigerHatches
                            tBLDef.AppendEntity(tEnt)
                            TrAct.AddNewlyCreatedDBObject(tEnt, True)
                        Next
                    End If
                    If tNewGeoms.Count > 0 Then
                        For Each tEnt As Entity In tNewGeoms
                            tBLDef.AppendEntity(tEnt)
                            TrAct.AddNewlyCreatedDBObject(tEnt, True)
                        Next
                    End If
                    If tWhiteAreas.Count > 0 Then
                        For Each tEnt As Entity In tWhiteAreas
                            tBLDef.AppendEntity(tEnt)
                            TrAct.AddNewlyCreatedDBObject(tEnt, True)
                        Next
                    End If
                End If

            Catch ex As Exception
                MessageAdd2("Fehler bei Blockdefinitionsupdate", ex, MsgTypes.E0_GUI, False, Nothing)

            End Try

        End If

        Return tRet
    End Function

    ''' <summary>
    ''' Starts the kernel command "CopyAttBetweenThemes"; the variant below starts
    ''' "CopyAttBetweenThemes2".
    ''' </summary>
    Private Sub CMD_CopyAttBetweenThems_Click(sender As Object, e As EventArgs) Handles CMD_CopyAttBetweenThemes.Click
        OOCDocCommands.OOCCommandStartFromInternal("CopyAttBetweenThemes")
    End Sub

    Private Sub CMD_CopyAttBetweenThemes_NutzungZalsaVex_Click(sender As Object, e As EventArgs) Handles CMD_CopyAttBetweenThemes_NutzungZalsaVex.Click
        OOCDocCommands.OOCCommandStartFromInternal("CopyAttBetweenThemes2")
    End Sub

    ''' <summary>
    ''' Lets only the digits 0–9 and backspace (Chr(8)) through; every other key is marked handled
    ''' and never reaches the box, so Val always sees a whole number.
    ''' </summary>
    Private Sub TXT_ExportScaleFilter_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TXT_ExportScaleFilter.KeyPress
        If InStr("0123456789" & Chr(8), e.KeyChar) > 0 Then
        Else
            e.Handled = True
        End If
    End Sub

    ' ** für Kundenprojekt Flächenwidmung
    ' ** Zusammenfassen einer Flächenwidmung in Z_Index, mit verschiedenen Höhen -> Flächenkennzeichnung
    Private Sub CMD_LayoutsMehrgeschossig_Click(sender As Object, e As EventArgs) Handles CMD_MehrgeschossigLayoutsCreate.Click
        ' Builds one layout drawing per Z_Index value from multi-floor zonings. It selects the
        ' candidate polylines, asks for the output settings in a dialog, groups the items by
        ' index, and calls createDrawing for each group in key order. It stops after the first
        ' group that fails.
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim AcLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tpAcadEventsActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            AcLock = AcDoc.LockDocument
            ' This transaction is only read through while the objects are gathered. Finally
            ' disposes it without commit.
            AcTrAct = AcDoc.TransactionManager.StartTransaction()

            Dim tContinue As Boolean = True

            Dim tObjColl As New Generic.List(Of OOCAcad.OOCGeomInfo)

            ' ** Mehrgeschossige Widmungen finden
            If tContinue Then
                ' Only polylines on layer pLayName_GIS are candidates. Of these, only objects
                ' whose attributes hold GeschossNr (key "TORTERIOKey_" & name) are kept.
                Dim tObjIDColl As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcDoc.Editor, "*POLY*", pLayName_GIS, True, False, "")
                ' An empty or cancelled selection counts as "nothing found" and ends the run with
                ' a message.
                If Not tObjIDColl Is Nothing AndAlso tObjIDColl.GetObjectIds().Length > 0 Then
                    For Each tObjID As ObjectId In tObjIDColl.GetObjectIds
                        Dim tOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tKernelDoc, tObjID, AcTrAct)
                        If Not tOOCGeomInfo Is Nothing AndAlso Not tOOCGeomInfo.OOCAttributes Is Nothing AndAlso tOOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & pAttName_GESCHOSSID) Then
                            tObjColl.Add(tOOCGeomInfo)
                        End If
                    Next
                    tContinue = tObjColl.Count > 0
                Else
                    tContinue = False
                End If
                If Not tContinue Then
                    MessageAdd2("keine Mehrgeschoßwidmungen gefunden", Nothing, MsgTypes.E0_GUI, False, Nothing)
                End If
            End If

            Dim tExportDialog As F_OOCExportMehrgeschossWidmungen = Nothing
            If tContinue Then
                tExportDialog = New F_OOCExportMehrgeschossWidmungen
                ' Only OK continues. All five fields must be non-empty after trimming, otherwise
                ' the run stops with a message; the accepted values replace the field defaults and
                ' stay in the control for the next run.
                Dim tres As DialogResult = Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(tExportDialog)
                If tres = System.Windows.Forms.DialogResult.OK Then
                    pDestDirName = tExportDialog.TXT_DestDirName.Text.Trim()
                    pDestFileNamePrefix = tExportDialog.TXT_FileNamePrefix.Text.Trim()
                    pAcBlockName_GeschossBlatt = tExportDialog.TXT_TemplateBlockName_GeschossBlatt.Text.Trim()
                    pTemplateName = tExportDialog.TXT_TemplateFile.Text.Trim()
                    pLayoutName = tExportDialog.TXT_TemplateLayout.Text.Trim()
                    If pDestDirName.Length > 0 AndAlso pDestFileNamePrefix.Length > 0 AndAlso pAcBlockName_GeschossBlatt.Length > 0 AndAlso pTemplateName.Length > 0 AndAlso pLayoutName.Length > 0 Then
                        'ok
                    Else
                        MessageAdd2("fehlende Angaben in Abfragedialog", Nothing, MsgTypes.E0_GUI, False, Nothing)
                        tContinue = False
                    End If
                Else
                    tContinue = False
                End If
            End If

            ' nach Index ordnen
            Dim tSLRemembering As New Generic.SortedList(Of String, MehrGeschGroupItem)

            If tContinue Then
                For Each tOOCGeomInfo As OOCAcad.OOCGeomInfo In tObjColl
                    ' Items without a Z_Index attribute are grouped under this fixed text instead
                    ' of being dropped.
                    Dim tIndexStr As String = "unbekannt - kein Indexattribut"
                    If tOOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_Z_Index") Then
                        tIndexStr = DirectCast(tOOCGeomInfo.OOCAttributes("TORTERIOKey_Z_Index"), OOCKernel.TORTERIOAttribute).Value.ToString()
                    End If
                    ' getKey trims and upper-cases the index, so " 12a" and "12A" land in the same
                    ' group. The SortedList then orders the groups by that key text, which is the
                    ' order in which the drawings are written.
                    Dim tElevItemKey As String = MehrGeschGroupItem.getKey(tIndexStr)
                    Dim tElevItem As MehrGeschGroupItem = Nothing
                    If tSLRemembering.ContainsKey(tElevItemKey) Then
                        tElevItem = tSLRemembering(tElevItemKey)
                    Else
                        tElevItem = New MehrGeschGroupItem(tIndexStr)
                        tSLRemembering.Add(tElevItemKey, tElevItem)
                    End If
                    ' Adding the item also records its floor number and collects the annotations
                    ' lying inside its polygon.
                    tElevItem.addItem(tOOCGeomInfo, pAttName_GESCHOSSID, tKernelDoc)
                Next

                tContinue = tSLRemembering.Count > 0
                If Not tContinue Then
                    MessageAdd2("Fehler beim Ordnen von Mehrgeschoßwidmungen nach Index", Nothing, MsgTypes.E0_GUI, False, Nothing)
                End If
            End If

            If tContinue Then
                For Each tElevItem As MehrGeschGroupItem In tSLRemembering.Values
                    ' Each group writes its own drawing; the first failure is reported and ends
                    ' the loop, and drawings already written stay on disk.
                    If Not tElevItem.createDrawing(pTemplateName, pLayoutName, AcTrAct, pDestDirName, pDestFileNamePrefix, pAttName_GESCHOSSID, pAcBlockName_GeschossBlatt, pAcLayerName_GeschossBlatt) Then
                        MessageAdd2("Fehler beim Erstellen der Layouts für Mehrgeschoßwidmungen, Index: '" & tElevItem.pIndexStr & "'.", Nothing, MsgTypes.E0_GUI, False, Nothing)
                        Dim tFehlerNichtWeitermachen As Boolean = True
                        MessageAdd2("Funktion durch ersten Fehler gesamt abgebrochen.", Nothing, MsgTypes.E0_GUI, False, Nothing)
                        Exit For

                    End If
                Next
            End If

        Catch tExP As System.Exception
            MessageAdd2("Unknown Error occured", tExP, MsgTypes.E0_GUI, False, Nothing)

        Finally
            If Not AcTrAct Is Nothing Then
                AcTrAct.Dispose
                AcTrAct = Nothing
            End If
            If Not AcLock Is Nothing Then
                AcLock.Dispose
                AcLock = Nothing
            End If
            ' Restores the flag saved at the start. createDrawing sets it to True on its own, so
            ' this line is what puts back the state the user had.
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tpAcadEventsActive
            AcSendCommandPrompt()
            AcSendCommand("_regenall" & vbCr)

        End Try

        If MessagesLastID(MsgTypes.E0_GUI) > ErrLastCount Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Holds one Z_Index group: its geometry items, the set of distinct floor numbers, and the
    ''' annotations inside the items' polygons. createDrawing uses all three to produce one sheet
    ''' per floor in a copy of the template.
    ''' </summary>
    Private Class MehrGeschGroupItem
        ''' <summary>
        ''' Trimmed index text, or "unknown Index" for a blank input; it names the output file and
        ''' appears in the error messages.
        ''' </summary>
        Friend pIndexStr As String = ""


        ''' <summary>
        ''' Key and value are the same floor number. The SortedList keeps one entry per distinct
        ''' value in ascending order, which fixes the left-to-right order of the sheets.
        ''' </summary>
        Private pElevations As New Generic.SortedList(Of Double, Double)
        Private pGeomInfoList As New Generic.List(Of OOCAcad.OOCGeomInfo)
        Private pGeomAnnoList As New Generic.List(Of OOCKernel.OOCGeom.OOCGeomAnnotation)

        Friend Sub New(ByVal IndexStr As String)
            If IndexStr.Trim().Length > 0 Then
                pIndexStr = IndexStr.Trim()
            Else
                pIndexStr = "unknown Index"
            End If
        End Sub

        ''' <summary>
        ''' The floor text has commas turned into dots before Val, so "2,5" gives 2.5; non-numeric
        ''' text gives 0. Items without the floor attribute are still kept in the list but add no
        ''' floor.
        ''' </summary>
        Friend Sub addItem(ByRef GeomInfoItem As OOCAcad.OOCGeomInfo, ByVal AttName_Elevation As String, ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc)
            pGeomInfoList.Add(GeomInfoItem)
            Dim tElevVal As Double
            If GeomInfoItem.OOCAttributes.Contains("TORTERIOKey_" & AttName_Elevation) Then
                tElevVal = Val(DirectCast(GeomInfoItem.OOCAttributes("TORTERIOKey_" & AttName_Elevation), OOCKernel.TORTERIOAttribute).Value.ToString().Replace(",", "."))
                If Not pElevations.ContainsKey(tElevVal) Then pElevations.Add(tElevVal, tElevVal)
            End If

            ' Annotations inside this item's polygon, taken from the kernel by theme ID and
            ' ExternalID, are collected so they are copied into the layout drawing together with
            ' the polygons.
            Dim tContainedAnnots As OOCKernel.TORTERIOArray = KernelConnDoc.Kernel_GetAnnotationsInPoly(GeomInfoItem.OOCThemeID, GeomInfoItem.ExternalID)
            If Not tContainedAnnots Is Nothing AndAlso tContainedAnnots.Count > 0 Then
                For Each tAnnogeom As OOCKernel.OOCGeom.OOCGeomAnnotation In tContainedAnnots
                    pGeomAnnoList.Add(tAnnogeom)
                Next
            End If
        End Sub

        Friend Shared Function getKey(ByVal IndexStr As String) As String
            ' Example: " 12a " gives "TORTERIOKey_12A"; a blank index gives "TORTERIOKey_UNKNOWN
            ' INDEX".
            Return "TORTERIOKey_" & IIf(IndexStr.Trim().Length > 0, IndexStr.Trim().ToUpper(), "unknown Index".ToUpper()).ToString()
        End Function

        ''' <summary>
        ''' Opens the template, copies the group's polygons and annotations into its model space,
        ''' rebuilds the kernel data and display there, and then places one sheet block with a
        ''' viewport per floor on the named layout. It saves the result as
        ''' DestDirName\DestFileNamePrafix plus pIndexStr plus ".dwg". Every step runs only while
        ''' tContinue is True, and the template document is closed in all cases. The result is True
        ''' only after a successful save.
        ''' </summary>
        Friend Function createDrawing(ByVal TemplateName As String,
                                      ByVal LayoutName As String,
                                      ByRef SourceTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                      ByVal DestDirName As String,
                                      ByVal DestFileNamePrafix As String,
                                      ByVal AttName_ELEV As String,
                                      ByVal BlockName_GeschossBlatt As String,
                                      ByVal LayerName_GeschossBlatt As String) As Boolean

            Dim tRet As Boolean = False

            Dim tAcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim tAcLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim tAcTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Try
                Dim tContinue As Boolean = True
                ' ** open Layout-Template
                If tContinue Then
                    tContinue = IO.File.Exists(TemplateName)
                    If Not tContinue Then
                        MessageAdd2("Vorlagendatei für Layouterstellung existiert nicht '" & TemplateName & "'.", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    End If
                End If
                If tContinue Then
                    tAcDoc = TORTERIOAcadConn.AcadVersionSpecific.openAcadDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager, TemplateName, False)
                    ' The opened template must be the active document, because the later kernel
                    ' and display calls work on the active document.
                    tContinue = tAcDoc.IsActive
                    tAcLock = tAcDoc.LockDocument
                End If
                If tContinue Then
                    ' objIDs der Mehrgeschoßwidmungen aus Master zu Layout kopieren
                    Dim tCloneObjIdColl As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = getObjIDs()
                    ' The first ID's Database is the source drawing; all items of a group come
                    ' from the same drawing, so one database serves the whole clone.
                    Dim tObjID As ObjectId = tCloneObjIdColl(0)
                    Dim tMasterDB As Autodesk.AutoCAD.DatabaseServices.Database = tObjID.Database
                    Dim tCopyDestDB As Autodesk.AutoCAD.DatabaseServices.Database = tAcDoc.Database
                    Dim tTrActL As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                    Try
                        Dim tModelSpaceObjID As ObjectId = getModelSpaceID(tCopyDestDB)
                        Dim IdMap_TempToExport As New Autodesk.AutoCAD.DatabaseServices.IdMapping
                        ' Clones the collected entities into the template's model space. With
                        ' DuplicateRecordCloning.Ignore, layers, blocks and styles that already
                        ' exist in the template keep the template's definitions.
                        tMasterDB.WblockCloneObjects(tCloneObjIdColl, tModelSpaceObjID, IdMap_TempToExport, Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                    Catch ex As Exception
                        MessageAdd2("Unknown Error during copy to Layout-DWG occured", ex, MsgTypes.E0_GUI, False, Nothing)
                        tContinue = False
                    Finally
                        If Not tTrActL Is Nothing Then tTrActL.Dispose() : tTrActL = Nothing
                    End Try

                End If

                ' Taken after the template became active, so it refers to the kernel connection of
                ' the template rather than of the source drawing.
                Dim tkernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive

                If tContinue Then
                    ' Both selectors are set to -1 before the display commands read them; the
                    ' regeneration step below does the same for its own pair.
                    OOCDocCommands.OOCDispRepDelete_ThemeID = -1
                    OOCDocCommands.OOCDispRepDelete_ObjectID = -1
                    ' Automatic annotation on geometry add is switched off for the reload and
                    ' restored from the saved value in Finally.
                    Dim tGeomAddAutoSetAnnoOld As Boolean = My.Settings.GeomAdd_AutoSetAnno
                    Try
                        My.Settings.GeomAdd_AutoSetAnno = False
                        AcSendMessage(vbCr & "Darstellung löschen", True, False, True)
                        OOCDocCommands.DrawingDispRep_Delete()

                        AcSendMessage("Geometrie zur Korrektur/Optimierung aufbereiten", True, False, True)
                        ' The kernel is cleared and loaded twice, first with the repair flag on
                        ' and then normally; the second pass leaves the kernel with the corrected
                        ' geometry.
                        OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
                        tkernelConnDoc.pGeomIsInRepair = True
                        tkernelConnDoc.Kernel_ClearAll(True)
                        tkernelConnDoc.OOCGeomToKernel("", True, False)

                        AcSendMessage("Geometrie neu laden", True, False, True)
                        tkernelConnDoc.pGeomIsInRepair = False
                        tkernelConnDoc.Kernel_ClearAll(False)
                        tkernelConnDoc.OOCGeomToKernel("", False, False)
                        AcSendMessage("Korrektur/Optimierung abgeschlossen", True, False, True)

                    Catch ex As Exception
                        MessageAdd2("Fehler bei Geometrieneuübergabe", ex, MsgTypes.E0_GUI, False, Nothing)
                        tContinue = False
                    Finally
                        tkernelConnDoc.pGeomIsInRepair = False
                        ' Sets event handling to True instead of the caller's saved value; the
                        ' caller restores its own saved state at its end.
                        OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = True
                        AcSendCommandPrompt()
                        My.Settings.GeomAdd_AutoSetAnno = tGeomAddAutoSetAnnoOld

                    End Try

                End If

                If tContinue Then
                    Try
                        ' The flag is True only while the display is created and is reset in
                        ' Finally even on failure.
                        OOCDrawFunc.getAnnoByPolygon_whenNotGisControlled = True
                        OOCDocCommands.OOCDispRepRegen_ThemeID = -1
                        OOCDocCommands.OOCDispRepRegen_ObjectID = -1
                        OOCDocCommands.DrawingDispRep_Create()

                    Catch ex As Exception
                        tContinue = False

                    Finally
                        OOCDrawFunc.getAnnoByPolygon_whenNotGisControlled = False
                    End Try
                End If

                If tContinue Then
                    ' Restores draw order only when every earlier step succeeded.
                    OOCDocCommands.DrawOrderRegen(False)
                End If

                Dim tLayout As Autodesk.AutoCAD.DatabaseServices.Layout = Nothing
                Dim tLayoutBlockTableRecord As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                If tContinue Then
                    If tAcTrAct Is Nothing Then
                        tAcTrAct = tAcDoc.TransactionManager.StartTransaction
                    End If

                    Dim tDB As Autodesk.AutoCAD.DatabaseServices.Database = tAcDoc.Database

                    ' getLayout matches the layout name without regard to case; a missing layout
                    ' stops the drawing with a message naming the file.
                    tLayout = getLayout(tDB, tAcTrAct, LayoutName)
                    If Not tLayout Is Nothing Then
                        tLayoutBlockTableRecord = tAcTrAct.GetObject(tLayout.BlockTableRecordId, OpenMode.ForWrite)
                    Else
                        MessageAdd2("Error finding Layout '" & LayoutName & "' in drawing: '" & tAcDoc.Database.Filename & "'.", Nothing, MsgTypes.E0_GUI, False, Nothing)
                        tContinue = False
                    End If
                End If

                Dim tBlDefRef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = Nothing
                If tContinue Then
                    Dim tDB As Autodesk.AutoCAD.DatabaseServices.Database = tAcDoc.Database
                    ' The sheet block must already be defined in the template; its definition is
                    ' later searched for the viewport to copy.
                    tBlDefRef = getBlockDef(tAcTrAct, tDB, BlockName_GeschossBlatt, OpenMode.ForRead)
                    If tBlDefRef Is Nothing Then
                        MessageAdd2("Error finding Block '" & BlockName_GeschossBlatt & "' in drawing: '" & tAcDoc.Database.Filename & "'.", Nothing, MsgTypes.E0_GUI, False, Nothing)
                        tContinue = False
                    End If
                End If

                If tContinue Then
                    Dim N_Elements As Integer = pElevations.Count
                    ' Start values for sheet placement. X moves by the offset before each insert,
                    ' so the first sheet sits at -148 + 185 = 37 and Y stays at 15. After the
                    ' first insert, the offset becomes that block's real width.
                    Dim tXBase As Double = -148
                    Dim tYBase As Double = 15
                    Dim tObjIDLayer_Std As ObjectId = Nothing
                    Dim tDB As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
                    tDB = tAcDoc.Database
                    tObjIDLayer_Std = createLayer(tAcTrAct, tDB, LayerName_GeschossBlatt, 7S, -1, 0.0, "", True, True, 0S)
                    Dim tOffsetXForboundingbox As Double = 185
                    Dim tOffsetXIsSet As Boolean = False

                    ' One pass per distinct floor, in ascending order.
                    For Each tElevation As Double In pElevations.Values
                        Dim tGeomInfoColl As Generic.List(Of OOCAcad.OOCGeomInfo) = findGeomInfoByGeschoss(AttName_ELEV, tElevation.ToString)
                        ' The center is taken from the extents of all items of the group, not only
                        ' of this floor, so every sheet's viewport is centered on the same point;
                        ' the floors differ only in their frozen and thawed layers.
                        Dim tExtentsOfGeomInfoColl As Extents3d = getGeomInfoExtentsByGroup()
                        Dim tBaseCtrPoint2d As Point2d = New Point2d((tExtentsOfGeomInfoColl.MinPoint.X + tExtentsOfGeomInfoColl.MaxPoint.X) / 2, (tExtentsOfGeomInfoColl.MinPoint.Y + tExtentsOfGeomInfoColl.MaxPoint.Y) / 2)

                        ' Floors that give no items get no sheet, and X does not advance for them.
                        If Not tGeomInfoColl Is Nothing AndAlso tGeomInfoColl.Count > 0 Then
                            tXBase = tXBase + tOffsetXForboundingbox
                            Dim tGeschossBlatt_ObjID As ObjectId =
                                    BlockRefInsert(tAcTrAct, tLayoutBlockTableRecord,
                                         BlockName_GeschossBlatt,
                                         New Point3d(tXBase, tYBase, 0),
                                         tObjIDLayer_Std,
                                         New Scale3d(1, 1, 1), 0, True, MsgTypes.E0_GUI)
                            Dim tGeschossBlatt As BlockReference

                            If tGeschossBlatt_ObjID.IsValid Then
                                tGeschossBlatt = tAcTrAct.GetObject(tGeschossBlatt_ObjID, OpenMode.ForRead)
                                ' Only the first inserted sheet sets the width. For example, a
                                ' block 210 wide placed at 37 puts the next sheet at 247.
                                If Not tOffsetXIsSet Then
                                    Dim tExt3d As Extents3d = tGeschossBlatt.GeometricExtents()
                                    tOffsetXForboundingbox = tExt3d.MaxPoint.X - tExt3d.MinPoint.X
                                    tOffsetXIsSet = True
                                End If
                                If Not tGeschossBlatt.AttributeCollection Is Nothing AndAlso tGeschossBlatt.AttributeCollection.Count > 0 Then
                                    For Each tObjAttRef As ObjectId In tGeschossBlatt.AttributeCollection
                                        If tObjAttRef.IsValid AndAlso Not tObjAttRef.IsErased Then
                                            Dim tAttRef As AttributeReference = tAcTrAct.GetObject(tObjAttRef, OpenMode.ForWrite)
                                            Dim tAttRefVal As String = tAttRef.TextString
                                            ' Placeholders <<NAME>> in the sheet attributes are
                                            ' filled from the first item of this floor. For
                                            ' example, "Floor <<GESCHOSSNR>>" becomes "Floor 2".
                                            ' The check upper-cases the text, but Replace is
                                            ' case-sensitive, so only placeholders written in
                                            ' upper case are actually filled.
                                            For Each tOOCAtt As OOCKernel.TORTERIOAttribute In tGeomInfoColl.Item(0).OOCAttributes
                                                If tAttRefVal.ToUpper().Contains("<<" & tOOCAtt.Name.ToUpper & ">>") Then
                                                    tAttRef.TextString = tAttRef.TextString.Replace("<<" & tOOCAtt.Name.ToUpper & ">>", tOOCAtt.Value.ToString())
                                                End If
                                            Next
                                            tAttRefVal = tAttRef.TextString
                                            ' Any placeholder still left is removed. "A<<X>>B"
                                            ' splits into "A" and "X>>B"; the part after ">>" is
                                            ' taken with Mid at IndexOf + 3 (1-based, just past
                                            ' ">>"), giving "AB".
                                            If tAttRefVal.Contains("<<") AndAlso tAttRefVal.Contains(">>") Then
                                                Dim tstrarr() As String = Split(tAttRefVal, "<<")
                                                Dim tstrFinal As String = ""
                                                For Each tstr As String In tstrarr
                                                    If tstr.Contains(">>") Then
                                                        tstrFinal &= Mid(tstr, tstr.IndexOf(">>") + 3)
                                                    Else
                                                        tstrFinal &= tstr
                                                    End If
                                                Next
                                                tAttRef.TextString = tstrFinal
                                            End If
                                        End If
                                    Next
                                End If

                                ' Ansicht(Viewport) auf die Objekte justieren
                                Dim tContinue_SetViewPort As Boolean = False
                                For Each tEntID As ObjectId In tBlDefRef
                                    If tEntID.IsValid AndAlso Not tEntID.IsErased Then
                                        If tEntID.ObjectClass.DxfName = "VIEWPORT" Then
                                            ' The viewport in the block definition is cloned and
                                            ' moved by the reference's BlockTransform, so the copy
                                            ' lands on the inserted sheet in paper space. Only the
                                            ' first viewport found is used.
                                            Dim tVPKvorlage As Viewport = tAcTrAct.GetObject(tEntID, OpenMode.ForRead).Clone
                                            tVPKvorlage.TransformBy(tGeschossBlatt.BlockTransform)
                                            tLayoutBlockTableRecord.AppendEntity(tVPKvorlage)
                                            tAcTrAct.AddNewlyCreatedDBObject(tVPKvorlage, True)
                                            tVPKvorlage.On = True

                                            tVPKvorlage.ViewCenter = tBaseCtrPoint2d

                                            Dim tLayerIDColl_AllHorLevels As ObjectIdCollection = getLayerIDsByName(tDB, tAcTrAct, "*$AH4__$*")
                                            Dim tLayerIDColl_ThisHorLevels As ObjectIdCollection = getLayerIDsByName(tDB, tAcTrAct, "*$AH4__$" & tElevation.ToString)
                                            ' All floor layers matching *$AH4__$* are frozen in
                                            ' this viewport first, and then the ones ending in
                                            ' this floor's number are thawed. For floor 2 the thaw
                                            ' pattern is *$AH4__$2, so the viewport shows only
                                            ' that floor.
                                            tVPKvorlage.FreezeLayersInViewport(tLayerIDColl_AllHorLevels.GetEnumerator)
                                            tVPKvorlage.ThawLayersInViewport(tLayerIDColl_ThisHorLevels.GetEnumerator)
                                            tContinue_SetViewPort = True
                                            Exit For

                                        End If
                                    End If
                                Next
                                If tContinue_SetViewPort Then
                                Else
                                End If

                            Else
                                MessageAdd2("Error inserting Block '" & BlockName_GeschossBlatt & "' in drawing: '" & tAcDoc.Database.Filename & "'.", Nothing, MsgTypes.E0_GUI, False, Nothing)
                                tContinue = False
                            End If

                        Else
                            ' *** Geschoß entfernt

                        End If

                    Next

                    ' A closing vertical line, 287 units high, is drawn one sheet width to the
                    ' right of the last sheet.
                    tXBase = tXBase + tOffsetXForboundingbox
                    Dim tLine As New Autodesk.AutoCAD.DatabaseServices.Line
                    tLine.StartPoint = New Point3d(tXBase, tYBase, 0)
                    tLine.EndPoint = New Point3d(tXBase, tYBase + 287, 0)
                    tLine.LayerId = tObjIDLayer_Std
                    tLayoutBlockTableRecord.AppendEntity(tLine)
                    tAcTrAct.AddNewlyCreatedDBObject(tLine, True)

                End If

                If tContinue Then
                    ' Commit happens only when every step succeeded. Otherwise Finally disposes
                    ' the transaction, which discards the layout changes before the template is
                    ' closed.
                    tAcTrAct.Commit()
                End If
                If tContinue Then
                    ' For example, the directory "D:\out", the prefix "P_" and the index "12a"
                    ' give "D:\out\P_12a.dwg". An existing file of that name is deleted and a
                    ' missing directory is created before saving.
                    Dim tDestFileName = My.Computer.FileSystem.CombinePath(DestDirName, DestFileNamePrafix & pIndexStr)
                    If Not tDestFileName.ToUpper.EndsWith(".DWG") Then tDestFileName &= ".dwg"
                    If IO.File.Exists(tDestFileName) Then
                        My.Computer.FileSystem.DeleteFile(tDestFileName)
                    End If
                    If Not My.Computer.FileSystem.DirectoryExists(DestDirName) Then
                        My.Computer.FileSystem.CreateDirectory(DestDirName)
                    End If
                    ' Transaction and lock are released before saving and closing; Finally then
                    ' finds them Nothing and skips them.
                    If Not tAcTrAct Is Nothing Then
                        tAcTrAct.Dispose : tAcTrAct = Nothing
                    End If
                    If Not tAcLock Is Nothing Then
                        tAcLock.Dispose : tAcLock = Nothing
                    End If
                    tAcDoc.Database.SaveAs(tDestFileName, DwgVersion.Current)
                    TORTERIOAcadConn.AcadVersionSpecific.closeAcadDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager, tAcDoc, True, False)

                    tRet = True

                End If

            Catch ex As Exception
                MessageAdd2("Unknown Error occured", ex, MsgTypes.E0_GUI, False, Nothing)
                tRet = False

            Finally
                If Not tAcTrAct Is Nothing Then
                    tAcTrAct.Dispose : tAcTrAct = Nothing
                End If
                If Not tAcLock Is Nothing Then
                    tAcLock.Dispose : tAcLock = Nothing
                End If
                ' Closes and disposes the template whenever its document object is not yet
                ' disposed, which covers every early exit where tContinue became False.
                If Not tAcDoc Is Nothing Then
                    If Not tAcDoc.IsDisposed Then
                        Try
                            TORTERIOAcadConn.AcadVersionSpecific.closeAcadDocument(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager, tAcDoc, True, False)
                        Catch ex As Exception
                            MessageAdd2("Unknown Error occured", ex, MsgTypes.E0_GUI, False, Nothing)
                        Finally
                            tAcDoc.Dispose() : tAcDoc = Nothing
                        End Try
                    End If
                End If
            End Try

            Return tRet
        End Function

        ''' <summary>
        ''' Gathers the ObjectIds to clone: each item's entity, and each annotation resolved from
        ''' its ExternalID handle in the database of the first item. Annotations therefore need at
        ''' least one item in the group, which every group has because it is created together with
        ''' its first item.
        ''' </summary>
        Private Function getObjIDs() As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
            Dim tObjIDColl As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

            Dim tAcadDB As Autodesk.AutoCAD.DatabaseServices.Database = Nothing
            For Each tGeomInfoObj As OOCAcad.OOCGeomInfo In pGeomInfoList
                tObjIDColl.Add(tGeomInfoObj.AcadEnt.ObjectId)
                If tAcadDB Is Nothing Then tAcadDB = tGeomInfoObj.AcadEnt.Database
            Next

            For Each tGeomAnno As OOCKernel.OOCGeom.OOCGeomAnnotation In pGeomAnnoList
                ' GetObjectId with createIfNotFound False looks up an existing object only; it
                ' does not create a placeholder for an unknown handle.
                tObjIDColl.Add(tAcadDB.GetObjectId(False, New Autodesk.AutoCAD.DatabaseServices.Handle(tGeomAnno.ExternalID), 0))
            Next

            Return tObjIDColl
        End Function

        ''' <summary>
        ''' Scans the block table for layout records and returns the first layout whose name matches
        ''' without regard to case, or Nothing.
        ''' </summary>
        Private Function getLayout(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal LayoutName As String) As Autodesk.AutoCAD.DatabaseServices.Layout
            Dim tRet As Autodesk.AutoCAD.DatabaseServices.Layout = Nothing
            Dim tBlockTab As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
            For Each tObjID As ObjectId In tBlockTab
                If tObjID.IsValid AndAlso Not tObjID.IsErased Then
                    Dim tBLDef As BlockTableRecord = TrAct.GetObject(tObjID, OpenMode.ForRead)
                    If tBLDef.IsLayout Then
                        Dim tLayout As Autodesk.AutoCAD.DatabaseServices.Layout = TrAct.GetObject(tBLDef.LayoutId, OpenMode.ForRead)
                        If tLayout.LayoutName.ToUpper = LayoutName.ToUpper Then
                            tRet = tLayout
                            Exit For
                        End If
                    End If
                End If
            Next
            Return tRet
        End Function

        ''' <summary>
        ''' Returns the items whose floor attribute text equals GeschossID without regard to case.
        ''' The match is on text, so the floor number passed in as elevation.ToString must read the
        ''' same as the stored value; for example, "3" matches "3".
        ''' </summary>
        Private Function findGeomInfoByGeschoss(ByVal AttName_GESCHOSSID As String, ByVal GeschossID As String) As Generic.List(Of OOCAcad.OOCGeomInfo)
            Dim tRet As New Generic.List(Of OOCAcad.OOCGeomInfo)

            For Each tGeomInfo As OOCAcad.OOCGeomInfo In pGeomInfoList
                If tGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & AttName_GESCHOSSID) Then
                    Dim tVal As String = DirectCast(tGeomInfo.OOCAttributes("TORTERIOKey_" & AttName_GESCHOSSID), OOCKernel.TORTERIOAttribute).Value.ToString()
                    If tVal.ToUpper = GeschossID.ToUpper Then
                        tRet.Add(tGeomInfo)
                    End If
                End If
            Next

            Return tRet
        End Function

        Private Function getGeomInfoExtentsByGeschoss(ByVal AttName_GESCHOSSID As String, ByVal GeschossID As String) As Autodesk.AutoCAD.DatabaseServices.Extents3d
            Dim tRet As New Autodesk.AutoCAD.DatabaseServices.Extents3d
            Dim tFilled As Boolean
            For Each tGeomInfo As OOCAcad.OOCGeomInfo In pGeomInfoList
                If tGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & AttName_GESCHOSSID) Then
                    Dim tVal As String = DirectCast(tGeomInfo.OOCAttributes("TORTERIOKey_" & AttName_GESCHOSSID), OOCKernel.TORTERIOAttribute).Value.ToString()
                    If tVal.ToUpper = GeschossID.ToUpper Then
                        For Each tkernelpoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR In tGeomInfo.KernelPointColl
                            Dim tNewpoint3d As New Point3d(tkernelpoint.X, tkernelpoint.Y, tkernelpoint.Z)
                            If tFilled Then
                                tRet.AddPoint(tNewpoint3d)
                            Else
                                tRet = New Extents3d(tNewpoint3d, tNewpoint3d)
                            End If
                        Next
                    End If
                End If
            Next
            Return tRet
        End Function

        ''' <summary>
        ''' Bounding box of all kernel points of every item in the group. The first point sets the
        ''' box and each later point widens it; for example, (0,0) and (10,4) give min (0,0), max
        ''' (10,4) and the center (5,2) used above. With no points the default Extents3d is
        ''' returned.
        ''' </summary>
        Private Function getGeomInfoExtentsByGroup() As Autodesk.AutoCAD.DatabaseServices.Extents3d
            Dim tRet As New Autodesk.AutoCAD.DatabaseServices.Extents3d
            Dim tFilled As Boolean
            For Each tGeomInfo As OOCAcad.OOCGeomInfo In pGeomInfoList
                For Each tkernelpoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR In tGeomInfo.KernelPointColl
                    Dim tNewpoint3d As New Point3d(tkernelpoint.X, tkernelpoint.Y, tkernelpoint.Z)
                    If tFilled Then
                        tRet.AddPoint(tNewpoint3d)
                    Else
                        tRet = New Extents3d(tNewpoint3d, tNewpoint3d)
                        tFilled = True
                    End If
                Next
            Next
            Return tRet
        End Function

        ''' <summary>
        ''' Returns the IDs of the layers whose upper-cased name matches the upper-cased VB Like
        ''' pattern; "*" matches any run of characters, and "$" and "_" match themselves.
        ''' </summary>
        Private Function getLayerIDsByName(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal FilterStr As String) As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
            Dim tRet As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

            Dim tLayTab As LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)
            For Each tObjID As ObjectId In tLayTab
                If tObjID.IsValid AndAlso Not tObjID.IsErased Then
                    Dim tLayTabRec As LayerTableRecord = TrAct.GetObject(tObjID, OpenMode.ForRead)
                    If tLayTabRec.Name.ToUpper Like FilterStr.ToUpper Then
                        tRet.Add(tLayTabRec.ObjectId)
                    End If
                End If
            Next

            Return tRet
        End Function

    End Class

    ''' <summary>
    ''' Sets the Elevation of every multi-floor polyline on the zoning layer to its floor number, so
    ''' floors sit at different Z heights. Zero floor values are left as they are.
    ''' </summary>
    Private Sub CMD_MehrgeschossigObjectsToZ_Click(sender As Object, e As EventArgs) Handles CMD_MehrgeschossigObjectsToZ.Click
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim AcLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcTrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tpAcadEventsActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            AcLock = AcDoc.LockDocument
            AcTrAct = AcDoc.TransactionManager.StartTransaction()

            ' ** Mehrgeschossige Widmungen finden
            Dim tObjIDColl As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcDoc.Editor, "*POLY*", pLayName_GIS, True, False, "")
            If Not tObjIDColl Is Nothing AndAlso tObjIDColl.GetObjectIds().Length > 0 Then
                For Each tObjID As ObjectId In tObjIDColl.GetObjectIds
                    Dim tOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tKernelDoc, tObjID, AcTrAct)
                    If Not tOOCGeomInfo Is Nothing AndAlso Not tOOCGeomInfo.OOCAttributes Is Nothing AndAlso tOOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & pAttName_GESCHOSSID) Then
                        ' DirectCast requires the attribute value to be a boxed Integer; any other
                        ' type throws, and because the commit is then skipped, no elevation is
                        ' changed at all.
                        Dim tElevVal As Integer = DirectCast(tOOCGeomInfo.OOCAttributes("TORTERIOKey_" & pAttName_GESCHOSSID), OOCKernel.TORTERIOAttribute).Value
                        If tElevVal <> 0 Then
                            Dim tPoly As Polyline = AcTrAct.GetObject(tObjID, OpenMode.ForWrite)
                            ' For example, floor 3 gives the polyline an Elevation of 3 drawing
                            ' units.
                            tPoly.Elevation = tElevVal
                        End If
                    End If
                Next
                ' Commit only happens in the branch where objects were selected; when nothing was
                ' found, Finally simply disposes the untouched transaction.
                AcTrAct.Commit()
            Else
                MessageAdd2("keine Mehrgeschoßwidmungen gefunden", Nothing, MsgTypes.E0_GUI, False, Nothing)
            End If

        Catch tExP As System.Exception
            MessageAdd2("Unknown Error occured", tExP, MsgTypes.E0_GUI, False, Nothing)

        Finally
            If Not AcTrAct Is Nothing Then
                AcTrAct.Dispose
                AcTrAct = Nothing
            End If
            If Not AcLock Is Nothing Then
                AcLock.Dispose
                AcLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tpAcadEventsActive
            AcSendCommandPrompt()
            AcSendCommand("_regenall" & vbCr)

        End Try
        If ErrLastCount < MessagesLastID(MsgTypes.E0_GUI) Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Places one "OOCLegendList" block per selected GIS object, at the center of its extents plus
    ''' user offsets, and fills it with the object's configured name, description and ID. Offsets
    ''' and scale are asked each time, prefilled with the last accepted values.
    ''' </summary>
    Private Sub CMD_CreateLegendTextBesideAnnotation_Click(sender As Object, e As EventArgs) Handles CMD_CreateLegendTextBesideAnnotation.Click
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim AcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcDocTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tAcActiveLayerActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            AcDocLock = AcDoc.LockDocument

            AcDocTrans = AcDoc.TransactionManager.StartTransaction()

            Dim tModSpaceID As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord =
                                        getModelSpace(AcDocTrans, AcDoc.Database, OpenMode.ForWrite)

            Dim tContinue As Boolean = True

            Dim tObjColl As New Generic.List(Of OOCAcad.OOCGeomInfo)

            ' ** Objekte finden
            If tContinue Then
                Dim tFilterStr As String = "*___LP*"
                ' Block references and polylines on layers matching *___LP* are offered; only
                ' those that give geometry info with attributes and count as GIS geometry are
                ' kept.
                Dim tObjIDColl As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcDoc.Editor, "INSERT,*POLY*", tFilterStr, True, True, "Zu beschriftende Objekte auswählen: ")
                If Not tObjIDColl Is Nothing AndAlso tObjIDColl.GetObjectIds().Length > 0 Then
                    For Each tObjID As ObjectId In tObjIDColl.GetObjectIds
                        Dim tOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tKernelDoc, tObjID, AcDocTrans)
                        If Not tOOCGeomInfo Is Nothing AndAlso Not tOOCGeomInfo.OOCAttributes Is Nothing AndAlso tOOCGeomInfo.IsGisGeom Then
                            tObjColl.Add(tOOCGeomInfo)
                        End If
                    Next
                    tContinue = tObjColl.Count > 0
                Else
                    MessageAdd2("Keine OoC-GIS-Objekte gewählt, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    tContinue = False
                End If
            End If

            Dim tLegendInfoBlockName As String = ""
            If tContinue Then
                ' Resolves the block's full name, searching the configured block paths; an empty
                ' or Nothing result stops the run before anything is inserted.
                tLegendInfoBlockName = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(AcDocTrans, tKernelDoc.AcadDocDB, "OOCLegendList", OOCDeclarations.OOCConfig_BlockPaths(), tKernelDoc.BlInsert_SearchAllDirectories)
                If String.IsNullOrEmpty(tLegendInfoBlockName) Then
                    MessageAdd2("Block 'OOCLegendList' für Beschriftung nicht gefunden, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    tContinue = False
                End If
            End If

            Dim tpOOCLegendBlock_OffsetX As Double = My.Settings.OOCLegendBlock_OffsetX
            Dim tpOOCLegendBlock_OffsetY As Double = My.Settings.OOCLegendBlock_OffsetY
            Dim tpOOCLegendBlock_Scale As Double = My.Settings.OOCLegendBlock_Scale
            If tContinue Then
                ' Each value is saved to the settings only when the prompt returns a value, so
                ' cancelling a prompt keeps both the old setting and the old value.
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(AcDoc.Editor, "Offset nach rechts/X: ", tpOOCLegendBlock_OffsetX, True, True, tpOOCLegendBlock_OffsetX) Then
                    My.Settings.OOCLegendBlock_OffsetX = tpOOCLegendBlock_OffsetX
                    My.Settings.Save()
                End If
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(AcDoc.Editor, "Offset nach oben/Y: ", tpOOCLegendBlock_OffsetY, True, True, tpOOCLegendBlock_OffsetY) Then
                    My.Settings.OOCLegendBlock_OffsetY = tpOOCLegendBlock_OffsetY
                    My.Settings.Save()
                End If
                If TORTERIOAcadConn.TORTERIOAcTools.getDouble(AcDoc.Editor, "Scale: ", tpOOCLegendBlock_Scale, True, True, tpOOCLegendBlock_Scale) Then
                    My.Settings.OOCLegendBlock_Scale = tpOOCLegendBlock_Scale
                    My.Settings.Save()
                End If
            End If

            If tContinue Then

                ' The legend blocks go on the layer that is current when the run starts.
                Dim tAcObjID_CLayer As ObjectId = AcDoc.Database.Clayer

                Dim tBlockScale As New Autodesk.AutoCAD.Geometry.Scale3d(tpOOCLegendBlock_Scale)

                For Each tGeomInfo As OOCAcad.OOCGeomInfo In tObjColl
                    ' Each object has its own Try, so a failure on one object skips only that
                    ' legend and the loop goes on with the next.
                    Try
                        Dim tExt As Autodesk.AutoCAD.DatabaseServices.Extents3d = tGeomInfo.AcadEnt.GeometricExtents
                        ' For example, extents from (0,0) to (10,20) with offsets 5 and 2 give the
                        ' insertion point (10,12,0).
                        Dim tCtrPos As New Autodesk.AutoCAD.Geometry.Point3d((tExt.MinPoint.X + tExt.MaxPoint.X) / 2 + tpOOCLegendBlock_OffsetX,
                                                      (tExt.MinPoint.Y + tExt.MaxPoint.Y) / 2 + tpOOCLegendBlock_OffsetY,
                                                      0)
                        Dim tBlockRefObjID As ObjectId = BlockRefInsert(AcDocTrans, tModSpaceID, tLegendInfoBlockName, tCtrPos, tAcObjID_CLayer, tBlockScale, 0, True, MsgTypes.E0_GUI)
                        Dim tLegendBlockRef As BlockReference = AcDocTrans.GetObject(tBlockRefObjID, OpenMode.ForRead)

                        Dim tAttributesColl As AttributeCollection
                        tAttributesColl = tLegendBlockRef.AttributeCollection
                        BlockRefSetAttValue(AcDocTrans, tAttributesColl, "OOC_OBJNAME", tGeomInfo.OOCObject.Name, True, False)
                        tAttributesColl = tLegendBlockRef.AttributeCollection
                        BlockRefSetAttValue(AcDocTrans, tAttributesColl, "OOC_OBJNAME", tGeomInfo.OOCObject.Name, True, False)
                        tAttributesColl = tLegendBlockRef.AttributeCollection
                        BlockRefSetAttValue(AcDocTrans, tAttributesColl, "OOC_OBJDESC", tGeomInfo.OOCObject.Description, True, False)
                        tAttributesColl = tLegendBlockRef.AttributeCollection
                        BlockRefSetAttValue(AcDocTrans, tAttributesColl, "OOC_OBJID", tGeomInfo.OOCObject.ID.ToString(), True, False)

                    Catch ex As Exception

                    End Try
                Next


            End If

            If tContinue Then
                ' All legend blocks are committed together, and only when tContinue is still True.
                AcDocTrans.Commit()
            End If


        Catch tExP As System.Exception
            MessageAdd2("Unknown Error occured", tExP, MsgTypes.E0_GUI, False, Nothing)

        Finally
            If Not AcDocTrans Is Nothing Then
                AcDocTrans.Dispose()
                AcDocTrans = Nothing
            End If
            If Not AcDocLock Is Nothing Then
                AcDocLock.Dispose()
                AcDocLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tAcActiveLayerActive
            AcSendCommandPrompt()
            AcSendCommand("_regenall" & vbCr)

        End Try

        If MessagesLastID(MsgTypes.E0_GUI) > ErrLastCount Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Writes a semicolon-separated CSV that lists each distinct combination of theme description,
    ''' object name, Z_INDEX, Z_TEXT, Z_TEXT_LEGENDE, zero-padded object ID and object group,
    ''' optionally with the handle, and how often it occurs. Both options and the file name are
    ''' asked each time and saved for the next run.
    ''' </summary>
    Private Sub CMD_CreateIndexList_Click(sender As Object, e As EventArgs) Handles CMD_CreateIndexList.Click
        Dim ErrLastCount As Long = MessagesLastID(MsgTypes.E0_GUI)
        Dim AcDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim AcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim AcDocTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim tKernelDoc As OOCKernelConnDoc = OOCKernelConnApp.KernelConnDocActive_shared
        Dim tAcActiveLayerActive As Boolean = OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive

        Try
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False

            AcDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            AcDocLock = AcDoc.LockDocument

            ' Nothing is written to the drawing here; the transaction serves only the
            ' geometry-info lookups and is disposed without commit.
            AcDocTrans = AcDoc.TransactionManager.StartTransaction()

            Dim tModSpaceID As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord =
                                        getModelSpace(AcDocTrans, AcDoc.Database, OpenMode.ForWrite)

            Dim tContinue As Boolean = True

            Dim tObjColl As New Generic.List(Of OOCAcad.OOCGeomInfo)

            ' ** Objekte finden
            If tContinue Then
                Dim tFilterStr As String = "*___LP*"
                Dim tObjIDColl As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcDoc.Editor, "INSERT,*POLY*", tFilterStr, True, True, "Auszuwertende Objekte auswählen: ")
                If Not tObjIDColl Is Nothing AndAlso tObjIDColl.GetObjectIds().Length > 0 Then
                    For Each tObjID As ObjectId In tObjIDColl.GetObjectIds
                        Dim tOOCGeomInfo As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(tKernelDoc, tObjID, AcDocTrans)
                        If Not tOOCGeomInfo Is Nothing AndAlso Not tOOCGeomInfo.OOCAttributes Is Nothing AndAlso tOOCGeomInfo.IsGisGeom Then
                            If Not tOOCGeomInfo.OOCAttributes Is Nothing Then
                                tObjColl.Add(tOOCGeomInfo)
                            End If
                        End If
                    Next
                    tContinue = tObjColl.Count > 0
                Else
                    MessageAdd2("Keine OoC-GIS-Objekte gewählt, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    tContinue = False
                End If
            End If


            Dim tpOOCZTEXTLEGENDList_IndexOnly As Boolean = My.Settings.OOCZTEXTLEGENDList_IndexOnly
            If tContinue Then
                ' ** Vorgabe: nur Objekte mit Z_INDEX
                Dim tOptKey As New Autodesk.AutoCAD.EditorInput.PromptKeywordOptions("Nur Objekte mit Z_INDEX? ")
                tOptKey.Message = "Nur Objekte mit Z_INDEX? "
                tOptKey.Keywords.Add("Ja")
                tOptKey.Keywords.Add("Nein")
                tOptKey.AllowNone = False
                Dim tpResult As Autodesk.AutoCAD.EditorInput.PromptResult = AcDoc.Editor.GetKeywords(tOptKey)
                If tpResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                    ' The answer counts as "yes" unless it starts with N, so "Ja" gives True and
                    ' "Nein" gives False.
                    tpOOCZTEXTLEGENDList_IndexOnly = Not tpResult.StringResult.ToUpper().StartsWith("N")
                    My.Settings.OOCZTEXTLEGENDList_IndexOnly = tpOOCZTEXTLEGENDList_IndexOnly
                    My.Settings.Save()
                Else
                    MessageAdd2("Keine Angabe für '... nur mit Z_INDEX' angegeben, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    tContinue = False
                End If
            End If

            Dim tpOOCZTEXTLEGENDList_IncludeHandle As Boolean = My.Settings.OOCZTEXTLEGENDList_IncludeHandle
            If tContinue Then
                ' ** Vorgabe: Handle mit exportieren
                Dim tOptKey As New Autodesk.AutoCAD.EditorInput.PromptKeywordOptions("Nur Objekte mit Z_INDEX? ")
                tOptKey.Message = "Handle mit exportieren? "
                tOptKey.Keywords.Add("Ja")
                tOptKey.Keywords.Add("Nein")
                tOptKey.AllowNone = False
                Dim tpResult As Autodesk.AutoCAD.EditorInput.PromptResult = AcDoc.Editor.GetKeywords(tOptKey)
                If tpResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                    tpOOCZTEXTLEGENDList_IncludeHandle = Not tpResult.StringResult.ToUpper().StartsWith("N")
                    My.Settings.OOCZTEXTLEGENDList_IncludeHandle = tpOOCZTEXTLEGENDList_IncludeHandle
                    My.Settings.Save()
                Else
                    MessageAdd2("Keine Angabe für '...Handle exportieren' angegeben, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    tContinue = False
                End If
            End If

            ' ** Ausgabedatei
            Dim tpOOCZTEXTLEGENDList_FileName As String = My.Settings.OOCZTEXTLEGENDList_FileName
            If tContinue Then
                Dim tFileDia As New System.Windows.Forms.SaveFileDialog
                tFileDia.CheckFileExists() = False
                tFileDia.CheckPathExists() = True
                tFileDia.Filter = "CSV-Datei|*.csv"
                tFileDia.DefaultExt = "csv"
                tFileDia.AddExtension() = True
                tFileDia.InitialDirectory = "C:\"
                tFileDia.OverwritePrompt() = True
                If Not String.IsNullOrEmpty(tpOOCZTEXTLEGENDList_FileName) Then
                    tFileDia.InitialDirectory = My.Computer.FileSystem.GetParentPath(tpOOCZTEXTLEGENDList_FileName)
                    tFileDia.FileName = tpOOCZTEXTLEGENDList_FileName
                End If
                tFileDia.Title = "Pfad/Name für Ausgabedatei (CSV) wählen: "
                If tFileDia.ShowDialog = DialogResult.OK Then
                    tpOOCZTEXTLEGENDList_FileName = tFileDia.FileName
                    ' An existing file is deleted first. If it still exists afterwards, for
                    ' example because it is locked, the run stops instead of writing.
                    If FileIO.FileSystem.FileExists(tpOOCZTEXTLEGENDList_FileName) Then My.Computer.FileSystem.DeleteFile(tpOOCZTEXTLEGENDList_FileName)
                    If FileIO.FileSystem.FileExists(tpOOCZTEXTLEGENDList_FileName) Then
                        MessageAdd2("Datei existiert und kann nicht überschrieben werden, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                        tContinue = False
                    Else
                        My.Settings.OOCZTEXTLEGENDList_FileName = tpOOCZTEXTLEGENDList_FileName
                        My.Settings.Save()
                    End If
                Else
                    MessageAdd2("Keine Ausgabedatei angegeben, Abbruch!", Nothing, MsgTypes.E0_GUI, False, Nothing)
                    tContinue = False
                End If
            End If

            If tContinue Then
                Dim SLStrs As New Generic.SortedList(Of String, Integer)
                For Each tOOCGeomInfo As OOCAcad.OOCGeomInfo In tObjColl
                    Dim tZINDEX As String = ""
                    If tOOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_Z_INDEX") Then tZINDEX = DirectCast(tOOCGeomInfo.OOCAttributes("TORTERIOKey_Z_INDEX"), OOCKernel.TORTERIOAttribute).Value.ToString()
                    ' With the index-only option set, objects without a Z_INDEX value are left out
                    ' of the list.
                    If tpOOCZTEXTLEGENDList_IndexOnly AndAlso String.IsNullOrEmpty(tZINDEX) Then Continue For
                    Dim tZTEXT As String = ""
                    If tOOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_Z_TEXT") Then tZTEXT = DirectCast(tOOCGeomInfo.OOCAttributes("TORTERIOKey_Z_TEXT"), OOCKernel.TORTERIOAttribute).Value.ToString()
                    Dim tZTEXT_LEGENDE As String = ""
                    If tOOCGeomInfo.OOCAttributes.Contains("TORTERIOKey_Z_TEXT_LEGENDE") Then tZTEXT_LEGENDE = DirectCast(tOOCGeomInfo.OOCAttributes("TORTERIOKey_Z_TEXT_LEGENDE"), OOCKernel.TORTERIOAttribute).Value.ToString()
                    Dim tOOCThemeName As String = tOOCGeomInfo.OOCObject.OOCTheme.Description
                    ' The group column is the text of the parent node of the object's node in the
                    ' configuration tree.
                    Dim tOOCObjGroup As String = tOOCGeomInfo.OOCObject.Node.Parent.Text
                    Dim tResStr As String

                    ' The ID is padded to 12 digits, so 123 becomes "000000000123". Because the
                    ' whole line is the key, objects with identical values fall together.
                    tResStr = tOOCThemeName & _
                            ";" & tOOCGeomInfo.OOCObject.Name & _
                            ";" & tZINDEX & _
                            ";" & tZTEXT & _
                            ";" & tZTEXT_LEGENDE & _
                            ";" & Format(tOOCGeomInfo.OOCObjectID, "000000000000") & _
                            ";" & tOOCObjGroup
                    ' Including the handle makes every object's line unique, so each count becomes
                    ' 1.
                    If tpOOCZTEXTLEGENDList_IncludeHandle Then tResStr &= ";" & tOOCGeomInfo.GisGeomHandle
                    ' The SortedList counts repeats and keeps the lines sorted by their text; that
                    ' count is written in the ANZAHL column.
                    If Not SLStrs.ContainsKey(tResStr) Then
                        SLStrs.Add(tResStr, 1)
                    Else
                        SLStrs(tResStr) += 1
                    End If
                Next

                ' The header has the same columns as the data lines, with HANDLE only when handles
                ' are included and ANZAHL always last.
                Dim tstr As String = "OOCObjectTheme;OOCObjectName;Z_INDEX;Z_TEXT;Z_TEXT_LEGENDE;OOCObjectID;OOCObjectGroup"
                If tpOOCZTEXTLEGENDList_IncludeHandle Then
                    tstr &= ";HANDLE;ANZAHL"
                Else
                    tstr &= ";ANZAHL"
                End If
                tstr &= vbNewLine
                For Each tStrKV As KeyValuePair(Of String, Integer) In SLStrs
                    tstr &= tStrKV.Key & ";" & tStrKV.Value.ToString() & vbNewLine
                Next
                ' The file is written in one go as UTF-8 and replaces any previous content.
                My.Computer.FileSystem.WriteAllText(tpOOCZTEXTLEGENDList_FileName, tstr, False, System.Text.Encoding.UTF8)

            End If

        Catch tExP As System.Exception
            MessageAdd2("Unknown Error occured", tExP, MsgTypes.E0_GUI, False, Nothing)

        Finally
            If Not AcDocTrans Is Nothing Then
                AcDocTrans.Dispose()
                AcDocTrans = Nothing
            End If
            If Not AcDocLock Is Nothing Then
                AcDocLock.Dispose()
                AcDocLock = Nothing
            End If
            OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = tAcActiveLayerActive
            AcSendCommandPrompt()
        End Try

        If MessagesLastID(MsgTypes.E0_GUI) > ErrLastCount Then
            MessagesShow(ErrLastCount, MsgTypes.E0_GUI, Nothing, False, False)
        End If
    End Sub
End Class

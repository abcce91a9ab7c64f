' Imports shapefile geometry as OOC objects and exports OOC objects back to shapefiles, as part of
' the document command class. The import command locks the document and switches off the kernel
' connection's AutoCAD event handling. It then hands either the imported entity ids or the
' imported data set to ExChangeMain.evalGeomToOOCObject and passes the evaluated result to
' transferEntsToKernel. getImportDrawFunc chooses a draw function for one geometry row by display
' representation, shapefile name and a formula. getPointsFromEntity turns a drawing entity into a
' point array with bulge or rotation values. The export command collects options, prepares tables
' and entities, and writes one shapefile per collected name.
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Interop.Common
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Partial Public Class OOCDocCommands

#Region "Import FDO"
    ''' <summary>
    ''' Returns the first draw function, across every configured object, whose display
    ''' representation is named ImportDispRepName, whose shapefile name pattern accepts ShpName and
    ''' whose ShpIn_ObjectIdEval formula evaluates to True for GeomDataRow. It returns Nothing when
    ''' nothing matches, and draw functions with an empty formula are skipped.
    ''' </summary>
    Friend Shared Function getImportDrawFunc(ByRef GeomDataRow As DataRow,
                                              ByVal ShpName As String,
                                              ByVal ImportDispRepName As String,
                                              ByVal KernelConnDoc As OOCKernelConnDoc,
                                              ByVal ShpImportEvalMode As Integer) As OOCConfigData.OOCObjectDrawFunc

        Dim DrawFunc As OOCConfigData.OOCObjectDrawFunc = Nothing

        With KernelConnDoc.pOOCConfigData
            For Each OOCObject As OOCConfigData.OOCObject In .OOCObjectColl
                If Not OOCObject.OOCDrawFuncColl Is Nothing AndAlso OOCObject.OOCDrawFuncColl.Count > 0 Then
                    For Each oocDrawFunc As OOCConfigData.OOCObjectDrawFunc In OOCObject.OOCDrawFuncColl
                        If oocDrawFunc.OOCDispRep.Name = ImportDispRepName Then

                            Try
                                With oocDrawFunc.OOCDrawFuncPropsA
                                    If Not .ShpIn_ObjectIdEval Is Nothing AndAlso .ShpIn_ObjectIdEval.Length > 0 Then
                                        '#1347
                                        If isShapeFileNameOK(ShpName, .ShpExchange_ShapeFileName) Then
                                            ' Placeholders in the formula are filled with values
                                            ' from the row's fields before evaluation, and the
                                            ' evaluation runs in the mode read from the settings.
                                            Dim formula = ExChangeMain.FormulaReplaceVariables(GeomDataRow, .ShpIn_ObjectIdEval)
                                            Dim result As Object = ExChangeMain.FormulaEval(formula, ShpImportEvalMode)

                                            'if result is True -> import with this DispRep

                                            Dim boolResult As Boolean = False
                                            If Not result Is Nothing Then
                                                ' The evaluator reports syntax errors in its
                                                ' returned text rather than by throwing. The error
                                                ' is logged and the search goes on with the next
                                                ' draw function.
                                                If result.ToString.ToUpper.Contains("SYNTAXERROR") Then

                                                    TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der DispRep für Shp-Import. Fehler: " & result.ToString,
                                                                             Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                    DrawFunc = Nothing
                                                Else

                                                    ' TryParse leaves boolResult False for any text
                                                    ' other than True or False in any letter case. A
                                                    ' result such as "1" therefore does not select the
                                                    ' draw function.
                                                    Boolean.TryParse(result.ToString, boolResult)
                                                    If boolResult = True Then
                                                        DrawFunc = oocDrawFunc
                                                        ' This only leaves the inner loop over draw
                                                        ' functions; the check after it stops the outer loop
                                                        ' over objects.
                                                        Exit For
                                                    End If

                                                End If
                                            Else
                                                ' A Nothing result is logged like an evaluation
                                                ' error, and Convert.ToString gives an empty text
                                                ' for it.
                                                TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der DispRep für Shp-Import. Fehler: " & Convert.ToString(result),
                                                                 Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                DrawFunc = Nothing
                                            End If

                                        End If
                                    End If

                                End With
                            Catch ex As Exception
                                ' An exception for one draw function is logged, and the remaining
                                ' draw functions are still tried.
                                TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der DispRep für Shp-Import.",
                                                                     ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                DrawFunc = Nothing
                            End Try

                        End If
                    Next
                End If
                ' Stops scanning further objects once a draw function was chosen, so the first
                ' match in collection order wins.
                If Not DrawFunc Is Nothing Then Exit For
            Next

        End With


        Return DrawFunc

    End Function

    ''' <summary>
    ''' Compares names without regard to case after appending ".SHP" to both when missing. An empty
    ''' entity name always gives False, and an empty configured name accepts any non-empty entity
    ''' name.
    ''' </summary>
    Private Shared Function isShapeFileNameOK(ByVal EntShapeName As String, ByVal ConfigShapeName As String) As Boolean

        Dim ret As Boolean = False
        If Not EntShapeName Is Nothing AndAlso EntShapeName.Length > 0 Then

            Dim EntShapeNameLIKE As String = EntShapeName.ToUpper
            ' Example: "roads" and "Roads.shp" both become "ROADS.SHP".
            If Not EntShapeNameLIKE.EndsWith(".SHP") Then EntShapeNameLIKE &= ".SHP"

            If ConfigShapeName Is Nothing OrElse ConfigShapeName.Length = 0 Then
                ret = True
            Else
                Dim ConfigShapeNameLIKE As String = ConfigShapeName.ToUpper
                If Not ConfigShapeNameLIKE.EndsWith(".SHP") Then ConfigShapeNameLIKE &= ".SHP"
                ' Only a configured name containing ? or * is matched with Like. For example,
                ' "road*" becomes "ROAD*.SHP" and matches "ROADS.SHP". Any other configured name
                ' must be exactly equal.
                If ConfigShapeNameLIKE.IndexOfAny(New Char() {"?"c, "*"c}) >= 0 Then
                    ret = EntShapeNameLIKE Like ConfigShapeNameLIKE
                Else
                    ret = EntShapeNameLIKE = ConfigShapeNameLIKE
                End If
            End If

        End If

        Return ret

    End Function

    ''' <summary>
    ''' returns point array of polygontypes, line, arc and circle
    ''' </summary>
    Friend Shared Function getPointsFromEntity(ByRef Ent As Entity, ByVal Tolerance As Double, Optional ByVal PointRot As Double = 0) As OOCKernel.TORTERIOArray
        'the pointArray is only used for tracking entities (sym2d and Sym3d): the rotation of the sym2d from previous export is evaluated and used for rotation of the follower symbol in the arrowline
        'so the symbol entity rotation IS ADDED to the actual rotation of the symbol

        On Error Resume Next
        ' Under On Error Resume Next a failing statement is skipped, so the caller gets whatever
        ' points were collected so far and this method does not throw.
        Dim retPointArray As New TORTERIOArray
        Dim WorkPt As Point3d
        If Not Ent Is Nothing Then
            'handle closed polyline
            If TypeOf Ent Is Polyline Then

                Dim pl As Polyline = CType(Ent, Polyline)
                Dim sbulg As Double = 1
                ' The bulge sign is inverted for polylines whose normal points down, so that
                ' stored bulges refer to the positive Z direction.
                If pl.Normal.Z < 0 Then sbulg = -1

                'kommt mit closed polyline verticesCount kleiner
                For i = 0 To pl.NumberOfVertices - 1
                    ' Each vertex is stored with rotation 0 and its bulge, which describes the
                    ' segment from this vertex to the next.
                    WorkPt = pl.GetPoint3dAt(i)
                    retPointArray.Add(New OOCGeomBaseXYZR(WorkPt.X, WorkPt.Y, WorkPt.Z, 0, sbulg * pl.GetBulgeAt(i)))
                    WorkPt = Nothing
                Next

                ' A closed polyline gets its first vertex appended again, without bulge, unless
                ' the last vertex already lies within Tolerance of it, so that the array describes
                ' the ring explicitly.
                If pl.Closed AndAlso pl.GetPoint3dAt(pl.NumberOfVertices - 1).DistanceTo(pl.GetPoint3dAt(0)) > Tolerance Then
                    WorkPt = pl.GetPoint3dAt(0)
                    retPointArray.Add(New OOCGeomBaseXYZR(WorkPt.X, WorkPt.Y, WorkPt.Z, 0))
                End If


            ElseIf TypeOf Ent Is Polyline2d Then
                ' Polyline2d is read through its COM object, whose Coordinates array holds x, y
                ' and z for each vertex in sequence.
                Dim pl As IAcadPolyline = CType(Ent.AcadObject, IAcadPolyline)

                Dim ar() As Double = pl.Coordinates
                Dim VertTestPoint As New Point3d(ar(0), ar(1), ar(2))
                ' The last three entries hold the last vertex. For three vertices the upper bound
                ' is 8, so indices 6, 7 and 8 are used.
                Dim VertLastPoint As New Point3d(ar(ar.GetUpperBound(0) - 2), ar(ar.GetUpperBound(0) - 1), ar(ar.GetUpperBound(0) - 0))
                Dim ObjectBulge As Double

                ' i steps through the flat array in threes, and i / 3 is the vertex index, so i =
                ' 6 reads vertex 2.
                For i = 0 To ar.GetUpperBound(0) Step 3
                    'catch errors
                    Err.Clear()
                    ' The error state is reset for each vertex before reading its bulge through
                    ' COM.
                    ObjectBulge = pl.GetBulge(CInt(Int(i / 3)))
                    retPointArray.Add(New OOCGeomBaseXYZR(ar(i), ar(i + 1), ar(i + 2), 0, ObjectBulge))
                Next

                ' Closed 2D polylines get the same explicit closing point as the lightweight
                ' polylines above.
                If pl.Closed Then
                    If VertTestPoint.DistanceTo(VertLastPoint) > Tolerance Then
                        retPointArray.Add(New OOCGeomBaseXYZR(VertTestPoint.X, VertTestPoint.Y, VertTestPoint.Z, 0))
                    End If
                End If

            ElseIf TypeOf Ent Is Circle Then
                ' A circle becomes start point, the point at half the parameter range (the
                ' opposite side) and the start point again, each with bulge 1, which is two
                ' half-circle arcs.
                Dim pCv As Curve = CType(Ent, Curve)
                Dim ci As AcadCircle = CType(Ent.AcadObject, AcadCircle)
                'Kreispunkte:
                'startpoint
                'hälftige Länge + bulge
                'endpoint
                retPointArray.Add(New OOCGeomBaseXYZR(pCv.StartPoint.X, pCv.StartPoint.Y, pCv.StartPoint.Z, 0, 1))
                retPointArray.Add(New OOCGeomBaseXYZR(pCv.GetPointAtParameter(pCv.EndParam * 0.5).X, pCv.GetPointAtParameter(pCv.EndParam * 0.5).Y, pCv.GetPointAtParameter(pCv.EndParam * 0.5).Z, 0, 1))
                retPointArray.Add(New OOCGeomBaseXYZR(pCv.StartPoint.X, pCv.StartPoint.Y, pCv.StartPoint.Z, 0, 1))

            ElseIf TypeOf Ent Is BlockReference Then
                'symbole
                WorkPt = CType(Ent, BlockReference).Position
                ' A block reference yields one point, its insertion position, carrying the block
                ' rotation and no bulge.
                retPointArray.Add(New OOCGeomBaseXYZR(WorkPt.X, WorkPt.Y, WorkPt.Z, CType(Ent, BlockReference).Rotation))
            ElseIf TypeOf Ent Is DBText Then
                'Beschriftung
                Dim txt As DBText = CType(Ent, DBText)
                Dim txtPt As Point3d
                ' For left, aligned and fit text on the baseline the text's Position is used; for
                ' every other justification the AlignmentPoint is taken.
                If txt.VerticalMode = TextVerticalMode.TextBase AndAlso (txt.HorizontalMode = TextHorizontalMode.TextLeft _
                                Or txt.HorizontalMode = TextHorizontalMode.TextAlign _
                                Or txt.HorizontalMode = TextHorizontalMode.TextFit) Then
                    txtPt = txt.Position
                Else
                    txtPt = txt.AlignmentPoint
                End If
                retPointArray.Add(New OOCGeomBaseXYZR(txtPt.X, txtPt.Y, txtPt.Z, txt.Rotation))

            Else
                ' Any other entity is described by its stretch points, each carrying PointRot. A
                ' closed curve repeats its first stretch point with rotation 0.
                Dim tp As New Point3dCollection
                Ent.GetStretchPoints(tp)
                If Not tp Is Nothing AndAlso tp.Count > 0 Then
                    For Each WorkPt In tp
                        retPointArray.Add(New OOCGeomBaseXYZR(WorkPt.X, WorkPt.Y, WorkPt.Z, PointRot))
                    Next
                    If TypeOf Ent Is Curve AndAlso CType(Ent, Curve).Closed Then
                        WorkPt = tp(0)
                        retPointArray.Add(New OOCGeomBaseXYZR(WorkPt.X, WorkPt.Y, WorkPt.Z, 0))
                    End If
                End If

            End If
        End If

        getPointsFromEntity = retPointArray
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Shape-Import as OOC-Objects from FDO
    ''' </summary>
    Public Shared Sub OOCExchange_ShapeImportFromFDO()

        ' Keeps the document lock and the previous event flag outside the Try so that Finally can
        ' restore both.
        Dim acDoc As Document = OOCDocCommands.AcadDoc
        Dim acDocLock As DocumentLock = Nothing 'Lock the document
        Dim KernelConnDoc As OOCKernelConnDoc = Nothing
        Dim AcadEventsActive As Boolean = True
        ' The evaluation mode comes from the application settings and is passed to every
        ' evaluation step of this import.
        Dim ShpImportEvalMode As Integer = My.Settings.OOCExchange_SHPImportEvalMode

        Try


            KernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            acDocLock = acDoc.LockDocument()
            AcadEventsActive = KernelConnDoc.AcadEventsActive
            ' Events are switched off while entities are created and evaluated; the previous value
            ' is restored in Finally even after an error.
            KernelConnDoc.AcadEventsActive = False

            Dim GeomDataSet As DataSet = Nothing
            ' ShpImport either returns the ids of the created entities or leaves them out and
            ' fills GeomDataSet through its ByRef parameter.
            Dim GeomImportEnts As ObjectId() = ExChangeMain.ShpImport(acDoc, OOC_UiMain.OOCConfigData.OOCDispRepColl, GeomDataSet)


            ' With entity ids, those entities are evaluated into a new data set. Otherwise the
            ' returned GeomDataSet itself is evaluated and then transferred.
            If Not GeomImportEnts Is Nothing AndAlso GeomImportEnts.GetUpperBound(0) >= 0 Then
                'transfered GeomImportEnts: evaluate GeomImportEnts
                Dim evalOOCObjectDataSet = ExChangeMain.evalGeomToOOCObject(KernelConnDoc.OOCKernel, acDoc, GeomImportEnts, OOC_UiMain.OOCConfigData, ExChangeMain.ImportConfigName, ExChangeMain.LayerNameSuffix_Err, ShpImportEvalMode)

                'fill OOCKernel
                If Not evalOOCObjectDataSet Is Nothing AndAlso Not evalOOCObjectDataSet.Tables Is Nothing AndAlso evalOOCObjectDataSet.Tables.Count > 0 Then
                    ' The result of the transfer is not acted on; failures are left to the
                    ' messaging done inside the called methods.
                    If transferEntsToKernel(acDoc, KernelConnDoc, OOC_UiMain.OOCConfigData, evalOOCObjectDataSet, ShpImportEvalMode) Then

                    End If

                End If
            ElseIf Not GeomDataSet Is Nothing AndAlso Not GeomDataSet.Tables Is Nothing AndAlso GeomDataSet.Tables.Count > 0 Then
                'Not transfered GeomDataSet: this GeomData is added to OOCObject
                If ExChangeMain.evalGeomToOOCObject(KernelConnDoc.OOCKernel, acDoc, GeomDataSet, OOC_UiMain.OOCConfigData, ExChangeMain.ImportConfigName, ExChangeMain.LayerNameSuffix_Err, ShpImportEvalMode) Then
                    'fill OOCKernel
                    If transferEntsToKernel(acDoc, KernelConnDoc, OOC_UiMain.OOCConfigData, GeomDataSet, ShpImportEvalMode) Then

                    End If

                End If

            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Shp-Import.",
                                          ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        Finally
            ' Restores the event flag that was active before the import instead of simply
            ' switching events back on.
            KernelConnDoc.AcadEventsActive = AcadEventsActive
            If Not acDocLock Is Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If
        End Try

    End Sub

#End Region

#Region "Shp Export"
    ''' <summary>
    ''' Runs the export in a fixed order: options dialog, document lock, output tables, optional
    ''' attribute dialog, object data tables, entity preparation, then one shapefile per name. Each
    ''' step runs only while success is still True.
    ''' </summary>
    Public Shared Sub OOCExchange_ShapeExport()

        'Add a reference to Autodesk Map 3D 2008 or
        'Autodesk Civil 3D 2008
        Dim shpFieldAttribs() As String = New String() {"FieldName",
                                                        "FieldType",
                                                        "FieldLen",
                                                        "FieldOrder"}

        Dim acDoc As Document = OOCDocCommands.AcadDoc
        Dim acDocLock As DocumentLock = Nothing 'Lock the document

        Try
            Dim KernelConnDoc As OOCKernelConnDoc = OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim selDispRep As OOCConfigData.OOCDispRep = Nothing
            Dim shpFolder As String = ""
            Dim ClipShape As Boolean = False
            Dim CheckTopology As Boolean = False
            Dim ExportDelta As Boolean = True
            Dim OOCAttributes As TORTERIOTypeDescriptor.TORTERIOTypeDesc = Nothing
            Dim EvalMode As Integer = 0
            Dim UniQueShapeEntnameKeyColl As Collection = Nothing

            Dim GeomDataSet As New DataSet
            Dim success As Boolean = False
            Dim ManualButtonPressedOK As Boolean = False
            Const ShpPrefix As String = "OOCExport_"

            ' The options dialog fills the display representation, target folder and flags through
            ' ByRef parameters. A False result skips every later step.
            success = ExChangeMain.ShpExportgetOptions(acDoc,
                                                       KernelConnDoc.pOOCConfigData.OOCDispRepColl,
                                                       True,
                                                       selDispRep,
                                                       shpFolder,
                                                       ClipShape,
                                                       CheckTopology,
                                                       ExportDelta,
                                                       EvalMode,
                                                       UniQueShapeEntnameKeyColl)
            If success = True Then
                ' The document is locked only when options were confirmed, and the lock is
                ' released in Finally.
                acDocLock = AcadDoc.LockDocument 'Lock the document
            End If

            ' Builds one output table per shape name in GeomDataSet, named with ShpPrefix, and may
            ' return attribute descriptions for the dialog below.
            If success Then success = ExChangeMain.prepareOutputDataTables(GeomDataSet, KernelConnDoc.pOOCConfigData.OOCObjectColl, selDispRep, ShpPrefix, shpFieldAttribs, False, OOCAttributes)

            If success AndAlso OOCAttributes Is Nothing = False Then
                Dim dlg As New F_OOCAttributes
                dlg.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
                dlg.ManualAttributes = OOCAttributes
                dlg.ShowAsFilter = F_OOCAttributes.eShowAsFilter.OFF
                dlg.ShowDialog()
                OOCAttributes = dlg.ManualAttributes

                ' Closing the attribute dialog without OK ends the export and marks it as a user
                ' cancel for the final message.
                success = dlg.ButtonPressed_OK
                If Not success Then ManualButtonPressedOK = True
            End If

            If success Then
                For Each oocTab As DataTable In GeomDataSet.Tables
                    ' An empty name returned for a table counts as failure and stops creating the
                    ' remaining tables.
                    If TORTERIOMapConn.createMapODTable2(oocTab, 10, shpFieldAttribs).Length = 0 Then
                        success = False
                        If Not success Then Exit For
                    End If
                Next

            End If

            'OOCObjekte sammeln mit DispRepID und Displayname 
            Dim UniqueShapeEntnames As Collection = Nothing
            Dim UniqueShapeEntnameMapping As Collection = Nothing

            ' Fills the list of distinct shape names and a mapping from each name to the value
            ' passed to createShape.
            If success Then success = prepareEntsForExport(acDoc, KernelConnDoc, KernelConnDoc.pOOCConfigData.OOCObjectColl, selDispRep, GeomDataSet, ShpPrefix, UniqueShapeEntnames, UniqueShapeEntnameMapping, OOCAttributes, CheckTopology, False, EvalMode)

            If success AndAlso Not UniqueShapeEntnames Is Nothing AndAlso UniqueShapeEntnames.Count > 0 Then
                'export objects to shp
                For Each shpName As String In UniqueShapeEntnames
                    ' The file is written as the folder plus the name without ShpPrefix, so
                    ' "OOCExport_Roads" goes to shpFolder\Roads.
                    TORTERIOMapConn.createShape(shpFolder & "\" & Replace(shpName, ShpPrefix, ""), shpName, CInt(UniqueShapeEntnameMapping(shpName)), shpName, 10, ClipShape)
                    Dim AcTransmgr As Transaction = Nothing
                    Try
                        ' After each shapefile, the layer named after it is cleaned in its own
                        ' transaction. An exception there is caught and ignored so the remaining
                        ' shapefiles are still written.
                        AcTransmgr = acDoc.TransactionManager.StartTransaction()
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.cleanLayer(AcTransmgr, acDoc, shpName, "", "", False, True)
                        AcTransmgr.Commit()
                    Catch ex As Exception
                    Finally
                        If Not AcTransmgr Is Nothing Then
                            AcTransmgr.Dispose()
                            AcTransmgr = Nothing
                        End If
                    End Try
                Next

            End If

            ' A user cancel and a failed step get different command line messages.
            If Not success Then
                If ManualButtonPressedOK Then
                    AcSendMessage("" & vbCrLf & "Abbruch durch Anwender", True, False, True)
                Else
                    AcSendMessage("" & vbCrLf & "Fehler bei Export aufgetreten, siehe FehlerLog", True, False, True)
                End If
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Shp-Export.",
                                          ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            AcSendMessage("" & vbCrLf & "Fehler bei Export aufgetreten, siehe FehlerLog", True, False, True)
        Finally
            ' The lock is released here whether the export succeeded, failed or threw.
            If Not acDocLock Is Nothing Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If
        End Try
    End Sub

#End Region

End Class

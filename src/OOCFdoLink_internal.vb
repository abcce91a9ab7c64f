' Links the plug-in's object configuration to shape files loaded through the FDO connection of an
' AutoCAD document. Each public shared routine first checks that FDO is active and, where it needs
' them, that enough shape files are loaded; otherwise it adds a message and returns early.
' OOCFdoColorize matches every loaded shape file by name against the configured draw functions,
' turns their active display settings into style records and hands these to the connection as one
' thematic set per file. The other routines pass comparison, geometry import, selection,
' conversion, structure reading and writing on to the connection class, adding only these guards
' and the messages.
Imports System.Windows.Forms

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Public Class OOCFdoLink_internal

    ''' <summary>
    ''' The constant fills only the top byte, so adding a colour that lives in the low 24 bits ORs
    ''' it in; for example &amp;H0000FF becomes &amp;HFF0000FF.
    ''' </summary>
    Private Const FillTransparency As Integer = &HFF000000      'Transparenz im COLOR-Wert

    Public Shared Sub OOCFdoColorize()
        'Verschnitt der geladenen Dateien und der Layer/Layer-Attribute mit den OOC-Objekten
        ' Abgleich über die Filterstrings der Objekte mit den SHP-Attributen
        ' (WHC3_1>1000 & LAYER_NR=110)
        ' (HIERARCHY LIKE 'A|A[R ]%')
        '
        'Es wird eine Styletabelle für die geladenen/aktivierten Shape-Dateien erzeugt/berechnet

        If Not TORTERIO.TORTERIOFdoConn.FdoIsActive Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in dieser OoC-Version nicht aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If

        Dim shpCol As Collection
        ' A missing collection and an empty one both count as nothing to colourize.
        shpCol = TORTERIO.TORTERIOFdoConn.getLoadedShapes

        If shpCol Is Nothing OrElse shpCol.Count = 0 Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO-Manager hat keine Shape-Dateien geladen/aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If

        ' über alle vorhandenen Shape-Dateien iterieren
        'OOCConfigDataObjectColl -> die Objekten/Layer von OoC
        '   pro Objekt über die Layercolletion (drawing filter) iterieren, dort
        '       !!! neu: über alle layer-drawfuncs iterieren
        '       gibt es eine Übereinstimmung mit dem shp-filedname?

        For Each shpPath As String In shpCol
            ' A new theme collection is built for each shape file, so styles never carry over from
            ' one file to the next.
            Dim TORTERIOFdoTheme As Collection = New Collection


            For Each oocobj As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObject In OOCAcad.OOC_UiMain.OOCConfigData.OOCObjectColl
                ' Objects without draw functions are skipped; the same argument False is used
                ' again in the inner loop below.
                If oocobj.OOCDrawFuncColl(False).Count > 0 Then
                    For Each oocDrawFunc As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc In oocobj.OOCDrawFuncColl(False)

                        If oocDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName IsNot Nothing AndAlso oocDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName.Length > 0 Then
                            ' This outer draw function only decides whether the object targets the
                            ' current shape file and supplies the filter; the styles themselves
                            ' come from the inner loop over all of the object's draw functions.
                            If compareShapeFileName(shpPath, oocDrawFunc.OOCDrawFuncPropsA.ShpExchange_ShapeFileName) Then
                                'Stylewerte (Filter- und Anzeigedefinition aus xml extrahieren
                                Dim FilterStr As String = oocDrawFunc.OOCDrawFuncPropsA.ShpIn_ObjectIdEval
                                ' Quotes around placeholders are dropped, so NAME='<<X>>' becomes
                                ' NAME=<<X>>.
                                FilterStr = FilterStr.Trim.Replace("'<<", "<<").Replace(">>'", ">>")
                                ' Filterstring setzen
                                ' Objektstyles für die einzelnen OOC-Layer berechnen
                                If FilterStr.Trim.Length > 0 Then
                                    ' Created lazily by the first matching case below; if no
                                    ' active draw function has a handled type it stays Nothing and
                                    ' no theme entry is added.
                                    Dim newStyles As TORTERIO.TORTERIOFdoConn.TORTERIOFdoDispRep = Nothing

                                    'die ebenen für die td-objekte prüfen (nicht die drawfuncs)
                                    For Each oocDrawfuncStylePart As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFunc In oocobj.OOCDrawFuncColl(False)
                                        ' The drawing info is looked up by the draw function's
                                        ' display representation id; only entries found there with
                                        ' Active = 1 contribute styles.
                                        Dim _drawingLayerInfo As OOCAcad.LstItemDispRep = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.OOCDrawingInfo.getDispRepInfo(oocDrawfuncStylePart.OOCDispRep.ID.ToString)
                                        If Not _drawingLayerInfo Is Nothing AndAlso _drawingLayerInfo.Active = 1 Then   '-- noch dazu den aktiven status mitrechnen --> nur die aktiven drawfuncs weiterleiten
                                            'angeschaltetes layereintrag
                                            Dim _entTrueColor As Integer = oocDrawfuncStylePart.OOCDrawFuncPropsA.EntTrueColor    '-- Color

                                            ' Matching is on the exact runtime type name, so a
                                            ' derived type falls through, and types not listed add
                                            ' nothing.
                                            Select Case oocDrawfuncStylePart.OOCDrawFuncPropsSubType.GetType.ToString
                                                Case GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_Hatch).ToString, GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_HatchDissolved).ToString
                                                    If newStyles Is Nothing Then newStyles = New TORTERIO.TORTERIOFdoConn.TORTERIOFdoDispRep

                                                    ' All cases write into the same record, so a later
                                                    ' draw function overwrites values set by an earlier
                                                    ' one, while a hatch and a polyline together give
                                                    ' one record with both area and line values.
                                                    newStyles.AreaForeGroundColor = FillTransparency + _entTrueColor  '-- Farbcode
                                                    ' Underscores are removed from the pattern name,
                                                    ' e.g. _ANSI31 becomes ANSI31.
                                                    newStyles.AreaHatchType = oocDrawfuncStylePart.OOCDrawFuncPropsA.HatchPatternName.Replace("_", "")  '-- nicht center punkt und nicht backslash

                                                Case GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLine).ToString, GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_PLineDissolved).ToString
                                                    If newStyles Is Nothing Then newStyles = New TORTERIO.TORTERIOFdoConn.TORTERIOFdoDispRep

                                                    newStyles.LineType = oocDrawfuncStylePart.OOCDrawFuncPropsA.LayerLineType
                                                    newStyles.LineColor = FillTransparency + _entTrueColor
                                                    ' Width is scaled by DrawScale per thousand: Width
                                                    ' 0.5 with DrawScale 500 gives 0.5 * 0.5 = 0.25, in
                                                    ' millimetres.
                                                    newStyles.LineWeight = oocDrawfuncStylePart.OOCDrawFuncPropsA.Width * (_drawingLayerInfo.DrawScale / 1000)
                                                    newStyles.Units = "Millimeter"

                                                ' Bands set colour, weight and units but no line
                                                ' type, so a line type set earlier by a polyline
                                                ' stays in the record.
                                                Case GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_Band).ToString, GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_BandDissolved).ToString
                                                    If newStyles Is Nothing Then newStyles = New TORTERIO.TORTERIOFdoConn.TORTERIOFdoDispRep

                                                    newStyles.LineColor = FillTransparency + _entTrueColor
                                                    newStyles.LineWeight = oocDrawfuncStylePart.OOCDrawFuncPropsA.Width * (_drawingLayerInfo.DrawScale / 1000)
                                                    newStyles.Units = "Millimeter"


                                                ' Block references are styled like bands: colour,
                                                ' scaled width and millimetre units only.
                                                Case GetType(TORTERIO.OOC.OOCConfig.OOCConfigData.OOCObjectDrawFuncProps_BlockRef).ToString
                                                    If newStyles Is Nothing Then newStyles = New TORTERIO.TORTERIOFdoConn.TORTERIOFdoDispRep

                                                    newStyles.LineColor = FillTransparency + _entTrueColor
                                                    newStyles.LineWeight = oocDrawfuncStylePart.OOCDrawFuncPropsA.Width * (_drawingLayerInfo.DrawScale / 1000)
                                                    newStyles.Units = "Millimeter"

                                            End Select

                                        End If
                                    Next

                                    ' One record is added per outer draw function that names this
                                    ' file, so an object naming the same file twice yields two
                                    ' entries, each with its own filter.
                                    If Not newStyles Is Nothing Then
                                        newStyles.FilterStr = FilterStr
                                        ' The description joins the object's description and the
                                        ' filter, e.g. "Walls: LAYER_NR=110".
                                        newStyles.DescrStr = oocobj.Description & ": " & FilterStr

                                        ' The collected theme is passed to setShapeThematics only
                                        ' when it holds at least one record.
                                        TORTERIOFdoTheme.Add(newStyles)
                                    End If

                                End If
                            End If
                        End If
                    Next
                End If
            Next

            'Styles für shp eintragen
            If TORTERIOFdoTheme.Count > 0 Then TORTERIO.TORTERIOFdoConn.setShapeThematics(shpPath, TORTERIOFdoTheme)

        Next

    End Sub

    Public Shared Sub OOCFdoCompare()
        'vergleicht die selben Shapedateien in unterschiedlichen Datenbanken auf Unterschiede

        If Not TORTERIO.TORTERIOFdoConn.FdoIsActive Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in dieser OoC-Version nicht aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If

        Dim shpCol As Collection
        shpCol = TORTERIO.TORTERIOFdoConn.getLoadedShapes

        ' A comparison needs at least two loaded shape files.
        If shpCol Is Nothing OrElse shpCol.Count < 2 Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO-Manager hat weniger oder als 2 Shape-Dateien geladen/aktiviert, es müssen zumindest 2 Shapes geladen und aktiviert sein.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If

        ' The comparison and its output are handled in the connection class; here a False result
        ' only becomes a message.
        If Not TORTERIO.TORTERIOFdoConn.getShapeCompareDiff() Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Shape-Vergleich konnte nicht (vollständig) durchgeführt werden", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If


    End Sub

    Public Shared Sub OOCFdoGeomImport()
        'importieren der reinen Geometrie
        ' kopieren auf separate Layer
        ' als 2D-Polylines

        If Not TORTERIO.TORTERIOFdoConn.FdoIsActive Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in dieser OoC-Version nicht aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If

        Dim shpCol As Collection
        shpCol = TORTERIO.TORTERIOFdoConn.getLoadedShapes

        If shpCol Is Nothing OrElse shpCol.Count < 1 Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO-Manager hat keine Shape-Dateien geladen/aktiviert, es muss zumindest 1 Shape geladen und aktiviert sein.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Exit Sub
        End If


        ' Each loaded file is imported separately as 2D polylines.
        For Each shpPath As String In shpCol
            ' The target name is the shape path with two underscores appended, e.g. C:\Data\A.shp
            ' becomes C:\Data\A.shp__; an empty Extents3d is passed as the extent.
            TORTERIO.TORTERIOFdoConn.getShapeGeoms(shpPath, shpPath & "__", False, True, "", False, GetType(Polyline2d), New Extents3d)

        Next


    End Sub

    ''' <summary>
    ''' Both names are upper-cased and lose a trailing ".SHP". A name that contains a backslash is
    ''' then cut with TORTERIO_StringPart(…, -1, "\") before the two are compared. Only the
    ''' backslash is treated as a separator here.
    ''' </summary>
    Private Shared Function compareShapeFileName(ByVal FDOShapeName As String, ByVal OOCConfigShapeName As String) As Boolean
        'OOCConfig enthält auch linkbare Shapes als Endlosablagen definiert
        ' z.B.: FDO_SHP_Test/BAUWERKE
        ' auf item-eames zugreifen und auslesen

        Dim nName1 As String = FDOShapeName.ToUpper
        ' The name is upper-cased before the check, so .shp, .Shp and .SHP are all removed; A.SHP
        ' becomes A.
        If nName1.EndsWith(".SHP") Then nName1 = Left(nName1, nName1.Length - 4)
        If nName1.IndexOf("\") >= 0 Then
            nName1 = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(nName1, -1, "\")
        End If

        Dim nName2 As String = OOCConfigShapeName.ToUpper
        If nName2.EndsWith(".SHP") Then nName2 = Left(nName2, nName2.Length - 4)
        If nName2.IndexOf("\") >= 0 Then
            nName2 = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(nName2, -1, "\")
        End If

        ' The comparison is exact after the processing above, so a forward slash is kept;
        ' FDO_SHP_Test/BAUWERKE is compared as FDO_SHP_TEST/BAUWERKE.
        Return nName1 = nName2

    End Function


    ''' <summary>
    ''' Returns the selection object from the connection, or Nothing when FDO is inactive, the
    ''' version is too low, no shape is loaded or the selection comes back empty; callers must check
    ''' for Nothing.
    ''' </summary>
    Public Shared Function getFdoObjects(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal MsgStr As String, ByVal SingleEntOnly As Boolean) As Object
        'nur für async src-reports
        'Typecast von Autodesk.isharch.FdoRuntime.DbConn.DbExtent çu object passieren beim aufrufer, da nur eigene Variablen zurückgegeben werden können

        Dim rc As Object = Nothing


        If Not TORTERIO.TORTERIOFdoConn.FdoIsActive Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in dieser OoC-Version nicht aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        Else
            ' The version is checked against the text "003.003"; below that only a message is
            ' added and Nothing is returned.
            If TORTERIO.TORTERIOFdoConn.FdoConnVersion < "003.003" Then    '>= Map3D-2009
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO 3.3 in dieser OoC-Version nicht aktiviert" & vbCrLf & "erforderlich zumindest Map3D-2009 (oder höher)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Else

                Dim shpCol As Collection
                shpCol = TORTERIO.TORTERIOFdoConn.getLoadedShapes

                If shpCol IsNot Nothing AndAlso shpCol.Count > 0 Then
                    Dim FdoSelSet As Object
                    ' The document's editor is used for the selection prompt with MsgStr;
                    ' SingleEntOnly is passed through unchanged.
                    FdoSelSet = TORTERIO.TORTERIOFdoConn.getFdoSelection(AcadDoc.Editor, MsgStr, SingleEntOnly)
                    If Not FdoSelSet Is Nothing Then
                        rc = FdoSelSet
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO-Manager hat keine Shape-Dateien geladen/aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                End If

            End If
        End If

        Return rc
    End Function

    ''' <summary>
    ''' A Nothing selection returns Nothing without calling the connection; otherwise the
    ''' connection's collection is returned as is.
    ''' </summary>
    Public Shared Function convertFdoGeomToAcadGeom(ByRef TORTERIOFdoSelSet As Object, ByVal GeomType As Integer, ByVal Tolerance As Double) As DBObjectCollection
        Dim rc As DBObjectCollection = Nothing
        If Not TORTERIOFdoSelSet Is Nothing Then
            rc = TORTERIOFdoConn.convertFdoGeomToAcadGeom(TORTERIOFdoSelSet, GeomType, Tolerance)
        End If
        Return rc
    End Function

    Public Shared Function convertFdoPolygonToAcadPolylines(ByRef TORTERIOFdoSelSet As Object, ByVal Tolerance As Double) As Collection
        'für die Punkte NICHT die aktuelle Höhe des Zoombereiches (z.B. über Bauwerk schweben) ) anwenden
        Dim rc As Collection = Nothing
        ' The call is made without a Nothing check, and the connection's result is returned
        ' unchanged.
        rc = TORTERIOFdoConn.convertFdoPolygonToAcadPolylines(TORTERIOFdoSelSet, Tolerance)
        Return rc
    End Function


    ''' <summary>
    ''' Returns Nothing when FDO is inactive or no shape is loaded, otherwise a DataSet with one
    ''' table per selected shape that yields a structure.
    ''' </summary>
    Public Shared Function getFdoStructure_as_Dataset(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal AddOOCFields As Boolean, _
                                                      ByRef ShpsSelected As Collection) As System.Data.DataSet
        'Structure aller geladenen Shape-Daten zurückgeben
        'falls mehrere geladen sind

        Dim fdoData As System.Data.DataSet = Nothing   '-- Ergebnis

        Try
            If Not TORTERIO.TORTERIOFdoConn.FdoIsActive Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in dieser OoC-Version nicht aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                Exit Try
            End If

            Dim shpCol As Collection
            shpCol = TORTERIO.TORTERIOFdoConn.getLoadedShapes

            ' Exit Try leaves fdoData as Nothing, which is then returned.
            If shpCol Is Nothing OrElse shpCol.Count = 0 Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Shape-Daten geladen/zugreifbar", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                Exit Try
            End If

            ' Created before the loop, so the result is an empty DataSet rather than Nothing when
            ' every shape is filtered out or returns no table.
            fdoData = New System.Data.DataSet
            For Each shp As String In shpCol
                ' Collection.Contains checks keys, so ShpsSelected must be keyed by upper-case
                ' shape paths; a Nothing collection selects every loaded shape.
                If ShpsSelected Is Nothing OrElse ShpsSelected.Contains(shp.ToUpper) Then
                    Dim _table As DataTable = TORTERIO.TORTERIOFdoConn.getFdoStructure(AcadDoc, shp, AddOOCFields)
                    If Not _table Is Nothing Then
                        If fdoData Is Nothing Then fdoData = New DataSet
                        fdoData.Tables.Add(_table)
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception, including one from adding a table whose name is already in the set,
            ' is reported here, and whatever fdoData holds at that point is returned.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei FDO-Verbindung", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        End Try

        Return fdoData
    End Function

    Public Shared Function writeEntsToFDO(ByRef Table As DataTable) As Boolean
        Dim rc As Boolean = True

        If TORTERIO.TORTERIOFdoConn.FdoIsActive Then
            ' When FDO is active the result is whatever the connection's write reports for the
            ' table.
            rc = TORTERIO.TORTERIOFdoConn.writeEntsToFDO(Table)    '-- wird OOCLinkInfo übergeben
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("FDO in dieser OoC-Version nicht aktiviert", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        End If

        Return rc
    End Function

End Class
